Namespace Core
    Public Enum FileExplorerItemType
        Recipe
    End Enum

    ''' <summary>
    ''' One entry of a file list: its name, date, folder and kind.
    ''' </summary>
    Public Class FileExplorerItem
        Public ReadOnly Property Name As String
        Public ReadOnly Property [Date] As String
        Public ReadOnly Property Directory As String
        Public ReadOnly Property Type As FileExplorerItemType

        Public Sub New(name As String, [date] As String, directory As String, type As FileExplorerItemType)
            Me.Name = name
            Me.Date = [date]
            Me.Directory = directory
            Me.Type = type
        End Sub
    End Class
End Namespace
