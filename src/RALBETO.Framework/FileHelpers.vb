Namespace Core
    Public Module FileHelpers
        ''' <summary>
        ''' Clears the read-only attribute of each given file that exists.
        ''' </summary>
        Public Sub RemoveReadOnly(ParamArray paths As String())
            For Each path In paths
                If File.Exists(path) Then File.SetAttributes(path, File.GetAttributes(path) And Not FileAttributes.ReadOnly)
            Next
        End Sub
    End Module
End Namespace
