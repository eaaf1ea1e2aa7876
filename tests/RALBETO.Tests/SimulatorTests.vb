Imports RALBETO.Synflow.Business

''' <summary>
''' The offline simulator as the start program registers it, and its sequencer file.
''' </summary>
Public Class SimulatorTests
    ''' <summary>
    ''' The tests overwrite this sequencer file, so its path is fixed once for every test that
    ''' writes or restores it.
    ''' </summary>
    Private Shared ReadOnly SequencerFile As String = Path.Combine(BusinessConstants.SystemApplicationPath, "simulation", "SimulationSequencer.xml")
    ''' <summary>
    ''' Read when the class is first used, before any test writes the file, so RestoreSequence
    ''' always puts back the shipped content.
    ''' </summary>
    Private Shared ReadOnly ShippedSequence As Byte() = File.ReadAllBytes(SequencerFile)

    ''' <summary>
    ''' Every zone opens at 0 s and closes at 0.2 s, so a simulated cycle takes two ticks; zone 3,
    ''' past the simulated pins, closes step A at 1.5 s, after its plotted moves.
    ''' </summary>
    Private Shared Sub WriteShortSequence()
        ' Builds a sequencer for 24 zones, IDs 0 to 23; the If gives index 2 a close time of 1.5 s
        ' and every other zone 0.2 s.
        Dim sequencer As New SimulationSequencer.SimulationSequencerFile()
        For i As Integer = 0 To 23
            sequencer.Sequences.Add(New SimulationSequencer.SimulationSequencerFile.Sequence With {.ZoneID = i, .CloseTime1 = If(i = 2, 1.5, 0.2), .CloseTime2 = 0.2})
        Next
        ' Written through SimulationSequencer itself, so the simulator reads the file back in its
        ' own format.
        SimulationSequencer._SaveSequencerFile(sequencer)
    End Sub

    ''' <summary>Puts the shipped file back.</summary>
    Private Shared Sub RestoreSequence()
        File.WriteAllBytes(SequencerFile, ShippedSequence)
    End Sub

    <Fact>
    Public Sub SimulatedCyclesFillZonesAndRaiseDataAvailable()
        ' The short sequence must be on disk before the harness starts the simulator, and it is
        ' restored in the Finally.
        WriteShortSequence()
        Try
            Using h As New Harness(offline:=True)
                Dim plots As Integer = 0
                Dim connected As Integer = 0
                AddHandler h.Scheduler.DataAvailable, Sub()
                                                          plots += 1
                                                          ' A handler that fails does not end plotting.
                                                          If plots = 1 Then Throw New InvalidOperationException()
                                                      End Sub
                AddHandler h.Scheduler.Connected, Sub() connected += 1
                ' Initialize(0) runs before going online, so the Simulation recipe and zones exist
                ' when cycles start.
                h.Scheduler.Initialize(0)
                h.Scheduler.Online = True
                ' Going online raises Connected exactly once.
                Assert.Equal(1, connected)
                Assert.Equal(SchedulerOperatingMode.Run, h.Scheduler.OperatingMode)
                Assert.Equal("Simulation", h.Scheduler.ActiveRecipe.Name)

                ' Waiting for a second plot shows that plotting went on after the first handler
                ' threw.
                Harness.WaitUntil(Function() plots >= 2, 30)
                Assert.True(h.Scheduler.CycleNumber >= 2)
                Dim stepA = h.Scheduler.Zones(0).StepA
                Assert.True(stepA.CycleNumber >= 1)
                Assert.Equal(8.0F, stepA.Distance(0))
                Assert.Equal(16.0F, stepA.Distance(1))
                ' Time(2) of step A matches the 0.2 s close time written for zone index 0.
                Assert.Equal(0.2F, stepA.Time(2), 3)
                ' The move to full stroke ends by the close time too.
                Assert.Equal(0.2F, stepA.Time(1), 3)
                ' 8 mm at 80 % of 16 mm/s takes 0.625 s, the 8 mm left at full speed 0.5 s more.
                Assert.Equal({0.625, 1.125, 1.5, 2.5}, Enumerable.Range(0, 4).Select(Function(t) Math.Round(h.Scheduler.Zones(2).StepA.Time(t), 3)))
                Assert.Equal(ZoneStatus.Inactive, h.Scheduler.Zones(5).Status)
                ' The cast reaches GetValue on SimulatorSvc; in Run mode its reply is
                ' space-separated, and only its first two fields, 0 and 80, are checked.
                Assert.Equal({"0", "80"}, CType(h.Scheduler, SimulatorSvc).GetValue(SchedulerOperatingMode.Run).Split(" "c).Take(2))

                Dim slotFolder As String = Path.Combine(h.Scheduler.DataPath, "JBRecipes")
                Dim recipe As Recipe = h.Scheduler.ActiveRecipe
                recipe.Name = "Slot 2"
                ' Storing into slot 1 writes JBRecipe-2.xml, so slot indexes are one lower than
                ' the file numbers.
                h.Scheduler(1) = recipe
                Try
                    Assert.Equal("Slot 2", New Recipe("JBRecipe-2", slotFolder).Name)
                    ' The string indexer finds a stored recipe by its name.
                    Assert.Equal("Slot 2", h.Scheduler("Slot 2").Name)
                Finally
                    ' The slot file is deleted even if an assert fails, so later runs do not find
                    ' a stale Slot 2.
                    File.Delete(Path.Combine(slotFolder, "JBRecipe-2.xml"))
                End Try
            End Using
        Finally
            RestoreSequence()
        End Try
    End Sub

    <Fact>
    Public Sub SimulatedCalibrationDrivesEveryZoneThenSimulationResumesAlsoAfterGoingOffline()
        WriteShortSequence()
        Try
            Using h As New Harness(offline:=True)
                h.Scheduler.Online = True
                h.Scheduler.StartCalibration()
                ' Waiting for the last zone, index 23, to pass through Transition and then Close
                ' shows calibration reached it.
                Harness.WaitUntil(Function() h.Scheduler.Zones(23).Status = ZoneStatus.Transition)
                Harness.WaitUntil(Function() h.Scheduler.Zones(23).Status = ZoneStatus.Close)
                h.Scheduler.CompleteCalibration()
                Harness.WaitUntil(Function() h.Scheduler.Zones(23).Status = ZoneStatus.Inactive)
                ' After calibration the Simulation recipe is still active.
                Assert.Equal("Simulation", h.Scheduler.ActiveRecipe.Name)

                h.Scheduler.Online = False
                ' The one-second pause lets the simulator settle offline before the handler is
                ' attached, so only plots after going online again are counted.
                Threading.Thread.Sleep(1000)
                Dim plots As Integer = 0
                AddHandler h.Scheduler.DataAvailable, Sub() plots += 1
                h.Scheduler.Online = True
                Harness.WaitUntil(Function() plots > 0, 30)
            End Using
        Finally
            RestoreSequence()
        End Try
    End Sub

    <Fact>
    Public Sub SecondMovesPastASmallMoldMapRunAtFullSpeed()
        ' The active recipe file is saved as bytes because the test changes the recipe and writes
        ' it back.
        Dim recipeFile As String = Path.Combine(BusinessConstants.SystemApplicationPath, "Simulation", "JBRecipes", "Active Recipe.xml")
        Dim shippedRecipe As Byte() = File.ReadAllBytes(recipeFile)
        Try
            Using h As New Harness(offline:=True)
                ' The mold map is shrunk to 3 before Initialize, so the scheduler starts with the
                ' small map.
                h.Molds.ActiveMap.Count = 3
                h.Scheduler.Initialize(0)
                Dim recipe As Recipe = h.Scheduler.ActiveRecipe
                recipe.EnableB(5) = True
                ' Assigning the recipe back applies EnableB(5) to the scheduler.
                h.Scheduler.ActiveRecipe = recipe
                h.Scheduler.Online = True
                ' 16.0 is the full speed of 16 mm/s, so zone index 5 moves step B unslowed.
                Harness.WaitUntil(Function() h.Scheduler.Zones(5).StepB.Velocity = "16.0", 30)
            End Using
        Finally
            File.WriteAllBytes(recipeFile, shippedRecipe)
        End Try
    End Sub

    <Fact>
    Public Sub MissingSequencerFileIsCreatedWithDefaults()
        Try
            Using h As New Harness(settingValues:="NumberOfPinsToSimulate=24")
                ' Removing the whole simulation folder means the constructor finds no sequencer
                ' file.
                Directory.Delete(Path.GetDirectoryName(SequencerFile), True)
                Dim sequencer As New SimulationSequencer()
                Assert.Equal(1500.0F, sequencer.opentime1(3))
                Assert.Equal(2000.0F, sequencer.closetime1(3))
                ' Defaults are in milliseconds: Time1 is open plus close time, 1500 + 2000 = 3500.
                Assert.Equal(3500.0F, sequencer.Time1(3))
                Assert.Equal(3500.0F, sequencer.Time2(3))
                Assert.Equal(27000.0F, sequencer.TotalCycletime)
                sequencer.closetime2(0) = -5
                ' A negative close time gives a Time2 of 0, not a negative time.
                Assert.Equal(0.0F, sequencer.Time2(0))
                h.Settings("NumberOfPinsToSimulate") = 2
                ' With two simulated pins the total cycle time falls from 27000 to 5000.
                Assert.Equal(5000.0F, New SimulationSequencer().TotalCycletime)
            End Using
        Finally
            RestoreSequence()
        End Try
    End Sub
End Class
