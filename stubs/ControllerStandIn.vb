' Stand-in for the control unit and junction box at the end of the serial line. It answers each
' frame written to it as the controller does: reads (function 3) of firmware and mode (address 1),
' temperatures (3), zone status (4), the active recipe (8) and the eight saved recipes (20-27);
' writes (function 16) of recipes and of the operating mode (2), each acknowledged with 5 bytes.
' Frames end in a 2-byte checksum, the byte sum low byte first. A bad checksum gets function 134.
' Replies are raised through DataReceived on another thread, one at a time, and drained by Read, as
' a port's are.
Imports System.Threading
Imports RALBETO.Framework.Communication

Public Class ControllerStandIn
    Implements ICommunicationSvc

    Public Const RecipeLength As Integer = 238
    Private Const ReadsPerCycle As Integer = 4
    Private Const MaxMotionRecords As Integer = 14

    Public Enum UnitMode
        Idle
        Run
        Calibration
    End Enum

    Public Event ConnectionChanged As ICommunicationSvc.ConnectionChangedEventHandler Implements ICommunicationSvc.ConnectionChanged
    Public Event DataReceived As ICommunicationSvc.DataReceivedEventHandler Implements ICommunicationSvc.DataReceived

    ''' <summary>When False the unit stays silent, as a cut cable would.</summary>
    Public Property Answering As Boolean = True
    ''' <summary>Zones whose last cycle the unit reports incomplete (status bit 6).</summary>
    Public ReadOnly CycleIncomplete(23) As Boolean
    Public ReadOnly Property Mode As UnitMode = UnitMode.Run
    Public ReadOnly Property CycleCount As Integer
    Public ReadOnly Property ActiveRecipeBytes As Byte() = New Byte(RecipeLength - 1) {}
    Public ReadOnly Property SlotBytes As Byte()() = Enumerable.Range(0, 8).Select(Function(i) New Byte(RecipeLength - 1) {}).ToArray()

    Private _connection As String = "standin"
    Private _isOpen As Boolean
    Private ReadOnly _pending As New List(Of Byte)
    Private ReadOnly _lock As New Object
    Private ReadOnly _raising As New Object
    Private _phase As Integer
    Private _motionRecords As New List(Of Byte)

    Public Sub New()
        ' A 24-zone recipe, every zone calibrated and opening step A to 8.0 mm at 80 %.
        Dim name = Text.Encoding.ASCII.GetBytes("Stand-in")
        Array.Copy(name, ActiveRecipeBytes, name.Length)
        For i As Integer = 0 To 2
            ActiveRecipeBytes(33 + i) = &HFF
        Next
        For i As Integer = 0 To 23
            ActiveRecipeBytes(39 + i) = 80
            ActiveRecipeBytes(63 + i) = 80
            PutWord(ActiveRecipeBytes, 142 + i * 2, 100)
            PutWord(ActiveRecipeBytes, 190 + i * 2, 900)
        Next
        Array.Copy(ActiveRecipeBytes, SlotBytes(0), RecipeLength)
    End Sub

    Public ReadOnly Property Connection As String Implements ICommunicationSvc.Connection
        Get
            Return _connection
        End Get
    End Property

    Public ReadOnly Property IsOpen As Boolean Implements ICommunicationSvc.IsOpen
        Get
            Return _isOpen
        End Get
    End Property

    Public Sub Close() Implements ICommunicationSvc.Close
        _isOpen = False
        SyncLock _lock
            _pending.Clear()
        End SyncLock
    End Sub

    Public Sub Dispose() Implements ICommunicationSvc.Dispose
        Close()
    End Sub

    Public Function GetAllConnections() As String() Implements ICommunicationSvc.GetAllConnections
        Return {"standin"}
    End Function

    Public Function Open() As Boolean Implements ICommunicationSvc.Open
        _isOpen = True
        Return True
    End Function

    Public Function Open(connection As String) As Boolean Implements ICommunicationSvc.Open
        If _connection <> connection Then
            _connection = connection
            RaiseEvent ConnectionChanged(Me, New EventArgs)
        End If
        Return Open()
    End Function

    Public Function Read(buffer() As Byte, offset As Integer, maxBytesToRead As Integer) As Integer Implements ICommunicationSvc.Read
        SyncLock _lock
            Dim count As Integer = Math.Min(maxBytesToRead, _pending.Count)
            _pending.CopyTo(0, buffer, offset, count)
            _pending.RemoveRange(0, count)
            Return count
        End SyncLock
    End Function

    Public Sub SaveDefaultConnection() Implements ICommunicationSvc.SaveDefaultConnection
    End Sub

    Public Function Write(buffer() As Byte) As Integer Implements ICommunicationSvc.Write
        If Not _isOpen Then Return -1
        If Answering Then
            Dim reply As Byte() = Answer(buffer)
            SyncLock _lock
                _pending.AddRange(reply)
            End SyncLock
            ThreadPool.QueueUserWorkItem(Sub()
                                             SyncLock _raising
                                                 RaiseEvent DataReceived(Me, New EventArgs)
                                             End SyncLock
                                         End Sub)
        End If
        Return buffer.Length
    End Function

    Private Function Answer(request As Byte()) As Byte()
        Dim address As Byte = request(0)
        Dim checksum = Sum(request, request.Length - 2)
        If request.Length < 7 OrElse request(request.Length - 2) <> checksum(0) OrElse request(request.Length - 1) <> checksum(1) Then
            Return Frame(address, 134, 1)
        End If

        If request(1) = 16 Then
            Select Case address
                Case 2
                    SetMode(request(5))
                Case 8
                    Array.Copy(request, 5, ActiveRecipeBytes, 0, RecipeLength)
                Case 20 To 27
                    Array.Copy(request, 5, SlotBytes(address - 20), 0, RecipeLength)
            End Select
            Return Frame(address, 16, request(2))
        End If

        Select Case address
            Case 1
                Return Frame(address, 3, 7, 5, 2, 3, 1, 4, 1, CByte(If(Mode = UnitMode.Idle, 0, 1)))
            Case 3
                Return Frame(address, 3, 3, 35, 40, 45)
            Case 4
                Return ZoneStatusReply(request(2) = 1)
            Case 8
                Return Frame(New Byte() {address, 3, RecipeLength}.Concat(ActiveRecipeBytes).ToArray())
            Case 20 To 27
                Return Frame(New Byte() {address, 3, RecipeLength}.Concat(SlotBytes(address - 20)).ToArray())
        End Select
        Return Frame(address, 134, 2)
    End Function

    ''' <summary>
    ''' Mode values: 0 idle, 5 run (also restarts the cycle), 3 calibration start, 4 calibration
    ''' stop, 10 clear the cycle count.
    ''' </summary>
    Private Sub SetMode(value As Byte)
        Select Case value
            Case 0
                _Mode = UnitMode.Idle
            Case 5
                _Mode = UnitMode.Run
                _phase = 0
            Case 3
                _Mode = UnitMode.Calibration
            Case 4
                ' Calibration measures every zone's open and close positions into the recipe.
                For i As Integer = 0 To 23
                    PutWord(ActiveRecipeBytes, 142 + i * 2, 100 + i)
                    PutWord(ActiveRecipeBytes, 190 + i * 2, 900 + i)
                Next
                _Mode = UnitMode.Run
            Case 10
                _CycleCount = 0
        End Select
    End Sub

    ''' <summary>
    ''' In run mode every read moves the cycle on: zones with step A open, move, then close, and
    ''' after ReadsPerCycle reads the cycle ends with one motion record per enabled step. Records
    ''' stay in the reply until the statusAck read (byte 2 = 1).
    ''' </summary>
    Private Function ZoneStatusReply(acknowledge As Boolean) As Byte()
        If acknowledge Then
            _motionRecords.Clear()
        ElseIf Mode = UnitMode.Run Then
            _phase = (_phase + 1) Mod ReadsPerCycle
            If _phase = 0 Then
                _CycleCount += 1
                _motionRecords = MotionRecords()
            End If
        End If

        Dim reply As New List(Of Byte) From {4, 3, CByte(25 + _motionRecords.Count)}
        For i As Integer = 0 To 23
            reply.Add(ZoneStatus(i))
        Next
        reply.Add(CByte(If(Mode = UnitMode.Run AndAlso _phase <> 0, 1, 0)))
        reply.AddRange(_motionRecords)
        Return Frame(reply.ToArray())
    End Function

    ''' <summary>Status values as the scheduler reads them: 0 inactive, 1 open, 2 close, 3 transition, 4 calibration.</summary>
    Private Function ZoneStatus(zone As Integer) As Byte
        Dim incomplete As Byte = If(CycleIncomplete(zone), &H40, 0)
        If Mode = UnitMode.Calibration Then Return incomplete Or 4
        If GetWord(ActiveRecipeBytes, 190 + zone * 2) = 0 Then Return incomplete
        If Mode = UnitMode.Idle OrElse Not Flag(33, zone) Then Return incomplete Or 2
        Return incomplete Or CByte({2, 1, 3, 2}(_phase))
    End Function

    ''' <summary>
    ''' 16 bytes a step: id (zone, or zone + 24 for B), four points of distance and time word
    ''' (5 ms units, low byte first), a spare byte and the cycle word. The step runs to its recipe
    ''' distance at its recipe speed (% of 16 mm/s), on to the stroke (16 mm, 8 mm with Flag8_16mm)
    ''' at full speed, holds a second, and closes in a second; a held step stops 2 mm past its
    ''' recipe distance.
    ''' </summary>
    Private Function MotionRecords() As List(Of Byte)
        Dim records As New List(Of Byte)
        Dim scale As Integer = If(ActiveRecipeBytes(141) <> 0, 20, 10)
        Dim stroke As Single = 160 / scale
        For Each stepB In {False, True}
            For zone As Integer = 0 To 23
                Dim offset As Integer = If(stepB, 54, 0)
                If Not Flag(33 + offset, zone) OrElse GetWord(ActiveRecipeBytes, 190 + zone * 2) = 0 Then Continue For
                If records.Count \ 16 = MaxMotionRecords Then Return records
                Dim distance As Single = ActiveRecipeBytes(39 + offset + zone) / 10.0F
                Dim speed As Single = 16.0F * Math.Max(1, CInt(ActiveRecipeBytes(63 + offset + zone))) / 100
                Dim held As Boolean = Flag(36 + offset, zone)
                Dim t0 As Single = distance / speed
                Dim t1 As Single = If(held, t0 + 0.5F, t0 + (stroke - distance) / 16)
                Dim top As Single = If(held, distance + 2, stroke)
                records.Add(CByte(zone + If(stepB, 24, 0)))
                For Each point In {(distance, t0), (top, t1), (top, t1 + 1), (0F, t1 + 2)}
                    records.Add(CByte(point.Item1 * scale))
                    records.Add(CByte(CInt(point.Item2 * 200) Mod 256))
                    records.Add(CByte(CInt(point.Item2 * 200) \ 256))
                Next
                records.Add(0)
                records.Add(CByte(CycleCount Mod 256))
                records.Add(CByte(CycleCount \ 256))
            Next
        Next
        Return records
    End Function

    Private Function Flag(offset As Integer, index As Integer) As Boolean
        Return ((ActiveRecipeBytes(offset + index \ 8) >> (index Mod 8)) And 1) <> 0
    End Function

    Private Shared Function GetWord(buffer As Byte(), offset As Integer) As Integer
        Return buffer(offset) * 256 + buffer(offset + 1)
    End Function

    Private Shared Sub PutWord(buffer As Byte(), offset As Integer, value As Integer)
        buffer(offset) = CByte(value \ 256)
        buffer(offset + 1) = CByte(value Mod 256)
    End Sub

    Private Shared Function Sum(buffer As Byte(), count As Integer) As Byte()
        Dim total As Integer = 0
        For i As Integer = 0 To count - 1
            total += buffer(i)
        Next
        Return {CByte(total Mod 256), CByte((total \ 256) Mod 256)}
    End Function

    ''' <summary>The given bytes followed by their checksum.</summary>
    Private Shared Function Frame(ParamArray body As Byte()) As Byte()
        Return body.Concat(Sum(body, body.Length)).ToArray()
    End Function
End Class
