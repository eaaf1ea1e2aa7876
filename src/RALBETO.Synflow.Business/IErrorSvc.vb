''' <summary>
''' Defines an error log kept per zone and ErrorLogType: AddError and ClearError record entries for
''' a zone, GetErrors returns them as string pairs, and DeleteErrorFile removes the stored log.
''' </summary>
Public Interface IErrorSvc
    Delegate Sub LogChangedEventHandler(ByVal sender As Object, ByVal e As EventArgs)

    Delegate Sub ClearedEventHandler()

    Delegate Sub ErrorChangedEventHandler(ByVal errorItem As Tuple(Of String, String))


    Sub AddError(ByVal ZoneID As Integer, ByVal errorType As ErrorLogType)

    Sub DeleteErrorFile()

    Sub ClearError(ByVal ZoneID As Integer, ByVal errorType As ErrorLogType)
    Sub ClearSystemError()

    Function GetErrors() As IEnumerable(Of Tuple(Of String, String))

    Sub FireError()
End Interface
