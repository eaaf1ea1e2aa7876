Imports System.Threading
Imports RALBETO.Framework.Communication
Imports RALBETO.Framework.Core
Imports RALBETO.StandIns
Imports RALBETO.Synflow.Business
Imports Splat

''' <summary>
''' Registers the real services in Splat's Locator as the start program does, on a temporary copy
''' of the shipped settings, with the controller stand-in on the line and a temporary folder for
''' the USB stick.
''' </summary>
Public Class Harness
    Implements IDisposable

    ''' <summary>
    ''' Each Harness gets its own folder under the temp path, named with a GUID in "N" format (32
    ''' hex digits, no hyphens), so two harnesses never share settings or stick files. UsbRoot and
    ''' SettingsFile both sit inside it, so the recursive delete in Dispose removes everything the
    ''' harness created.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ralbeto-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly UsbRoot As String = Path.Combine(Folder, "usb")
    Public ReadOnly SettingsFile As String = Path.Combine(Folder, "settings.xml")
    Public ReadOnly Settings As SettingsSvc
    Public ReadOnly Controller As New ControllerStandIn()
    Public ReadOnly Recipes As RecipeSvc
    Public ReadOnly Errors As ErrorSvc
    Public ReadOnly Records As New RecordSvc()
    Public ReadOnly Molds As MoldMapSvc
    Public ReadOnly Scheduler As ISchedulerSvc

    ''' <summary>
    ''' settingValues is a space-separated list of key=value pairs applied to the copied settings
    ''' before any service is built. An empty string gives no pairs because of RemoveEmptyEntries. A
    ''' value cannot contain a space, and only the text between the first and second "=" is kept, so
    ''' "a=b=c" sets a to "b".
    ''' </summary>
    Public Sub New(Optional offline As Boolean = False, Optional settingValues As String = "")
        Directory.CreateDirectory(UsbRoot)
        ' The copy never meets an existing target, because Folder was created new on the line
        ' before.
        File.Copy(Path.Combine(BusinessConstants.SystemApplicationPath, "User", "settings.xml"), SettingsFile)
        Settings = New SettingsSvc(SettingsFile)
        For Each pair In settingValues.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Settings(pair.Split("="c)(0)) = pair.Split("="c)(1)
        Next

        ' Splat's GetService returns the most recent registration for a type. Each new Harness
        ' therefore overrides the services of any earlier one in the same process.
        Dim services = Locator.CurrentMutable
        services.RegisterConstant(Settings, GetType(ISettingsSvc))
        services.RegisterConstant(New UsbStickStandIn(UsbRoot), GetType(UsbDetect))
        Recipes = New RecipeSvc()
        services.RegisterConstant(Recipes, GetType(IRecipeSvc))
        Errors = New ErrorSvc()
        services.RegisterConstant(Errors, GetType(IErrorSvc))
        services.RegisterConstant(Records, GetType(IRecordSvc))
        services.RegisterConstant(Controller, GetType(ICommunicationSvc))
        Molds = New MoldMapSvc()
        services.RegisterConstant(Molds, GetType(IMoldMapSvc))
        ' offline swaps the session for SimulatorSvc. Both are exposed only through ISchedulerSvc.
        If offline Then
            Scheduler = New SimulatorSvc()
        Else
            Scheduler = New SchedulerSvc()
        End If
        services.RegisterConstant(Scheduler, GetType(ISchedulerSvc))
    End Sub

    ''' <summary>Sets the session online and waits until it has read the controller.</summary>
    Public Sub GoOnline()
        ' Initialize is called before Online is set. WaitUntil then polls IsConnected for up to
        ' its 20-second default and throws TimeoutException if the session never connects.
        Scheduler.Initialize(50)
        Scheduler.Online = True
        WaitUntil(Function() Scheduler.IsConnected)
    End Sub

    ''' <summary>
    ''' Polls every 20 ms against the wall clock. The condition is tested before the deadline is
    ''' checked, so a condition already true returns at once. With seconds = 20, the loop gives up
    ''' on the first failed check after Now passes start + 20 s.
    ''' </summary>
    Public Shared Sub WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim limit As Date = Now.AddSeconds(seconds)
        While Not condition()
            If Now > limit Then Throw New TimeoutException("Condition not met in " & seconds & " s")
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>A recipe's name as the controller stand-in holds it.</summary>
    Public Shared Function NameIn(bytes As Byte()) As String
        ' Reads the first 33 bytes as ASCII and trims trailing NULs, so a 4-letter name followed
        ' by 29 zero bytes gives that name. The array must hold at least 33 bytes.
        Return Text.Encoding.ASCII.GetString(bytes, 0, 33).TrimEnd(Chr(0))
    End Function

    ''' <summary>
    ''' The session is taken offline before the folder is deleted, so it stops using the settings
    ''' and stick paths first.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Scheduler.Online = False
        Directory.Delete(Folder, True)
    End Sub
End Class
