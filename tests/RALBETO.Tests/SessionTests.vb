Imports RALBETO.Synflow.Business
Imports RALBETO.StandIns

''' <summary>
''' The controller session (SchedulerSvc) against the controller stand-in.
''' </summary>
Public Class SessionTests
    <Fact>
    Public Sub ConnectingReadsFirmwareSlotsActiveRecipeAndMode()
        Using h As New Harness()
            Dim connected As Integer = 0
            ' The session raises Connected exactly once on the way online. Connecting reads
            ' firmware, slots, the active recipe and the mode before IsConnected is true.
            AddHandler h.Scheduler.Connected, Sub() connected += 1
            ' No slot has been read yet.
            Assert.Null(h.Scheduler("Stand-in"))
            h.GoOnline()
            Assert.Equal(1, connected)
            Assert.Equal(205, h.Scheduler.FirmwareVersions.ControlUnit)
            Assert.Equal(103, h.Scheduler.FirmwareVersions.JunctionBoxSensor)
            Assert.Equal(104, h.Scheduler.FirmwareVersions.JunctionBoxDriver)
            Assert.Equal("Stand-in", h.Scheduler(0).Name)
            Assert.Equal("", h.Scheduler(1).Name)
            Assert.Equal("Stand-in", h.Scheduler.ActiveRecipe.Name)
            Assert.Equal(900, h.Scheduler.ActiveRecipe.CloseCalibrate(23))
            Assert.Equal(18, h.Scheduler.MaximumDestination)
            Assert.Equal(SchedulerOperatingMode.Run, h.Scheduler.OperatingMode)
            ' Temperatures can arrive after the connection, so they are polled instead of asserted
            ' at once.
            Harness.WaitUntil(Function() h.Scheduler.Temperatures.JunctionBoxDriver = 45)
        End Using
    End Sub

    <Fact>
    Public Sub LostLinkLogsCommunicationLostAndReconnects()
        Using h As New Harness()
            h.GoOnline()
            Dim disconnected As Boolean = False
            AddHandler h.Scheduler.Disconnected, Sub(sender, e) disconnected = True
            ' While Answering is False the controller sends no replies. The session raises
            ' Disconnected within 30 s, drops IsConnected and logs the communication error. After
            ' answering resumes and the session reconnects, the error list is empty again.
            h.Controller.Answering = False
            Harness.WaitUntil(Function() disconnected, 30)
            Assert.False(h.Scheduler.IsConnected)
            Assert.Contains(h.Errors.GetErrors(), Function(e) e.Item1 = "Communication lost with the controller")

            h.Controller.Answering = True
            Harness.WaitUntil(Function() h.Scheduler.IsConnected, 30)
            Assert.Empty(h.Errors.GetErrors())

            ' Going offline while the link is lost, then online again, brings plot data back
            ' cycle after cycle.
            disconnected = False
            ' Going offline during the outage and back online afterwards must restart plotting.
            ' The test requires more than four DataAvailable events.
            h.Controller.Answering = False
            Harness.WaitUntil(Function() disconnected, 30)
            h.Scheduler.Online = False
            h.Controller.Answering = True
            Dim plots As Integer = 0
            AddHandler h.Scheduler.DataAvailable, Sub() plots += 1
            h.GoOnline()
            Harness.WaitUntil(Function() plots > 4)
        End Using
    End Sub

    <Fact>
    Public Sub PlotDataFillsZonesAndRaisesDataAvailable()
        Using h As New Harness()
            Dim plots As Integer = 0
            ' The handler throws on its first call. The later wait for the changed distance needs
            ' further plot cycles, so the session must keep plotting after a handler fails.
            AddHandler h.Scheduler.DataAvailable, Sub()
                                                      plots += 1
                                                      ' A handler that fails does not end plotting.
                                                      If plots = 1 Then Throw New InvalidOperationException()
                                                  End Sub
            h.GoOnline()
            Harness.WaitUntil(Function() plots > 0)
            Dim stepA = h.Scheduler.Zones(0).StepA
            Assert.True(stepA.CycleNumber >= 1)
            Assert.True(h.Scheduler.CycleNumber >= 1)
            ' Velocity is distance over time for the first point: 8 / 0.625 = 12.8.
            Assert.Equal(8.0F, stepA.Distance(0))
            Assert.Equal(0.625F, stepA.Time(0))
            Assert.Equal(16.0F, stepA.Distance(1))
            Assert.Equal(0.0F, stepA.Distance(3))
            Assert.Equal(12.8F, stepA.Velocity)
            Assert.True(stepA.IsValid())
            ' Only 14 records fit in a reply.
            Assert.Equal(0, h.Scheduler.Zones(20).StepA.CycleNumber)

            ' With Flag8_16mm distances come in twentieths of a millimetre over an 8 mm stroke.
            Dim disconnected As Boolean = False
            AddHandler h.Scheduler.Disconnected, Sub(sender, e) disconnected = True
            ' Assigning the edited recipe back to ActiveRecipe is what writes it to the
            ' controller. The new stroke shows up in the plotted distances: 5 instead of 8, and 8
            ' instead of 16, with no disconnection along the way.
            Dim recipe As Recipe = h.Scheduler.ActiveRecipe
            recipe.Flag8_16mm = True
            recipe.DistA(0) = 5
            h.Scheduler.ActiveRecipe = recipe
            Harness.WaitUntil(Function() stepA.Distance(0) = 5.0F)
            Assert.Equal(8.0F, stepA.Distance(1))
            Assert.False(disconnected)
        End Using
    End Sub

    <Fact>
    Public Sub SpeedLeavingItsAverageLogsVelocityError()
        Using h As New Harness()
            h.GoOnline()
            ' Two completed cycles are waited for before the speed changes, and no errors are
            ' logged up to then. Dropping zone 0's FrvPctA to 10 then logs the error for zone 1A,
            ' because zone index 0 is named 1 with its step letter.
            Harness.WaitUntil(Function() h.Scheduler.Zones(0).StepA.CycleNumber >= 2)
            Assert.Empty(h.Errors.GetErrors())
            Dim slower As Recipe = h.Scheduler.ActiveRecipe
            slower.FrvPctA(0) = 10
            h.Scheduler.ActiveRecipe = slower
            Harness.WaitUntil(Function() h.Errors.GetErrors().Any(Function(e) e.Item1 = "Zone 1A Velocity out of range"))
        End Using
    End Sub

    <Fact>
    Public Sub HeldStepIsPlottedMidwayAndTracesAreWritten()
        ' The trace folder is removed first, so the file checked at the end can only come from
        ' this run. SaveTrace is shared state and is switched off in Finally so later tests write
        ' no traces.
        Dim traces As String = BusinessConstants.SystemTracePath
        If Directory.Exists(traces) Then Directory.Delete(traces, True)
        Using h As New Harness()
            h.GoOnline()
            Dim held As Recipe = h.Scheduler.ActiveRecipe
            held.HoldA(0) = True
            h.Scheduler.ActiveRecipe = held
            ' Byte 36 holds the HoldA bits for zones 0–7, so 1 means the controller has the recipe
            ' with only zone 0 held.
            Harness.WaitUntil(Function() h.Controller.ActiveRecipeBytes(36) = 1)
            BusinessConstants.SaveTrace = True
            Try
                Dim cycle As Integer = h.Controller.CycleCount
                ' Waiting past cycle + 1 makes sure a whole cycle began after the held recipe
                ' arrived and was plotted.
                Harness.WaitUntil(Function() h.Scheduler.Zones(0).StepA.CycleNumber > cycle + 1)
            Finally
                BusinessConstants.SaveTrace = False
            End Try
            ' Held at 8 + 2 mm: bothP1plusDelta puts the first three points midway, at 9.
            Assert.Equal(9.0F, h.Scheduler.Zones(0).StepA.Distance(0))
            Assert.Equal(9.0F, h.Scheduler.Zones(0).StepA.Distance(2))
            ' Zone 1 is not held and keeps its normal 16 at the second point.
            Assert.Equal(16.0F, h.Scheduler.Zones(1).StepA.Distance(1))
        End Using
        ' The trace file is polled even after the harness is disposed, because it may still be in
        ' the middle of being written.
        Harness.WaitUntil(Function() File.Exists(Path.Combine(traces, "Zone 1A.txt")))
        Assert.StartsWith("Cycle" & vbTab & "Date", File.ReadAllLines(Path.Combine(traces, "Zone 1A.txt"))(0))
    End Sub

    <Fact>
    Public Sub IncompleteCycleIsLoggedOnBothEdgesAndClearErrorsResetsTheZone()
        Using h As New Harness()
            h.GoOnline()
            ' The flag for zone index 2 is logged as "Zone 3". Raising it and dropping it each log
            ' one entry, so there are exactly two, and ErrorUndone follows the flag.
            h.Controller.CycleIncomplete(2) = True
            Harness.WaitUntil(Function() h.Errors.GetErrors().Any(Function(e) e.Item1 = "Zone 3 Cycle incomplete"))
            Assert.True(h.Scheduler.Zones(2).ErrorUndone)
            h.Controller.CycleIncomplete(2) = False
            Harness.WaitUntil(Function() h.Errors.GetErrors().Any(Function(e) e.Item1 = "Zone 3 Cycle incomplete cleared"))
            Assert.False(h.Scheduler.Zones(2).ErrorUndone)
            Assert.Equal(2, h.Errors.GetErrors().Count())

            h.Controller.CycleIncomplete(2) = True
            Harness.WaitUntil(Function() h.Scheduler.Zones(2).ErrorUndone)
            ' The session goes offline first so that no status read can set ErrorUndone again
            ' after ClearErrors resets it.
            h.Scheduler.Online = False
            h.Scheduler.ClearErrors()
            Assert.False(h.Scheduler.Zones(2).ErrorUndone)
        End Using
    End Sub

    <Fact>
    Public Sub RecipesSetOnTheSessionAreWrittenToTheController()
        Using h As New Harness()
            h.GoOnline()
            Dim updates As Integer = 0
            AddHandler h.Scheduler.RecipeUpdated, Sub(sender, e) updates += 1
            Dim recipe As Recipe = h.Scheduler.ActiveRecipe
            recipe.Name = "Written"
            recipe.DistA(4) = 5.5
            h.Scheduler.ActiveRecipe = recipe
            ' RecipeUpdated is raised during the assignment, before the controller write
            ' completes. The write lands later: 5.5 mm appears as 55 at byte 39 + 4.
            Assert.Equal(1, updates)
            Harness.WaitUntil(Function() Harness.NameIn(h.Controller.ActiveRecipeBytes) = "Written")
            Assert.Equal(55, h.Controller.ActiveRecipeBytes(39 + 4))

            h.Scheduler(3) = recipe
            Harness.WaitUntil(Function() Harness.NameIn(h.Controller.SlotBytes(3)) = "Written")
            recipe.Name = "By name"
            h.Scheduler("Stand-in") = recipe
            Harness.WaitUntil(Function() Harness.NameIn(h.Controller.SlotBytes(0)) = "By name")
            Assert.Equal("By name", h.Scheduler(0).Name)
            Assert.Null(h.Scheduler("No such recipe"))
            Assert.Throws(Of ArgumentException)(Function() h.Scheduler(8))
        End Using
    End Sub

    <Fact>
    Public Sub OperatingModeIsWrittenWithOrWithoutItsEvent()
        Using h As New Harness()
            h.GoOnline()
            Dim changes As Integer = 0
            AddHandler h.Scheduler.OperatingModeChanged, Sub(sender, e) changes += 1
            ' Setting OperatingMode raises OperatingModeChanged.
            ' ChangeOperationModeWithoutRaiseEvent sends the mode to the controller and updates
            ' OperatingMode without raising the event, so the count stays at 1.
            h.Scheduler.OperatingMode = SchedulerOperatingMode.Idle
            Harness.WaitUntil(Function() h.Controller.Mode = ControllerStandIn.UnitMode.Idle)
            Assert.Equal(1, changes)
            h.Scheduler.ChangeOperationModeWithoutRaiseEvent = SchedulerOperatingMode.Run
            Harness.WaitUntil(Function() h.Controller.Mode = ControllerStandIn.UnitMode.Run)
            Assert.Equal(1, changes)
            Assert.Equal(SchedulerOperatingMode.Run, h.Scheduler.OperatingMode)
        End Using
    End Sub

    <Fact>
    Public Sub CompletedCalibrationIsReadBackAndCancelledOneRestored()
        Using h As New Harness()
            h.GoOnline()
            ' CompleteCalibration reads the controller's results back into the active recipe,
            ' giving 105 and 905 for zone 5.
            h.Scheduler.StartCalibration()
            Harness.WaitUntil(Function() h.Scheduler.Zones(5).Status = ZoneStatus.Cali)
            h.Scheduler.CompleteCalibration()
            Harness.WaitUntil(Function() h.Scheduler.ActiveRecipe.CloseCalibrate(5) = 905)
            Assert.Equal(105, h.Scheduler.ActiveRecipe.OpenCalibrate(5))

            h.Scheduler.StartCalibration()
            Harness.WaitUntil(Function() h.Controller.Mode = ControllerStandIn.UnitMode.Calibration)
            ' Cancelling returns the controller to Run and writes the kept calibration back. Byte
            ' 190 + 5 × 2 + 1 = 201 is the low byte of zone 5's CloseCalibrate: 905 = &H389, so it
            ' holds &H89 = 137.
            h.Scheduler.CancelCalibration()
            Harness.WaitUntil(Function() h.Controller.Mode = ControllerStandIn.UnitMode.Run AndAlso h.Controller.ActiveRecipeBytes(190 + 5 * 2 + 1) = 905 Mod 256)
            Assert.Equal(905, h.Scheduler.ActiveRecipe.CloseCalibrate(5))
            Assert.Equal(SchedulerOperatingMode.Run, h.Scheduler.OperatingMode)
        End Using
    End Sub

    <Fact>
    Public Sub ResetsReachTheController()
        Using h As New Harness()
            h.GoOnline()
            Harness.WaitUntil(Function() h.Controller.CycleCount > 1)
            ' CycleNumber is zeroed at once. The controller's count is then polled for at most 1,
            ' since it may already have counted a new cycle.
            h.Scheduler.ResetCycleNumber()
            Assert.Equal(0, h.Scheduler.CycleNumber)
            Harness.WaitUntil(Function() h.Controller.CycleCount <= 1)
            ' Offline, so that no status read sets InCycle again.
            Harness.WaitUntil(Function() h.Scheduler.InCycle)
            h.Scheduler.Online = False
            h.Scheduler.ResetCycle()
            Assert.False(h.Scheduler.InCycle)
        End Using
    End Sub

    <Fact>
    Public Sub MoldCountsThatMatchNeedNoQuestion()
        Using h As New Harness()
            h.GoOnline()
            ' With matching counts, both session overloads return True, one using the active
            ' recipe and one given it explicitly. The mold service also returns True, both for the
            ' default map and for a map name that does not exist.
            Assert.True(h.Scheduler.CheckMoldCount("changed {0}", "mismatch {0}"))
            Assert.True(h.Scheduler.CheckMoldCount(h.Scheduler.ActiveRecipe, "changed {0}", "mismatch {0}"))
            Assert.True(h.Molds.CheckMoldCount("DefaultMoldMap"))
            Assert.True(h.Molds.CheckMoldCount("No such map"))
        End Using
    End Sub
End Class
