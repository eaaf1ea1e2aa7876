' Describes a scheduler connection that exposes the active and junction box recipes, zones,
' temperatures, firmware versions and operating mode. It raises events for connection, incoming
' data, mode changes, completed processing and recipe updates. It also offers calibration, cycle
' resets and mold count checks, and Initialize receives a rate.
Imports RALBETO.Framework.Communication
Imports RALBETO.Framework
Imports System.Data.SqlClient


Public Interface ISchedulerSvc

    Property ActiveRecipe As Recipe
    ReadOnly Property CycleNumber As Integer
    ReadOnly Property DataPath As String
    ReadOnly Property FirmwareVersions As SchedulerFirmwareVersions
    ReadOnly Property InCycle As Boolean
    ReadOnly Property IsConnected As Boolean
    ''' <summary>
    ''' Two default indexers let a junction box recipe be read or set either by numeric index or by
    ''' name, for example svc(0) or svc("A").
    ''' </summary>
    Default Property JunctionBoxRecipe(index As Integer) As Recipe
    Default Property JunctionBoxRecipe(name As String) As Recipe
    ReadOnly Property MaximumDestination As Integer
    Property Online As Boolean
    Property ChangeOperationModeWithoutRaiseEvent As SchedulerOperatingMode
    Property OperatingMode As SchedulerOperatingMode
    ReadOnly Property Temperatures As SchedulerTemperatures
    ReadOnly Property Zones As Zone()

    Event Connected As ConnectedEventHandler
    Event DataAvailable As DataAvailableEventHandler
    Event Disconnected As DisconnectedEventHandler
    Event OperatingModeChanged As OperatingModeChangedEventHandler
    Event ProcessingCompleted As ProcessingCompletedEventHandler
    Event RecipeUpdated As RecipeUpdatedEventHandler

    Sub CancelCalibration()
    Sub ClearErrors()
    Sub CompleteCalibration()
    Function GetRestrictions() As String()
    Sub Initialize(rate As Integer)
    Sub ResetCycleNumber()
    Sub ResetCycle()
    Sub StartCalibration()
    'Overload method
    Overloads Function CheckMoldCount(ByVal msgToolChanged As String, ByVal msgRecipeNotmatchMold As String) As Boolean
    ''' <summary>
    ''' Unlike the overload above, this one takes the recipe to check explicitly; informationMessage
    ''' is optional and defaults to False.
    ''' </summary>
    Overloads Function CheckMoldCount(ByVal recipe As Recipe, ByVal msgToolChanged As String, ByVal msgRecipeNotmatchMold As String, Optional ByVal informationMessage As Boolean = False) As Boolean

    ''' <summary>
    ''' These delegates are nested in the interface, so outside code names them as
    ''' ISchedulerSvc.DataAvailableEventHandler and so on.
    ''' </summary>
    Delegate Sub DataAvailableEventHandler()
    Delegate Sub ConnectedEventHandler()
    Delegate Sub DisconnectedEventHandler(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Constitution of Processing Completed Event with delegate
    ''' </summary>
    ''' <param name="sender">Generic Object Type</param>
    ''' <param name="e">SchedulerEventArgs</param>
    Delegate Sub ProcessingCompletedEventHandler(sender As Object, e As SchedulerEventArgs)

    Delegate Sub RecipeUpdatedEventHandler(sender As Object, e As EventArgs)

    Delegate Sub OperatingModeChangedEventHandler(sender As Object, e As EventArgs)


End Interface
