' Models one zone as a status, two flags and two ZoneStep records, A and B. Each step holds a
' cycle number, a velocity and four time/distance samples. Values are written only from this
' assembly through Friend setters, and ErrorSvc reads the step cycle numbers when it logs a zone
' error.
Imports RALBETO.Framework.Core
Imports Splat

Public Class Zone
  Private _errorUndone As Boolean
  Private _isB As Boolean = False

  Public Property ErrorUndone As Boolean
    Get
      Return _errorUndone
    End Get
    Friend Set(value As Boolean)
      _errorUndone = value
    End Set
  End Property

  Public Property IsB As Boolean
    Get
      Return _isB
    End Get
    Friend Set(value As Boolean)
      _isB = value
    End Set
  End Property


  Public Property Status() As ZoneStatus = ZoneStatus.Close
  Public Property StepA As New ZoneStep
  Public Property StepB As New ZoneStep

  ''' <summary>
  ''' Sets both steps' cycle number to -1; their velocity, times and distances keep their values.
  ''' </summary>
  Public Sub InitializePlotData()
    StepA.Initialize()
    StepB.Initialize()
  End Sub

  Public Class ZoneStep
    Private _velocity As Single
    Private _cycleNumber As Integer
    ''' <summary>
    ''' Dim (3) gives four elements, indices 0 to 3, matching the loops in CopyStep and IsValid.
    ''' </summary>
    Private _time(3) As Single
    Private _distance(3) As Single

    Public Property Distance(index As Integer) As Single
      Get
        Return _distance(index)
      End Get
      Friend Set(value As Single)
        _distance(index) = value
      End Set
    End Property

    Public Sub CopyStep(ByVal Zstep As ZoneStep)
      With Zstep
        Me.CycleNumber = .CycleNumber
        ' This reads through the Velocity getter, so the copy gets the rounded value: 37.46
        ' becomes 37.5 with HasDecimal on, or 37 with it off.
        Me.Velocity = .Velocity
        For i As Integer = 0 To 3
          Me.Distance(i) = .Distance(i)
          Me.Time(i) = .Time(i)
        Next
      End With
    End Sub

    ''' <summary>
    ''' The getter formats to one decimal when the HasDecimal user setting is on, otherwise to a
    ''' whole number, and the text converts back to Single. It also stores 0.1 in place of any
    ''' positive value below 0.1.
    ''' </summary>
    Public Property Velocity As Single
      Get
        Dim Result As String
        If CType(Locator.Current.GetService(GetType(IRecipeSvc)), IRecipeSvc).GetUserSetting("HasDecimal") Then
          If _velocity > 0 And _velocity < 0.1 Then _velocity = 0.1
          Result = _velocity.ToString("F1")
        Else
          Result = _velocity.ToString("F0")
        End If

        Return Result
      End Get
      Friend Set(ByVal value As Single)
        ' Clamps to the range 0 to 100, so 120 is stored as 100 and -5 as 0.
        If value > 100 Then
          _velocity = 100
        ElseIf value < 0 Then
          _velocity = 0
        Else
          _velocity = value
        End If
      End Set
    End Property

    Public Property CycleNumber As Integer
      Get
        Return _cycleNumber
      End Get
      Friend Set(value As Integer)
        _cycleNumber = value
      End Set
    End Property

    ''' <summary>
    ''' Default property, so step(i) reads Time(i).
    ''' </summary>
    Default Public Property Time(index As Integer) As Single
      Get
        Return _time(index)
      End Get
      Friend Set(value As Single)
        _time(index) = value
      End Set
    End Property

    Public ReadOnly Property MaxTime As Single
      Get
        Return _time.Max()
      End Get
    End Property

    Friend Sub Initialize()
      CycleNumber = -1
    End Sub

    ''' <summary>
    ''' Rejects any negative distance or non-positive time. It then derives three speeds from the
    ''' samples and rejects any speed that is NaN, infinite, negative or above 300.
    ''' </summary>
    Public Function IsValid() As Boolean

      For i As Integer = 0 To 3

        If Distance(i) < 0 Then Return False
        If Time(i) <= 0 Then Return False

      Next
      Dim speeds() As Single = {Distance(0) / Time(0),
                                   (Distance(1) - Distance(0)) / (Time(1) - Time(0)),
                                   (Distance(2) - Distance(3)) / (Time(3) - Time(2))}
      For Each item As Single In speeds
        If Single.IsNaN(item) Or Single.IsInfinity(item) Then Return False
        If item > 300 OrElse item < 0 Then Return False
      Next
      Return True
    End Function

  End Class

End Class
