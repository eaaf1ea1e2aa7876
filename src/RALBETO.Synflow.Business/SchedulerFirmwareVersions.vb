''' <summary>
''' Holds three integer version numbers: one for the control unit, one for the junction box sensor
''' and one for the junction box driver. Any caller can read them, but the Friend setters mean only
''' code in this assembly can fill them in, so outside callers get a read-only snapshot.
''' </summary>
Public Class SchedulerFirmwareVersions

#Region " Public Members "

    Public Property ControlUnit() As Integer
        Get
            Return _cu
        End Get

        Friend Set(ByVal value As Integer)
            _cu = value
        End Set
    End Property

    Public Property JunctionBoxSensor() As Integer
        Get
            Return _jbsen
        End Get

        Friend Set(ByVal value As Integer)
            _jbsen = value
        End Set
    End Property

    Public Property JunctionBoxDriver() As Integer
        Get
            Return _jbdrv
        End Get

        Friend Set(ByVal value As Integer)
            _jbdrv = value
        End Set
    End Property

#End Region

#Region " Private Members "

    Private _cu As Integer
    Private _jbsen As Integer
    Private _jbdrv As Integer

#End Region

End Class
