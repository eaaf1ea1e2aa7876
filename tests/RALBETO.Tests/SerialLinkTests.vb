Imports RALBETO.Framework.SerialCommunication

Public Class SerialLinkTests
    <Fact>
    Public Sub PortComesFromConfigAndReopensUnderAnotherName()
        ' The port name comes from the application config, and it names a device that does not
        ' exist, so Open fails. Connection still reports the name.
        Dim link As New SerialCommunicationSvc()
        Assert.Equal("/dev/ttyNoSuchPort", link.Connection)
        Assert.False(link.IsOpen)
        Assert.False(link.Open())

        Dim changes As Integer = 0
        AddHandler link.ConnectionChanged, Sub(sender, e) changes += 1
        ' A failed Open under a new name still adopts that name. ConnectionChanged fires only for
        ' the first call, since the second call does not change the name.
        Assert.False(link.Open("/dev/ttyOther"))
        Assert.False(link.Open("/dev/ttyOther"))
        Assert.Equal(1, changes)
        Assert.Equal("/dev/ttyOther", link.Connection)

        ' Close returns Connection to the configured default. Write and Read on a closed link
        ' return -1 instead of throwing.
        link.Close()
        Assert.Equal("/dev/ttyNoSuchPort", link.Connection)
        Assert.Equal(-1, link.Write({1, 2, 3}))
        Assert.Equal(-1, link.Read(New Byte(9) {}, 0, 10))
        Assert.NotNull(link.GetAllConnections())
    End Sub

    <Fact>
    Public Sub SavedDefaultConnectionIsTheNextPortBuilt()
        ' SaveDefaultConnection writes the current name into the application config file, and a
        ' new SerialCommunicationSvc reads it. The Finally block saves "/dev/ttyNoSuchPort" back
        ' so that other tests still start from the failing port.
        Dim link As New SerialCommunicationSvc()
        Try
            link.Open("/dev/ttyChosen")
            link.SaveDefaultConnection()
            Assert.Contains("""/dev/ttyChosen""", File.ReadAllText(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile))
            link.Close()
            Assert.Equal("/dev/ttyChosen", link.Connection)
            Assert.Equal("/dev/ttyChosen", New SerialCommunicationSvc().Connection)
        Finally
            link.Open("/dev/ttyNoSuchPort")
            link.SaveDefaultConnection()
        End Try
    End Sub
End Class
