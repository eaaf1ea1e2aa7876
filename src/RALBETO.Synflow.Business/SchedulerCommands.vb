''' <summary>
''' Scheduler command codes; SavedRecipe2 to SavedRecipe8 take 21 to 27 by implicit increment, while
''' the mode and zone status enums number from zero.
''' </summary>
Public Enum SchedulerCommands
    FirmwareVersion = 1
    TemperatureStatus = 3
    ZoneStatus = 4
    CurrentRecipe = 8
    SavedRecipe1 = 20
    SavedRecipe2
    SavedRecipe3
    SavedRecipe4
    SavedRecipe5
    SavedRecipe6
    SavedRecipe7
    SavedRecipe8
End Enum

Public Enum SchedulerOperatingMode
    Idle
    Run
End Enum

Public Enum ZoneStatus
    Inactive
    Open
    Close
    [Transition]
    Cali
End Enum
