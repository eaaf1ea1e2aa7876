Imports RALBETO.Framework.Core

''' <summary>
''' One logged fault: when, what, which zone (-1 for the system), A or B move and cycle.
''' </summary>
Public Class ErrorData
    Public TimeStamp As Date
    Public ErrorType As ErrorLogType
    Public ID As Integer
    Public IsB As Boolean
    Public CycleNumber As Integer

    Public ReadOnly Property ErrorDesc As String
        Get
            Return Language.sTxt(ErrorType.ToString())
        End Get
    End Property
End Class
