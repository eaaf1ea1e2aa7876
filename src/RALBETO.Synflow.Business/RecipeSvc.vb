' Reads and writes recipe XML files in a recipes folder under the scheduler's data path or on a
' USB drive, and renames, lists and deletes recipes held there and in the mold slots that
' ISchedulerSvc exposes. GetRecipe and SaveRecipe form the file layer: the rename helper chains
' them, reading the old file, saving under the new name, then deleting the original. Both file
' methods retry only on IOException, using attempt counts and pauses read from settings at
' construction. USB paths are built from UsbDetect.DriveLetter, and each USB operation calls
' CheckUsb first. Most public methods log and swallow their exceptions instead of passing them to
' the caller.
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports RALBETO.Framework.Core
Imports Splat

Public Class RecipeSvc : Implements IEnableLogger, IRecipeSvc

    ''' <summary>
    ''' Field initializers run before the constructor body, so this is already resolved when New
    ''' reads the retry settings from it.
    ''' </summary>
    Private ReadOnly _settings As ISettingsSvc = DirectCast(Locator.Current.GetService(GetType(ISettingsSvc)), ISettingsSvc)
    Private WithEvents _usbDetect As UsbDetect
    ''' <summary>
    ''' Total attempts, the first included; a value of 0 or less means GetRecipe returns Nothing and
    ''' SaveRecipe writes nothing.
    ''' </summary>
    Private _fileIoRetryCount As Integer
    ''' <summary>
    ''' Pause in milliseconds, passed to Thread.Sleep between failed attempts.
    ''' </summary>
    Private _fileIoRetryInterval As Integer
    ''' <summary>
    ''' Set by GetRecipeNamesFromMold: True only when at least one mold slot held a non-blank name
    ''' on the last call.
    ''' </summary>
    Public Property MoldRecipeIsEnabled As Boolean
    Public Event SettingsChanged() Implements IRecipeSvc.SettingsChanged
    Public Event RecipeLoaded() Implements IRecipeSvc.RecipeLoaded

#Region "Public Recipe Functions"
    Public Sub New()

        _fileIoRetryCount = CInt(_settings("FileIoRetryCount"))
        _fileIoRetryInterval = CInt(_settings("FileIoRetryInterval"))
        _usbDetect = DirectCast(Locator.Current.GetService(GetType(UsbDetect)), UsbDetect)
        ' Runs one USB check when the service is created; every USB method below checks again
        ' before it uses DriveLetter.
        _usbDetect.CheckUsb()
    End Sub

    ' --------------------------------------------------------------------------
    ' Get Recipe from file 
    ' --------------------------------------------------------------------------
    Function GetRecipe(ByVal fileName As String, ByVal fileLocation As String) As Object Implements IRecipeSvc.GetRecipe
        ' A file that does not exist is not an error: the loop returns this Recipe with no fields
        ' filled in.
        Dim OutputRecipe As New Recipe()

        'Read XML file using XmlReader and fill data to Recipe object
        For n As Integer = 1 To _fileIoRetryCount
            ' Only IOException is retried. A value that CBool, CSng or CInt cannot convert throws
            ' on the first attempt, with no retry and no log here.
            Try
                ' Built inside the loop, so each retry opens the file from the start with a new
                ' reader.
                Dim filePath As String = Path.Combine(fileLocation, _AddFileExtension(fileName))
                If File.Exists(filePath) Then
                    Using xmlRdr As XmlReader = XmlReader.Create(filePath, New XmlReaderSettings())
                        With xmlRdr
                            If .ReadToFollowing("Recipe") Then
                                .GetAttribute("VersionNumber")
                                .GetAttribute("FileName")
                            End If

                            ' The element is skipped and its value is not used. The zone loop
                            ' always runs to SYSTEM_MAX_ZONES_MINUS_ONE.
                            If .ReadToFollowing("NumberOfZones") Then .Read()

                            ' ReadToFollowing only moves forward. These reads must keep the same
                            ' order in which SaveRecipe writes the elements, or a later element is
                            ' skipped over and that field keeps its default.
                            If .ReadToFollowing("Flag8_16mm") Then
                                ' Read moves from the start tag to its text node, whose Value
                                ' holds the element's content.
                                .Read()
                                OutputRecipe.Flag8_16mm = CBool(.Value)
                            End If

                            If .ReadToFollowing("Name") Then
                                .Read()
                                OutputRecipe.Name = .Value
                            End If

                            For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
                                ' Each search runs forward through the whole document, not just
                                ' the current Zone. If a zone has no HoldA, the next zone's HoldA
                                ' is read into this index and the rest shift. A missing element at
                                ' the end leaves the reader at end of file, so all later fields
                                ' stay at defaults.
                                .ReadToFollowing("Zone")
                                If .ReadToFollowing("EnableA") Then
                                    .Read()
                                    OutputRecipe.EnableA(i) = CBool(.Value)
                                End If
                                If .ReadToFollowing("HoldA") Then
                                    .Read()
                                    OutputRecipe.HoldA(i) = CBool(.Value)
                                End If
                                If .ReadToFollowing("DistA") Then
                                    .Read()
                                    OutputRecipe.DistA(i) = CSng(.Value)
                                End If
                                If .ReadToFollowing("FRV_PctA") Then
                                    .Read()
                                    OutputRecipe.FrvPctA(i) = CInt(.Value)
                                End If
                                If .ReadToFollowing("EnableB") Then
                                    .Read()
                                    OutputRecipe.EnableB(i) = CBool(.Value)
                                End If
                                If .ReadToFollowing("HoldB") Then
                                    .Read()
                                    OutputRecipe.HoldB(i) = CBool(.Value)
                                End If
                                If .ReadToFollowing("DistB") Then
                                    .Read()
                                    OutputRecipe.DistB(i) = CSng(.Value)
                                End If
                                If .ReadToFollowing("FRV_PctB") Then
                                    .Read()
                                    OutputRecipe.FrvPctB(i) = CInt(.Value)
                                End If

                                If .ReadToFollowing("OpenCalibrate") Then
                                    .Read()
                                    OutputRecipe.OpenCalibrate(i) = CInt(.Value)
                                End If
                                If .ReadToFollowing("CloseCalibrate") Then
                                    .Read()
                                    OutputRecipe.CloseCalibrate(i) = CInt(.Value)
                                End If
                            Next
                        End With
                    End Using
                End If
                ' Reached on success and when the file is missing. Either way this leaves the
                ' retry loop.
                Return OutputRecipe
            Catch ex As IOException
                ' With a count of 3 and an interval of 500, the first two IOExceptions each sleep
                ' 500 ms, and the third is logged and rethrown to the caller.
                If n = _fileIoRetryCount Then
                    Me.Log().ErrorException("Failed getting recipe from file!", ex)
                    Throw
                Else
                    Thread.Sleep(_fileIoRetryInterval)
                End If
            End Try
        Next
        ' Reached only when the retry count is zero or negative, since every attempt either
        ' returns or throws on its last try.
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds .xml only when the name has no extension at all. Mix1 becomes Mix1.xml, while Mix1.rcp
    ''' and Mix.v2 are kept as they are because Path.GetExtension finds .rcp and .v2.
    ''' </summary>
    Private Function _AddFileExtension(ByVal fileName As String) As String
        Dim fileExt As String = Path.GetExtension(fileName)
        If String.IsNullOrEmpty(fileExt) Then
            fileName += ".xml"
        End If

        Return fileName
    End Function

    ' --------------------------------------------------------------------------
    ' Save Recipe to file
    ' --------------------------------------------------------------------------
    Sub SaveRecipe(ByVal recipeToSave As Object, ByVal fileName As String, ByVal fileLocation As String) Implements IRecipeSvc.SaveRecipe
        'Convert generic to Recipe type
        Dim NewRecipe As Recipe = DirectCast(recipeToSave, Recipe)
        ' Same retry scheme as GetRecipe: only IOException is retried, and it is rethrown after
        ' the last attempt.
        For n As Integer = 1 To _fileIoRetryCount
            Try
                'Write Recipe object to file using XmlWriter
                Dim Settings As New XmlWriterSettings()
                Settings.Indent = True
                Settings.Encoding = System.Text.Encoding.UTF8
                ' Three spaces per level. It has no effect on reading, because GetRecipe finds
                ' elements by name.
                Settings.IndentChars = "   "

                ' Creating the folder first lets a save go to a new USB or disk location without a
                ' separate setup step.
                If Not Directory.Exists(fileLocation) Then
                    Directory.CreateDirectory(fileLocation)
                End If

                ' XmlWriter.Create replaces an existing file of the same name, so saving under an
                ' existing name overwrites that recipe.
                Using out As XmlWriter = XmlWriter.Create(Path.Combine(fileLocation, _AddFileExtension(fileName)), Settings)
                    With out
                        ' True writes standalone="yes" in the XML declaration.
                        .WriteStartDocument(True)
                        .WriteStartElement("Recipe")
                        .WriteAttributeString("VersionNumber", "1.0")
                        ' Keeps only the part after the last backslash. For sub\Mix1 this is Mix1.
                        ' With no backslash, LastIndexOf gives -1, so the substring starts at 0
                        ' and the whole name is kept.
                        .WriteAttributeString("FileName", fileName.Substring(fileName.LastIndexOf("\") + 1))
                        ' Always 0. GetRecipe skips this value.
                        .WriteElementString("NumberOfZones", CStr(0))
                        ' CStr of a Boolean gives True or False, which CBool in GetRecipe converts
                        ' back.
                        .WriteElementString("Flag8_16mm", CStr(NewRecipe.Flag8_16mm))
                        .WriteElementString("Name", NewRecipe.Name)

                        For ZoneIndex As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
                            .WriteStartElement("Zone")
                            ' Zone names are 1-based: index 0 is written as "1". GetRecipe does
                            ' not read this attribute and relies on element order.
                            .WriteAttributeString("Name", CStr((ZoneIndex + 1)))
                            .WriteElementString("EnableA", CStr(NewRecipe.EnableA(ZoneIndex)))
                            .WriteElementString("HoldA", CStr(NewRecipe.HoldA(ZoneIndex)))
                            .WriteElementString("DistA", CStr(NewRecipe.DistA(ZoneIndex)))
                            .WriteElementString("FRV_PctA", CStr(NewRecipe.FrvPctA(ZoneIndex)))
                            .WriteElementString("EnableB", CStr(NewRecipe.EnableB(ZoneIndex)))
                            .WriteElementString("HoldB", CStr(NewRecipe.HoldB(ZoneIndex)))
                            .WriteElementString("DistB", CStr(NewRecipe.DistB(ZoneIndex)))
                            .WriteElementString("FRV_PctB", CStr(NewRecipe.FrvPctB(ZoneIndex)))
                            .WriteElementString("OpenCalibrate", CStr(NewRecipe.OpenCalibrate(ZoneIndex)))
                            .WriteElementString("CloseCalibrate", CStr(NewRecipe.CloseCalibrate(ZoneIndex)))
                            .WriteEndElement()
                        Next

                        .WriteEndElement()
                        .WriteEndDocument()
                        .Flush()
                        .Close()
                    End With
                End Using
                ' Leaves the retry loop after a successful write, so the file is written once.
                Return
            Catch ex As IOException
                If n = _fileIoRetryCount Then
                    Me.Log().ErrorException("Failed saving recipe to file!", ex)
                    Throw
                Else
                    Thread.Sleep(_fileIoRetryInterval)
                End If
            End Try
        Next
    End Sub

    Public Function GetActiveRecipeName() As String Implements IRecipeSvc.GetActiveRecipeName
        Dim schedulerService As ISchedulerSvc = Locator.Current.GetService(Of ISchedulerSvc)()
        ' The service is looked up on every call rather than kept in a field.
        Return schedulerService.ActiveRecipe.Name

    End Function

#Region "Updating Names"

    Public Sub UpdateActiveRecipeName(newName As String) Implements IRecipeSvc.UpdateActiveRecipeName
        Try
            Dim schedulerService As ISchedulerSvc = Locator.Current.GetService(Of ISchedulerSvc)()
            Dim activeRecipe As Recipe = schedulerService.ActiveRecipe
            activeRecipe.Name = newName
            ' The recipe is read, renamed and assigned back, so the new name reaches the scheduler
            ' through its setter whether or not ActiveRecipe hands out a copy.
            schedulerService.ActiveRecipe = activeRecipe
        Catch ex As Exception
            Me.Log().ErrorException("Failed updating active recipe name!", ex)
        End Try
    End Sub

    Public Sub UpdateRecipeNameOnMold(index As Integer, newName As String) Implements IRecipeSvc.UpdateRecipeNameOnMold
        Try
            Dim schedulerService As ISchedulerSvc = Locator.Current.GetService(Of ISchedulerSvc)()
            ' The index goes straight to the scheduler's indexer. An index outside its range
            ' throws, and the catch below logs it.
            Dim moldRecipe As Recipe = schedulerService(index)
            moldRecipe.Name = newName
            schedulerService(index) = moldRecipe
        Catch ex As Exception
            Me.Log().ErrorException("Failed updating recipe name on mold!", ex)
        End Try
    End Sub

    Public Sub UpdateRecipeNameOnUsb(ByVal recipeName As String, ByVal newName As String, Optional ByVal deleteOriginal As Boolean = True, Optional ByVal directoryToRenameFrom As String = "") Implements IRecipeSvc.UpdateRecipeNameOnUsb
        Try
            'Make sure we have a USB drive still connected
            If Not _usbDetect.CheckUsb Then Return
            ' Path.Combine skips the empty default, so with no subfolder this is the Recipes
            ' folder at the drive root.
            Dim targetDirectory As String = Path.Combine(_usbDetect.DriveLetter, "Recipes", directoryToRenameFrom)
            _UpdateRecipeOnMedia(recipeName, newName, targetDirectory, deleteOriginal)
        Catch ex As Exception
            Me.Log().ErrorException("Failed updating recipe name on USB!", ex)
        End Try
    End Sub

    Public Sub UpdateRecipeNameOnDisk(recipeName As String, newName As String, Optional deleteOriginal As Boolean = True) Implements IRecipeSvc.UpdateRecipeNameOnDisk
        Try
            _UpdateRecipeOnMedia(recipeName, newName, RecipePath, deleteOriginal)
        Catch ex As Exception
            Me.Log().ErrorException("Failed updating recipe name on disk!", ex)
        End Try
    End Sub

    Private Sub _UpdateRecipeOnMedia(ByVal recipeName As String, ByVal newName As String, ByVal recipesPath As String, Optional ByVal deleteOriginal As Boolean = False)
        ' Adds .xml to the name unconditionally. A name that already ends in .xml would look for a
        ' file ending .xml.xml.
        Dim filePath As String = Path.Combine(recipesPath, recipeName + ".xml")
        If File.Exists(filePath) Then
            ' Passing the name with .xml makes _AddFileExtension leave it alone. SaveRecipe then
            ' adds .xml to newName, so renaming Mix1 to Mix2 reads Mix1.xml and writes Mix2.xml
            ' with its Name set to Mix2.
            Dim mediaRecipe As Recipe = CType(GetRecipe(recipeName + ".xml", recipesPath), Recipe)
            mediaRecipe.Name = newName
            ' The new file is saved before the original is deleted, so a failed save leaves the
            ' original in place. A new name that differs only in letter case is the same file.
            SaveRecipe(mediaRecipe, newName, recipesPath)
            If deleteOriginal AndAlso Not String.Equals(recipeName, newName, StringComparison.OrdinalIgnoreCase) Then File.Delete(filePath)
        End If
    End Sub

#End Region

    Public Function GetUserSetting(ByVal settingName As String) As Object Implements IRecipeSvc.GetUserSetting
        Try
            ' Failures, such as a lookup that throws, are logged and turned into Nothing.
            ' RecipeNameMaximumLength depends on this.
            Return _settings.Item(settingName)
        Catch ex As Exception
            Dim message As String = String.Format("Failed getting user setting '{0}'", settingName)
            Me.Log().ErrorException(message, ex)
            Return Nothing
        End Try
    End Function

    Public Sub SetUserSetting(ByVal settingName As String, ByVal settingValue As Object) Implements IRecipeSvc.SetUserSetting
        Try
            ' The value is saved before the event is raised, so handlers read what was persisted.
            ' If Save throws, the event is not raised, although the new value has already been
            ' assigned in memory.
            _settings.Item(settingName) = settingValue
            _settings.Save()
            RaiseEvent SettingsChanged()
        Catch ex As Exception
            Me.Log().ErrorException("Failed saving user setting!", ex)
        End Try
    End Sub

    Private Function _GetRecipeName(ByVal rec As Byte()) As String
        Dim name As String = String.Empty
        For n As Integer = 0 To 32
            If Convert.ToChar(rec(n)) = "" + Char.MinValue Then Exit For
            name = name + Convert.ToChar(rec(n))
        Next
        Return name
    End Function

    Public Function GetRecipeNamesFromMold() As IEnumerable(Of FileExplorerItem) Implements IRecipeSvc.GetRecipeNamesFromMold
        'Default this value to false. Will be enabled once we see a valid recipe name when reading the controls on our mold.
        MoldRecipeIsEnabled = False
        Dim result As New List(Of FileExplorerItem)
        Try
            Dim schedulerService As ISchedulerSvc = Locator.Current.GetService(Of ISchedulerSvc)()

            For i As Integer = 0 To SYSTEM_JBRECIPE_COUNT - 1
                ' Trim makes a name of only spaces count as an empty slot.
                Dim recipeName As String = schedulerService(i).Name.Trim
                If recipeName.Length > 0 Then
                    result.Add(New FileExplorerItem(recipeName, "", "", FileExplorerItemType.Recipe))
                    MoldRecipeIsEnabled = True
                Else
                    result.Add(New FileExplorerItem("<none>", "", "", FileExplorerItemType.Recipe))
                End If
            Next
        Catch ex As Exception
            ' Items added before the failure are still returned, so after an exception the list
            ' can be shorter than the slot count.
            Me.Log().ErrorException("Failed gettting recipe names from mold!", ex)
        End Try

        Return result
    End Function

    Public Function GetRecipeNamesFromUsb() As IEnumerable(Of FileExplorerItem) Implements IRecipeSvc.GetRecipeNamesFromUsb
        Dim result As New List(Of FileExplorerItem)
        Try
            'Get Recipe File List   
            If Not _usbDetect.CheckUsb Then Return New List(Of FileExplorerItem)
            Dim recipesPath As String = Path.Combine(_usbDetect.DriveLetter, "Recipes")
            If Not Directory.Exists(recipesPath) Then Return New List(Of FileExplorerItem)
            ' The cast works because GetRecipesFromMedia builds its result as a List.
            result = CType(GetRecipesFromMedia(recipesPath), List(Of FileExplorerItem))
        Catch ex As Exception
            Me.Log().ErrorException("Failed gettting recipe names from USB!", ex)
        End Try
        Return result
    End Function

    Public Function GetRecipeNamesFromDisk() As IEnumerable(Of FileExplorerItem) Implements IRecipeSvc.GetRecipeNamesFromDisk
        Dim result As New List(Of FileExplorerItem)
        Try
            'Get Recipe File List   
            Dim recipesPath As String = RecipePath
            If Not Directory.Exists(recipesPath) Then Return New List(Of FileExplorerItem)
            result = CType(GetRecipesFromMedia(recipesPath), List(Of FileExplorerItem))
        Catch ex As Exception
            Me.Log().ErrorException("Failed gettting recipe names from disk!", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    '''     Returns a list of recipe names in file explorer from the receipe path in media
    ''' </summary>
    ''' <param name="recipesPath">The path of the recipes to grab from file explorer</param>
    ''' <param name="includeDirectories">Directories are sometimes excluded for forms that copy and save recipes</param>
    ''' <returns>A list of recipe names from the selected media</returns>
    Public Function GetRecipesFromMedia(ByVal recipesPath As String, Optional ByVal includeDirectories As Boolean = False) As IEnumerable(Of FileExplorerItem) Implements IRecipeSvc.GetRecipesFromMedia
        If Not Directory.Exists(recipesPath) Then
            Directory.CreateDirectory(recipesPath)
        End If
        ' Searches only the folder itself, not subfolders. Item names include the .xml extension,
        ' while the delete and rename helpers add .xml to the name they are given.
        Dim fi As IEnumerable(Of String) = Directory.EnumerateFiles(recipesPath, "*.xml", SearchOption.TopDirectoryOnly)
        Dim query = From filepath In fi
            Let f = New IO.FileInfo(filepath)
            Select New FileExplorerItem(f.Name, f.LastWriteTime.ToString(), f.DirectoryName, FileExplorerItemType.Recipe)

        ' Materialising the query reads each file's details once, so the caller gets a fixed
        ' snapshot rather than a query that rescans the folder each time it is enumerated.
        Return New List(Of FileExplorerItem)(query)

    End Function

#Region "Deleting Recipes"

    Public Sub DeleteRecipeFromMold(recipeIndex As Integer) Implements IRecipeSvc.DeleteRecipeFromMold
        Try
            Dim schedulerService As ISchedulerSvc = Locator.Current.GetService(Of ISchedulerSvc)()
            ' Clearing a slot stores a newly constructed Recipe rather than removing the slot, so
            ' the slot count stays the same.
            schedulerService(recipeIndex) = New Recipe()
        Catch ex As Exception
            Me.Log().ErrorException("Failed deleting recipe from mold!", ex)
        End Try
    End Sub

    Public Sub DeleteRecipeFromUsb(ByVal recipeName As String, Optional ByVal directoryToDeleteFrom As String = "") Implements IRecipeSvc.DeleteRecipeFromUsb
        Try
            'Make sure we have a USB drive still connected
            If Not _usbDetect.CheckUsb Then Return
            ' An empty directoryToDeleteFrom means the Recipes folder at the drive root.
            Dim targetDirectory As String = Path.Combine(_usbDetect.DriveLetter, "Recipes", directoryToDeleteFrom)
            _DeleteRecipeOnMedia(recipeName, targetDirectory)
        Catch ex As Exception
            Me.Log().ErrorException("Failed deleting recipe from USB!", ex)
        End Try
    End Sub

    Public Sub DeleteRecipeFromDisk(ByVal recipeName As String) Implements IRecipeSvc.DeleteRecipeFromDisk
        Try
            _DeleteRecipeOnMedia(recipeName, RecipePath)
        Catch ex As Exception
            Me.Log().ErrorException("Failed deleting recipe from disk!", ex)
        End Try
    End Sub

    Private Sub _DeleteRecipeOnMedia(ByVal recipeName As String, ByVal recipesPath As String)
        Dim filePath As String = Path.Combine(recipesPath, recipeName + ".xml")
        ' A missing file is ignored without any error or log.
        If File.Exists(filePath) Then
            File.Delete(filePath)
        End If
    End Sub
#End Region

#End Region

#Region "Public Properties"

    Private _recipePath As String = Nothing
    ReadOnly Property RecipePath As String
        Get
            ' Built once on first use from the scheduler's DataPath and then cached, so a later
            ' change to DataPath is not picked up by this instance.
            If _recipePath Is Nothing Then
                _recipePath = Path.Combine(Locator.Current.GetService(Of ISchedulerSvc)().DataPath, "Recipes")
            End If
            Return _recipePath
        End Get
    End Property

    ReadOnly Property RecipeNameMaximumLength As Integer Implements IRecipeSvc.RecipeNameMaximumLength
        Get
            ' The setting is converted on every read; a failed setting lookup gives 0.
            Return CInt(Me.GetUserSetting("RecipeNameMaxLength"))
        End Get
    End Property

#End Region

End Class
