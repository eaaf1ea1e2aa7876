' Event arguments carrying one SchedulerCommands value, which only code in this assembly can
' create.
Imports RALBETO.Framework.Core

Public Class SchedulerEventArgs
    Inherits EventArgs
    Public ReadOnly CommandId As SchedulerCommands

#Region " Constructor "

    Friend Sub New(ByVal commandID As SchedulerCommands)
        Me.CommandId = commandID
    End Sub

#End Region

End Class
