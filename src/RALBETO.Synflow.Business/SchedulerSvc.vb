' Talks to a controller unit through ICommunicationSvc and keeps a local picture of its recipes,
' operating mode, zones, temperatures and firmware versions. Public properties and methods only
' change local state and enqueue IoCommands. RunTask, on the poll thread, drains the
' initialization, command and poll queues in that order of priority. ExecuteCommand sends one
' frame and blocks until the DataReceived handler matches a reply and sets responseEvent. Read
' replies are parsed on the receive thread; zone status replies with motion records also feed the
' velocity alarm and a synchronized queue that a separate plotting thread turns into per-step
' distances and timings. Initialize must run before Online is set True, because it fills the
' recipe frame headers and the timer rate.
Imports System.Threading
Imports RALBETO.Framework.Communication
Imports RALBETO.Framework.Core
Imports Splat

Public Class SchedulerSvc
   Implements ISchedulerSvc, IEnableLogger

#Region "Variable Declarations"
   ''' <summary>
   ''' WithEvents so that CommunicationDataReceived is wired to the service's DataReceived event;
   ''' incoming bytes arrive on that event's thread, not on the poll thread.
   ''' </summary>
   Private WithEvents _communicationSvc As ICommunicationSvc
   Private _recipeSvc As IRecipeSvc
   Private _recordSvc As RecordSvc
   Private _errorSvc As IErrorSvc
   Private _settings As ISettingsSvc
   ''' <summary>
   ''' Outgoing frame for the active recipe. Bytes 0-4 are a header set in Initialize, the zipped
   ''' recipe is copied in from offset 5, and Write fills the last two bytes with the checksum just
   ''' before sending.
   ''' </summary>
   Private _rcpTxBuffer(244) As Byte
   ''' <summary>
   ''' Same layout as _rcpTxBuffer, used for the junction box recipes. Bytes 0 and 2 are rewritten
   ''' for each recipe slot in ExecuteCommand.
   ''' </summary>
   Private _savedRcpTxBuffer(244) As Byte
   ''' <summary>
   ''' Poll period given to Initialize and used as the tick timer interval (milliseconds, as
   ''' System.Timers.Timer takes it) when the poll thread starts.
   ''' </summary>
   Private _rate As Integer

   Private _plottingThread As Thread
   ''' <summary>
   ''' Auto-reset, so each Set ends exactly one wait of the plotting thread; it is only set while a
   ''' plotting thread exists.
   ''' </summary>
   Private _plottingThreadCancelEvent As New AutoResetEvent(False)
   ''' <summary>
   ''' Set after each zone-data array is enqueued; one wake-up may find several arrays, because the
   ''' plotting thread drains the whole queue each time it wakes.
   ''' </summary>
   Private _plottingThreadDataPostedEvent As New AutoResetEvent(False)

   Private _fwVersions As New SchedulerFirmwareVersions
   Private _temperatures As New SchedulerTemperatures

   ''' <summary>
   ''' Assembly buffer for partial frames; _bytesReceived counts the valid bytes at its start, and
   ''' ShiftBuffer drops consumed bytes from the front.
   ''' </summary>
   Private _receiveBuffer(1024) As Byte
   ''' <summary>
   ''' Filled by the receive handler and drained by the plotting thread, so it is synchronized;
   ''' each item is one zone-data byte array.
   ''' </summary>
   Private _plotDataQueue As Queue = Queue.Synchronized(New Queue(26))
   ''' <summary>
   ''' Running average velocity of each motion record id (0-47), kept from frame to frame.
   ''' </summary>
   Private _averageVelocity(47) As Single
   ''' <summary>
   ''' The order is part of the logic: ExecuteCommand uses the ranges ReadJunctionBoxRecipe1 To ...8
   ''' and WriteJunctionBoxRecipe1 To ...8, and the JunctionBoxRecipe setter adds the slot index to
   ''' WriteJunctionBoxRecipe1. Each group of eight must stay contiguous and in slot order.
   ''' </summary>
   Private Enum IoCommands
      ReadActiveRecipe
      ReadFirmwareVersions
      ReadJunctionBoxRecipe1
      ReadJunctionBoxRecipe2
      ReadJunctionBoxRecipe3
      ReadJunctionBoxRecipe4
      ReadJunctionBoxRecipe5
      ReadJunctionBoxRecipe6
      ReadJunctionBoxRecipe7
      ReadJunctionBoxRecipe8
      ReadTemperature
      ReadZoneStatus
      ReadZoneStatusPlot
      ResetCycle
      WriteActiveRecipe
      WriteCalibrationStart
      WriteCalibrationStop
      WriteClearCycleCounts
      WriteJunctionBoxRecipe1
      WriteJunctionBoxRecipe2
      WriteJunctionBoxRecipe3
      WriteJunctionBoxRecipe4
      WriteJunctionBoxRecipe5
      WriteJunctionBoxRecipe6
      WriteJunctionBoxRecipe7
      WriteJunctionBoxRecipe8
      WriteOperationMode
   End Enum
   ''' <summary>
   ''' Selects how the plotting thread rewrites the first step distances of a zone whose recipe
   ''' holds pressure; noChange leaves them as received.
   ''' </summary>
   Public Enum PlotMode

      noChange = 1
      P2isP1 = 2
      P1isP2 = 3
      bothP1plusDelta = 4
   End Enum
   ''' <summary>
   ''' Overwritten in the constructor from the "PlotMode" user setting.
   ''' </summary>
   Private Plot_Mode As PlotMode = PlotMode.bothP1plusDelta
   ''' <summary>
   ''' Non-Nothing only between StartCalibration and CompleteCalibration or CancelCalibration; both
   ''' of those do nothing when it is Nothing.
   ''' </summary>
   Private _calibrationBackup As Recipe = Nothing
   Private _activeRecipe As Recipe = Nothing
   Private _cycleNumber As Integer
   Private _dataPath As String = Nothing
   Private _inCycle As Boolean = False
   Private _isConnected As Boolean = False
   ''' <summary>
   ''' A slot stays Nothing until the unit reports it or a caller sets it. The getters then return
   ''' an empty Recipe, and name lookups skip the slot.
   ''' </summary>
   Private _junctionBoxRecipes(SYSTEM_JBRECIPE_COUNT - 1) As Recipe
   Private _online As Boolean = False
   Private _operatingMode As SchedulerOperatingMode = SchedulerOperatingMode.Idle
   ''' <summary>
   ''' Filled with Zone objects in the constructor and updated in place by the status and plotting
   ''' code, so callers of Zones see live objects.
   ''' </summary>
   Private _zones(SYSTEM_MAX_ZONES_MINUS_ONE) As Zone
   Public Event Connected() Implements ISchedulerSvc.Connected
   Public Event DataAvailable() Implements ISchedulerSvc.DataAvailable
   Public Event Disconnected(sender As Object, e As EventArgs) Implements ISchedulerSvc.Disconnected

   Public Event OperatingModeChanged(sender As Object, e As EventArgs) Implements ISchedulerSvc.OperatingModeChanged
   Public Event ProcessingCompleted(sender As Object, e As SchedulerEventArgs) Implements ISchedulerSvc.ProcessingCompleted
   Public Event RecipeUpdated(sender As Object, e As EventArgs) Implements ISchedulerSvc.RecipeUpdated

#End Region

#Region "Initialization/shutdown of entire class"

   ''' <summary>
   ''' Resolves every collaborator from the Splat locator, so those services must be registered
   ''' before this class is built.
   ''' </summary>
   Public Sub New()
      Me._settings = Locator.Current.GetService(Of ISettingsSvc)
      Me._communicationSvc = Locator.Current.GetService(Of ICommunicationSvc)
      Me._recipeSvc = Locator.Current.GetService(Of IRecipeSvc)
      Me._errorSvc = Locator.Current.GetService(Of IErrorSvc)()
      Me._recordSvc = Locator.Current.GetService(Of IRecordSvc)()

      Me.Plot_Mode = Me._recipeSvc.GetUserSetting("PlotMode")

      For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
         Me._zones(i) = New Zone
      Next

   End Sub

   ''' <summary>
   ''' The getter returns a new Recipe built from the stored one, or an empty Recipe when none is
   ''' known. The setter writes through UpdateActiveRecipe, which queues the write to the unit and a
   ''' cycle reset.
   ''' </summary>
   Public Property ActiveRecipe() As Recipe Implements ISchedulerSvc.ActiveRecipe
      Get
         If Me._activeRecipe Is Nothing Then
            Return New Recipe
         Else
            Return New Recipe(Me._activeRecipe)
         End If
      End Get
      Set(value As Recipe)
         Me.UpdateActiveRecipe(value, True)
      End Set
   End Property

   Public Property CycleNumber() As Integer Implements ISchedulerSvc.CycleNumber
      Get
         Return Me._cycleNumber
      End Get
      Private Set(value As Integer)
         Me._cycleNumber = value
      End Set
   End Property

   ''' <summary>
   ''' Computed on first read and cached; later changes to SystemApplicationPath are not picked up.
   ''' </summary>
   Public ReadOnly Property DataPath() As String Implements ISchedulerSvc.DataPath
      Get
         If Me._dataPath Is Nothing Then
            Me._dataPath = IO.Path.Combine(BusinessConstants.SystemApplicationPath, "User")
         End If

         Return Me._dataPath
      End Get
   End Property

   Public ReadOnly Property FirmwareVersions() As SchedulerFirmwareVersions Implements ISchedulerSvc.FirmwareVersions
      Get
         Return Me._fwVersions
      End Get
   End Property

   Public Property InCycle() As Boolean Implements ISchedulerSvc.InCycle
      Get
         Return Me._inCycle
      End Get
      Private Set(value As Boolean)
         Me._inCycle = value
      End Set
   End Property
   ''' <summary>
   ''' The setter acts only on a real change. Events, logging and error-log entries happen only
   ''' while Online is True, so stopping the poll thread after Online is set False clears the flag
   ''' quietly.
   ''' </summary>
   Public Property IsConnected() As Boolean Implements ISchedulerSvc.IsConnected
      Get
         Return Me._isConnected
      End Get

      Private Set(value As Boolean)
         If Me._isConnected <> value Then
            Me._isConnected = value

            If Me.Online Then
               If value Then
                  Me.Log().Info("SchedulerSvc communications established")
                  Me._errorSvc.ClearError(-1, ErrorLogType.CommunicationLost)
                  RaiseEvent Connected()
               Else
                  Me.Log().Error("SchedulerSvc communications lost")
                  ' Stops plotting as soon as the link drops, so stale zone data is not drawn
                  ' after a disconnect.
                  Me._CancelPlottingTask()
                  Me._errorSvc.AddError(-1, ErrorLogType.CommunicationLost)
                  RaiseEvent Disconnected(Me, New EventArgs)
               End If
            End If
         End If
      End Set
   End Property

   ''' <summary>
   ''' Valid indexes are 0 to SYSTEM_JBRECIPE_COUNT - 1; any other value throws ArgumentException in
   ''' both the getter and the setter.
   ''' </summary>
   Public Property JunctionBoxRecipe(ByVal index As Integer) As Recipe Implements ISchedulerSvc.JunctionBoxRecipe
      Get
         If index < 0 Or index > SYSTEM_JBRECIPE_COUNT - 1 Then
            Throw New ArgumentException(Language.sTxt("SchedulerArgumentEx") & index.ToString & ".")
         End If

         If Me._junctionBoxRecipes(index) Is Nothing Then
            Return New Recipe
         Else
            Return New Recipe(Me._junctionBoxRecipes(index))
         End If
      End Get

      Set(ByVal newValue As Recipe)
         If index < 0 Or index > SYSTEM_JBRECIPE_COUNT - 1 Then
            Throw New ArgumentException(Language.sTxt("SchedulerArgumentEx") & index.ToString & ".")
         End If

         ' Only a changed or first recipe is stored and sent. The command is the slot's write
         ' entry: index 3 gives WriteJunctionBoxRecipe4.
         If (Me._junctionBoxRecipes(index) Is Nothing) OrElse (Me._junctionBoxRecipes(index) <> newValue) Then
            Me._junctionBoxRecipes(index) = newValue
            Me.QueueCommand(IoCommands.WriteJunctionBoxRecipe1 + index)
         End If
      End Set
   End Property

   ''' <summary>
   ''' Unlike the index form, an unknown name is not an error: the getter returns Nothing and the
   ''' setter does nothing. If two slots share a name, the lower index wins.
   ''' </summary>
   Public Property JunctionBoxRecipe(ByVal name As String) As Recipe Implements ISchedulerSvc.JunctionBoxRecipe
      Get
         Dim index As Integer = Me.GetJunctionBoxRecipeIndexByName(name)

         If index = -1 Then
            Return Nothing
         Else
            Return Me.JunctionBoxRecipe(index)
         End If
      End Get

      Set(ByVal newValue As Recipe)
         Dim index As Integer = Me.GetJunctionBoxRecipeIndexByName(name)

         If index <> -1 Then
            Me.JunctionBoxRecipe(index) = newValue
         End If
      End Set
   End Property

   ''' <summary>
   ''' 0 when no active recipe is known yet, for example right after StartCalibration.
   ''' </summary>
   Public ReadOnly Property MaximumDestination() As Integer Implements ISchedulerSvc.MaximumDestination
      Get
         If Me._activeRecipe Is Nothing Then
            Return 0
         Else
            Return Me._activeRecipe.MaximumDestination
         End If
      End Get
   End Property

   ''' <summary>
   ''' The single switch for communication: True starts a fresh poll thread, False stops it and the
   ''' plotting thread. Setting the same value again does nothing.
   ''' </summary>
   Public Property Online() As Boolean Implements ISchedulerSvc.Online
      Get
         Return Me._online
      End Get
      Set(ByVal value As Boolean)
         If Me._online <> value Then
            Me._online = value

            If value Then
               Me.StartPollThread()
            Else
               Me.StopPollThread()
            End If
         End If
      End Set
   End Property

   ''' <summary>
   ''' Same update as OperatingMode, but without raising OperatingModeChanged; the mode write to the
   ''' unit is still queued.
   ''' </summary>
   Public Property ChangeOperationModeWithoutRaiseEvent() As SchedulerOperatingMode Implements ISchedulerSvc.ChangeOperationModeWithoutRaiseEvent
      Get
         Return Me.OperatingMode
      End Get

      Set(ByVal newValue As SchedulerOperatingMode)
         Me.UpdateOperatingMode(newValue, False)
      End Set
   End Property

   Public Property OperatingMode() As SchedulerOperatingMode Implements ISchedulerSvc.OperatingMode
      Get
         Return Me._operatingMode
      End Get
      Set(ByVal newValue As SchedulerOperatingMode)
         Me.UpdateOperatingMode(newValue, True)
      End Set
   End Property

   Public ReadOnly Property Temperatures() As SchedulerTemperatures Implements ISchedulerSvc.Temperatures
      Get
         Return Me._temperatures
      End Get
   End Property

   Public ReadOnly Property Zones() As Zone() Implements ISchedulerSvc.Zones
      Get
         Return Me._zones
      End Get
   End Property

   ''' <summary>
   ''' Queue order matters: calibration stop is sent first. Restoring the backup through
   ''' ActiveRecipe then queues the recipe write and a cycle reset when the recipes differ, and the
   ''' mode write comes last.
   ''' </summary>
   Public Sub CancelCalibration() Implements ISchedulerSvc.CancelCalibration
      If Not Me._calibrationBackup Is Nothing Then
         Me.QueueCommand(IoCommands.WriteCalibrationStop)
         Me.ActiveRecipe = Me._calibrationBackup
         ' Set directly, bypassing UpdateOperatingMode, so no OperatingModeChanged event is
         ' raised. The command is queued explicitly on the next line instead.
         Me._operatingMode = SchedulerOperatingMode.Run
         Me.QueueCommand(IoCommands.WriteOperationMode)
         Me._calibrationBackup = Nothing
      End If
   End Sub

   ''' <summary>
   ''' Only the local flags are cleared. If the unit still reports bit 6 for a zone, the next status
   ''' reply sets the flag again and logs CycleIncompleteError again.
   ''' </summary>
   Public Sub ClearErrors() Implements ISchedulerSvc.ClearErrors
      For Each tempZone In Me.Zones
         tempZone.ErrorUndone = False
      Next
   End Sub

   ''' <summary>
   ''' Keeps the recipe the unit holds after calibration: the queued read refreshes _activeRecipe
   ''' from the unit instead of restoring the backup.
   ''' </summary>
   Public Sub CompleteCalibration() Implements ISchedulerSvc.CompleteCalibration
      If Not Me._calibrationBackup Is Nothing Then
         Me.QueueCommand(IoCommands.WriteCalibrationStop)
         Me.QueueCommand(IoCommands.ReadActiveRecipe)
         Me._calibrationBackup = Nothing
      End If
   End Sub

   Public Function GetRestrictions() As String() Implements ISchedulerSvc.GetRestrictions
      Return {"Not the simulator"}
   End Function

   ''' <summary>
   ''' Writes the fixed header bytes of both recipe frames, with byte 4 carrying SYSTEM_TX_RCP_LEN.
   ''' Must run before the first recipe write and before Online is set True, which reads _rate.
   ''' </summary>
   Public Sub Initialize(ByVal rate As Integer) Implements ISchedulerSvc.Initialize
      Try
         Me._rate = rate
         _rcpTxBuffer(0) = &H8
         _rcpTxBuffer(1) = &H10
         _rcpTxBuffer(2) = &H3
         _rcpTxBuffer(3) = &H0
         _rcpTxBuffer(4) = SYSTEM_TX_RCP_LEN
         _savedRcpTxBuffer(0) = &H14
         _savedRcpTxBuffer(1) = &H10
         _savedRcpTxBuffer(2) = &H4
         _savedRcpTxBuffer(3) = &H0
         _savedRcpTxBuffer(4) = SYSTEM_TX_RCP_LEN
      Catch ex As Exception
         Me.Log().ErrorException("SchedulerSvc::Initialize ", ex)
      End Try
   End Sub

   ''' <summary>
   ''' The local count is zeroed at once; the next zone status reply with motion records sets it
   ''' again from the unit's data.
   ''' </summary>
   Public Sub ResetCycleNumber() Implements ISchedulerSvc.ResetCycleNumber
      Me.CycleNumber = 0
      Me.QueueCommand(IoCommands.WriteClearCycleCounts)
   End Sub

   ''' <summary>
   ''' InCycle is cleared locally before the unit confirms; the next status reply sets it again from
   ''' byte 27.
   ''' </summary>
   Public Sub ResetCycle() Implements ISchedulerSvc.ResetCycle
      Me.QueueCommand(IoCommands.ResetCycle)
      Me.InCycle = False
   End Sub

   ''' <summary>
   ''' Clearing _activeRecipe makes the next active-recipe reply always count as a change, and
   ''' MaximumDestination reads 0 meanwhile. The backup is what CancelCalibration restores.
   ''' </summary>
   Public Sub StartCalibration() Implements ISchedulerSvc.StartCalibration
      Me._calibrationBackup = Me.ActiveRecipe
      Me._activeRecipe = Nothing
      Me.QueueCommand(IoCommands.WriteCalibrationStart)
   End Sub
#End Region


#Region "Private Methods and Properties accessable only to SchedulerSvc"

   ''' <summary>
   ''' Read once after every (re)connection: firmware and mode first, then the eight junction box
   ''' slots, then the active recipe. The link counts as connected only after all of them succeed.
   ''' </summary>
   Private ReadOnly ConnectionSequence As IoCommands() = New IoCommands() {IoCommands.ReadFirmwareVersions,
                                                                  IoCommands.ReadJunctionBoxRecipe1,
                                                                  IoCommands.ReadJunctionBoxRecipe2,
                                                                  IoCommands.ReadJunctionBoxRecipe3,
                                                                  IoCommands.ReadJunctionBoxRecipe4,
                                                                  IoCommands.ReadJunctionBoxRecipe5,
                                                                  IoCommands.ReadJunctionBoxRecipe6,
                                                                  IoCommands.ReadJunctionBoxRecipe7,
                                                                  IoCommands.ReadJunctionBoxRecipe8,
                                                                  IoCommands.ReadActiveRecipe}

   ''' <summary>
   ''' Only a placeholder; StartPollThread always replaces it with a new thread before starting.
   ''' </summary>
   Private _pollThread As New Thread(AddressOf RunTask)
   Private _pollThreadCancelEvent As New ManualResetEvent(False)
   Private _pollThreadTickEvent = New AutoResetEvent(False)
   ''' <summary>
   ''' AutoReset keeps it ticking at _rate; each Elapsed sets _pollThreadTickEvent, which lets
   ''' RunTask start one pass.
   ''' </summary>
   Private WithEvents _pollThreadTickTimer As New Timers.Timer() With {
          .AutoReset = True,
          .Enabled = False
   }

   ''' <summary>
   ''' Resets the cancel event left set by an earlier stop, so the new thread does not exit at once.
   ''' </summary>
   Private Sub StartPollThread()
      Me._pollThreadTickTimer.Interval = Me._rate
      Me._pollThreadCancelEvent.Reset()
      Me._pollThread = New Thread(AddressOf Me.RunTask)
      Me._pollThread.Start()
   End Sub

   ''' <summary>
   ''' Waits up to 3 s for the poll thread to leave; after that the thread reference is dropped even
   ''' if it is still inside an ExecuteCommand wait.
   ''' </summary>
   Private Sub StopPollThread()
      Me._pollThreadTickTimer.Stop()
      Me._pollThreadCancelEvent.Set()

      If Not Me._pollThread Is Nothing Then
         Me._pollThread.Join(3000)
      End If

      Me._pollThread = Nothing
      ' Cancelled after the poll thread, which may start a plotting thread as its pass ends.
      Me._CancelPlottingTask()
   End Sub

   ''' <summary>
   ''' Runs on every new connection: the init sequence is restored and all pending user commands and
   ''' polls are discarded. commandQueue is cleared under its lock because other threads enqueue
   ''' into it.
   ''' </summary>
   Private Sub SetInitializationQueue()
      Me.initializationQueue.Clear()

      For Each command As SchedulerSvc.IoCommands In Me.ConnectionSequence
         Me.initializationQueue.Enqueue(command)
      Next

      SyncLock Me.commandQueue
         Me.commandQueue.Clear()
      End SyncLock
      Me.pollQueue.Clear()
      Me.pollCount = 0
   End Sub

   ''' <summary>
   ''' Adds one status read per call, plus temperature and firmware reads when the count's low three
   ''' bits are zero. With pollCount 0, 8, 16 and so on, every eighth pass includes them, and the
   ''' first pass after connecting always does.
   ''' </summary>
   Private Sub SetPollQueue()
      Me.pollQueue.Enqueue(IoCommands.ReadZoneStatus)

      If (Me.pollCount And 7) = 0 Then
         Me.pollQueue.Enqueue(IoCommands.ReadTemperature)
         Me.pollQueue.Enqueue(IoCommands.ReadFirmwareVersions)
      End If

      Me.pollCount += 1
   End Sub

#End Region

#Region "RunTask and supporting methods"

   ''' <summary>
   ''' Poll thread body. Each timer tick runs one pass: it ensures an open connection, then drains
   ''' the queues until they are empty. Leaving a pass early on a failed command closes the link, so
   ''' the next tick reconnects.
   ''' </summary>
   Private Sub RunTask()
      Dim firstTime As Boolean = True
      Dim firstConnectionDefault As Boolean = True
      Dim connectionList As New List(Of String)
      Dim waitHandles As WaitHandle() = New WaitHandle() {Me._pollThreadCancelEvent, Me._pollThreadTickEvent}
      ' Set once by hand so that the first pass runs at once instead of after one timer interval.
      Me._pollThreadTickEvent.Set()
      Me._pollThreadTickTimer.Start()

      ' WaitAny returns 0 only for the cancel event, which ends the loop; index 1 is a tick.
      While (WaitHandle.WaitAny(waitHandles) <> 0)
         Try
            If Not Me._communicationSvc.IsOpen Then
               Dim open As Boolean
               ' Reconnect order: first the service's default connection, then one named
               ' connection per tick from GetAllConnections. The list is refilled when it runs
               ' empty after a failed attempt.
               If firstConnectionDefault Then
                  firstConnectionDefault = False
                  open = Me._communicationSvc.Open()
               ElseIf connectionList.Count > 0 Then
                  Dim connectionName As String = connectionList(0)
                  connectionList.RemoveAt(0)
                  open = Me._communicationSvc.Open(connectionName)
               Else
                  open = False
               End If

               If Not open Then
                  If connectionList.Count = 0 Then
                     connectionList.AddRange(Me._communicationSvc.GetAllConnections())
                  End If

                  Continue While
               Else
                  ' A newly opened link triggers the initialization sequence below.
                  firstTime = True
               End If
            End If

            If firstTime Then
               firstTime = False
               Me.SetInitializationQueue()
            End If

            Dim lostConnection As Boolean = False

            ' Within a pass, initialization commands come before user commands, and user commands
            ' before polls. A cancel is checked before each command, so stopping does not wait for
            ' the queues to drain.
            While Not Me._pollThreadCancelEvent.WaitOne(0)
               If Me.initializationQueue.Count > 0 Then
                  Me.queueBeingProcessed = Me.initializationQueue
               ElseIf Me.commandQueue.Count > 0 Then
                  Me.queueBeingProcessed = Me.commandQueue
               ElseIf Me.pollQueue.Count > 0 Then
                  Me.queueBeingProcessed = Me.pollQueue
               Else
                  Exit While
               End If

               ' One unanswered or NAKed command, after its retries, drops the whole connection
               ' and restarts from the default connection on a later tick.
               If Not Me.ExecuteCommand() Then
                  Me._communicationSvc.Close()
                  Me.IsConnected = False
                  firstConnectionDefault = True
                  lostConnection = True
                  Exit While
               End If

               ' The last init command has just succeeded: the link is declared connected, the
               ' connection that worked is saved as default, and polling begins in this same pass.
               If (Me.queueBeingProcessed Is Me.initializationQueue) AndAlso (Me.initializationQueue.Count = 0) Then
                  Me.IsConnected = True
                  Me._communicationSvc.SaveDefaultConnection()
                  Me.SetPollQueue()
               End If
            End While

            ' After a normal pass, the plotting thread is started if none runs, and the next
            ' pass's polls are queued ahead of time.
            If Me._communicationSvc.IsOpen Then
               Me._StartPlottingTask()
               Me.SetPollQueue()
            ElseIf Not lostConnection Then
               Me.IsConnected = False
               firstConnectionDefault = True
            End If
         Catch ex As Exception
            ' Any exception in a pass closes the link and marks it disconnected; the inner Try
            ' keeps a throwing Disconnected handler from escaping the loop.
            Me.Log().ErrorException("SchedulerSvc.RunTask error!", ex)
            Me._communicationSvc.Close()

            Try
               Me.IsConnected = False
            Catch subException As Exception
            End Try
         End Try
      End While

      ' When the thread ends because Online became False, this only resets the flag; no
      ' Disconnected event is raised.
      Me._pollThreadTickTimer.Stop()
      Me.IsConnected = False
   End Sub

   ''' <summary>
   ''' Runs on a timer pool thread; it only signals RunTask, so polling work stays on the poll
   ''' thread.
   ''' </summary>
   Private Sub _pollThreadTickTimer_Elapsed(sender As Object, e As EventArgs) Handles _pollThreadTickTimer.Elapsed
      Me._pollThreadTickEvent.Set()
   End Sub

#End Region

#Region "Methods for RunTask"

   ''' <summary>
   ''' The only queue written from outside the poll thread; it carries public calls and the plot
   ''' acknowledgement queued from the receive thread.
   ''' </summary>
   Private commandQueue As New Queue(Of IoCommands)
   ''' <summary>
   ''' Commands are queued from the caller's and the receive threads while the poll thread takes
   ''' them, so commandQueue is used under its lock.
   ''' </summary>
   Private Sub QueueCommand(ByVal command As IoCommands)
      SyncLock Me.commandQueue
         Me.commandQueue.Enqueue(command)
      End SyncLock
   End Sub
   ''' <summary>
   ''' Filled from ConnectionSequence after each connection; its draining marks the moment the link
   ''' counts as connected.
   ''' </summary>
   Private initializationQueue As New Queue(Of IoCommands)
   Private pollQueue As New Queue(Of IoCommands)
   ''' <summary>
   ''' Counts passes for SetPollQueue's every-eighth check; reset to 0 on each new connection.
   ''' </summary>
   Private pollCount As UInt32 = 0
   Private commandBeingProcessed As IoCommands
   ''' <summary>
   ''' Points at whichever of the three queues ExecuteCommand should take its next command from;
   ''' RunTask sets it before each call.
   ''' </summary>
   Private queueBeingProcessed As Queue(Of IoCommands)

   ''' <summary>
   ''' Fixed request frames sent exactly as stored; only the two recipe buffers get their trailing
   ''' checksum computed at send time. savedRecipeRead is changed in place for each slot.
   ''' </summary>
   Private ReadOnly _readFirmwareVersionAndMode() As Byte = {1, 3, 0, 8, 7, 19, 0}
   Private ReadOnly _readTemperature() As Byte = {3, 3, 0, &H18, 3, 33, 0}
   Private ReadOnly statusRead() As Byte = {4, 3, 0, 32, 25, 64, 0}
   Private ReadOnly statusAck() As Byte = {4, 3, 1, 32, 25, 65, 0}
   Private ReadOnly recipeRead() As Byte = {8, 3, 3, 0, 238, 252, 0}
   Private ReadOnly savedRecipeRead() As Byte = {20, 3, 4, 0, 238, 9, 1}
   Private ReadOnly opModeWriteCaliStart() As Byte = {2, 16, 0, 16, 1, 3, 38, 0}
   Private ReadOnly opModeWriteCaliStop() As Byte = {2, 16, 0, 16, 1, 4, 39, 0}
   Private ReadOnly opModeWriteOpStatus() As Byte = {2, 16, 0, 16, 1, 5, 40, 0}
   Private ReadOnly opModeWriteIdle() As Byte = {2, 16, 0, 16, 1, 0, 35, 0}
   Private ReadOnly WriteClrCycleCnt() As Byte = {2, 16, 0, 16, 1, 10, 45, 0}

   ''' <summary>
   ''' Set by the receive handler when a reply matching commandSent arrives. responseNak tells
   ''' ExecuteCommand whether that reply was a rejection, so it can retry.
   ''' </summary>
   Private responseEvent As New AutoResetEvent(False)
   Private responseNak As Boolean
   ''' <summary>
   ''' First two bytes of the frame in flight; the receive handler accepts a reply only if its first
   ''' byte equals commandSent and its second equals functionSent or the rejection code 134.
   ''' </summary>
   Private commandSent As Byte
   Private functionSent As Byte
   ''' <summary>
   ''' Takes one command from queueBeingProcessed, maps it to a frame, sends it and waits for the
   ''' matching reply. Returns False on a write error, three timeouts or rejections, or a cancel,
   ''' and RunTask then drops the connection.
   ''' </summary>
   Private Function ExecuteCommand() As Boolean
      Dim commandToSend As Byte()
      Dim sendChecksum As Boolean = False

      SyncLock Me.queueBeingProcessed
         Me.commandBeingProcessed = Me.queueBeingProcessed.Dequeue()
      End SyncLock

      Select Case Me.commandBeingProcessed
         Case IoCommands.ReadActiveRecipe
            ' Set the request up to read the active recipe
            commandToSend = Me.recipeRead

         Case IoCommands.ReadFirmwareVersions
            commandToSend = Me._readFirmwareVersionAndMode

         ' The slot number is derived from the enum offset, so the enum order fixes which slot
         ' each command reads.
         Case IoCommands.ReadJunctionBoxRecipe1 To IoCommands.ReadJunctionBoxRecipe8
            ' Set the request up to read one of the saved recipes
            Dim index As Integer = Me.commandBeingProcessed - IoCommands.ReadJunctionBoxRecipe1

            ' Patches the shared request for the slot: for index 2, byte 0 becomes 22, byte 2
            ' becomes 6 and byte 5 becomes 13.
            Me.savedRecipeRead(0) = index + &H14
            Me.savedRecipeRead(2) = index + &H4
            Me.savedRecipeRead(5) = (2 * index) + 9

            commandToSend = Me.savedRecipeRead

         Case IoCommands.ReadTemperature
            commandToSend = Me._readTemperature

         Case IoCommands.ReadZoneStatus
            commandToSend = Me.statusRead

         Case IoCommands.ReadZoneStatusPlot
            commandToSend = Me.statusAck

         Case IoCommands.ResetCycle
            commandToSend = Me.opModeWriteOpStatus

         Case IoCommands.WriteActiveRecipe
            ' Needs a non-Nothing _activeRecipe; the zipped recipe fills the frame from offset 5,
            ' after the header written in Initialize.
            Array.Copy(Me._activeRecipe.GetZippedBuffer(), 0, Me._rcpTxBuffer, 5, SYSTEM_TX_RCP_LEN)
            sendChecksum = True
            commandToSend = Me._rcpTxBuffer

         Case IoCommands.WriteCalibrationStart
            commandToSend = Me.opModeWriteCaliStart

         Case IoCommands.WriteCalibrationStop
            commandToSend = Me.opModeWriteCaliStop

         Case IoCommands.WriteClearCycleCounts
            commandToSend = Me.WriteClrCycleCnt

         Case IoCommands.WriteJunctionBoxRecipe1 To IoCommands.WriteJunctionBoxRecipe8
            Dim index As Integer = Me.commandBeingProcessed - IoCommands.WriteJunctionBoxRecipe1

            ' For slot index 2, byte 0 becomes 22 and byte 2 becomes 6; the rest of the header
            ' stays as Initialize left it.
            Me._savedRcpTxBuffer(0) = &H14 + index
            Me._savedRcpTxBuffer(2) = 4 + index
            Array.Copy(Me._junctionBoxRecipes(index).GetZippedBuffer(), 0, Me._savedRcpTxBuffer, 5, SYSTEM_TX_RCP_LEN)
            sendChecksum = True
            commandToSend = Me._savedRcpTxBuffer

         Case IoCommands.WriteOperationMode
            commandToSend = IIf(Me.OperatingMode = SchedulerOperatingMode.Idle,
                                  Me.opModeWriteIdle,
                                  Me.opModeWriteOpStatus)

         Case Else
            Throw New Exception(RALBETO.Framework.Core.Language.sTxt("UnknownIoCommand") & Me.commandBeingProcessed.ToString)
      End Select

      ' Recorded before sending so that a reply arriving quickly on the receive thread can already
      ' be matched.
      Me.commandSent = commandToSend(0)
      Me.functionSent = commandToSend(1)

      For retries As Integer = 0 To 2  ' retries is zero relative so this is 3 total tries
         ' Every retry sends the same array, so a recomputed checksum is identical on each try.
         If Me.Write(commandToSend, sendChecksum) = -1 Then
            Return False
         End If

         ' Each try waits up to 3 s, so with three tries a silent unit costs about 9 s before the
         ' connection is dropped; going offline ends the wait at once.
         If WaitHandle.WaitAny({Me.responseEvent, Me._pollThreadCancelEvent}, 3000) = 0 AndAlso Not Me.responseNak Then
            Return True
         End If
      Next

      Return False
   End Function

   ''' <summary>
   ''' When asked, overwrites the frame's last two bytes with the checksum of all bytes before them,
   ''' then hands the whole array to the service; -1 from the service means the write failed.
   ''' </summary>
   Private Function Write(ByVal buffer As Byte(), Optional ByVal computeChecksum As Boolean = False) As Integer
      If computeChecksum Then
         Dim checksumIndex As Integer = buffer.Count - 2
         Dim checksum As Byte() = Me.CalculateChecksum(buffer, checksumIndex)
         buffer(checksumIndex) = checksum(0)
         buffer(checksumIndex + 1) = checksum(1)
      End If

      Return Me._communicationSvc.Write(buffer)
   End Function

#Region "Communication receive handling code"
   Private _bytesReceived As Integer = 0
   ''' <summary>
   ''' Accepted first bytes and function codes of incoming frames; any other leading byte is treated
   ''' as noise and skipped while resynchronising.
   ''' </summary>
   Private ReadOnly _validCommands() As Byte = {1, 2, 3, 4, 8, 20, 21, 22, 23, 24, 25, 26, 27}
   Private ReadOnly _validFunctionCodes() As Byte = {3, 16, 134}
   ''' <summary>
   ''' Appends newly read bytes to _receiveBuffer, then takes complete frames from its front. For
   ''' function 3 the length is 5 plus the count byte at offset 2, for other function codes it is 5.
   ''' A frame is accepted only if its last two bytes equal the checksum of the bytes before them.
   ''' </summary>
   Private Sub CommunicationDataReceived(sender As Object, e As EventArgs) Handles _communicationSvc.DataReceived
      Try
         Me._bytesReceived += Me._communicationSvc.Read(Me._receiveBuffer, Me._bytesReceived, Me._receiveBuffer.Count - Me._bytesReceived)

         ' Bytes read while offline are thrown away, so stale data cannot be matched against a
         ' later request.
         If Not Me.Online Then
            Me._bytesReceived = 0
            Return
         End If

         ' Five bytes is the shortest frame; fewer are kept until more data arrives.
         While Me._bytesReceived >= 5
            If Array.IndexOf(Me._validCommands, Me._receiveBuffer(0)) = -1 Then
               Me.ShiftBuffer(1)

            ElseIf Array.IndexOf(Me._validFunctionCodes, Me._receiveBuffer(1)) = -1 Then
               ' Drops both the address byte and the unknown function byte.
               Me.ShiftBuffer(2)

            Else
               Dim messageLen As Integer = 5  ' checksum is 2, last data is 2, address is 1

               If Me._receiveBuffer(1) = &H3 Then   ' return data
                  ' For example, a count byte of 57 gives a 62-byte frame.
                  messageLen = messageLen + Me._receiveBuffer(2)

                  ' Incomplete data frame: keep the bytes and return, so the next DataReceived
                  ' call can finish it.
                  If messageLen > Me._bytesReceived Then
                     Return
                  End If
               End If

               ' Checksum covers every byte but the last two; a mismatch shifts one byte and
               ' searches for the next frame start.
               Dim checksum() As Byte = Me.CalculateChecksum(Me._receiveBuffer, messageLen - 2)

               If (checksum(0) <> Me._receiveBuffer(messageLen - 2)) OrElse (checksum(1) <> Me._receiveBuffer(messageLen - 1)) Then
                  Me.ShiftBuffer(1)
               Else
                  ' Frames for a command other than the one in flight are parsed for validity and
                  ' then dropped without signalling.
                  If Me._receiveBuffer(0) = Me.commandSent Then
                     If Me._receiveBuffer(1) = 134 Then
                        Me.responseNak = True
                        ' Once a matching reply arrives, the whole buffer is emptied, including
                        ' any bytes after the frame, before the waiting poll thread is released.
                        Me._bytesReceived = 0
                        Me.responseEvent.Set()
                     ElseIf Me._receiveBuffer(1) = Me.functionSent Then
                        Me.responseNak = False

                        If Me.functionSent = 3 Then
                           Me._RxProcess(Me._receiveBuffer)
                        End If

                        Me._bytesReceived = 0
                        Me.responseEvent.Set()
                     End If
                  End If

                  ' After a match _bytesReceived is already 0, so this simply keeps the count at
                  ' 0; otherwise it removes just this frame.
                  Me.ShiftBuffer(messageLen)
               End If
            End If
         End While
      Catch ex As Exception
         Me.Log().ErrorException("SchedulerSvc data received error!", ex)
      End Try
   End Sub

   ''' <summary>
   ''' Drops the first count bytes and moves the rest to the front. Removing as many bytes as are
   ''' held, or more, empties the buffer.
   ''' </summary>
   Private Sub ShiftBuffer(ByVal count As Integer)
      If count >= Me._bytesReceived Then
         Me._bytesReceived = 0
         Return
      End If

      Me._bytesReceived -= count

      For index As Integer = 0 To Me._bytesReceived - 1
         Me._receiveBuffer(index) = Me._receiveBuffer(index + count)
      Next
   End Sub

#End Region


   ''' <summary>
   ''' Runs on the receive thread and dispatches on the first byte of a data reply.
   ''' ProcessingCompleted is raised for every reply, including command codes not handled here, and
   ''' exceptions are only logged.
   ''' </summary>
   Private Sub _RxProcess(ByVal buffer As Byte())
      Try
         Dim command As SchedulerCommands = buffer(0)
         Select Case command
            Case SchedulerCommands.FirmwareVersion
               Me.ParseFirmwareVersionResponse(buffer)

            Case SchedulerCommands.TemperatureStatus
               Me.ParseTemperatureDataResponse(buffer)

            Case SchedulerCommands.ZoneStatus
               ' A status reply carrying motion records is acknowledged by queuing the plot read,
               ' which sends statusAck on a later command slot.
               If Me.ParseZoneStatusResponse(buffer) Then
                  Me.QueueCommand(IoCommands.ReadZoneStatusPlot)
               End If

            Case SchedulerCommands.CurrentRecipe
               Me.ParseCurrentRecipeResponse(buffer)

            Case SchedulerCommands.SavedRecipe1 To SchedulerCommands.SavedRecipe8
               Me.ParseSavedRecipeResponse(buffer, command)
         End Select

         RaiseEvent ProcessingCompleted(Me, New SchedulerEventArgs(command))

      Catch ex As Exception
         Me.Log().ErrorException("MainScreen::RxProcess", ex)
      End Try
   End Sub

   ''' <summary>
   ''' Each version is a two-byte value at offsets 3, 5 and 7; the mode byte at offset 9 maps
   ''' nonzero to Run and zero to Idle.
   ''' </summary>
   Private Sub ParseFirmwareVersionResponse(ByVal buffer As Byte())
      Me._fwVersions.ControlUnit = Me.ParseVersion(buffer, 3)
      Me._fwVersions.JunctionBoxSensor = Me.ParseVersion(buffer, 5)
      Me._fwVersions.JunctionBoxDriver = Me.ParseVersion(buffer, 7)

      ' This is done so it does not create a queued command back to the scheduler
      ' when we change the operating mode based on the reponse data.
      Me.UpdateOperatingMode(IIf(buffer(9) <> 0, SchedulerOperatingMode.Run, SchedulerOperatingMode.Idle),
                              False)
   End Sub

   ''' <summary>
   ''' The second byte gives hundreds, the first the units: bytes 5 then 2 give 205.
   ''' </summary>
   Private Function ParseVersion(ByVal buffer As Byte(), ByVal offset As Integer) As Integer
      Return (buffer(offset + 1) * 100) + buffer(offset)
   End Function

   Private Sub ParseTemperatureDataResponse(ByVal buffer As Byte())
      Me._temperatures.ControlUnit = buffer(3)
      Me._temperatures.JunctionBoxSensor = buffer(4)
      Me._temperatures.JunctionBoxDriver = buffer(5)
   End Sub

   ''' <summary>
   ''' Updates each zone from one status byte, sets InCycle from byte 27, then copies the motion
   ''' records that follow. Each 16-byte record holds a zone id, a position byte, a timing word at
   ''' +2 and a cycle word at +14. Returns True only when records were present, which tells
   ''' _RxProcess to queue the acknowledgement.
   ''' </summary>
   Private Function ParseZoneStatusResponse(ByVal buffer As Byte()) As Boolean
      ' zone status bit definitions
      ' b7 = step B in cooling
      ' b6 = zone error undone
      ' b5 = zone search mode (not implemented)
      ' b4 = manual command active (not implemented)
      ' b3 = reserved
      ' b2..b0 = zone status, see enum ZoneStatus

      For index = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
         Dim currentZone As Zone = Me.Zones(index)
         Dim status As Integer = buffer(index + 3)
         currentZone.IsB = (status And &H80) <> 0
         Dim clearCycle As Boolean = ((status And &H40) <> 0)

         ' An error entry is added only when the flag changes: set logs CycleIncompleteError,
         ' cleared logs ClearCycleIncompletError.
         If clearCycle <> currentZone.ErrorUndone Then
            currentZone.ErrorUndone = clearCycle
            Me._errorSvc.AddError(index, IIf(clearCycle, ErrorLogType.CycleIncompleteError, ErrorLogType.ClearCycleIncompletError))
         End If

         currentZone.Status = status And 7
      Next

      Me.InCycle = (buffer(27) = 1)
      ' The fixed status part takes 25 of the counted bytes; for example, a count of 57 leaves 32
      ' bytes, two records.
      Dim bytesToCopy As Integer = buffer(2) - 25

      If bytesToCopy <= 0 Then
         Return False
      End If

      ' One byte larger than any copied block, so the 255 end marker always fits after the data.
      Dim zoneData(256) As Byte
      Array.Copy(buffer, 28, zoneData, 0, bytesToCopy)
      ' End marker for the plotting thread, which stops reading at a zone id of 255.
      zoneData(bytesToCopy) = &HFF

      '###############################
      '#         CONSTANTS           #
      '###############################
      Dim activeVelocityAlarm As Boolean = CBool(Me._settings("VelocityAlarm")) ' Is velocity alarm active?
      Dim rangeError As Integer = CInt(Me._settings("ErrorRange"))              ' Max value percent before alarm is fired
      Dim numberParam As Integer = IIf(Me._activeRecipe IsNot Nothing AndAlso Me._activeRecipe.Flag8_16mm, 20, 10)     ' Maximum number of movement in one cycle
      Dim systemMaxAvg As Integer = Me.SystemMaxAvg()
      Dim cycleCount As Integer = 0
      For index As Integer = 0 To bytesToCopy - 1 Step 16
         Dim zoneID As Integer = zoneData(index)
         Dim timing As Integer = Me.GetWord(zoneData, index + 2)
         Dim tempCycle As Integer

         If activeVelocityAlarm Then
            ' Position byte in tenths and timing in the same scaled units as the plot timings: a
            ' byte of 20 over a timing word of 1000 gives 2 / 5 = 0.4.
            Dim tempPosition As Double = zoneData(index + 1) / 10.0
            Dim tempTiming As Double = ((timing / 1000) * 5)
            Dim tempNewVelocity As Single

            ' Actual value
            tempNewVelocity = CSng(tempPosition / tempTiming)

            ' Average
            Dim tempAvgVelocity As Single = Me._averageVelocity(zoneID)
            ' A zone's first sample seeds its average, so it yields 0 % deviation and never raises
            ' the alarm.
            If tempAvgVelocity = 0 Then tempAvgVelocity = tempNewVelocity
            ' Exponential average with weight 1/MAX_AVG: with MAX_AVG 4, an old average of 10 and
            ' a new value of 14 gives 3.5 + 7.5 = 11.
            tempAvgVelocity = CSng((tempNewVelocity / systemMaxAvg) + (((systemMaxAvg - 1) * tempAvgVelocity) / systemMaxAvg))
            Me._averageVelocity(zoneID) = tempAvgVelocity


            ' Deviation from the updated average, rounded to one decimal: (14 - 11) * 100 / 11
            ' gives 27.3, so an ErrorRange of 20 logs a VelocityError.
            Dim tempPercent As Single = CSng(((tempNewVelocity - tempAvgVelocity) * 100) / tempAvgVelocity)
            tempPercent = CSng((tempPercent.ToString("0.0")))
            If (tempPercent > rangeError) Or (tempPercent < (rangeError * -1)) Then
               Me._errorSvc.AddError(zoneID, ErrorLogType.VelocityError)
            End If

         End If

         ' We won't calculate velocity if time is zero - SOUND can do at the most 495 among 5 position.
         If (timing > 0) Then
            ' Capped at 495 and stored divided by 5, so velocities run from 0 to 99: a byte of 50
            ' over a timing of 10 gives 500, capped to 495, giving 99.
            Dim position As Single = CSng(zoneData(index + 1) * 100) / timing
            If (position > 495) Then
               position = 495
            End If

            ' Ids below SystemConnectedZones are step A of that zone; higher ids are step B of the
            ' zone at id minus SystemConnectedZones.
            If zoneID < SystemConnectedZones Then
               Me.Zones(zoneID).StepA.Velocity = Single.Parse(position / 5)
            Else
               Me.Zones(zoneID - SystemConnectedZones).StepB.Velocity = Single.Parse(position / 5)
            End If
         End If

         ' The highest cycle word among the records becomes CycleNumber; with no records the
         ' method returns before this point, so the count keeps its old value.
         tempCycle = Me.GetWord(zoneData, index + 14)
         If (tempCycle > cycleCount) Then
            cycleCount = tempCycle
         End If
      Next

      Me.CycleNumber = cycleCount
      ' The array goes to the plotting thread. It is enqueued last, after all local updates from
      ' this reply are done.
      Me._plotDataQueue.Enqueue(zoneData)
      Me._plottingThreadDataPostedEvent.Set()

      Return True
   End Function

   ''' <summary>
   ''' Little-endian 16-bit value: bytes 232 then 3 give 232 + 768 = 1000.
   ''' </summary>
   Private Function GetWord(ByVal buffer As Byte(), ByVal offset As Integer) As Integer
      Return buffer(offset) + (buffer(offset + 1) * 256)
   End Function

   ''' <summary>
   ''' The recipe starts at offset 3, after the header. A recipe from the unit replaces the local
   ''' one without queuing a write back, which would otherwise echo it.
   ''' </summary>
   Private Sub ParseCurrentRecipeResponse(ByVal buffer As Byte())
      Dim recipe As New Recipe(buffer, 3)

      If (Me._activeRecipe Is Nothing) OrElse (recipe <> Me._activeRecipe) Then
         Me.UpdateActiveRecipe(recipe, False)
      End If
   End Sub

   ''' <summary>
   ''' Stores the slot without comparing and without raising RecipeUpdated.
   ''' </summary>
   Private Sub ParseSavedRecipeResponse(ByVal buffer As Byte(), ByVal command As SchedulerCommands)
      Dim index As Integer = command - SchedulerCommands.SavedRecipe1
      Me._junctionBoxRecipes(index) = New Recipe(buffer, 3)   ' offset of 3 to skip over the header in the messge.
   End Sub
#End Region

#Region "Properties used to change other properties"
   ''' <summary>
   ''' Linear search over the slots; empty slots are skipped and -1 means no slot has that name.
   ''' </summary>
   Private Function GetJunctionBoxRecipeIndexByName(ByVal name As String) As Integer
      For index As Integer = 0 To SYSTEM_JBRECIPE_COUNT - 1
         If Me._junctionBoxRecipes(index) IsNot Nothing AndAlso Me._junctionBoxRecipes(index).Name = name Then
            Return index
         End If
      Next

      Return -1
   End Function

#End Region

#Region "Methods used by other Schedules"
   ''' <summary>
   ''' Uses the active recipe in information mode, so a mismatch only informs the user and reloads
   ''' the default mold map.
   ''' </summary>
   Public Function CheckMoldCount(msgToolChanged As String, msgRecipeNotmatchMold As String) As Boolean Implements ISchedulerSvc.CheckMoldCount
      Return Me.CheckMoldCount(Me._activeRecipe, msgToolChanged, msgRecipeNotmatchMold, True)
   End Function

   ''' <summary>
   ''' Returns False only when, in question mode, the enabled zone count of recallrecipe differs
   ''' from the active map's nozzle count and the user answers No. A missing mold map service,
   ''' matching counts and information mode all return True.
   ''' </summary>
   Public Function CheckMoldCount(recallrecipe As Recipe, msgToolChanged As String, msgRecipeNotmatchMold As String, Optional informationMessage As Boolean = False) As Boolean Implements ISchedulerSvc.CheckMoldCount
      Dim moldMapService As IMoldMapSvc = Locator.Current.GetService(Of IMoldMapSvc)
      If Not moldMapService Is Nothing Then
         Dim map As MoldMapFile = moldMapService.ActiveMap
         If map.ActiveNozzleCount <> recallrecipe.GetNumberOfEnableZones Then

            If informationMessage Then
               UI.MessageBox.Show(String.Format(msgToolChanged, recallrecipe.Name, recallrecipe.GetNumberOfEnableZones, map.Name, map.ActiveNozzleCount), System.Windows.Forms.MessageBoxButtons.OK)

               moldMapService.LoadDefaultActiveMap()
            Else
               Dim ret As System.Windows.Forms.DialogResult = UI.MessageBox.Show(String.Format(msgRecipeNotmatchMold, recallrecipe.Name, recallrecipe.GetNumberOfEnableZones, map.Name, map.ActiveNozzleCount, recallrecipe.Name), System.Windows.Forms.MessageBoxButtons.YesNo)
               If ret = Windows.Forms.DialogResult.No Then
                  Return False
               End If
            End If
         End If
         Return True
      End If

      Return True
   End Function
#End Region

#Region "Methods to update other properties"
   ''' <summary>
   ''' A null or differing recipe replaces the stored one and updates the "NumberOfMoves" user
   ''' setting. Only changes made by callers (propertyUpdate True) are sent to the unit and reset
   ''' the cycle; RecipeUpdated is raised either way.
   ''' </summary>
   Private Sub UpdateActiveRecipe(ByVal recipe As Recipe, ByVal propertyUpdate As Boolean)
      If (Me._activeRecipe Is Nothing) OrElse (Me._activeRecipe <> recipe) Then
         Me._activeRecipe = recipe

         Locator.Current.GetService(Of IRecipeSvc).SetUserSetting("NumberOfMoves", recipe.GetNumberOfMove)

         If propertyUpdate Then
            Me.QueueCommand(IoCommands.WriteActiveRecipe)
            Me.ResetCycle()
         End If

         RaiseEvent RecipeUpdated(Me, New EventArgs)
      End If
   End Sub

   ''' <summary>
   ''' Every real change queues WriteOperationMode, including changes that come from a firmware
   ''' reply; generateEvent only decides whether OperatingModeChanged is raised.
   ''' </summary>
   Private Sub UpdateOperatingMode(ByVal mode As SchedulerOperatingMode, ByVal generateEvent As Boolean)
      If Me._operatingMode <> mode Then
         Me._operatingMode = mode
         Me.QueueCommand(IoCommands.WriteOperationMode)

         If generateEvent Then
            RaiseEvent OperatingModeChanged(Me, New EventArgs)
         End If
      End If
   End Sub

#End Region

#Region "New Plotting code"
   ''' <summary>
   ''' At most one plotting thread exists at a time; RunTask calls this after every pass, so a
   ''' thread that ended with an error is restarted on the next pass.
   ''' </summary>
   Private Sub _StartPlottingTask()
      If Me._plottingThread Is Nothing Then
         Me._plottingThread = New Thread(AddressOf Me._ProcessPlottingData)
         Me._plottingThread.Start()
      End If
   End Sub

   ''' <summary>
   ''' Waits at most one second for the thread; the reference is cleared either way, so a later
   ''' start creates a new thread.
   ''' </summary>
   Private Sub _CancelPlottingTask()
      If Not Me._plottingThread Is Nothing Then
         Me._plottingThreadCancelEvent.Set()
         Me._plottingThread.Join(1000)
      End If
      Me._plottingThread = Nothing
   End Sub

   ''' <summary>
   ''' Decodes each queued zone-data array record by record until the 255 marker, filling the step
   ''' distances, timings and cycle number of each zone, and raises DataAvailable once per array. It
   ''' runs until the cancel event is set.
   ''' </summary>
   Private Sub _ProcessPlottingData()
      Dim zoneId As Integer
      Try
         ' This lowers the priority class of the whole process, not only of this thread.
         Process.GetCurrentProcess().PriorityClass = ProcessPriorityClass.BelowNormal
         Dim waitHandles As WaitHandle() = New WaitHandle() {Me._plottingThreadCancelEvent, Me._plottingThreadDataPostedEvent}

         ' Index 0 is the cancel event, which ends the thread; index 1 means data was posted.
         While WaitHandle.WaitAny(waitHandles) > 0
            While Me._plotDataQueue.Count > 0

               ' The divisor is read again for each array, so a recipe change applies from the
               ' next array on: a byte of 45 gives 4.5 with divisor 10, or 2.25 with divisor 20.
               Dim divisor As Integer = IIf(Me._activeRecipe IsNot Nothing AndAlso Me._activeRecipe.Flag8_16mm, 20, 10)  'If param >=20 then divider is 20 else divider is 10
               Dim allZones As Byte() = CType(Me._plotDataQueue.Dequeue(), Byte())

               For index As Integer = 0 To allZones.Length - 1
                  zoneId = allZones(index)

                  ' 255 is the end marker written by ParseZoneStatusResponse after the last
                  ' record.
                  If zoneId = 255 Then
                     Exit For
                  End If

                  Dim stepData As Zone.ZoneStep
                  Dim tempIsHoldingPressure As Boolean = False

                  ' Same A/B split as the velocity update; an id above 48 ends the array.
                  If zoneId < SystemConnectedZones Then
                     stepData = Me._zones(zoneId).StepA
                     tempIsHoldingPressure = Me._activeRecipe IsNot Nothing AndAlso Me._activeRecipe.HoldA(zoneId)
                  ElseIf zoneId <= 48 Then
                     stepData = Me._zones(zoneId - SystemConnectedZones).StepB
                     tempIsHoldingPressure = Me._activeRecipe IsNot Nothing AndAlso Me._activeRecipe.HoldB(zoneId - SystemConnectedZones)
                  Else
                     Exit For
                  End If

                  ' The For counter is moved by hand through each record: id, four triples of
                  ' distance byte and timing word, one skipped byte, and the cycle word. The For
                  ' step adds the final byte, so each record advances exactly 16 bytes.
                  index += 1 ' skip over zone index which was already read

                  If index > (allZones.Length - 1) Then
                     Exit For
                  End If

                  For idx As Integer = 0 To 3
                     stepData.Distance(idx) = CSng((CDbl(allZones(index)) / divisor))
                     index += 1
                     ' Timing word scaled by 5/1000, stored through the step's default indexer: a
                     ' word of 1200 gives 6.
                     stepData(idx) = CSng((CInt(allZones(index)) + (CInt(allZones(index + 1)) * 256)) / 1000 * 5)
                     index += 2
                  Next
                  '##############################################################
                  '#               CURSOR LOGIC & MODIFS. PANIER               #
                  '#                    (IDfct05, IDCst13)                     #
                  '#                                                           #
                  '##############################################################
                  If tempIsHoldingPressure Then
                     ' Only the first three distances are rewritten; the fourth always stays as
                     ' received.
                     Select Case Plot_Mode
                        Case PlotMode.P2isP1
                           stepData.Distance(1) = stepData.Distance(0)
                           stepData.Distance(2) = stepData.Distance(0)
                           Exit Select
                        Case PlotMode.P1isP2
                           stepData.Distance(0) = stepData.Distance(1)
                           Exit Select
                        Case PlotMode.bothP1plusDelta
                           ' Midpoint of the first two distances: 4 and 6 give 5, which is then
                           ' copied to distances 1 and 2.
                           stepData.Distance(0) = stepData.Distance(0) + ((stepData.Distance(1) - stepData.Distance(0)) / 2)
                           stepData.Distance(1) = stepData.Distance(0)
                           stepData.Distance(2) = stepData.Distance(0)
                           Exit Select
                     End Select
                  End If
                  ' Skips the byte between the last timing word and the cycle word.
                  index += 1

                  ' The cycle word sits at record offset 14, the same place
                  ' ParseZoneStatusResponse reads it.
                  stepData.CycleNumber = CInt(allZones(index)) + (CInt(allZones(index + 1)) * 256)
                  index += 1
                  If BusinessConstants.SaveTrace Then
                     Me._WriteTracesFile(zoneId)
                  End If
               Next
               RaiseEvent DataAvailable()
            End While
         End While
      Catch ex As OperationCanceledException

      Catch ex As Exception
         Me.Log().ErrorException(String.Format("SchedulerSvc::_ProcessPlottingData. Zone #{0}", zoneId), ex)
         ' The next poll pass starts plotting again.
         Me._plottingThread = Nothing

      End Try
   End Sub

   ''' <summary>
   ''' Called once per decoded record while SaveTrace is on, with only that record's zone id.
   ''' </summary>
   Private Sub _WriteTracesFile(zoneId As Integer)
      Me._recordSvc.WriteTracesParallel({zoneId})
   End Sub
#End Region

#Region "Handle system parameter into settings.xml"
   ''' <summary>
   ''' Averaging weight for the velocity alarm. It is parsed on each status reply, so a missing or
   ''' non-numeric "MAX_AVG" setting throws there.
   ''' </summary>
   Private Function SystemMaxAvg() As Integer
      Return Integer.Parse(Me._settings("MAX_AVG"))
   End Function
#End Region


#Region "Utility methods only used in this class"

   ''' <summary>
   ''' Sums the first count bytes and returns the total's low byte then its next byte: a sum of 300
   ''' gives {44, 1}. Outgoing frames get it in Write, and incoming frames are checked against it in
   ''' the receive handler.
   ''' </summary>
   Private Function CalculateChecksum(ByVal buffer As Byte(), ByVal count As Integer) As Byte()
      Dim checksum As Integer = 0
      For index As Integer = 0 To count - 1
         checksum += buffer(index)
      Next

      Return {CByte(checksum Mod 256), CByte((checksum \ 256) Mod 256)}
   End Function

#End Region
End Class
