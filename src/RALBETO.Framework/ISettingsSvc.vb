Namespace Core
    ''' <summary>
    ''' Named user settings; reading a name that is not there throws, Save writes them back.
    ''' </summary>
    Public Interface ISettingsSvc
        Default Property Item(name As String) As Object
        Sub Save()
    End Interface
End Namespace
