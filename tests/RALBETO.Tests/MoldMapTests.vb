Imports RALBETO.Synflow.Business

''' <summary>
''' Mold map files, the active map and the map store on disk and on the stick.
''' </summary>
Public Class MoldMapTests
    ''' <summary>
    ''' Writes hand-built mold map XML so that each Load below sees exactly the root, attributes and
    ''' nozzles under test.
    ''' </summary>
    Private Shared Sub WriteMap(filePath As String, content As String)
        File.WriteAllText(filePath, content)
    End Sub

    <Fact>
    Public Sub MapFileSavesLoadsAndKeepsItsImage()
        Using h As New Harness()
            Dim map As New MoldMapFile()
            Assert.True(map.Load("DefaultMoldMap.xml", h.Molds.MoldPath))
            Assert.Equal("DefaultMoldMap", map.Name)
            Assert.Equal(24, map.Count)
            Assert.Equal(New Point(192, 48), map(1).Location)
            map(2).Visible = False
            map(3).DisplayID = 40
            ' Hiding nozzle 2 drops the active count from 24 to 23. Changing nozzle 3's DisplayID
            ' does not affect it.
            Assert.Equal(23, map.ActiveNozzleCount)

            ' SaveAs writes the map under the new name and also writes the drawn image as T16.bmp
            ' next to it.
            Assert.True(map.SaveAs("T16", h.Folder))
            ' The drawn image takes the name saved as.
            Assert.True(File.Exists(Path.Combine(h.Folder, "T16.bmp")))
            Dim loaded As New MoldMapFile()
            Assert.True(loaded.Load("T16", h.Folder))
            Assert.Equal("T16", loaded.Name)
            Assert.Equal(24, loaded.Count)
            Assert.False(loaded(2).Visible)
            Assert.Equal(40, loaded(3).DisplayID)
            ' Nozzle 2 was never given a DisplayID and reads back 3, its index plus one. Nozzle 3
            ' keeps the 40 that was saved.
            Assert.Equal(3, loaded(2).DisplayID)
            Assert.Equal(RALBETO.Framework.Core.UI.MoldMap.StdSize, loaded.GetImage().Size)

            ' A new map takes an image file, and a map loaded into it shows its own image.
            Call New Bitmap(80, 60).Save(Path.Combine(h.Folder, "small.jpg"), Imaging.ImageFormat.Jpeg)
            ' SetImageFile takes the size of the file it reads, here 80 x 60. The Load that
            ' follows replaces it with the loaded map's own StdSize image.
            Dim fresh As New MoldMapFile()
            fresh.SetImageFile("small.jpg", h.Folder)
            Assert.Equal(New Size(80, 60), fresh.GetImage().Size)
            Assert.True(fresh.Load("T16", h.Folder))
            Assert.Equal(RALBETO.Framework.Core.UI.MoldMap.StdSize, fresh.GetImage().Size)
            ' A drawn image goes too when the map loaded has no image file.
            WriteMap(Path.Combine(h.Folder, "noimage.xml"), "<moldmap image=""none.bmp""><nozzle x=""1"" y=""2"" /></moldmap>")
            ' The 10 x 20 image set just before is not kept: a map whose image file is absent gets
            ' a drawn image of StdSize.
            fresh.SetImage(New Bitmap(10, 20))
            Assert.True(fresh.Load("noimage", h.Folder))
            Assert.Equal(RALBETO.Framework.Core.UI.MoldMap.StdSize, fresh.GetImage().Size)

            Dim image As New Bitmap(10, 20)
            Dim imageChanges As Integer = 0
            ' Exactly two ImageChanged events are expected: one from SetImage and one from the
            ' successful SetImageFile. The call that throws FileNotFoundException raises none.
            AddHandler loaded.ImageChanged, Sub(sender, e) imageChanges += 1
            loaded.SetImage(image)
            Assert.Same(image, loaded.GetImage())
            Assert.Throws(Of FileNotFoundException)(Sub() loaded.SetImageFile("missing.jpg", h.Folder))
            ' A rooted first argument works here because Path.Combine returns the rooted part
            ' unchanged when the second path is absolute.
            loaded.SetImageFile(Path.Combine(h.Folder, "T16.bmp"), h.Folder)
            Assert.Equal(2, imageChanges)
            Assert.True(loaded.Save(h.Folder))
            ' A MoldMapFile that was never loaded or named cannot be saved.
            Assert.False(New MoldMapFile().Save(h.Folder))

            ' LoadFromUsb looks in the "Molds" folder under the stick root given to
            ' UsbStickStandIn, which SaveAs does not create.
            Directory.CreateDirectory(Path.Combine(h.UsbRoot, "Molds"))
            Assert.True(map.SaveAs("U16", Path.Combine(h.UsbRoot, "Molds")))
            Dim fromStick As New MoldMapFile()
            Assert.True(fromStick.LoadFromUsb("U16"))
            Assert.Equal(23, fromStick.ActiveNozzleCount)
            ' The copy constructor gives a map that can itself load from the stick.
            Assert.True(New MoldMapFile(fromStick).LoadFromUsb("U16"))
            File.Copy(Path.Combine(h.Folder, "noimage.xml"), Path.Combine(h.UsbRoot, "Molds", "noimage.xml"))
            fromStick.SetImage(New Bitmap(10, 20))
            Assert.True(fromStick.LoadFromUsb("noimage"))
            Assert.Equal(RALBETO.Framework.Core.UI.MoldMap.StdSize, fromStick.GetImage().Size)
            Assert.False(fromStick.LoadFromUsb("missing"))
        End Using
    End Sub

    <Fact>
    Public Sub BadMapFilesLoadNothing()
        Using h As New Harness()
            Dim map As New MoldMapFile()
            Assert.True(map.Load("DefaultMoldMap", h.Molds.MoldPath))
            ' A root element other than moldmap fails the load. The failed Load also clears the
            ' map loaded before it, leaving Count 0 and Name Nothing.
            WriteMap(Path.Combine(h.Folder, "root.xml"), "<map image=""a.bmp""><nozzle x=""1"" y=""2"" /></map>")
            Assert.False(map.Load("root", h.Folder))
            Assert.Equal(0, map.Count)
            Assert.Null(map.Name)
            ' A moldmap root without an image attribute is rejected.
            WriteMap(Path.Combine(h.Folder, "noimage.xml"), "<moldmap><nozzle x=""1"" y=""2"" /></moldmap>")
            Assert.False(map.Load("noimage", h.Folder))
            ' One nozzle lacking x fails the whole file, and no partial nozzles remain.
            WriteMap(Path.Combine(h.Folder, "nox.xml"), "<moldmap image=""a.bmp""><nozzle x=""1"" y=""2"" /><nozzle y=""2"" /></moldmap>")
            Assert.False(map.Load("nox", h.Folder))
            Assert.Equal(0, map.Count)
            Assert.False(map.Load("missing", h.Folder))
            ' The unknown element is skipped and nozzle IDs follow position. The second nozzle
            ' gets ID 1 with the displayID 9 from its attribute, and the first nozzle's
            ' visible="false" leaves one active nozzle.
            WriteMap(Path.Combine(h.Folder, "ok.xml"), "<moldmap image=""a.bmp""><nozzle x=""1"" y=""2"" visible=""false"" /><other /><nozzle x=""3"" y=""4"" displayID=""9"" /></moldmap>")
            Assert.True(map.Load("ok", h.Folder))
            Assert.Equal(2, map.Count)
            Assert.Equal(1, map(1).ID)
            Assert.Equal(9, map(1).DisplayID)
            Assert.Equal(1, map.ActiveNozzleCount)
        End Using
    End Sub

    <Fact>
    Public Sub CountGrowsWithDefaultNozzlesAndShrinksFromTheEnd()
        Using h As New Harness()
            Dim map As New MoldMapFile()
            Assert.True(map.Load("DefaultMoldMap", h.Molds.MoldPath))
            Dim countChanges As Integer = 0
            AddHandler map.NozzleCountChanged, Sub(sender, e) countChanges += 1
            ' Growing from 24 to 26 appends nozzles whose ID is their index and DisplayID is index
            ' + 1 (25 and 26). They are placed at the origin and visible. Existing nozzles keep
            ' their places.
            map.Count = 26
            Assert.Equal(25, map(25).ID)
            Assert.Equal(26, map(25).DisplayID)
            Assert.Equal(New Point(0, 0), map(25).Location)
            Assert.True(map(25).Visible)
            Assert.Equal(New Point(192, 48), map(1).Location)
            ' Shrinking drops nozzles from the end, so nozzle 1 keeps (192, 48).
            map.Count = 2
            Assert.Equal(2, map.Count)
            Assert.Equal(New Point(192, 48), map(1).Location)
            map.Count = 0
            ' Each of the three Count assignments (26, 2, 0) changed the count and raised
            ' NozzleCountChanged once.
            Assert.Equal(3, countChanges)
            ' A map with no nozzles cannot be saved.
            Assert.False(map.SaveAs("empty", h.Folder))
        End Using
    End Sub

    <Fact>
    Public Sub ActiveMapFollowsTheSettingAndActivationSavesIt()
        ' The setting names a map that does not exist, so ActiveMap falls back to DefaultMoldMap.
        Using h As New Harness(settingValues:="moldFileName=NoSuchMap")
            Dim changes As New List(Of String)
            AddHandler h.Molds.MoldChanged, Sub(name) changes.Add(name)
            Dim active As MoldMapFile = h.Molds.ActiveMap
            Assert.Equal("DefaultMoldMap", active.Name)
            Assert.Equal(24, active.Count)
            ' Reset onto a 5 x 5 grid over the 640 x 480 image.
            Assert.Equal(New Point(64, 48), active(0).Location)
            Assert.Equal(New Point(320, 144), active(7).Location)
            ' Reading ActiveMap again returns the same instance. Only the first load raised
            ' MoldChanged and set SerialNumber to 1.
            Assert.Same(active, h.Molds.ActiveMap)
            Assert.Equal(1, h.Molds.SerialNumber)
            Assert.Single(changes)

            Dim map As New MoldMapFile()
            map.Load("DefaultMoldMap", h.Molds.MoldPath)
            map.Count = 3
            ' MoldPath is the real shared mold folder, so the Finally block deletes both T17 files
            ' whatever fails.
            Assert.True(map.SaveAs("T17", h.Molds.MoldPath))
            Try
                ' A successful activation raises MoldChanged with the new name and raises
                ' SerialNumber to 2. It also writes moldFileName to the settings file, which a
                ' fresh SettingsSvc reading the same file confirms.
                Assert.True(h.Molds.ActivateMap("T17"))
                Assert.Equal(3, h.Molds.ActiveMap.Count)
                Assert.Equal("T17", changes.Last())
                Assert.Equal(2, h.Molds.SerialNumber)
                Dim saved As New RALBETO.Framework.Core.SettingsSvc(h.SettingsFile)
                Assert.Equal("T17", saved("moldFileName"))
                Assert.False(h.Molds.ActivateMap("NoSuchMap"))

                ' Loading the default map counts as another change of the active map and raises
                ' SerialNumber to 3.
                Assert.Equal(24, h.Molds.LoadDefaultActiveMap().Count)
                Assert.Equal(3, h.Molds.SerialNumber)
            Finally
                h.Molds.DeleteMapDisk("T17")
                File.Delete(Path.Combine(h.Molds.MoldPath, "T17.bmp"))
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub MapStoreOnDiskAndStick()
        Using h As New Harness()
            Dim map As New MoldMapFile()
            map.Load("DefaultMoldMap", h.Molds.MoldPath)
            ' SaveMapToDisk takes the file name from the map's Name, so setting it to T18 decides
            ' the files written.
            map.Name = "T18"
            Try
                Assert.True(h.Molds.SaveMapToDisk(map))
                Assert.Contains("T18", h.Molds.AvailableMaps)
                Assert.Equal(24, h.Molds.LoadMap("T18").Count)
                Assert.Null(h.Molds.LoadMap("NoSuchMap"))
                ' The map date is expected within a minute of now, which shows the file was just
                ' written.
                Assert.InRange(h.Molds.GetMapDate("T18"), Now.AddMinutes(-1), Now.AddMinutes(1))
                Assert.True(h.Molds.RenameMapDisk("T18", "T18 renamed"))
                ' Renaming a map to its own name succeeds and leaves it loadable under that name.
                Assert.True(h.Molds.RenameMapDisk("T18 renamed", "T18 renamed"))
                Assert.Equal(24, h.Molds.LoadMap("T18 renamed").Count)
                ' Renaming fails once the source name no longer exists.
                Assert.False(h.Molds.RenameMapDisk("T18", "T18 again"))
                Assert.DoesNotContain("T18", h.Molds.AvailableMaps)
                Assert.True(h.Molds.DeleteMapDisk("T18 renamed"))
                Assert.DoesNotContain("T18 renamed", h.Molds.AvailableMaps)
                ' Deleting a map that is already gone still returns True.
                Assert.True(h.Molds.DeleteMapDisk("T18 renamed"))
            Finally
                File.Delete(Path.Combine(h.Molds.MoldPath, "T18.bmp"))
            End Try

            ' With no Molds folder on the stick, the list is Nothing rather than empty and
            ' SaveMapToUsb fails. Once the folder exists, names are listed without their ".xml"
            ' extension.
            Assert.Null(h.Molds.AvailableMapsFromUsb)
            Assert.False(h.Molds.SaveMapToUsb(map))
            Directory.CreateDirectory(Path.Combine(h.UsbRoot, "Molds"))
            Assert.True(h.Molds.SaveMapToUsb(map))
            Assert.Equal({"T18"}, h.Molds.AvailableMapsFromUsb)
            Assert.Equal(24, h.Molds.LoadMapFromUsb("T18").Count)
            Assert.True(h.Molds.RenameMapUsb("T18", "U18"))
            Assert.True(h.Molds.RenameMapUsb("U18", "U18"))
            Assert.Equal({"U18"}, h.Molds.AvailableMapsFromUsb)
            ' A read-only map file on the stick is still deleted.
            File.SetAttributes(Path.Combine(h.UsbRoot, "Molds", "U18.xml"), FileAttributes.ReadOnly)
            Assert.True(h.Molds.DeleteMapUsb("U18"))
            Assert.Empty(h.Molds.AvailableMapsFromUsb)
            ' With the stick root gone, DeleteMapUsb returns False and LoadMapFromUsb returns
            ' Nothing.
            Directory.Delete(h.UsbRoot, True)
            Assert.False(h.Molds.DeleteMapUsb("U18"))
            Assert.Null(h.Molds.LoadMapFromUsb("U18"))
        End Using
    End Sub
End Class
