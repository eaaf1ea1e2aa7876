Imports System.Threading
Imports RALBETO.Framework.Core
Imports RALBETO.Synflow.Business

''' <summary>
''' Recipe files on disk and on the stick, recipe slots on the controller, user settings and the
''' recipe's wire layout.
''' </summary>
Public Class RecipeTests
    ''' <summary>
    ''' Gives every per-zone array a distinct pattern so that wire offsets can be checked. DistA(i)
    ''' = i / 2 makes DistA(3) = 1.5. Zone 4 is the only zone with CloseCalibrate 0.
    ''' </summary>
    Private Shared Function Sample(name As String) As Recipe
        Dim recipe As New Recipe() With {.Name = name, .Flag8_16mm = True}
        For i As Integer = 0 To 23
            recipe.EnableA(i) = i Mod 2 = 0
            recipe.HoldA(i) = i Mod 3 = 0
            recipe.DistA(i) = i / 2.0F
            recipe.FrvPctA(i) = 50 + i
            recipe.EnableB(i) = i Mod 5 = 0
            recipe.HoldB(i) = i = 7
            recipe.DistB(i) = 1.5F
            recipe.FrvPctB(i) = 100 - i
            recipe.OpenCalibrate(i) = 100 + i
            recipe.CloseCalibrate(i) = If(i = 4, 0, 1000 + i)
        Next
        Return recipe
    End Function

    <Fact>
    Public Sub SavedRecipeFileReadsBackEqual()
        Using h As New Harness()
            Dim original As Recipe = Sample("File recipe")
            original.Save("T10", h.Folder)
            Assert.True(File.Exists(Path.Combine(h.Folder, "T10.xml")))
            Dim loaded As New Recipe("T10", h.Folder)
            ' The = operator compares the whole recipe, so every field survived the XML round
            ' trip.
            Assert.True(loaded = original)
            Assert.Equal(1.5F, loaded.DistA(3))

            ' A missing file does not throw. GetRecipe returns a recipe with an empty name and no
            ' enabled zones.
            Dim missing As Recipe = h.Recipes.GetRecipe("none", h.Folder)
            Assert.Equal("", missing.Name)
            Assert.Equal(0, missing.GetNumberOfEnableZones)
        End Using
    End Sub

    <Fact>
    Public Sub LockedFileIsRetriedThenTheIOExceptionEscapes()
        ' The file is locked with FileShare.None, so every read attempt fails. The 400 ms lower
        ' bound means the call spent at least two 200 ms retry intervals before the IOException
        ' escaped, and the 1500 ms upper bound shows the retries stop.
        Using h As New Harness(settingValues:="FileIoRetryCount=3 FileIoRetryInterval=200")
            Sample("Locked").Save("Locked", h.Folder)
            Dim filePath As String = Path.Combine(h.Folder, "Locked.xml")
            Using File.Open(filePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                Dim watch = Diagnostics.Stopwatch.StartNew()
                Assert.ThrowsAny(Of IOException)(Function() h.Recipes.GetRecipe("Locked", h.Folder))
                Assert.InRange(watch.ElapsedMilliseconds, 400, 1500)
            End Using

            ' This lock is not in a Using block. The delayed task disposes it after 300 ms, while
            ' GetRecipe is still retrying, so a later attempt reads the file. The name is given
            ' with ".xml" here, and that form is accepted too.
            Dim lock = File.Open(filePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Dim release = Tasks.Task.Delay(300).ContinueWith(Sub(t) lock.Dispose())
            Assert.Equal("Locked", CType(h.Recipes.GetRecipe("Locked.xml", h.Folder), Recipe).Name)
        End Using
    End Sub

    <Fact>
    Public Sub RecipeListsComeFromDiskStickAndController()
        Using h As New Harness()
            ' Disk recipes live under the session's DataPath, which is not inside the harness
            ' folder, so T11 is deleted in Finally.
            Dim diskPath As String = Path.Combine(h.Scheduler.DataPath, "Recipes")
            Sample("Disk").Save("T11", diskPath)
            Try
                ' Disk listings keep the ".xml" extension in Name and mark each entry as a Recipe.
                Assert.Contains(h.Recipes.GetRecipeNamesFromDisk(), Function(item) item.Name = "T11.xml" AndAlso item.Type = FileExplorerItemType.Recipe)
            Finally
                File.Delete(Path.Combine(diskPath, "T11.xml"))
            End Try

            Assert.Empty(h.Recipes.GetRecipeNamesFromUsb())
            Sample("Stick").Save("U11", Path.Combine(h.UsbRoot, "Recipes"))
            Assert.Equal({"U11.xml"}, h.Recipes.GetRecipeNamesFromUsb().Select(Function(item) item.Name))

            Dim newFolder As String = Path.Combine(h.Folder, "new")
            ' Listing a folder that does not exist creates it and returns no recipes.
            Assert.Empty(h.Recipes.GetRecipesFromMedia(newFolder))
            Assert.True(Directory.Exists(newFolder))

            Assert.True(h.Recipes.GetRecipeNamesFromMold().All(Function(item) item.Name = "<none>"))
            Assert.False(h.Recipes.MoldRecipeIsEnabled)
            h.GoOnline()
            Dim mold = h.Recipes.GetRecipeNamesFromMold().ToList()
            Assert.Equal(8, mold.Count)
            Assert.Equal("Stand-in", mold(0).Name)
            Assert.Equal("<none>", mold(1).Name)
            Assert.True(h.Recipes.MoldRecipeIsEnabled)
        End Using
    End Sub

    <Fact>
    Public Sub RenamesOnDiskStickControllerAndActiveRecipe()
        Using h As New Harness()
            Dim diskPath As String = Path.Combine(h.Scheduler.DataPath, "Recipes")
            Sample("Old").Save("T12", diskPath)
            ' Renaming on disk moves the file and also rewrites the name stored inside it.
            ' Renaming to the same name leaves the file in place.
            h.Recipes.UpdateRecipeNameOnDisk("T12", "T12 renamed")
            Assert.False(File.Exists(Path.Combine(diskPath, "T12.xml")))
            Assert.Equal("T12 renamed", New Recipe("T12 renamed", diskPath).Name)
            h.Recipes.UpdateRecipeNameOnDisk("T12 renamed", "T12 renamed")
            Assert.True(File.Exists(Path.Combine(diskPath, "T12 renamed.xml")))
            File.Delete(Path.Combine(diskPath, "T12 renamed.xml"))

            Dim usbPath As String = Path.Combine(h.UsbRoot, "Recipes")
            Sample("Old").Save("U12", usbPath)
            ' With False, the stick rename writes the new file and keeps U12.xml alongside it.
            h.Recipes.UpdateRecipeNameOnUsb("U12", "U12 copy", False)
            Assert.True(File.Exists(Path.Combine(usbPath, "U12.xml")))
            Assert.Equal("U12 copy", New Recipe("U12 copy", usbPath).Name)

            h.GoOnline()
            ' Slot and active-recipe writes reach the controller after the call returns, so the
            ' test polls the controller's bytes. GetActiveRecipeName, in contrast, shows the new
            ' name at once.
            h.Recipes.UpdateRecipeNameOnMold(0, "Slot renamed")
            Harness.WaitUntil(Function() Harness.NameIn(h.Controller.SlotBytes(0)) = "Slot renamed")
            h.Recipes.UpdateActiveRecipeName("Active renamed")
            Assert.Equal("Active renamed", h.Recipes.GetActiveRecipeName())
            Harness.WaitUntil(Function() Harness.NameIn(h.Controller.ActiveRecipeBytes) = "Active renamed")
        End Using
    End Sub

    <Fact>
    Public Sub DeletesOnDiskStickAndController()
        Using h As New Harness()
            Dim diskPath As String = Path.Combine(h.Scheduler.DataPath, "Recipes")
            Sample("Gone").Save("T13", diskPath)
            h.Recipes.DeleteRecipeFromDisk("T13")
            Assert.False(File.Exists(Path.Combine(diskPath, "T13.xml")))

            Dim usbPath As String = Path.Combine(h.UsbRoot, "Recipes")
            Sample("Gone").Save("U13", usbPath)
            h.Recipes.DeleteRecipeFromUsb("U13")
            Assert.False(File.Exists(Path.Combine(usbPath, "U13.xml")))

            h.GoOnline()
            h.Recipes.DeleteRecipeFromMold(0)
            ' Deleting a mold slot leaves every byte of that slot zero.
            Harness.WaitUntil(Function() h.Controller.SlotBytes(0).All(Function(b) b = 0))
        End Using
    End Sub

    <Fact>
    Public Sub UserSettingsAreSavedAndAnnounced()
        Using h As New Harness()
            ' ErrorRange comes from the copied shipped settings. An unknown key gives Nothing
            ' rather than throwing.
            Assert.Equal("20", h.Recipes.GetUserSetting("ErrorRange"))
            Assert.Equal(32, h.Recipes.RecipeNameMaximumLength)
            Assert.Null(h.Recipes.GetUserSetting("NoSuchSetting"))

            Dim changed As Integer = 0
            AddHandler h.Recipes.SettingsChanged, Sub() changed += 1
            ' SetUserSetting raises SettingsChanged once and writes the value to the settings
            ' file, where it reads back as the string "25".
            h.Recipes.SetUserSetting("ErrorRange", 25)
            Assert.Equal(1, changed)
            Dim saved As New SettingsSvc(h.SettingsFile)
            Assert.Equal("25", saved("ErrorRange"))
        End Using
    End Sub

    <Fact>
    Public Sub WireLayoutRoundTripsAtItsOffsets()
        Using h As New Harness()
            Dim recipe As Recipe = Sample("Wire")
            Dim buffer As Byte() = recipe.GetZippedBuffer()
            ' The name takes bytes 0–32 and "Wire" is followed by NULs from byte 4. EnableA packs
            ' one bit per zone from byte 33, zone 0 in the low bit: zones 0, 2, 4, 6 give &H55.
            ' HoldA starts at byte 36: zones 0, 3, 6 give 1 + 8 + 64 = &H49.
            Assert.Equal(239, buffer.Length)
            Assert.Equal(AscW("W"c), buffer(0))
            Assert.Equal(0, buffer(4))
            Assert.Equal(&H55, buffer(33))
            Assert.Equal(&H49, buffer(36))
            ' DistA is one byte per zone from byte 39, in tenths of a millimetre, so 1.5 is stored
            ' as 15. FrvPctA starts at byte 63, so zone 3 holds 50 + 3 = 53.
            Assert.Equal(15, buffer(39 + 3))
            Assert.Equal(53, buffer(63 + 3))
            ' EnableB packs its bits from byte 87: zones 0 and 5 give 1 + 32 = &H21. HoldB starts
            ' at byte 90, where zone 7 alone gives &H80.
            Assert.Equal(&H21, buffer(87))
            Assert.Equal(&H80, buffer(90))
            Assert.Equal(255, buffer(141))
            ' Calibrations are two bytes per zone, high byte first. OpenCalibrate starts at byte
            ' 142, so zone 1's value of 101 is 0, 101. CloseCalibrate starts at byte 190, so zone
            ' 3's 1003 = &H3EB is 3, &HEB.
            Assert.Equal({CByte(0), CByte(101)}, buffer.Skip(142 + 2).Take(2))
            Assert.Equal({CByte(3), CByte(&HEB)}, buffer.Skip(190 + 3 * 2).Take(2))

            ' The second constructor argument is where the recipe starts. Three framing bytes come
            ' first here. The bare buffer read from offset 2 throws ArgumentException.
            Dim framed As Byte() = New Byte() {8, 3, 238}.Concat(buffer).ToArray()
            Dim back As New Recipe(framed, 3)
            Assert.True(back = recipe)
            ' 23 is one fewer than the 24 zones. Zone 4, the only zone whose CloseCalibrate is 0
            ' in Sample, is the one the default indexer reports False.
            Assert.Equal(23, back.GetNumberOfEnableZones)
            Assert.Equal(2, back.GetNumberOfMove)
            Assert.False(back(4))
            Assert.Throws(Of ArgumentException)(Function() New Recipe(buffer, 2))

            ' The copy has its own arrays: changing its DistB(0) leaves the original's 1.5.
            Dim copy As New Recipe(recipe)
            copy.DistB(0) = 2
            Assert.True(copy <> recipe)
            Assert.Equal(1.5F, recipe.DistB(0))

            ' Names are cut to 32 characters, so byte 32 of the 33-byte name field stays a zero
            ' terminator.
            recipe.Name = New String("x"c, 40)
            Assert.Equal(32, recipe.Name.Length)
            Assert.Equal(0, recipe.GetZippedBuffer()(32))

            ' Changing Flag8_16mm clears MonitorA and switches MaximumDestination between 18 and
            ' 10. Setting MonitorA(1) moves DistA(1) to 15.0 without the flag and to 7.5 with it.
            recipe.Flag8_16mm = False
            recipe.MonitorA(1) = True
            Assert.True(recipe.MonitorA(1))
            Assert.Equal(18, recipe.MaximumDestination)
            Assert.Equal(15.0F, recipe.DistA(1))
            recipe.Flag8_16mm = True
            Assert.False(recipe.MonitorA(1))
            Assert.Equal(10, recipe.MaximumDestination)
            recipe.MonitorA(1) = True
            Assert.True(recipe.MonitorA(1))
            Assert.Equal(7.5F, recipe.DistA(1))
        End Using
    End Sub
End Class
