' Simulates the machine scheduler so the application can run without hardware. It holds the active
' and junction-box recipes, moves zone status through timed open and close phases, and produces
' encoded motion packets for plotting. Setting Online to True runs Initialize, starts the state
' thread and a 500 ms simulation task, and the state thread starts or stops the 10 ms automatic
' thread whenever myMode changes. Each simulation tick advances a simulated clock, writes the
' inj1, mold and Gather inputs through SetValue, and at the end of injection enqueues one
' GetValue(Run) line on SystemQueue. A plotting task drains that queue into each zone's step data
' and raises DataAvailable. Calibration swaps the simulation task for a 2000 ms task, then
' restores or keeps the recipe.
Imports System.Threading
Imports System.Windows.Forms
Imports RALBETO.Framework.Core
Imports RALBETO.Framework.Communication
Imports Splat

Public Class SimulatorSvc
    Implements IEnableLogger
    Implements ISchedulerSvc

    ''' <summary>
    ''' Root folder returned by DataPath; the JBRecipes subfolder below it holds both the
    ''' junction-box recipe files and "Active Recipe.xml".
    ''' </summary>
    Private ReadOnly SystemSimulationPath As String = IO.Path.Combine(BusinessConstants.SystemApplicationPath, "Simulation")
    Private ReadOnly SystemSimJBRecipesPath As String = IO.Path.Combine(SystemSimulationPath, "JBRecipes")
    Private Inj As Integer
    ''' <summary>
    ''' Named flag; only value is compared, and SetValue assigns the Name just before each
    ''' comparison.
    ''' </summary>
    Public Structure BooleanVariable
        Public Name As String
        Public value As Boolean
    End Structure
    ''' <summary>
    ''' One name/value pair produced by _GetCommandVariableAndValue from text such as "inj1=1"; the
    ''' value stays text.
    ''' </summary>
    Public Structure Command
        Public Name As String
        Public value As String
    End Structure
    Public Structure StringVariable
        Public Name As String
        Public value As String
    End Structure
    ''' <summary>
    ''' Simulated mold-closed input, set by SetValue from "mold=..." where any value other than "0"
    ''' means True; the automatic thread copies it into _p_mold_closed_PT on every pass.
    ''' </summary>
    Private _m_in_buf_mold_closed As BooleanVariable
    ''' <summary>
    ''' Simulated start-injection input as text: "1" while injection runs and "0" after it. The
    ''' automatic thread starts a cycle on "1" and arms EndCycleTimer on "0".
    ''' </summary>
    Private _m_in_buf_start_inj As StringVariable

    ''' <summary>
    ''' Packet buffer with 769 slots, indices 0 to 768. GetValue(Run) re-creates it zeroed on each
    ''' call, so unused slots, including the spare slot in each packet, read as 0.
    ''' </summary>
    Private plotDatatemp() As Integer = New Integer(768) {}

    ''' <summary>
    ''' Per-zone position text; _FillPointArray appends each zone's current entry to that zone's
    ''' PositionArr list.
    ''' </summary>
    Private ReadOnly _AutoPosArr(SYSTEM_MAX_ZONES_MINUS_ONE) As String
    Private ReadOnly _CurrentPos(SYSTEM_MAX_ZONES_MINUS_ONE) As String
    ''' <summary>
    ''' Jagged array holding one growing sample list per zone. _ClearPointArray resets each list to
    ''' a single element and _FillPointArray extends it with ReDim Preserve.
    ''' </summary>
    Private ReadOnly PositionArr(SYSTEM_MAX_ZONES_MINUS_ONE)() As String
    Private ReadOnly _Vel(SYSTEM_MAX_ZONES_MINUS_ONE) As String
    Private _RealTimeCallCount As Integer = 0

    ''' <summary>
    ''' Per-zone count of samples stored so far, which is also the next index _FillPointArray writes
    ''' in PositionArr and SOI1.
    ''' </summary>
    Private ReadOnly DataSamble(SYSTEM_MAX_ZONES_MINUS_ONE) As Integer
    Private ReadOnly _ledClosed(SYSTEM_MAX_ZONES_MINUS_ONE) As StringVariable
    Private ReadOnly _ledEnabled(SYSTEM_MAX_ZONES_MINUS_ONE) As StringVariable
    Private ReadOnly _ledOpened(SYSTEM_MAX_ZONES_MINUS_ONE) As StringVariable
    Private _p_mold_closed_PT As BooleanVariable

    ''' <summary>
    ''' Simulated data-gathered flag as text. _StartCycle only begins a cycle while it converts to
    ''' 0, and both the cycle-end tick and EndCycleTimer_Tick set it to 1.
    ''' </summary>
    Private _p_Data_Gathered_Available As StringVariable
    Private _p_SampleTime As StringVariable
    Private _S_number_of_samble As StringVariable
    Private _StateThreadObj As Thread
    Private _AutomaticThreadObj As Thread
    ''' <summary>
    ''' Loop flag of the state thread. It starts True so the thread launched by the constructor
    ''' keeps running until _AbortStateThreads clears it.
    ''' </summary>
    Private _bStateThreadActive As Boolean = True
    ''' <summary>
    ''' Loop flag of the automatic thread, cleared by _AbortAutomaticThreads and by
    ''' EndCycleTimer_Tick; the thread exits after finishing its current 10 ms pass.
    ''' </summary>
    Private _bAutomaticThreadActive As Boolean = False

    ''' <summary>
    ''' Per-sample injection flags, grown alongside PositionArr by _FillPointArray and reset to one
    ''' element by _ClearPointArray.
    ''' </summary>
    Private SOI1() As String
    Private SOI3() As String
    Private _SOI1 As Double
    Private _SOI2 As Double
    Private _SOI3 As Double
    ''' <summary>
    ''' Sample spacing in milliseconds. _FillPointArray advances a zone's elapsed time by this much
    ''' per sample, and the state thread sleeps CollectPointInterval * 20 = 400 ms per pass.
    ''' </summary>
    Private ReadOnly CreatePointInterval As Double = 20
    Private ReadOnly CollectPointInterval As Double = CreatePointInterval
    Private Still_in_move As Boolean = True
    ''' <summary>
    ''' Internal mode read by the state thread. UpdateOperatingMode maps scheduler Idle to Idle and
    ''' every other mode to Auto, and calibration forces Idle while it runs.
    ''' </summary>
    Private myMode As StateMode = StateMode.Idle
    ''' <summary>
    ''' Starts Idle, as no automatic thread runs yet, so the first _StateThread pass that sees
    ''' Auto starts it, even when Online was set before that pass.
    ''' </summary>
    Private OldMode As StateMode = StateMode.Idle
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so EndCycleTimer_Tick runs
    ''' concurrently with the automatic and simulation threads; the handler disables the timer on
    ''' its first tick.
    ''' </summary>
    Private WithEvents EndCycleTimer As System.Timers.Timer = New System.Timers.Timer
    ''' <summary>
    ''' Set by the automatic thread once inj1 reads "1" and cleared by EndCycleTimer_Tick. Together
    ''' with InCycle and Auto mode, it lets that thread arm the end-of-cycle timer.
    ''' </summary>
    Private NeedtoEndcycle As Boolean = False
    Private speed As Single = 0
    ''' <summary>
    ''' Per-zone elapsed milliseconds within the current cycle, zeroed by _ClearPointArray and
    ''' advanced 20 ms per sample by _FillPointArray.
    ''' </summary>
    Private ReadOnly EllapsedCycleTimer(SYSTEM_MAX_ZONES_MINUS_ONE) As Single
    ''' <summary>
    ''' Declared as Object, so comparisons with these values are late bound. The constructor sets
    ''' them from the sequencer, and _CreatePointArray recomputes both at each cycle start.
    ''' </summary>
    Private InjectionDuration, CycleTime As Object
    ''' <summary>
    ''' Read once from the max_speed setting in the constructor; the other code reads that setting
    ''' again each time it needs it.
    ''' </summary>
    Private ReadOnly FullSpeed As Single
    ' 16 mm full stroke in 1000 ms
    Private Enum StateMode
        Idle = 1
        Auto = 3
    End Enum

    Private Structure SimlationSequencerValue
        Public ZoneId As Integer
        Public opentime1 As Single
        Public Closetime1 As Single
        Public opentime2 As Single
        Public Closetime2 As Single
    End Structure

    ''' <summary>
    ''' Resolved once in the constructor and read through its indexer for "cool_time" and
    ''' "max_speed" by the constructor, GetValue, _CreatePointArray and the automatic thread.
    ''' </summary>
    Private ReadOnly _settings As ISettingsSvc
    ''' <summary>
    ''' Each task is paired with its own token source. IsSimulating and IsCalibrating create a new
    ''' source on every start, and the loops check the token once per pass before sleeping.
    ''' </summary>
    Private _simTask As Task
    Private _simTaskCancellationTokenSource As CancellationTokenSource
    Private _calTask As Task
    Private _calTaskCancellationTokenSource As CancellationTokenSource

    ''' <summary>
    ''' Simulation tick in real milliseconds. Each tick advances the simulated clock by 200 ms, so
    ''' simulated time runs at 0.4 times real time.
    ''' </summary>
    Private Const _simulationRate As Integer = 500
    ''' <summary>
    ''' Calibration tick in milliseconds. CalTimeChangedHandler adds it to elapsedTime2 and finishes
    ''' calibration once that counter passes 4000, which happens on the third tick.
    ''' </summary>
    Private Const _calibrationRate As Integer = 2000

    Private _recipeSvc As IRecipeSvc
    Private _errorSvc As IErrorSvc
    Private _recordSvc As IRecordSvc

    ''' <summary>
    ''' 26 is only the initial capacity, and the queue grows as needed. The simulation task
    ''' fills it and the plotting task empties it, so it is synchronized.
    ''' </summary>
    Private SystemQueue As Queue = Queue.Synchronized(New Queue(26))
    ''' <summary>
    ''' Copy of the active recipe taken by StartCalibration. CancelCalibration restores it and
    ''' CompleteCalibration discards it. While it is Nothing, neither call touches the recipe or
    ''' restarts simulation.
    ''' </summary>
    Private _calibrationBackup As Recipe = Nothing
    ''' <summary>
    ''' Chooses how the plotting task flattens the distances of a holding step; the constructor
    ''' loads it from the "PlotMode" user setting.
    ''' </summary>
    Private Plot_Mode As PlotMode = PlotMode.bothP1plusDelta
    Public Enum PlotMode
        noChange = 1
        P2isP1 = 2
        P1isP2 = 3
        bothP1plusDelta = 4
    End Enum

    ''' <summary>
    ''' Resolves its services from the Splat locator and builds the sequencer before reading its
    ''' cycle time. It then fills every zone slot with a new Zone and starts the state thread last.
    ''' myMode and OldMode are both Idle here, so that thread does nothing until the mode changes.
    ''' </summary>
    Public Sub New()
        _settings = DirectCast(Locator.Current.GetService(GetType(ISettingsSvc)), ISettingsSvc)
        _recipeSvc = DirectCast(Locator.Current.GetService(GetType(IRecipeSvc)), IRecipeSvc)
        _recordSvc = DirectCast(Locator.Current.GetService(GetType(IRecordSvc)), IRecordSvc)
        _errorSvc = DirectCast(Locator.Current.GetService(GetType(IErrorSvc)), IErrorSvc)
        simseq = New SimulationSequencer
        InjectionDuration = simseq.TotalCycletime
        ' cool_time is in seconds, so it is multiplied by 1000 before being added to the sequencer
        ' time, the same scale the simulation tick compares against.
        CycleTime = simseq.TotalCycletime + _settings("cool_time") * 1000
        FullSpeed = CSng(_settings("max_speed"))
        Plot_Mode = CType(_recipeSvc.GetUserSetting("PlotMode"), PlotMode)
        ' Simulated firmware versions reported through FirmwareVersions; all three parts read 6.
        _fwVersions.ControlUnit = 6
        _fwVersions.JunctionBoxDriver = 6
        _fwVersions.JunctionBoxSensor = 6
        ' One Zone per slot, from 0 to SYSTEM_MAX_ZONES_MINUS_ONE. Zones returns this same array,
        ' so callers see status changes as the tick writes them.
        _zones = New Zone(SYSTEM_MAX_ZONES_MINUS_ONE) {}
        For i = 0 To _zones.Count() - 1
            _zones(i) = New Zone
        Next
        _StartStateThreads()
    End Sub

    ''' <summary>
    ''' Checks against the active recipe in information mode. A mismatch therefore only shows an OK
    ''' message, and every shown path returns True.
    ''' </summary>
    Public Function CheckMoldCount(msgToolChanged As String, msgRecipeNotmatchMold As String) As Boolean Implements ISchedulerSvc.CheckMoldCount
        Return CheckMoldCount(_activeRecipe, msgToolChanged, msgRecipeNotmatchMold, True)
    End Function

    ''' <summary>
    ''' Compares the mold map's active nozzle count with the recipe's enabled-zone count. On a
    ''' mismatch, information mode shows msgToolChanged and returns True; otherwise the user is
    ''' asked with msgRecipeNotmatchMold, and answering No returns False. Equal counts or a missing
    ''' mold-map service return True. The format arguments are recipe name, enabled zones, map name,
    ''' nozzle count, and the recipe name again for the question.
    ''' </summary>
    Public Function CheckMoldCount(recallrecipe As Recipe, msgToolChanged As String, msgRecipeNotmatchMold As String, Optional informationMessage As Boolean = False) As Boolean Implements ISchedulerSvc.CheckMoldCount
        Dim moldMapSvc As IMoldMapSvc = DirectCast(Locator.Current.GetService(GetType(IMoldMapSvc)), IMoldMapSvc)
        If moldMapSvc IsNot Nothing Then
            Dim map As MoldMapFile = moldMapSvc.ActiveMap
            If map.ActiveNozzleCount <> recallrecipe.GetNumberOfEnableZones Then
                If informationMessage Then
                    UI.MessageBox.Show(String.Format(msgToolChanged, recallrecipe.Name, recallrecipe.GetNumberOfEnableZones, map.Name, map.ActiveNozzleCount), MessageBoxButtons.OK)
                Else
                    If UI.MessageBox.Show(String.Format(msgRecipeNotmatchMold, recallrecipe.Name, recallrecipe.GetNumberOfEnableZones, map.Name, map.ActiveNozzleCount, recallrecipe.Name), MessageBoxButtons.YesNo) = DialogResult.No Then Return False
                End If
            End If
            Return True
        End If
        Return True
    End Function

    Private _activeRecipe As Recipe = Nothing
    ''' <summary>
    ''' The getter hands out a copy, so callers cannot change the stored recipe. Setting a different
    ''' recipe persists it as "Active Recipe.xml", which Initialize reloads, updates NumberOfMoves,
    ''' ends the current cycle and raises RecipeUpdated.
    ''' </summary>
    Public Property ActiveRecipe As Recipe Implements ISchedulerSvc.ActiveRecipe
        Get
            Return New Recipe(_activeRecipe)
        End Get
        Set(value As Recipe)
            Try
                If _activeRecipe Is Nothing Or _activeRecipe <> value Then
                    _activeRecipe = value

                    ' NumberOfMoves is read back on every simulation tick, so a recipe with two
                    ' moves turns on the B-side phases in SimTimeChangedHandler and GetValue.
                    Locator.Current.GetService(Of IRecipeSvc)().SetUserSetting("NumberOfMoves", value.GetNumberOfMove)
                    value.Save("Active Recipe.xml", SystemSimJBRecipesPath)
                    Me.ResetCycle()
                    RaiseEvent RecipeUpdated(Me, New System.EventArgs())
                End If
            Catch ex As Exception
                ' Errors are logged, not rethrown. By this point _activeRecipe may already be
                ' replaced, even though a later step failed.
                Me.Log.ErrorException("Error setting active recipe!", ex)
            End Try
        End Set
    End Property

    Private _cycleNumber As Integer
    Public Property CycleNumber As Integer Implements ISchedulerSvc.CycleNumber
        Get
            Return _cycleNumber
        End Get
        Private Set
            _cycleNumber = Value
        End Set
    End Property

    Public ReadOnly Property DataPath As String Implements ISchedulerSvc.DataPath
        Get
            Return SystemSimulationPath       ' for simulator 
        End Get
    End Property


    Public Event Connected() Implements ISchedulerSvc.Connected
    Public Event DataAvailable() Implements ISchedulerSvc.DataAvailable
    Public Event Disconnected(sender As Object, e As EventArgs) Implements ISchedulerSvc.Disconnected
    Public Event OperatingModeChanged(sender As Object, e As EventArgs) Implements ISchedulerSvc.OperatingModeChanged
    ''' <summary>
    ''' For IHM only change the operation mode without raise event
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ChangeOperationModeWithoutRaiseEvent As SchedulerOperatingMode Implements ISchedulerSvc.ChangeOperationModeWithoutRaiseEvent
        Get
            Return OperatingMode
        End Get
        Set(value As SchedulerOperatingMode)
            If _operatingMode <> value Then
                ' Same mode mapping as OperatingMode, but ISraiseEvent is False, so
                ' OperatingModeChanged is not raised.
                UpdateOperatingMode(value, True, False)
            End If
        End Set
    End Property
    Public Event ProcessingCompleted(sender As Object, e As SchedulerEventArgs) Implements ISchedulerSvc.ProcessingCompleted
    Public Event RecipeUpdated(sender As Object, e As EventArgs) Implements ISchedulerSvc.RecipeUpdated

    Private _fwVersions As New SchedulerFirmwareVersions
    Public ReadOnly Property FirmwareVersions As SchedulerFirmwareVersions Implements ISchedulerSvc.FirmwareVersions
        Get
            Return _fwVersions
        End Get
    End Property

    ''' <summary>
    ''' Set by _StartCycle. Cleared by ResetCycle, _StartStateThreads, EndCycleTimer_Tick, the
    ''' simulation tick at injection end, and the error handlers of the state and automatic threads.
    ''' </summary>
    Private _inCycle As Boolean
    Public Property InCycle As Boolean Implements ISchedulerSvc.InCycle
        Get
            Return _inCycle
        End Get
        Private Set
            _inCycle = Value
        End Set
    End Property

    Private _isConnected As Boolean = False
    Public Property IsConnected As Boolean Implements ISchedulerSvc.IsConnected
        Get
            Return _isConnected
        End Get
        Private Set
            ' Events fire only on a real change and only while Online. The Online setter clears
            ' _online before calling CancelScheduler, so going offline raises no Disconnected
            ' event.
            If _isConnected <> Value Then
                _isConnected = Value
                If Online Then
                    If Value Then
                        RaiseEvent Connected()
                    Else
                        RaiseEvent Disconnected(Me, New EventArgs())
                    End If
                End If
            End If
        End Set
    End Property

    Private ReadOnly _junctionBoxRecipes(SYSTEM_JBRECIPE_COUNT - 1) As Recipe
    ''' <summary>
    ''' The index must be 0 to SYSTEM_JBRECIPE_COUNT - 1, otherwise ArgumentException is thrown. A
    ''' slot that is still Nothing is loaded from its JBRecipe file, numbered index + 1, and a copy
    ''' is returned.
    ''' </summary>
    Public Property JunctionBoxRecipe(index As Integer) As Recipe Implements ISchedulerSvc.JunctionBoxRecipe
        Get
            If index < 0 Or index > SYSTEM_JBRECIPE_COUNT - 1 Then
                Throw New ArgumentException(Language.sTxt("SchedulerArgumentEx"))
            Else
                If _junctionBoxRecipes(index) Is Nothing Then
                    'load junction box recipe from file
                    _junctionBoxRecipes(index) = New Recipe(String.Format("JBRecipe-{0}", index + 1), SystemSimJBRecipesPath)
                End If
                Return New Recipe(_junctionBoxRecipes(index))
            End If
        End Get
        Set(value As Recipe)
            If index < 0 Or index > SYSTEM_JBRECIPE_COUNT - 1 Then
                Throw New ArgumentException(Language.sTxt("SchedulerArgumentEx"))
            Else
                ' Saves only when the slot was empty or holds a different recipe. The slot then
                ' keeps the caller's instance, while the getter hands out copies.
                If _junctionBoxRecipes(index) Is Nothing OrElse _junctionBoxRecipes(index) <> value Then
                    _junctionBoxRecipes(index) = value
                    value.Save(String.Format("JBRecipe-{0}", index + 1), SystemSimJBRecipesPath)
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Looks up by name; an unknown name reads as Nothing and writes to it are ignored.
    ''' </summary>
    Public Property JunctionBoxRecipe(name As String) As Recipe Implements ISchedulerSvc.JunctionBoxRecipe
        Get
            Dim index As Integer = GetJunctionBoxRecipeIndexByName(name)
            If index = -1 Then
                Return Nothing
            Else
                Return JunctionBoxRecipe(index)
            End If
        End Get
        Set(value As Recipe)
            Dim index As Integer = GetJunctionBoxRecipeIndexByName(name)
            If index <> -1 Then
                JunctionBoxRecipe(index) = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reads the live recipe object directly, so an active recipe must already be loaded.
    ''' </summary>
    Public ReadOnly Property MaximumDestination As Integer Implements ISchedulerSvc.MaximumDestination
        Get
            Return _activeRecipe.MaximumDestination
        End Get
    End Property
    Private _online As Boolean = False
    Public Property Online As Boolean Implements ISchedulerSvc.Online
        Get
            Return _online
        End Get
        Set(value As Boolean)
            ' _online changes before Run or CancelScheduler runs, so IsConnected sees the new
            ' value; setting the same value again does nothing.
            If _online <> value Then
                _online = value
                If value Then
                    Run()
                Else
                    CancelScheduler()
                End If
            End If
        End Set
    End Property

    Private _operatingMode As SchedulerOperatingMode = SchedulerOperatingMode.Idle
    Public Property OperatingMode As SchedulerOperatingMode Implements ISchedulerSvc.OperatingMode
        Get
            Return _operatingMode
        End Get
        Set(mode As SchedulerOperatingMode)
            If _operatingMode <> mode Then
                UpdateOperatingMode(mode, True)
            End If
        End Set
    End Property


    Private _temperatures As New SchedulerTemperatures
    Public ReadOnly Property Temperatures As SchedulerTemperatures Implements ISchedulerSvc.Temperatures
        Get
            Return _temperatures
        End Get
    End Property

    Private _zones() As Zone
    Public ReadOnly Property Zones As Zone() Implements ISchedulerSvc.Zones
        Get
            Return _zones
        End Get
    End Property

    ''' <summary>
    ''' Forces Auto, then restores the backup through the ActiveRecipe setter, which saves it as the
    ''' active recipe file that Initialize(0) reloads before simulation restarts. The calibration
    ''' task is not cancelled here; CalTimeChangedHandler ends it by itself.
    ''' </summary>
    Public Sub CancelCalibration() Implements ISchedulerSvc.CancelCalibration
        myMode = StateMode.Auto
        If _calibrationBackup IsNot Nothing Then
            ActiveRecipe = _calibrationBackup
            _calibrationBackup = Nothing
            Initialize(0)
            IsSimulating = True
        End If
    End Sub

    ''' <summary>
    ''' Stops both tasks and both threads in order. Each step only sets a flag or cancels a token,
    ''' so threads end at their next loop check rather than immediately.
    ''' </summary>
    Private Sub CancelScheduler()
        Try
            IsSimulating = False
            IsCalibrating = False
            IsConnected = False
            _AbortAutomaticThreads()
            _AbortStateThreads(False)
        Catch ex As Exception

            Me.Log.ErrorException("SimulatorSvc::AbortAllThreads: ", ex)
        End Try
    End Sub

    Public Sub ClearErrors() Implements ISchedulerSvc.ClearErrors
        'no op
    End Sub

    ''' <summary>
    ''' Keeps the calibrated recipe by dropping the backup, then reloads the saved active recipe and
    ''' restarts simulation.
    ''' </summary>
    Public Sub CompleteCalibration() Implements ISchedulerSvc.CompleteCalibration
        myMode = StateMode.Auto
        If _calibrationBackup IsNot Nothing Then
            _calibrationBackup = Nothing
            Initialize(0)
            IsSimulating = True
        End If
    End Sub

    Public Function GetRestrictions() As String() Implements ISchedulerSvc.GetRestrictions
        Return {"Simulator"}
    End Function

    Public Sub Initialize(rate As Integer) Implements ISchedulerSvc.Initialize
        Try

            ReDim plotDatatemp(768)

            ' Assigning 0 to the text field stores "0", so the automatic thread sees no start
            ' request until the next tick writes "inj1=1".
            _m_in_buf_start_inj.value = 0
            _m_in_buf_mold_closed.value = False


            For i = 0 To SYSTEM_JBRECIPE_COUNT - 1
                _junctionBoxRecipes(i) = New Recipe("JBRecipe-" & (i + 1).ToString & ".xml", SystemSimJBRecipesPath)
            Next

            ' Zones whose index is at or above Pins are shown Inactive by the simulation tick.
            Pins = _recipeSvc.GetUserSetting("NumberOfPinsToSimulate")

            _activeRecipe = New Recipe("Active Recipe.xml", SystemSimJBRecipesPath)
            RaiseEvent RecipeUpdated(Me, New System.EventArgs())
        Catch ex As Exception
            Me.Log.ErrorException("Error initializing simulator service!", ex)
        End Try
    End Sub

    Public Sub ResetCycleNumber() Implements ISchedulerSvc.ResetCycleNumber
        Me.CycleNumber = 0
    End Sub

    ''' <summary>
    ''' Clears only the in-cycle flag; the cycle number is kept.
    ''' </summary>
    Public Sub ResetCycle() Implements ISchedulerSvc.ResetCycle
        Me.InCycle = False
    End Sub

    ''' <summary>
    ''' The order matters. Recipes are loaded before the simulation task reads _activeRecipe. The
    ''' state thread is running before myMode turns Auto, so it can start the automatic thread.
    ''' IsConnected raises Connected because _online is already True.
    ''' </summary>
    Private Sub Run()
        Initialize(_simulationRate)
        _StartStateThreads()
        UpdateOperatingMode(SchedulerOperatingMode.Run, False)
        IsConnected = True
        IsSimulating = True

    End Sub

    ''' <summary>
    ''' ActiveRecipe returns a copy, so the backup does not follow later edits. Initialize(0)
    ''' reloads the saved active recipe, simulation stops, and IsCalibrating = True sets myMode to
    ''' Idle and starts the calibration task. Zones enabled in the active recipe are then marked
    ''' Cali.
    ''' </summary>
    Public Sub StartCalibration() Implements ISchedulerSvc.StartCalibration
        _calibrationBackup = ActiveRecipe
        Initialize(0)
        IsSimulating = False
        IsCalibrating = True
        'turn all active zones to calibration mode
        For i = 0 To Zones.Count() - 1
            ' The recipe's default indexer serves as a per-zone enable test here, in GetValue and
            ' in _CreatePointArray.
            If _activeRecipe(i) Then
                _zones(i).Status = ZoneStatus.Cali
            End If
        Next

    End Sub

    ''' <summary>
    ''' Linear search that returns the first slot whose name matches, or -1. Every slot must already
    ''' be loaded, as Initialize does, because a Nothing slot throws on .Name.
    ''' </summary>
    Private Function GetJunctionBoxRecipeIndexByName(name As String) As Integer
        For i = 0 To SYSTEM_JBRECIPE_COUNT - 1
            If _junctionBoxRecipes(i).Name = name Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' The getter is True only while the calibration task is Running, and False when no task
    ''' exists. Setting False cancels the token and returns myMode to Auto. Setting True switches
    ''' myMode to Idle, so the state thread stops the automatic thread, and starts a loop that calls
    ''' CalTimeChangedHandler every 2000 ms; a token cancellation ends that loop silently.
    ''' </summary>
    Private Property IsCalibrating As Boolean
        Get
            Return _calTask?.Status = TaskStatus.Running
        End Get
        Set(value As Boolean)
            If Not value Then
                _calTaskCancellationTokenSource?.Cancel()
                myMode = StateMode.Auto
            Else
                myMode = StateMode.Idle

                _calTaskCancellationTokenSource = New CancellationTokenSource
                _calTask = Task.Run(Sub()
                                        Try
                                            Do While True
                                                ' The token is checked before the sleep, so a cancel
                                                ' requested during the sleep still lets one more
                                                ' CalTimeChangedHandler call run.
                                                _calTaskCancellationTokenSource.Token.ThrowIfCancellationRequested()
                                                System.Threading.Thread.Sleep(_calibrationRate)
                                                CalTimeChangedHandler()


                                            Loop
                                        Catch ex As OperationCanceledException
                                        Catch ex As Exception
                                            Me.Log.ErrorException("SimulatorSvc calibration error!", ex)
                                        End Try
                                    End Sub, _calTaskCancellationTokenSource.Token)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as IsCalibrating, with a 500 ms period. Each pass advances the simulation and
    ''' then makes sure the plotting task exists.
    ''' </summary>
    Private Property IsSimulating As Boolean
        Get
            Return _simTask?.Status = TaskStatus.Running
        End Get
        Set(value As Boolean)
            If Not value Then
                _simTaskCancellationTokenSource?.Cancel()
            Else
                _simTaskCancellationTokenSource = New CancellationTokenSource
                _simTask = Task.Run(Sub()
                                        Try
                                            Do While True
                                                ' As in the calibration loop, a cancel during the
                                                ' sleep still allows one more tick and plotting
                                                ' check.
                                                _simTaskCancellationTokenSource.Token.ThrowIfCancellationRequested()
                                                System.Threading.Thread.Sleep(_simulationRate)
                                                SimTimeChangedHandler()
                                                StartPlotting()
                                            Loop
                                        Catch ex As OperationCanceledException
                                            Me.Log.Info("SimulatorSvc simulator cancelled")
                                        Catch ex As Exception
                                            Me.Log.ErrorException("SimulatorSvc simulator error!", ex)
                                        End Try
                                    End Sub, _simTaskCancellationTokenSource.Token)
            End If
        End Set
    End Property

    '================================================================================
    ' PLOTTING CODE
    '================================================================================
    Private _plottingTask As Task
    Private _plottingTaskCancellationTokenSource As CancellationTokenSource
    ''' <summary>
    ''' Starts the consumer only once. While _plottingTask holds any task, even a finished one,
    ''' further calls do nothing.
    ''' </summary>
    Private Sub _StartPlottingTask()
        If IsNothing(_plottingTask) Then
            _plottingTaskCancellationTokenSource = New CancellationTokenSource
            _plottingTask = Task.Run(Sub()
                                         _ProcessPlottingData()
                                     End Sub, _plottingTaskCancellationTokenSource.Token)
        End If
    End Sub

    Private Sub _CancelPlottingTask()
        _plottingTaskCancellationTokenSource.Cancel()
    End Sub

    ''' <summary>
    ''' Consumes SystemQueue. Each dequeued array holds 16-slot packets: a zone id, four steps of
    ''' one distance slot and a two-slot time, one spare slot, and a two-slot cycle number, ended by
    ''' 255. Ids below SystemConnectedZones update StepA; ids up to 48 update StepB of id minus
    ''' SystemConnectedZones. DataAvailable is raised once per array, and the outer loop polls an
    ''' empty queue without sleeping.
    ''' </summary>
    Private Sub _ProcessPlottingData()
        Dim zone As Integer
        Try
            ' This lowers the priority class of the whole process, not only of this task.
            Process.GetCurrentProcess.PriorityClass = ProcessPriorityClass.BelowNormal
            Do While True
                _plottingTaskCancellationTokenSource.Token.ThrowIfCancellationRequested()
                ' Distance slots are divided by this value, so 160 decodes to 16.0 with 10 and to
                ' 8.0 with 20 when Flag8_16mm is set.
                Dim Denominator = IIf(_activeRecipe.Flag8_16mm, 20, 10)
                'As 768 datas
                If Not IsNothing(SystemQueue) Then
                    Do While SystemQueue.Count > 0
                        Dim data As Integer() = CType(SystemQueue.Dequeue(), Integer())

                        For i = 0 To data.Length - 1
                            zone = data(i)               '0 to 23 for A 24 to 47 for B
                            ' 255 marks the end of the packets, and the zero padding that follows
                            ' it is never read.
                            If zone = &HFF Then Exit For                           ' the end return 255
                            i = i + 1
                            ' Stops on a packet cut short at the end of the array.
                            If i > data.Length - 1 Then Exit For
                            Dim isHolding As Boolean = False
                            Dim stepData As Zone.ZoneStep
                            If zone < SystemConnectedZones Then
                                stepData = _zones(zone).StepA
                                isHolding = _activeRecipe.HoldA(zone)
                            ElseIf zone <= 48 Then
                                stepData = _zones(zone - SystemConnectedZones).StepB
                                isHolding = _activeRecipe.HoldB(zone - SystemConnectedZones)
                            Else
                                'INVALID ZONE ID
                                Exit For
                            End If
                            For p As Integer = 0 To 3
                                stepData.Distance(p) = CType(data(i) / Denominator, Single)
                                i += 1
                                ' Time slots hold low + high * 256 in units of 5 per 1000, so a
                                ' raw 200 decodes as 200 / 1000 * 5 = 1.0. The low slot can be
                                ' negative because GetValue rounds the high part, but the sum is
                                ' unaffected.
                                stepData.Time(p) = ((data(i) + data(i + 1) * 256) / 1000) * 5

                                i += 2
                            Next
                            ' Holding steps are flattened for display according to Plot_Mode. With
                            ' bothP1plusDelta, first distances 8 and 10 become 9, 9 and 9 for the
                            ' first three steps.
                            If isHolding Then
                                Select Case Plot_Mode
                                    Case PlotMode.noChange
                                    Case PlotMode.P2isP1
                                        stepData.Distance(1) = stepData.Distance(0)
                                        stepData.Distance(2) = stepData.Distance(0)
                                    Case PlotMode.P1isP2
                                        stepData.Distance(0) = stepData.Distance(1)
                                    Case PlotMode.bothP1plusDelta

                                        stepData.Distance(0) += (stepData.Distance(1) - stepData.Distance(0)) / 2
                                        stepData.Distance(1) = stepData.Distance(0)
                                        stepData.Distance(2) = stepData.Distance(0)
                                End Select
                            End If
                            ' Skips the spare slot, then reads the cycle number from the next two
                            ' slots. The loop's Next then moves i onto the following packet's zone
                            ' id.
                            i = i + 1
                            stepData.CycleNumber = data(i) + data(i + 1) * 256

                            i += 1
                            If BusinessConstants.SaveTrace Then
                                _WriteTracesfile(zone)
                            End If
                        Next
                        RaiseEvent DataAvailable()
                    Loop
                End If

            Loop
        Catch ex As OperationCanceledException
            Me.Log.Info("SchedulerSvc::_ProcessPlottingData. Cancelled")
            _StartPlottingTask()
        Catch ex As Exception
            Me.Log.ErrorException($"SchedulerSvc::_ProcessPlottingData. Zone #{zone}", ex)
            ' Any other error drops the task reference so that _StartPlottingTask launches a fresh
            ' consumer; this one then returns.
            _plottingTask = Nothing
            _StartPlottingTask()
        End Try
    End Sub

    ''' <summary>
    ''' Called only when BusinessConstants.SaveTrace is set, once per decoded zone packet.
    ''' </summary>
    Private Sub _WriteTracesfile(zoneId As Integer)
        ' Writing the Traces File 
        _recordSvc.WriteTracesParallel({zoneId})
    End Sub

    Private Sub StartPlotting()
        _StartPlottingTask()
    End Sub

    ''' <summary>
    ''' Only a real change updates myMode and _operatingMode. Idle maps to the Idle state and any
    ''' other mode to Auto, and the state thread acts on that within about 400 ms.
    ''' </summary>
    Private Sub UpdateOperatingMode(mode As SchedulerOperatingMode, propertyUpdate As Boolean, Optional ISraiseEvent As Boolean = True)
        If _operatingMode <> mode Then
            If mode = SchedulerOperatingMode.Idle Then
                myMode = StateMode.Idle
            Else
                myMode = StateMode.Auto
            End If
            _operatingMode = mode
            If ISraiseEvent Then
                RaiseEvent OperatingModeChanged(Me, New EventArgs())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the simulated controller reply. Idle returns the current positions joined by spaces.
    ''' Run returns all 769 buffer slots as space-separated integers, with one 16-slot packet per
    ''' active zone side followed by 255, in exactly the layout _ProcessPlottingData decodes. Other
    ''' modes return the buffer as earlier calls left it. Any error returns "255", which decodes as
    ''' an empty reply.
    ''' </summary>
    Public Function GetValue(mode As SchedulerOperatingMode) As String
        Try
            If mode = SchedulerOperatingMode.Idle Then
                Return Join(_CurrentPos, " ")

            ElseIf mode = SchedulerOperatingMode.Run Then
                ReDim plotDatatemp(768)
                ' The terminator in slot 0 covers the case where no zone writes a packet; after
                ' the loop, 255 is written again just past the last packet.
                plotDatatemp(0) = &HFF
                Dim moldMapSvc As IMoldMapSvc = DirectCast(Locator.Current.GetService(GetType(IMoldMapSvc)), IMoldMapSvc)
                Dim cnt As Integer = 0
                For zoneIdx As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
                    If _activeRecipe(zoneIdx) Then
                        ' closetime1 is used as a condition, so a zone with a zero first close
                        ' time gets no A packet.
                        If simseq.closetime1(zoneIdx) Then
                            ' Monitored zones, like disabled or unmapped ones below, get a fixed
                            ' full-stroke trace: 8.0 and then 16.0 while opening, held at 16.0
                            ' until close, then back to 0.
                            If _activeRecipe.MonitorA(zoneIdx) AndAlso moldMapSvc.ActiveMap.Count > 0 AndAlso zoneIdx <= moldMapSvc.ActiveMap.Count - 1 AndAlso moldMapSvc.ActiveMap(zoneIdx).Controllable Then
                                'Step1
                                plotDatatemp(cnt) = zoneIdx
                                cnt += 1
                                plotDatatemp(cnt) = 80
                                cnt += 1
                                Dim travelTimeInMs, lowPart As Double
                                ' Times use the decoder's scale: distance / (max_speed * 10) *
                                ' 2000. With max_speed 16, 8 gives 100, decoded as 0.5. Each
                                ' travel time is capped at closetime1 / 5, so no move outlasts the
                                ' close point.
                                travelTimeInMs = 8 / (_settings("max_speed") * 10) * 2000
                                If travelTimeInMs > simseq.closetime1(zoneIdx) / 10 * 2 Then travelTimeInMs = simseq.closetime1(zoneIdx) / 10 * 2
                                ' Conversion to Integer rounds to nearest, so for 200 the high
                                ' part is 1 and the low part is -56. low + high * 256 still equals
                                ' 200, which is all the decoder relies on.
                                Dim highPart As Integer = travelTimeInMs / 256
                                lowPart = travelTimeInMs - highPart * 256
                                plotDatatemp(cnt) = lowPart
                                plotDatatemp(cnt + 1) = highPart
                                cnt += 2
                                plotDatatemp(cnt) = 160
                                cnt += 1
                                travelTimeInMs = 16 / (_settings("max_speed") * 10) * 2000
                                If travelTimeInMs > simseq.closetime1(zoneIdx) / 10 * 2 Then travelTimeInMs = simseq.closetime1(zoneIdx) / 10 * 2
                                highPart = travelTimeInMs / 256
                                lowPart = travelTimeInMs - highPart * 256
                                plotDatatemp(cnt) = lowPart
                                plotDatatemp(cnt + 1) = highPart
                                cnt += 2
                                'Step2
                                plotDatatemp(cnt) = 160
                                cnt += 1
                                ' Close time on the same scale: closetime1 / 10 * 2, so 3000
                                ' becomes 600.
                                Dim closeTime As Double = simseq.closetime1(zoneIdx) / 10
                                closeTime *= 2
                                highPart = closeTime / 256
                                lowPart = closeTime - highPart * 256
                                plotDatatemp(cnt) = lowPart
                                plotDatatemp(cnt + 1) = highPart
                                cnt += 2
                                'Step3
                                plotDatatemp(cnt) = 0
                                cnt += 1
                                ' The closing move back to 0 ends one full-stroke travel time
                                ' after the close point.
                                travelTimeInMs = 16 / (_settings("max_speed") * 10) * 2000 + closeTime
                                highPart = travelTimeInMs / 256
                                lowPart = travelTimeInMs - highPart * 256
                                plotDatatemp(cnt) = lowPart
                                plotDatatemp(cnt + 1) = highPart
                                ' Adds 3: the two time slots plus the spare slot that the decoder
                                ' skips.
                                cnt += 3
                                ' The cycle number is split the same way, and the decoder rebuilds
                                ' it as low + high * 256.
                                Dim CN As Integer = _cycleNumber
                                highPart = CN / 256
                                lowPart = CN - highPart * 256
                                plotDatatemp(cnt) = lowPart
                                plotDatatemp(cnt + 1) = highPart
                                cnt += 2

                            ElseIf _activeRecipe.EnableA(zoneIdx) AndAlso moldMapSvc.ActiveMap.Count > 0 AndAlso zoneIdx <= moldMapSvc.ActiveMap.Count - 1 AndAlso moldMapSvc.ActiveMap(zoneIdx).Controllable Then
                                ' Non-holding step: travel to the recipe distance at FrvPctA
                                ' percent of max_speed, continue at full speed to 160, hold there
                                ' until close, then return to 0.
                                If _activeRecipe.HoldA(zoneIdx) = False Then
                                    'Recipe active normal step

                                    'Step1
                                    plotDatatemp(cnt) = zoneIdx
                                    cnt += 1
                                    Dim distance As Single = _activeRecipe.DistA(zoneIdx)
                                    Dim travelTimeInMs, lowPart As Double
                                    Dim Velocity As Single = _activeRecipe.FrvPctA(zoneIdx) * _settings("max_speed") / 100
                                    plotDatatemp(cnt) = CInt(distance * 10)
                                    cnt += 1
                                    ' distance / Velocity * 200 gives the decoder's scale.
                                    ' Distance 8 at 50 percent of 16 gives Velocity 8, so 8 / 8 *
                                    ' 200 = 200, then capped at closetime1 / 5.
                                    travelTimeInMs = distance / Velocity
                                    travelTimeInMs *= 200
                                    If travelTimeInMs > simseq.closetime1(zoneIdx) / 10 * 2 Then travelTimeInMs = simseq.closetime1(zoneIdx) / 10 * 2
                                    Dim highPart As Integer = travelTimeInMs / 256
                                    lowPart = travelTimeInMs - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 2
                                    plotDatatemp(cnt) = 160
                                    cnt += 1
                                    ' The remaining stroke at full speed is added to the first
                                    ' travel time, so the 160 point is timed after both moves.
                                    Dim travelTimeToEnd As Double = ((16 - distance) / (_settings("max_speed") * 10))
                                    travelTimeToEnd = travelTimeToEnd * 2000 + travelTimeInMs
                                    If travelTimeToEnd > simseq.closetime1(zoneIdx) / 10 * 2 Then travelTimeToEnd = simseq.closetime1(zoneIdx) / 10 * 2
                                    highPart = travelTimeToEnd / 256
                                    lowPart = travelTimeToEnd - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 2
                                    'Step2
                                    plotDatatemp(cnt) = 160
                                    cnt += 1
                                    Dim closeTime As Double = simseq.closetime1(zoneIdx) / 10
                                    closeTime *= 2
                                    highPart = closeTime / 256
                                    lowPart = closeTime - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 2
                                    'Step3
                                    plotDatatemp(cnt) = 0
                                    cnt += 1
                                    travelTimeInMs = 16 / (_settings("max_speed") * 10) * 2000 + closeTime
                                    highPart = travelTimeInMs / 256
                                    lowPart = travelTimeInMs - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 3
                                    Dim CN As Integer = CycleNumber
                                    highPart = CN / 256
                                    lowPart = CN - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 2

                                Else
                                    'Recipe active first step only if holdA
                                    'Step1
                                    plotDatatemp(cnt) = zoneIdx
                                    cnt += 1
                                    Dim distance As Single = _activeRecipe.DistA(zoneIdx)
                                    Dim travelTimeInMs, lowPart As Double
                                    Dim Velocity As Single = _activeRecipe.FrvPctA(zoneIdx) * _settings("max_speed") / 100
                                    plotDatatemp(cnt) = CInt(distance * 10)
                                    cnt += 1
                                    travelTimeInMs = distance / Velocity
                                    travelTimeInMs *= 200
                                    If travelTimeInMs > simseq.closetime1(zoneIdx) / 10 * 2 Then travelTimeInMs = simseq.closetime1(zoneIdx) / 10 * 2
                                    Dim highPart As Integer = travelTimeInMs / 256
                                    lowPart = travelTimeInMs - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 2
                                    plotDatatemp(cnt) = CInt(distance * 10) + Drift
                                    cnt += 1
                                    ' The second hold point is timed at the close time itself,
                                    ' with no cap.
                                    travelTimeInMs = simseq.closetime1(zoneIdx) / 10 * 2
                                    highPart = travelTimeInMs / 256
                                    lowPart = travelTimeInMs - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 2
                                    plotDatatemp(cnt) = CInt(distance * 10) + Drift
                                    cnt += 1
                                    Dim closeTime As Double = simseq.closetime1(zoneIdx) / 10
                                    closeTime *= 2
                                    highPart = closeTime / 256
                                    lowPart = closeTime - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 2
                                    'Step3
                                    plotDatatemp(cnt) = 0
                                    cnt += 1
                                    travelTimeInMs = 16 / (_settings("max_speed") * 10) * 2000 + closeTime
                                    highPart = travelTimeInMs / 256
                                    lowPart = travelTimeInMs - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 3
                                    Dim CN As Integer = CycleNumber
                                    highPart = CN / 256
                                    lowPart = CN - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 2


                                End If
                            Else
                                'Recipe or maping deactive
                                'Step1
                                plotDatatemp(cnt) = zoneIdx
                                cnt += 1
                                plotDatatemp(cnt) = 80
                                cnt += 1
                                Dim travelTimeInMs, lowPart As Double
                                travelTimeInMs = 8 / (_settings("max_speed") * 10) * 2000
                                If travelTimeInMs > simseq.closetime1(zoneIdx) / 10 * 2 Then travelTimeInMs = simseq.closetime1(zoneIdx) / 10 * 2
                                Dim highPart As Integer = travelTimeInMs / 256
                                lowPart = travelTimeInMs - highPart * 256
                                plotDatatemp(cnt) = lowPart
                                plotDatatemp(cnt + 1) = highPart
                                cnt += 2
                                plotDatatemp(cnt) = 160
                                cnt += 1
                                travelTimeInMs = 16 / (_settings("max_speed") * 10) * 2000
                                If travelTimeInMs > simseq.closetime1(zoneIdx) / 10 * 2 Then travelTimeInMs = simseq.closetime1(zoneIdx) / 10 * 2
                                highPart = travelTimeInMs / 256
                                lowPart = travelTimeInMs - highPart * 256
                                plotDatatemp(cnt) = lowPart
                                plotDatatemp(cnt + 1) = highPart
                                cnt += 2
                                'Step2
                                plotDatatemp(cnt) = 160
                                cnt += 1
                                Dim closeTime As Double = simseq.closetime1(zoneIdx) / 10
                                closeTime *= 2
                                highPart = closeTime / 256
                                lowPart = closeTime - highPart * 256
                                plotDatatemp(cnt) = lowPart
                                plotDatatemp(cnt + 1) = highPart
                                cnt += 2
                                'Step3
                                plotDatatemp(cnt) = 0
                                cnt += 1
                                travelTimeInMs = 16 / (_settings("max_speed") * 10) * 2000 + closeTime
                                highPart = travelTimeInMs / 256
                                lowPart = travelTimeInMs - highPart * 256
                                plotDatatemp(cnt) = lowPart
                                plotDatatemp(cnt + 1) = highPart
                                cnt += 3
                                Dim CN As Integer = _cycleNumber
                                highPart = CN / 256
                                lowPart = CN - highPart * 256
                                plotDatatemp(cnt) = lowPart
                                plotDatatemp(cnt + 1) = highPart
                                cnt += 2
                            End If
                        End If

                        If NumberOfMoves = 2 AndAlso simseq.closetime2(zoneIdx) Then
                            ' Enabled, mapped and controllable B sides get recipe packets.
                            ' Otherwise a packet is written only when the map marks the zone not
                            ' controllable, so a disabled B side on a controllable zone writes
                            ' none. B ids are offset by SystemConnectedZones so the decoder routes
                            ' them to StepB.
                            If _activeRecipe.EnableB(zoneIdx) AndAlso moldMapSvc.ActiveMap.Count > 0 AndAlso zoneIdx <= moldMapSvc.ActiveMap.Count - 1 AndAlso moldMapSvc.ActiveMap(zoneIdx).Controllable Then
                                If _activeRecipe.HoldB(zoneIdx) = False Then
                                    'Recipe active normal step
                                    'Step1
                                    plotDatatemp(cnt) = zoneIdx + SystemConnectedZones
                                    cnt += 1
                                    Dim distance As Single = _activeRecipe.DistB(zoneIdx)
                                    Dim travelTimeInMs, lowPart As Double
                                    Dim Velocity As Single = _activeRecipe.FrvPctB(zoneIdx) * _settings("max_speed") / 100
                                    plotDatatemp(cnt) = CInt(distance * 10)
                                    cnt += 1
                                    travelTimeInMs = distance / Velocity
                                    travelTimeInMs *= 200
                                    If travelTimeInMs > simseq.closetime2(zoneIdx) / 10 * 2 Then travelTimeInMs = simseq.closetime2(zoneIdx) / 10 * 2
                                    Dim highPart As Integer = travelTimeInMs / 256
                                    lowPart = travelTimeInMs - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 2
                                    plotDatatemp(cnt) = 160
                                    cnt += 1
                                    Dim travelTimeToEnd As Double = ((16 - distance) / (_settings("max_speed") * 10))
                                    travelTimeToEnd = travelTimeToEnd * 2000 + travelTimeInMs
                                    If travelTimeToEnd > simseq.closetime2(zoneIdx) / 10 * 2 Then travelTimeToEnd = simseq.closetime2(zoneIdx) / 10 * 2
                                    highPart = travelTimeToEnd / 256
                                    lowPart = travelTimeToEnd - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 2
                                    'Step2
                                    plotDatatemp(cnt) = 160
                                    cnt += 1
                                    Dim closeTime As Double = simseq.closetime2(zoneIdx) / 10
                                    closeTime *= 2
                                    highPart = closeTime / 256
                                    lowPart = closeTime - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 2
                                    'Step3
                                    plotDatatemp(cnt) = 0
                                    cnt += 1
                                    travelTimeInMs = 16 / (_settings("max_speed") * 10) * 2000 + closeTime
                                    highPart = travelTimeInMs / 256
                                    lowPart = travelTimeInMs - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 3
                                    Dim CN As Integer = _cycleNumber
                                    highPart = CN / 256
                                    lowPart = CN - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 2
                                Else
                                    'Recipe active first step only if holdB
                                    'Step1
                                    plotDatatemp(cnt) = zoneIdx + SystemConnectedZones
                                    cnt += 1
                                    Dim distance As Single = _activeRecipe.DistB(zoneIdx)
                                    Dim travelTimeInMs, lowPart As Double
                                    Dim Velocity As Single = _activeRecipe.FrvPctB(zoneIdx) * _settings("max_speed") / 100
                                    plotDatatemp(cnt) = CInt(distance * 10)
                                    cnt += 1
                                    travelTimeInMs = distance / Velocity
                                    travelTimeInMs *= 200
                                    If travelTimeInMs > simseq.closetime2(zoneIdx) / 10 * 2 Then travelTimeInMs = simseq.closetime2(zoneIdx) / 10 * 2
                                    Dim highPart As Integer = travelTimeInMs / 256
                                    lowPart = travelTimeInMs - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 2
                                    plotDatatemp(cnt) = CInt(distance * 10) + Drift
                                    cnt += 1
                                    ' The second hold point is timed at the first travel time plus
                                    ' the same amount again, capped at closetime2 / 5; a first
                                    ' time of 200 gives 400.
                                    travelTimeInMs = distance / Velocity * 200 + travelTimeInMs
                                    If travelTimeInMs > simseq.closetime2(zoneIdx) / 10 * 2 Then travelTimeInMs = simseq.closetime2(zoneIdx) / 10 * 2
                                    highPart = travelTimeInMs / 256
                                    lowPart = travelTimeInMs - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 2
                                    plotDatatemp(cnt) = CInt(distance * 10) + Drift
                                    cnt += 1
                                    Dim closeTime As Double = simseq.closetime2(zoneIdx) / 10
                                    closeTime *= 2
                                    highPart = closeTime / 256
                                    lowPart = closeTime - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 2
                                    'Step3
                                    plotDatatemp(cnt) = 0
                                    cnt += 1
                                    travelTimeInMs = 16 / (_settings("max_speed") * 10) * 2000 + closeTime
                                    highPart = travelTimeInMs / 256
                                    lowPart = travelTimeInMs - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 3
                                    Dim CN As Integer = _cycleNumber
                                    highPart = CN / 256
                                    lowPart = CN - highPart * 256
                                    plotDatatemp(cnt) = lowPart
                                    plotDatatemp(cnt + 1) = highPart
                                    cnt += 2

                                End If
                            ElseIf moldMapSvc.ActiveMap(zoneIdx).Controllable = False Then
                                'Recipe or maping deactive
                                'Step1
                                plotDatatemp(cnt) = zoneIdx + SystemConnectedZones
                                cnt += 1
                                plotDatatemp(cnt) = 80
                                cnt += 1
                                Dim travelTimeInMs, lowPart As Double
                                travelTimeInMs = 8 / (_settings("max_speed") * 10) * 2000
                                If travelTimeInMs > simseq.closetime2(zoneIdx) / 10 * 2 Then travelTimeInMs = simseq.closetime2(zoneIdx) / 10 * 2
                                Dim highPart As Integer = travelTimeInMs / 256
                                lowPart = travelTimeInMs - highPart * 256
                                plotDatatemp(cnt) = lowPart
                                plotDatatemp(cnt + 1) = highPart
                                cnt += 2
                                plotDatatemp(cnt) = 160
                                cnt += 1
                                travelTimeInMs = 16 / (_settings("max_speed") * 10) * 2000
                                If travelTimeInMs > simseq.closetime2(zoneIdx) / 10 * 2 Then travelTimeInMs = simseq.closetime2(zoneIdx) / 10 * 2
                                highPart = travelTimeInMs / 256
                                lowPart = travelTimeInMs - highPart * 256
                                plotDatatemp(cnt) = lowPart
                                plotDatatemp(cnt + 1) = highPart
                                cnt += 2
                                'Step2
                                plotDatatemp(cnt) = 160
                                cnt += 1
                                Dim closeTime As Double = simseq.closetime2(zoneIdx) / 10
                                closeTime *= 2
                                highPart = closeTime / 256
                                lowPart = closeTime - highPart * 256
                                plotDatatemp(cnt) = lowPart
                                plotDatatemp(cnt + 1) = highPart
                                cnt += 2
                                'Step3
                                plotDatatemp(cnt) = 0
                                cnt += 1
                                travelTimeInMs = 16 / (_settings("max_speed") * 10) * 2000 + closeTime
                                highPart = travelTimeInMs / 256
                                lowPart = travelTimeInMs - highPart * 256
                                plotDatatemp(cnt) = lowPart
                                plotDatatemp(cnt + 1) = highPart
                                cnt += 3
                                Dim CN As Integer = _cycleNumber
                                highPart = CN / 256
                                lowPart = CN - highPart * 256
                                plotDatatemp(cnt) = lowPart
                                plotDatatemp(cnt + 1) = highPart
                                cnt += 2

                            End If
                        End If
                    End If
                Next
                ' Terminator after the last packet; the decoder stops here.
                plotDatatemp(cnt) = &HFF
            End If
            ' String.Join covers the whole buffer, so the trailing zeros after 255 are part of the
            ' text.
            Return Trim(String.Join(" ", plotDatatemp))
        Catch ex As Exception

            Return "255"
        End Try
    End Function

    ''' <summary>
    ''' Applies text commands to the simulated inputs: inj1 and Gather are stored as text, mold is
    ''' True for any value other than "0", and other names are ignored. Text without "=" does
    ''' nothing. If the parser returns Nothing, the For Each throws and the error is logged.
    ''' </summary>
    Private Sub SetValue(Command As String)
        Dim commands As Command()
        Try

            If Command.Contains("=") Then
                commands = _GetCommandVariableAndValue(Command)
                For Each pair In commands
                    _m_in_buf_start_inj.Name = "inj1"
                    If pair.Name = _m_in_buf_start_inj.Name Then
                        _m_in_buf_start_inj.value = pair.value
                    End If
                    _m_in_buf_mold_closed.Name = "mold"
                    If pair.Name = _m_in_buf_mold_closed.Name Then
                        _m_in_buf_mold_closed.value = pair.value <> "0"
                    End If
                    _p_Data_Gathered_Available.Name = "Gather"
                    If pair.Name = _p_Data_Gathered_Available.Name Then
                        _p_Data_Gathered_Available.value = pair.value
                    End If
                Next

            End If
        Catch ex As Exception

            Me.Log.ErrorException("SimulatorSvc::SetValue: ", ex)
        End Try
    End Sub

    Private Sub _AbortAutomaticThreads()
        Try
            _bAutomaticThreadActive = False
        Catch ex As Exception
            Me.Log.ErrorException("SimulatorSvc::AbortAutomaticThreads: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the flag before checking the thread, so an old thread that is still alive keeps looping
    ''' instead of a second one starting. A new background thread is created only when none exists
    ''' or the old one has ended.
    ''' </summary>
    Private Sub _StartAutomaticThreads()
        Try
            _bAutomaticThreadActive = True
            If Not IsNothing(_AutomaticThreadObj) Then
                If Not _AutomaticThreadObj.IsAlive Then
                    _AutomaticThreadObj = New Thread(AddressOf _AutomaticThread)
                    _AutomaticThreadObj.IsBackground = True
                    _AutomaticThreadObj.Start()
                End If
            Else
                _AutomaticThreadObj = New Thread(AddressOf _AutomaticThread)
                _AutomaticThreadObj.IsBackground = True
                _AutomaticThreadObj.Start()
            End If
        Catch ex As Exception

            Me.Log.ErrorException("SimulatorSvc::StartAutomaticThreads: ", ex)
        End Try
    End Sub

    Private Sub _AbortStateThreads(Optional ByVal leaveErrorDigit As Boolean = False)
        Try
            _bStateThreadActive = False
            _AbortAutomaticThreads()
            ' The automatic thread is stopped, as in Idle, so the next state thread pass applies
            ' myMode again.
            OldMode = StateMode.Idle
        Catch ex As Exception
            Me.Log.ErrorException("SimulatorSvc::AbortStateThreads: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same start rule as _StartAutomaticThreads and also ends any current cycle by
    ''' clearing InCycle.
    ''' </summary>
    Private Sub _StartStateThreads()
        Try
            InCycle = False
            _bStateThreadActive = True
            If Not IsNothing(_StateThreadObj) Then
                If Not _StateThreadObj.IsAlive Then
                    _StateThreadObj = New Thread(AddressOf _StateThread)
                    _StateThreadObj.IsBackground = True
                    _StateThreadObj.Start()
                End If
            Else
                _StateThreadObj = New Thread(AddressOf _StateThread)
                _StateThreadObj.IsBackground = True
                _StateThreadObj.Start()
            End If
        Catch ex As Exception

            Me.Log.ErrorException("SimulatorSvc::StartStateThreads: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Polls every 10 ms. It copies the mold input and starts a cycle when not in one and inj1
    ''' reads "1". Once in a cycle with the end flag set and myMode Auto, it arms EndCycleTimer with
    ''' the cool time as soon as inj1 reads "0"; the timer then ends the cycle.
    ''' </summary>
    Private Sub _AutomaticThread()
        Do While (_bAutomaticThreadActive)
            Thread.Sleep(10)
            Try
                _p_mold_closed_PT.value = _m_in_buf_mold_closed.value
                If Not (InCycle) Then
                    If (_m_in_buf_start_inj.value = "1") Then
                        _StartCycle(1)
                    End If
                End If
                ' Kept apart from the start check, so the end flag is also set when the cycle was
                ' already running.
                If _m_in_buf_start_inj.value = "1" Then
                    NeedtoEndcycle = True
                End If
                If InCycle And NeedtoEndcycle And myMode = StateMode.Auto Then
                    If Not (_settings Is Nothing) Then
                        ' Interval is in milliseconds and must be positive; cool_time is in seconds. A
                        ' zero or negative cool_time throws here, and the catch below clears InCycle.
                        EndCycleTimer.Interval = _settings("cool_time") * 1000
                        If _m_in_buf_start_inj.value = "0" Then
                            EndCycleTimer.Enabled = True

                        End If

                    End If
                End If


            Catch ex As Exception
                InCycle = False
                Me.Log.ErrorException("SimulatorSvc::AutomaticThread: ", ex)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Simulated clock in milliseconds, advanced 200 per simulation tick and reset to 0 after the
    ''' cool time.
    ''' </summary>
    Private elapsedTime As Integer = 0
    ''' <summary>
    ''' Added to the distance slot of a holding step in GetValue; 20 decodes as 2.0 with Denominator
    ''' 10.
    ''' </summary>
    Private Drift As Integer = 20
    ''' <summary>
    ''' Simulated pin count, 23 until Initialize or the first tick reads NumberOfPinsToSimulate.
    ''' </summary>
    Private Pins As Integer = 23
    Private NumberOfMoves As Integer
    ''' <summary>
    ''' Per-zone open and close times read by the tick, GetValue and _CreatePointArray; assigned in
    ''' the constructor.
    ''' </summary>
    Private simseq As SimulationSequencer = Nothing

    ''' <summary>
    ''' Every 400 ms, compares myMode with OldMode. On a change it starts the automatic thread for
    ''' Auto or stops it for Idle, so mode changes take effect on its next pass. An exception ends
    ''' the thread and clears InCycle.
    ''' </summary>
    Private Sub _StateThread()
        Try
            Do While _bStateThreadActive
                If myMode <> OldMode Then
                    OldMode = myMode

                    Select Case myMode
                        Case StateMode.Idle
                            _AbortAutomaticThreads()


                        Case StateMode.Auto
                            _StartAutomaticThreads()
                    End Select

                End If
                Thread.Sleep(CollectPointInterval * 20)

            Loop
        Catch ex As Exception
            InCycle = False

            Me.Log.ErrorException("SimulatorSvc::StateThread: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one sample for the zone: the current position text and _SOI1, which is 1 while the
    ''' zone's elapsed time is below InjectionDuration and 0 from then on. It then moves the sample
    ''' index forward by one and the elapsed time by 20 ms.
    ''' </summary>
    Private Sub _FillPointArray(ByVal ZoneID As Integer)
        Try
            ' ReDim Preserve grows the zone's list to DataSamble + 1 elements and keeps earlier
            ' samples.
            ReDim Preserve PositionArr(ZoneID)(DataSamble(ZoneID))
            PositionArr(ZoneID)(DataSamble(ZoneID)) = _AutoPosArr(ZoneID)

            If EllapsedCycleTimer(ZoneID) <= 0 Then
                _SOI1 = 0
                _SOI2 = 0
                _SOI3 = 0
            End If
            If EllapsedCycleTimer(ZoneID) < InjectionDuration Then
                Inj = 1
                _SOI1 = 1
            End If
            If EllapsedCycleTimer(ZoneID) >= InjectionDuration Then
                _SOI1 = 0
                _SOI2 = 0
                _SOI3 = 0

            End If
            ReDim Preserve SOI1(DataSamble(ZoneID))
            SOI1(DataSamble(ZoneID)) = _SOI1

            DataSamble(ZoneID) += 1
            EllapsedCycleTimer(ZoneID) += CreatePointInterval

        Catch ex As Exception

            Me.Log.ErrorException("SimulatorSvc::FillPointArray: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs once per arming: it disables the timer, ends the cycle, stops the automatic thread's
    ''' loop, and sets Gather to "1", which keeps _StartCycle from starting until Gather is written
    ''' as 0 again.
    ''' </summary>
    Private Sub EndCycleTimer_Tick(sender As Object, e As EventArgs) Handles EndCycleTimer.Elapsed
        Try

            EndCycleTimer.Enabled = False
            InCycle = False
            NeedtoEndcycle = False
            _bAutomaticThreadActive = False
            _p_Data_Gathered_Available.value = 1


        Catch ex As Exception

            Me.Log.ErrorException("SimulatorSvc::EndCycleTimer_Tick: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Calls _FillPointArray once per 20 ms of Interval, rounding up: 100 gives five samples and
    ''' 110 gives six. Returns True after the loop, or False if an exception reached this method's
    ''' catch.
    ''' </summary>
    Private Function _IdealMove(ByVal ZoneID As Integer, ByVal Interval As Single) As Boolean
        Dim CollectedTime As Single = 0

        Dim Completed As Boolean = False
        Try

            Do While (CollectedTime < Interval)
                _FillPointArray(ZoneID)

                CollectedTime += CreatePointInterval

            Loop

            Completed = True
        Catch ex As Exception

            Me.Log.ErrorException("SimulatorSvc::IdealMove: ", ex)
        End Try

        Return Completed
    End Function

    ''' <summary>
    ''' Parses "name=value" pairs. A value ends at a space or, when no space follows, at the first
    ''' letter before the last "=", so "a=1b=2" yields a=1 and b=2. In that no-space path, a name
    ''' such as "x1..3" with a one-letter prefix expands to x1, x2 and x3 sharing the value. Errors
    ''' are logged and return Nothing.
    ''' </summary>
    Private Function _GetCommandVariableAndValue(Command As String) As Command()
        Try
            Dim Commands As Command() = New Command(-1) {}
            Dim str As String = Trim(Command)
            Dim cnt As Integer = 0

            Do While str.Length > 0
                ReDim Preserve Commands(cnt)
                Commands(cnt).Name = Trim(str.Substring(0, str.IndexOf("=")))
                str = Trim(str.Substring(str.IndexOf("=") + 1))

                If str.IndexOf(" ") <> -1 Then
                    Commands(cnt).value = Trim(str.Substring(0, str.IndexOf(" ")))
                    str = Trim(str.Substring(str.IndexOf(" ")))

                Else
                    Dim i As Integer
                    If str.LastIndexOf("=") <> -1 Then
                        For i = 0 To str.LastIndexOf("=")
                            If System.Char.IsLetter(str(i)) Then Exit For
                        Next
                    Else
                        i = str.Length
                    End If

                    Commands(cnt).value = Trim(str.Substring(0, i))

                    If Commands(cnt).Name.Contains("..") = True Then
                        Dim rangeStart As String
                        rangeStart = Trim(Commands(cnt).Name.Substring(0, Commands(cnt).Name.IndexOf(".")))
                        Dim prefix As String = rangeStart.Substring(0, 1)
                        Dim first As Integer = CType(rangeStart.Substring(1), Integer)
                        Dim last As Integer = CType(Commands(cnt).Name.Substring(Commands(cnt).Name.IndexOf("..") + 2), Integer)
                        Commands(cnt).Name = prefix & first
                        For j As Integer = first + 1 To last
                            cnt = Commands.Length
                            ReDim Preserve Commands(cnt)
                            Commands(cnt).Name = prefix & j
                            Commands(cnt).value = Commands(cnt - 1).value
                        Next
                    End If
                    str = Trim(str.Substring(i))
                End If

                ' cnt becomes the next free slot, also after a range expansion has added several
                ' entries.
                cnt = Commands.Length

            Loop

            Return Commands
        Catch ex As Exception
            Me.Log.ErrorException("SimulatorSvc::getCommandVariableAndValue: ", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Starts only while Gather reads 0, so the pass that writes "Gather=1" cannot start a new
    ''' cycle. The Inj parameter shadows the field of the same name, and any non-zero value rebuilds
    ''' the sample arrays. The cycle number rises once per started cycle and is written into each
    ''' GetValue packet.
    ''' </summary>
    Private Sub _StartCycle(ByVal Inj As Integer)
        Try

            ' The text value is converted to a number here, so "0" lets a cycle start and "1"
            ' blocks it.
            If (_p_Data_Gathered_Available.value * 1.0F) = 0 Then
                _RealTimeCallCount = 0
                InCycle = True

                If (Inj <> 0) Then
                    _ClearPointArray(Inj)

                    _CreatePointArray(Inj)
                End If

                _cycleNumber += 1
            End If
        Catch ex As Exception
            InCycle = False
            Me.Log.ErrorException("SimulatorSvc::startCycle: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets every zone's timers, sample counts and velocities, and restarts each position list
    ''' with the zone's current position as sample 0.
    ''' </summary>
    Private Sub _ClearPointArray(ByVal Inj As Integer)
        Try
            Dim i As Integer
            For i = 0 To SYSTEM_MAX_ZONES_MINUS_ONE

                EllapsedCycleTimer(i) = 0
                DataSamble(i) = 0
                _Vel(i) = 0
            Next
            speed = 0
            _p_SampleTime.value = 0

            For i = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
                ReDim PositionArr(i)(0)
                PositionArr(i)(0) = _CurrentPos(i)
            Next
            _SOI1 = 0
            ReDim SOI1(0)

        Catch ex As Exception

            Me.Log.ErrorException("SimulatorSvc::ClearPointArray: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes InjectionDuration and CycleTime from the sequencer and cool_time. It then writes
    ''' packets into plotDatatemp for zones that are in the recipe but have neither side enabled,
    ''' ending with 255. GetValue(Run) re-creates the buffer, so these packets last only until its
    ''' next call.
    ''' </summary>
    Private Sub _CreatePointArray(ByVal Inj As Integer)
        Try
            Dim injectionTime As Single = simseq.TotalCycletime
            InjectionDuration = injectionTime * 1000
            Dim coolTime As Single = _settings("cool_time")
            CycleTime = injectionTime * 1000 + coolTime * 1000
            Dim cnt As Integer = 0

            For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
                If _activeRecipe(i) Then
                    If _activeRecipe.EnableA(i) = False And _activeRecipe.EnableB(i) = False Then
                        'Zone not active
                        plotDatatemp(cnt) = i
                        cnt += 1
                        plotDatatemp(cnt) = 0
                        cnt += 1
                        plotDatatemp(cnt) = 0
                        plotDatatemp(cnt + 1) = 0
                        cnt += 2
                        Dim val As Single = 16
                        plotDatatemp(cnt) = (val / 2 * 10)
                        cnt += 1
                        ' Durations here are distance / max_speed * 5000, so half a stroke of 8 at
                        ' max_speed 16 gives 2500.
                        Dim duration As Single = ((val / 2) / _settings("max_speed")) * 5000
                        Dim highPart As Integer = duration / 256
                        Dim lowPart As Integer = duration - highPart * 256
                        plotDatatemp(cnt) = lowPart
                        plotDatatemp(cnt + 1) = highPart
                        cnt += 2
                        plotDatatemp(cnt) = 160
                        cnt += 1
                        val = 16
                        duration = (val / _settings("max_speed")) * 5000
                        highPart = duration / 256
                        lowPart = duration - highPart * 256
                        plotDatatemp(cnt) = lowPart
                        plotDatatemp(cnt + 1) = highPart
                        cnt += 2
                        plotDatatemp(cnt) = 160
                        cnt += 1
                        duration = simseq.TotalCycletime * 5000
                        highPart = duration / 256
                        lowPart = duration - highPart * 256
                        plotDatatemp(cnt) = lowPart
                        plotDatatemp(cnt + 1) = highPart
                        cnt += 2
                        cnt += 1
                        Dim CN As Integer = _cycleNumber
                        highPart = CN / 256
                        lowPart = CN - highPart * 256
                        plotDatatemp(cnt) = lowPart
                        plotDatatemp(cnt + 1) = highPart
                        cnt += 1

                    End If
                End If
            Next
            plotDatatemp(cnt) = &HFF

        Catch ex As Exception

            Me.Log.ErrorException("SimulatorSvc::CreatePointArray: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' One simulated 200 ms step. Each pass requests injection with the mold closed and clears
    ''' Gather, then sets each zone's status from the sequencer times. From 3000 it updates step
    ''' velocities; from TotalCycletime it clears inj1 and, once per cycle, enqueues a packet line;
    ''' after the cool time it resets the clock, clears the mold input and sets Gather.
    ''' ProcessingCompleted is raised on every pass.
    ''' </summary>
    Private Sub SimTimeChangedHandler()
        Try
            ' Simulate the cycle order
            elapsedTime += 200
            Pins = _recipeSvc.GetUserSetting("NumberOfPinsToSimulate")
            NumberOfMoves = _recipeSvc.GetUserSetting("NumberOfMoves")
            Dim Action As SchedulerCommands = SchedulerCommands.FirmwareVersion
            ' elapsedTime is never negative, so this block runs on every pass.
            If elapsedTime >= 0 Then
                SetValue("inj1=1")
                SetValue("mold=1")
                SetValue("Gather=0")
                If myMode = StateMode.Auto Then

                    For i As Integer = 0 To _zones.Count() - 1
                        If i < Pins Then
                            ' The B phase applies only with two moves, a non-zero second close
                            ' time, and once the clock reaches Time1 + opentime2.
                            If NumberOfMoves = 2 AndAlso elapsedTime >= simseq.Time1(i) + simseq.opentime2(i) AndAlso simseq.closetime2(i) Then
                                _zones(i).IsB = True
                            Else
                                _zones(i).IsB = False
                            End If
                            If _zones(i).IsB Then
                                If elapsedTime >= simseq.Time1(i) + simseq.time2(i) + 200 Then
                                    _zones(i).Status = ZoneStatus.Close
                                ElseIf elapsedTime > simseq.Time1(i) + simseq.time2(i) Then
                                    _zones(i).Status = ZoneStatus.Transition
                                ElseIf elapsedTime >= simseq.Time1(i) + simseq.opentime2(i) + 200 Then
                                    ' In Auto mode, a holding B side stays in Transition instead
                                    ' of Open; the non-Auto branch below has no such case.
                                    If _activeRecipe.EnableB(i) AndAlso _activeRecipe.HoldB(i) Then
                                        _zones(i).Status = ZoneStatus.Transition
                                    Else
                                        _zones(i).Status = ZoneStatus.Open
                                    End If
                                ElseIf elapsedTime > simseq.Time1(i) + simseq.opentime2(i) Then
                                    _zones(i).Status = ZoneStatus.Transition
                                End If
                            Else
                                ' Each phase shows Transition for the first 200 ms after its open
                                ' or close point, then Open or Close; before the open point the
                                ' status is left as it was. With opentime1 1100 and Time1 2500,
                                ' the zone reads Transition at 1200, Open from 1400, Transition at
                                ' 2600 and Close from 2800.
                                If elapsedTime >= simseq.Time1(i) + 200 Then
                                    _zones(i).Status = ZoneStatus.Close
                                ElseIf elapsedTime > simseq.Time1(i) Then
                                    _zones(i).Status = ZoneStatus.Transition
                                ElseIf elapsedTime >= simseq.opentime1(i) + 200 Then
                                    If _activeRecipe.EnableA(i) AndAlso _activeRecipe.HoldA(i) Then
                                        _zones(i).Status = ZoneStatus.Transition
                                    Else
                                        _zones(i).Status = ZoneStatus.Open
                                    End If
                                ElseIf elapsedTime > simseq.opentime1(i) Then
                                    _zones(i).Status = ZoneStatus.Transition
                                End If
                            End If
                        Else
                            _zones(i).Status = ZoneStatus.Inactive
                        End If
                    Next
                Else
                    ' Outside Auto the same timeline runs, without the holding exception.
                    For i As Integer = 0 To _zones.Count() - 1
                        If i < Pins Then
                            If NumberOfMoves = 2 AndAlso elapsedTime >= simseq.Time1(i) + simseq.opentime2(i) AndAlso simseq.closetime2(i) Then
                                _zones(i).IsB = True
                            Else
                                _zones(i).IsB = False
                            End If
                            If _zones(i).IsB Then
                                If elapsedTime >= simseq.Time1(i) + simseq.time2(i) + 200 Then
                                    _zones(i).Status = ZoneStatus.Close
                                ElseIf elapsedTime > simseq.Time1(i) + simseq.time2(i) Then
                                    _zones(i).Status = ZoneStatus.Transition
                                ElseIf elapsedTime >= simseq.Time1(i) + simseq.opentime2(i) + 200 Then
                                    _zones(i).Status = ZoneStatus.Open
                                ElseIf elapsedTime > simseq.Time1(i) + simseq.opentime2(i) Then
                                    _zones(i).Status = ZoneStatus.Transition
                                End If
                            Else
                                If elapsedTime >= simseq.Time1(i) + 200 Then
                                    _zones(i).Status = ZoneStatus.Close
                                ElseIf elapsedTime > simseq.Time1(i) Then
                                    _zones(i).Status = ZoneStatus.Transition
                                ElseIf elapsedTime >= simseq.opentime1(i) + 200 Then
                                    _zones(i).Status = ZoneStatus.Open
                                ElseIf elapsedTime > simseq.opentime1(i) Then
                                    _zones(i).Status = ZoneStatus.Transition
                                End If
                            End If
                        Else
                            _zones(i).Status = ZoneStatus.Inactive
                        End If
                    Next
                End If

            End If
            ' Cycle end: with TotalCycletime 5000 and cool_time 2, the clock resets at 7000, which
            ' takes 35 ticks or 17.5 s of real time.
            If elapsedTime >= simseq.TotalCycletime + _recipeSvc.GetUserSetting("cool_time") * 1000 Then
                elapsedTime = 0
                ' "Gather=1" is written after this pass's "Gather=0", so the automatic thread
                ' cannot start a cycle until the next pass clears it.
                SetValue("mold=0")
                SetValue("Gather=1")
            ElseIf elapsedTime >= simseq.TotalCycletime Then
                SetValue("inj1=0")

                ' InCycle is set by the automatic thread's _StartCycle, so a started cycle
                ' enqueues one line. Clearing it here stops later passes in this window from
                ' enqueuing again.
                If InCycle Then
                    InCycle = False

                    For v As Integer = 0 To _zones.Count() - 1
                        _zones(v).Status = IIf(v < Pins, ZoneStatus.Close, ZoneStatus.Inactive)
                    Next
                    ' The GetValue(Run) text is split on spaces and converted back to integers,
                    ' negative low parts included, for the plotting task.
                    Dim Line As Integer() = Array.ConvertAll(Of String, Integer)(Split(GetValue(SchedulerOperatingMode.Run), " "), AddressOf StringToInteger)

                    SystemQueue.Enqueue(Line)
                End If
            ElseIf elapsedTime >= 3000 Then
                Dim recipe = _activeRecipe


                ' Only passes between 3000 and TotalCycletime report ZoneStatus; all other passes
                ' report FirmwareVersion.
                Action = SchedulerCommands.ZoneStatus
                Dim moldMapSvc As IMoldMapSvc = DirectCast(Locator.Current.GetService(GetType(IMoldMapSvc)), IMoldMapSvc)
                For i As Integer = 0 To _zones.Count() - 1
                    If myMode = StateMode.Auto Then
                        ' Enabled, mapped and controllable A sides move at FrvPctA percent of
                        ' max_speed, so 50 of 16 gives 8; any other zone uses full max_speed.
                        ' Outside Auto, only StepA is set.
                        If recipe.EnableA(i) AndAlso moldMapSvc.ActiveMap.Count > 0 AndAlso i <= moldMapSvc.ActiveMap.Count - 1 AndAlso moldMapSvc.ActiveMap(i).Controllable Then
                            _zones(i).StepA.Velocity = recipe.FrvPctA(i) * _recipeSvc.GetUserSetting("max_speed") / 100
                        Else
                            _zones(i).StepA.Velocity = _recipeSvc.GetUserSetting("max_speed")
                        End If
                        If simseq.closetime2(i) Then
                            If recipe.EnableB(i) AndAlso i <= moldMapSvc.ActiveMap.Count - 1 AndAlso moldMapSvc.ActiveMap(i).Controllable Then
                                _zones(i).StepB.Velocity = recipe.FrvPctB(i) * _recipeSvc.GetUserSetting("max_speed") / 100
                            Else
                                _zones(i).StepB.Velocity = _recipeSvc.GetUserSetting("max_speed")
                            End If
                        Else
                            ' A zone without a second close time gets a B velocity of 0.
                            _zones(i).StepB.Velocity = 0.0
                        End If
                    Else
                        _zones(i).StepA.Velocity = _recipeSvc.GetUserSetting("max_speed")
                    End If

                Next
            End If
            RaiseEvent ProcessingCompleted(Me, New SchedulerEventArgs(Action))
        Catch ex As Exception
            Me.Log.ErrorException("LoginForm._SimulatorSimTimeChanged", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts signed text such as "-56", which GetValue produces for rounded low parts.
    ''' </summary>
    Private Function StringToInteger(ByVal st As String) As Integer
        Return CType(st, Integer)
    End Function

    Private elapsedTime2 As Integer = 0
    ''' <summary>
    ''' Each 2000 ms call sets every zone Open and then, in the same pass, overrides that:
    ''' Transition while elapsedTime2 is at most 4000, and Close once it exceeds 4000, which happens
    ''' on the third call at 6000.
    ''' </summary>
    Private Sub CalTimeChangedHandler()
        Try
            elapsedTime2 += _calibrationRate
            'Simulate the cycle order
            For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE

                _zones(i).Status = ZoneStatus.Open

            Next
            If elapsedTime2 > 4000 Then

                For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE

                    _zones(i).Status = ZoneStatus.Close

                Next
                ' The cancel is requested from inside the calibration task, so its loop ends at
                ' the token check right after this call returns. myMode also returns to Auto.
                IsCalibrating = False
                elapsedTime2 = 0
            Else
                For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE

                    _zones(i).Status = ZoneStatus.Transition

                Next
            End If
        Catch ex As Exception
            Me.Log.ErrorException("LoginForm._SimulatorCalTimeChanged:", ex)
        End Try
    End Sub

End Class
