Public Enum ErrorLogType
    ''' <summary>
    ''' None is -1 and no member uses 0, so a default-initialized value matches no named member.
    ''' </summary>
    None = -1
    ''' <summary>Erreur CycleIncomplete</summary>
    CycleIncompleteError = 1
    ''' <summary>Erreur Velocity</summary>
    VelocityError = 2
    ''' <summary>Réinitialisation de l'erreur CycleIncomplete</summary>
    ClearCycleIncompletError = 3
    ''' <summary>Réinitialisation de l'erreur Velocity</summary>
    ClearVelocityError = 4
    ''' <summary>Cummincation lost with the card</summary>
    CommunicationLost = 5
End Enum
