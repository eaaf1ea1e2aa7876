Imports RALBETO.Synflow.Business

Public Class TraceTests
    <Fact>
    Public Sub PlottedStepsAreTracedUnderOneHeaderAndInvalidOnesMarked()
        Dim traces As String = BusinessConstants.SystemTracePath
        ' The trace folder starts empty, so the file count checked at the end counts only this
        ' test's files.
        If Directory.Exists(traces) Then Directory.Delete(traces, True)
        Using h As New Harness()
            Dim plots As Integer = 0
            AddHandler h.Scheduler.DataAvailable, Sub() plots += 1
            h.GoOnline()
            Harness.WaitUntil(Function() plots > 0)
            ' Going offline stops the plots, so the cycle read next matches what the traces write.
            h.Scheduler.Online = False
            Dim cycle As Integer = h.Scheduler.Zones(0).StepA.CycleNumber

            h.Records.WriteTracesParallel({0, 1, 24, 60})
            ' Writing zone 0 again still leaves one header: 3 lines are the header and two data
            ' rows.
            h.Records.WriteTraces(0)
            Dim zone1 As String() = File.ReadAllLines(Path.Combine(traces, "Zone 1A.txt"))
            Assert.Equal(3, zone1.Length)
            Assert.Equal("Cycle" & vbTab & "Date" & vbTab & "Time" & vbTab & "P1" & vbTab & "T1" & vbTab & "V1" & vbTab & "Err" & vbTab &
                         "P2" & vbTab & "T2" & vbTab & "V2" & vbTab & "P3" & vbTab & "T3" & vbTab & "P4" & vbTab & "T4" & vbTab & "V3", zone1(0))
            Dim fields As String() = zone1(1).Split(vbTab(0))
            Assert.Equal(cycle.ToString(), fields(0))
            ' Fields from P1 on: 8 mm reached at 0.625 s gives V1 = 8 / 0.625 = 12.8 mm/s.
            Assert.Equal({"8.000", "0.625", "12.8", "0.0", "16.000", "1.125", "16.0", "16.000", "2.125", "0.000", "3.125", "16.0"}, fields.Skip(3).Take(12))
            Assert.True(File.Exists(Path.Combine(traces, "Zone 2A.txt")))
            ' Step B never moved: its zero times make it invalid.
            Assert.StartsWith("0*" & vbTab, File.ReadAllLines(Path.Combine(traces, "Zone 1B.txt"))(1))
            ' Only Zone 1A, 1B and 2A exist, so the other entries in the list wrote no file.
            Assert.Equal(3, Directory.GetFiles(traces).Length)
        End Using
    End Sub
End Class
