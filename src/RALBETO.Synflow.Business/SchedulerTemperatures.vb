''' <summary>
''' Holds three integer temperature readings, for the control unit and for the junction box sensor
''' and driver. Each starts at 20, and only code in this assembly can change them through the Friend
''' setters.
''' </summary>
Public Class SchedulerTemperatures
    Private _cu As Integer = 20
    Private _jbsen As Integer = 20
    Private _jbdrv As Integer = 20

    Public Property ControlUnit As Integer
      Get
        Return _cu
      End Get
      Friend Set(value As Integer)
        _cu = value
      End Set
    End Property

    Public Property JunctionBoxSensor As Integer
      Get
        Return _jbsen
      End Get
      Friend Set(value As Integer)
        _jbsen = value
      End Set
    End Property

    Public Property JunctionBoxDriver As Integer
      Get
        Return _jbdrv
      End Get
      Friend Set(value As Integer)
        _jbdrv = value
      End Set
    End Property
  End Class
