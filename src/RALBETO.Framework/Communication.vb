Namespace Communication
    ''' <summary>
    ''' A byte link to the controller. DataReceived tells that bytes wait for Read.
    ''' </summary>
    Public Interface ICommunicationSvc
        Delegate Sub ConnectionChangedEventHandler(sender As Object, e As EventArgs)
        Delegate Sub DataReceivedEventHandler(sender As Object, e As EventArgs)

        Event ConnectionChanged As ConnectionChangedEventHandler
        Event DataReceived As DataReceivedEventHandler

        ReadOnly Property Connection As String
        ReadOnly Property IsOpen As Boolean
        Sub Close()
        Sub Dispose()
        Function GetAllConnections() As String()
        Function Open() As Boolean
        Function Open(connection As String) As Boolean
        Function Read(buffer() As Byte, offset As Integer, maxBytesToRead As Integer) As Integer
        Sub SaveDefaultConnection()
        Function Write(buffer() As Byte) As Integer
    End Interface

    Public Module AsciiHexHelpers
        ''' <summary>
        ''' Packs flags 0..lastIndex (nonzero is set) into bits: flag i is bit i Mod 8 of byte i \ 8.
        ''' </summary>
        Public Function F24To3(flags As Byte(), lastIndex As Integer) As Byte()
            Dim packed(lastIndex \ 8) As Byte
            For i As Integer = 0 To lastIndex
                If flags(i) <> 0 Then packed(i \ 8) = packed(i \ 8) Or CByte(1 << (i Mod 8))
            Next
            Return packed
        End Function

        ''' <summary>
        ''' Unpacks the bits from buffer(offset) on into flags 0..lastIndex of 0 or 1.
        ''' </summary>
        Public Function F3To24(buffer As Byte(), offset As Integer, lastIndex As Integer) As Byte()
            Dim flags(lastIndex) As Byte
            For i As Integer = 0 To lastIndex
                flags(i) = CByte((buffer(offset + i \ 8) >> (i Mod 8)) And 1)
            Next
            Return flags
        End Function
    End Module
End Namespace
