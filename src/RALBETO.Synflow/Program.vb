Imports System.Threading
Imports RALBETO.Framework.Communication
Imports RALBETO.Framework.Core
Imports RALBETO.Framework.SerialCommunication
Imports RALBETO.StandIns
Imports RALBETO.Synflow.Business
Imports Splat

''' <summary>
''' Registers the services, sets the controller session online for a number of seconds and prints
''' what it reports. Arguments: "offline" runs the simulator instead of the controller, "standin"
''' talks to the controller stand-in instead of the serial port, a number gives the seconds to run
''' (30 when none).
''' </summary>
Module Program
    Private _scheduler As ISchedulerSvc

    Sub Main(args As String())
        ' The first numeric argument sets the seconds, e.g. "offline 10" runs 10 s; with none,
        ' DefaultIfEmpty supplies 30.
        Dim seconds As Integer = args.Where(Function(a) IsNumeric(a)).Select(Function(a) CInt(a)).DefaultIfEmpty(30).First()
        BusinessConstants.SystemOfflineMode = args.Contains("offline")

        Dim services = Locator.CurrentMutable
        ' SettingsSvc loads the file in its constructor, so a missing settings.xml throws here
        ' before any other service is registered.
        services.RegisterConstant(New SettingsSvc(IO.Path.Combine(BusinessConstants.SystemApplicationPath, "User", "settings.xml")), GetType(ISettingsSvc))
        services.RegisterConstant(New UsbDetect(), GetType(UsbDetect))
        services.RegisterConstant(New RecipeSvc(), GetType(IRecipeSvc))
        ' Held in a local as well, so its ErrorChanged event can be hooked below.
        Dim errors As New ErrorSvc()
        services.RegisterConstant(errors, GetType(IErrorSvc))
        services.RegisterConstant(New RecordSvc(), GetType(IRecordSvc))
        If args.Contains("standin") Then
            services.RegisterConstant(New ControllerStandIn(), GetType(ICommunicationSvc))
        Else
            services.RegisterConstant(New SerialCommunicationSvc(), GetType(ICommunicationSvc))
        End If
        services.RegisterConstant(New MoldMapSvc(), GetType(IMoldMapSvc))
        ' The offline flag set above picks the simulator or the scheduler; either one is kept in
        ' _scheduler for the handlers and PrintZones.
        If BusinessConstants.SystemOfflineMode Then
            _scheduler = New SimulatorSvc()
        Else
            _scheduler = New SchedulerSvc()
        End If
        services.RegisterConstant(_scheduler, GetType(ISchedulerSvc))

        ' Handlers are attached before Initialize and Online, so the first events are not missed.
        AddHandler _scheduler.Connected, Sub() Console.WriteLine("Connected")
        AddHandler _scheduler.Disconnected, Sub(sender, e) Console.WriteLine("Disconnected")
        AddHandler _scheduler.RecipeUpdated, Sub(sender, e) Console.WriteLine("Active recipe: " & _scheduler.ActiveRecipe.Name)
        AddHandler _scheduler.DataAvailable, AddressOf PrintZones
        AddHandler errors.ErrorChanged, Sub(item) Console.WriteLine("Error: {0} at {1}", item.Item1, item.Item2)

        _scheduler.Initialize(200)
        _scheduler.Online = True
        ' The main thread only waits; everything printed comes from the event handlers until
        ' Online is set False.
        Thread.Sleep(seconds * 1000)
        _scheduler.Online = False
    End Sub

    Private Sub PrintZones()
        ' Zones are numbered from 1; each StepA.Velocity read asks IRecipeSvc for "HasDecimal"
        ' through Locator, which relies on the registration above.
        Dim zones = _scheduler.Zones.Select(Function(z, i) String.Format("{0}:{1} {2} ({3} s)", i + 1, z.Status, z.StepA.Velocity, String.Join(" ", Enumerable.Range(0, 4).Select(Function(t) z.StepA.Time(t)))))
        Console.WriteLine("Cycle {0}: {1}", _scheduler.CycleNumber, String.Join(", ", zones))
    End Sub
End Module
