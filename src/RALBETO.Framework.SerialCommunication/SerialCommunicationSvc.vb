' Wraps one System.IO.Ports.SerialPort behind ICommunicationSvc and configures it from the
' "serialPortSettings" config section. CreatePort builds the port from a shared copy of those
' settings, both in the constructor and again after each Close, so a closed service is left
' holding a new, unopened port. Open(connection) can switch the port name and raise
' ConnectionChanged before opening. SaveDefaultConnection stores the current name in the shared
' copy and the config file, so later ports start on it. The port's DataReceived and ErrorReceived
' events are forwarded to subscribers of this class.
Imports System.Collections.Specialized
Imports System.Configuration
Imports System.IO.Ports
Imports Splat
Imports RALBETO.Framework.Communication

Public Class SerialCommunicationSvc
    Implements ICommunicationSvc
    Implements IEnableLogger

    'API Properties'
    ' Event delegates
    Public Delegate Sub ErrorReceivedEventHandler(sender As Object, e As SerialErrorReceivedEventArgs)

    ' Events          
    Event ConnectionChanged As ICommunicationSvc.ConnectionChangedEventHandler Implements ICommunicationSvc.ConnectionChanged
    Event DataReceived As ICommunicationSvc.DataReceivedEventHandler Implements ICommunicationSvc.DataReceived
    Event ErrorReceived As ErrorReceivedEventHandler

    ' Properties
    Public ReadOnly Property Connection As String Implements ICommunicationSvc.Connection
        Get
            Return _port.PortName
        End Get
    End Property

    Public ReadOnly Property IsOpen As Boolean Implements ICommunicationSvc.IsOpen
        Get
            Return _port.IsOpen
        End Get
    End Property

    'API Methods'
    Public Sub New()
        ' _port is created here so every member can use it. A missing or non-numeric setting makes
        ' Integer.Parse throw out of the constructor.
        CreatePort()
    End Sub

    Public Sub Close() Implements ICommunicationSvc.Close
        'close and dispose existing port
        'create a new port with parameters from config file
        Try
            Me.Log().Info($"SerialCommincationSvc.Close on {_port.PortName}")

            ' Failures while closing are ignored so that the port is still disposed and replaced
            ' below.
            _port.Close()
        Catch ex As Exception
            'ignore
        End Try

        _port.Dispose()
        _port = Nothing

        GC.Collect()

        ' The new port takes any name stored by SaveDefaultConnection, so a later Open() works
        ' without a name.
        CreatePort()
    End Sub

    Public Sub Dispose() Implements ICommunicationSvc.Dispose
        _port.Dispose()
    End Sub

    Public Function GetAllConnections() As String() Implements ICommunicationSvc.GetAllConnections
        Return SerialPort.GetPortNames()
    End Function

    Public Function Open() As Boolean Implements ICommunicationSvc.Open
        Try
            _port.Open()
            Me.Log().Info($"SerialCommincationSvc.Open on {_port.PortName}")
            Return True
        Catch ex As Exception
            Me.Log().Info($"SerialCommincationSvc.Open failed on {_port.PortName}, {ex.Message}")
            Return False
        End Try
    End Function

    Public Function Open(connection As String) As Boolean Implements ICommunicationSvc.Open
        ' Only a different name touches the port. An open port is closed first because SerialPort
        ' rejects a name change while open. ConnectionChanged fires even if the Open that follows
        ' fails.
        If _port.PortName <> connection Then
            If _port.IsOpen Then _port.Close()
            _port.PortName = connection
            RaiseEvent ConnectionChanged(Me, New EventArgs)
        End If
        Return Open()

    End Function

    Public Function Read(buffer() As Byte, offset As Integer, maxBytesToRead As Integer) As Integer Implements ICommunicationSvc.Read
        Dim tLength As Integer
        Try
            ' Returns the number of bytes read, or -1 on any exception, including a timeout after
            ' ReadTimeout milliseconds.
            tLength = _port.Read(buffer, offset, maxBytesToRead)
        Catch ex As Exception
            tLength = -1
        End Try
        Return tLength
    End Function

    Public Sub SaveDefaultConnection() Implements ICommunicationSvc.SaveDefaultConnection
        Dim settings As NameValueCollection = _settings
        ' The shared copy is updated before the file, so ports created later in this run use the
        ' name even if the file write fails.
        settings.Set("PortName", _port.PortName)
        ' The choice is also written to the configuration file, so the next start opens it. A
        ' file that cannot be written leaves the choice for this run only.
        Try
            Dim configFile As String = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
            Dim config As XDocument = XDocument.Load(configFile)
            ' First throws when no add element has key "PortName". The catch below then only logs
            ' it.
            config.Root.<serialPortSettings>.<add>.First(Function(a) a.@key = "PortName").@value = _port.PortName
            config.Save(configFile)
        Catch ex As Exception
            Me.Log().Info($"SerialCommincationSvc.SaveDefaultConnection could not write {_port.PortName}, {ex.Message}")
        End Try
    End Sub

    Public Function Write(buffer() As Byte) As Integer Implements ICommunicationSvc.Write
        Dim tLength As Integer
        Try
            ' Returns the buffer length on success and -1 on any failure.
            _port.Write(buffer, 0, buffer.Count)
            tLength = buffer.Count
        Catch ex As Exception
            tLength = -1
        End Try
        Return tLength
    End Function

    'Private Properties'
    Private WithEvents _port As SerialPort
    ' The configured settings, copied once: the section itself is read-only (.NET) or read anew on
    ' every call (Mono), so a saved default connection is kept in this copy as well as in the file.
    Private Shared ReadOnly _settings As New NameValueCollection(CType(ConfigurationManager.GetSection("serialPortSettings"), NameValueCollection))

    'Private Methods'
    Private Sub CreatePort()
        _port = New SerialPort()
        Dim settings As NameValueCollection = _settings
        With _port
            .PortName = settings("PortName")
            .BaudRate = Integer.Parse(settings("BaudRate"))
            ' Parity, StopBits and Handshake are stored as enum numbers. For example, Parity 0 is
            ' None and StopBits 1 is One.
            .Parity = Integer.Parse(settings("Parity"))
            .DataBits = Integer.Parse(settings("DataBits"))
            .StopBits = Integer.Parse(settings("StopBits"))
            .Handshake = Integer.Parse(settings("Handshake"))
            Try
                .ReceivedBytesThreshold = Integer.Parse(settings("ReceivedBytesThreshold"))
            Catch ex As NotImplementedException
                ' Mono has no ReceivedBytesThreshold; its port keeps the default of 1.
            End Try
            .ReadTimeout = Integer.Parse(settings("ReadTimeout"))
        End With
    End Sub

    Private Sub _port_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles _port.DataReceived
        ' The serial event arguments are dropped, so subscribers learn only that data arrived and
        ' must call Read. The sender is the SerialPort, and the event comes on the port's
        ' background thread.
        RaiseEvent DataReceived(sender, New EventArgs())
    End Sub

    Private Sub _port_ErrorReceived(sender As Object, e As SerialErrorReceivedEventArgs) Handles _port.ErrorReceived
        ' Passes the port's sender and error arguments through unchanged.
        RaiseEvent ErrorReceived(sender, e)
    End Sub

End Class
