Namespace Core
    ''' <summary>
    ''' The texts shown to the user, by key; an unknown key comes back as itself.
    ''' </summary>
    Public Module Language
        ''' <summary>
        ''' ErrorData.ErrorDesc looks up ErrorType.ToString(), so each ErrorLogType member needs a
        ''' key spelled exactly like its name here, or its raw name is shown.
        ''' </summary>
        Private ReadOnly _texts As New Dictionary(Of String, String) From {
            {"ErrorFileCleared", "The error file has been cleared."},
            {"SchedulerArgumentEx", "Recipe slot index must be between 0 and 7. "},
            {"UnknownIoCommand", "Unknown I/O command: "},
            {"CycleIncompleteError", "Cycle incomplete"},
            {"VelocityError", "Velocity out of range"},
            {"ClearCycleIncompletError", "Cycle incomplete cleared"},
            {"ClearVelocityError", "Velocity error cleared"},
            {"CommunicationLost", "Communication lost with the controller"}
        }

        Public Function sTxt(key As String) As String
            Dim text As String = Nothing
            ' TryGetValue sets text only on a hit; on a miss the key itself is returned, so
            ' sTxt("Foo") gives "Foo".
            Return If(_texts.TryGetValue(key, text), text, key)
        End Function
    End Module
End Namespace
