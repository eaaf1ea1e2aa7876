' Stand-in for a USB stick: no removable drive exists here, so a folder stands for the stick's
' root. The stick counts as plugged in while the folder exists.
Imports RALBETO.Framework.Core

Public Class UsbStickStandIn
    Inherits UsbDetect

    Private ReadOnly _root As String

    Public Sub New(root As String)
        _root = root
    End Sub

    Public Overrides Function CheckUsb() As Boolean
        Dim present As Boolean = IO.Directory.Exists(_root)
        DriveLetter = If(present, _root, Nothing)
        Return present
    End Function
End Class
