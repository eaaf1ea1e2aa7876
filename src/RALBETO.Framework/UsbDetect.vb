Namespace Core
    ''' <summary>
    ''' Finds a USB stick: the first ready removable drive. DriveLetter is its root, e.g. "E:\".
    ''' </summary>
    Public Class UsbDetect
        Public Overridable Property DriveLetter As String

        Public Overridable Function CheckUsb() As Boolean
            Dim drive As DriveInfo = DriveInfo.GetDrives().FirstOrDefault(Function(d) d.DriveType = DriveType.Removable AndAlso d.IsReady)
            DriveLetter = drive?.RootDirectory.FullName
            Return drive IsNot Nothing
        End Function
    End Class
End Namespace
