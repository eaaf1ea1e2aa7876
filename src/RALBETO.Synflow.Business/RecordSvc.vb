' Appends one tab-separated trace row per zone step to a per-step text file, running over many ids
' at once through WriteTracesParallel. Each id selects a zone and its step A or step B. The zone
' itself is read from the scheduler service found through Splat's locator. A new file gets a
' header line first, and every call then appends a row with the cycle number, date, time and four
' point readings. Any exception is logged rather than thrown.
Imports System.IO
Imports Splat

Public Class RecordSvc
    Implements IEnableLogger
    Implements IRecordSvc


    Public Sub New()
    End Sub

    Public Sub WriteTracesParallel(zoneIds As IEnumerable(Of Integer)) Implements IRecordSvc.WriteTracesParallel
        ' Each id runs WriteTraces on a pool thread; because WriteTraces catches and logs its own
        ' errors, one failing zone does not stop the others.
        Parallel.ForEach(zoneIds,
            Sub(z)
                WriteTraces(z)
            End Sub)
    End Sub

    Public Sub WriteTraces(id As Integer) Implements IRecordSvc.WriteTraces
        Try
            Dim zoneId As Integer
            Dim stepB As Boolean
            ' Ids below SystemConnectedZones map to step A of that zone; higher ids wrap to step
            ' B, e.g. with SystemConnectedZones of 8, id 10 becomes zone 2 step B.
            If (id < SystemConnectedZones) Then
                zoneId = id
                stepB = False
            Else
                zoneId = id - SystemConnectedZones
                stepB = True
            End If

            If (zoneId > SYSTEM_MAX_ZONES_MINUS_ONE) Then Return

            Dim zone As Zone = Locator.Current.GetService(Of ISchedulerSvc).Zones(zoneId)
            Dim [step] As Zone.ZoneStep
            [step] = IIf(stepB, zone.StepB, zone.StepA)
            Dim totalCycleNumber As Integer = [step].CycleNumber
            ' A cycle number of -1 or lower means the step has nothing to record, so no file is
            ' touched.
            If totalCycleNumber <= -1 Then Return
            Dim stepIsValid As Boolean = [step].IsValid()
            Dim rawTracesFolder As String = BusinessConstants.SystemTracePath
            If Not Directory.Exists(rawTracesFolder) Then
                Directory.CreateDirectory(rawTracesFolder)
            End If
            Dim rfi As FileInfo
            rfi = New FileInfo(rawTracesFolder)
            If Not rfi.Exists Then
                Directory.CreateDirectory(rawTracesFolder)
            End If
            Dim fileName As String

            ' Zones are written 1-based, so zone 2 step B goes to "Zone 3B.txt".
            If (stepB) Then
                fileName = rawTracesFolder + "\Zone " + (zoneId + 1).ToString() + "B.txt"
            Else
                fileName = rawTracesFolder + "\Zone " + (zoneId + 1).ToString() + "A.txt"
            End If
            Dim fs As FileStream
            ' The header is written only when the file is created, so later rows line up under
            ' existing columns.
            If (Not File.Exists(fileName)) Then
                fs = New FileStream(fileName, FileMode.Create, FileAccess.Write)
                Dim sw As New StreamWriter(fs)
                Dim head As String = "Cycle" & vbTab & "Date" & vbTab & "Time" & vbTab
                head += "P1" & vbTab & "T1" & vbTab & "V1" & vbTab & "Err" & vbTab
                head += "P2" & vbTab & "T2" & vbTab & "V2" & vbTab
                head += "P3" & vbTab & "T3" & vbTab
                head += "P4" & vbTab & "T4" & vbTab & "V3"
                sw.WriteLine(head)
                sw.Close()
                fs = Nothing
            End If
            fs = New FileStream(fileName, FileMode.Append, FileAccess.Write)
            Dim sw2 As New StreamWriter(fs)
            Dim rawStep As String
            rawStep = String.Empty
            If (stepIsValid) Then
                rawStep = totalCycleNumber & vbTab
            Else
                ' A trailing asterisk on the cycle number flags a step that failed IsValid.
                rawStep = totalCycleNumber & "*" & vbTab
            End If
            rawStep += Now.ToString("dd MMM yy") & vbTab
            rawStep += TimeOfDay.ToString("hh:mm:ss tt") & vbTab
            For i As Integer = 0 To 3

                rawStep += Format([step].Distance(i), "0.000") & vbTab
                rawStep += Format([step](i), "0.000") & vbTab
                ' Columns match the header: i=0 adds V1 from Distance(0)/value(0) plus a zero Err,
                ' i=1 adds V2 from the first two points' differences, i=2 adds nothing, i=3 adds
                ' V3 from points 2 and 3.
                Select Case i
                    Case 0
                        rawStep += Format([step].Distance(i) / [step](i), "0.0") & vbTab
                    Case 1
                        rawStep += Format(([step].Distance(1) - [step].Distance(0)) / ([step](1) - [step](0)), "0.0") & vbTab
                    Case 3
                        rawStep += Format(([step].Distance(2) - [step].Distance(3)) / ([step](3) - [step](2)), "0.0") & vbTab
                End Select
                If i = 0 Then rawStep += Format(0, "0.0") & vbTab

            Next
            sw2.WriteLine(rawStep)
            sw2.Close()
        Catch ex As Exception
            Me.Log().ErrorException("Error writing trace!", ex)
        End Try
    End Sub
End Class
