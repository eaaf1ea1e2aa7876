' Manages mold maps, which are XML layout files kept in a Molds folder under the scheduler's data
' path and, optionally, in a Molds folder on a detected USB drive. The active map is loaded lazily
' on the first read of ActiveMap, using the name stored in the user setting moldFileName. If that
' fails it falls back to DefaultMoldMap.xml, and then to a map built in memory. ActivateMap swaps
' the active map and writes that setting back. Each change of the active map bumps SerialNumber,
' and all such changes except the one in SaveMap raise MoldChanged. Each USB operation re-checks
' the drive through UsbDetect before touching files.
Imports RALBETO.Framework.Core
Imports RALBETO.Framework.Core.UI
Imports Splat
Imports MessageBox = RALBETO.Framework.Core.UI.MessageBox

Public Class MoldMapSvc
    Implements IMoldMapSvc

    Public Event MoldChanged As IMoldMapSvc.MoldChangedEventHandler Implements IMoldMapSvc.MoldChanged

    Private WithEvents _usbDetect As UsbDetect
    ''' <summary>
    ''' Crée une instance de <c>MoldMapSvc</c>
    ''' </summary>
    Sub New()
        ' The USB detector is resolved from the Splat service locator and checked once here, so
        ' that its drive state is current before any USB listing or load is requested.
        _usbDetect = _
            DirectCast(Locator.Current.GetService(GetType(UsbDetect)), UsbDetect)
        'Permet de s'assurer d'avoir un état d'USB correcte à l'ouverture de l'application
        _usbDetect.CheckUsb()
    End Sub

    ''' <summary>
    ''' Chargement du fichier Mold
    ''' </summary>
    ''' <returns></returns>
    ReadOnly Property ActiveMap As MoldMapFile Implements IMoldMapSvc.ActiveMap
        Get
            ' Once MapFile is set, the getter returns it without reloading, raising the event or
            ' changing SerialNumber; only the first read, or a read after MapFile was set to
            ' Nothing, does the load below.
            If MapFile IsNot Nothing Then Return MapFile

            Dim moldName As String = CStr(DirectCast(Locator.Current.GetService(GetType(IRecipeSvc)), IRecipeSvc).GetUserSetting("moldFileName"))
            MapFile = New MoldMapFile()
            Dim moldFilePath = Me.MoldPath
            ' The stored name is saved without its extension (see ActivateMap), so ".xml" is
            ' appended here.
            If Not MapFile.Load(moldName + ".xml", moldFilePath) Then
                If Not MapFile.Load("DefaultMoldMap.xml", moldFilePath) Then
                    MapFile.Name = "DefaultMoldMap.xml"
                    Try
                        MapFile.SetImageFile("CurrentImage.jpg", moldFilePath)
                    Catch ex As Exception
                        MapFile.SetToDefaultImage()
                    End Try
                End If
                ' The zone count and nozzle reset are applied only when the user's map was not
                ' found, whether the default file loaded or the in-memory fallback was built; a
                ' user map that loads is used as stored.
                Me.MapFile.Count = SystemConnectedZones
                MoldMapSourceHelper.ResetNozzleLocations(Me.MapFile, Nothing)

            End If
            _serialNumber += 1
            ' MapFile is already assigned at this point, so Name's call back into ActiveMap
            ' returns it directly instead of loading again.
            RaiseEvent MoldChanged(Name)


            Return MapFile
        End Get
    End Property

    ''' <summary>
    ''' Chargement du fichier Mold par defaut
    ''' </summary>
    ''' <returns></returns>
    Public Function LoadDefaultActiveMap() As MoldMapFile Implements IMoldMapSvc.LoadDefaultActiveMap

        ' Unlike ActiveMap, this always replaces the current map. It does not touch the
        ' moldFileName setting, so the next lazy load after a restart still tries the user's
        ' stored map first.
        MapFile = New MoldMapFile()
        Dim moldFilePath = Me.MoldPath
        If Not MapFile.Load("DefaultMoldMap.xml", moldFilePath) Then
            MapFile.Name = "DefaultMoldMap.xml"
            Try
                MapFile.SetImageFile("CurrentImage.jpg", moldFilePath)
            Catch ex As Exception
                MapFile.SetToDefaultImage()
            End Try
        End If
        ' The count and nozzle reset run even when DefaultMoldMap.xml loaded from disk, unlike the
        ' fallback path in ActiveMap.
        Me.MapFile.Count = SystemConnectedZones
        MoldMapSourceHelper.ResetNozzleLocations(Me.MapFile, Nothing)

        _serialNumber += 1
        RaiseEvent MoldChanged(Name)

        Return MapFile


    End Function
    Public Property MapFile As MoldMapFile Implements IMoldMapSvc.MapFile

    Private _moldPath As String = Nothing

    ''' <summary>
    ''' Path du dossier mold
    ''' </summary>
    ''' <returns></returns>
    ReadOnly Property MoldPath As String Implements IMoldMapSvc.MoldPath
        Get
            ' Built once from the scheduler's DataPath and cached; later changes to DataPath are
            ' not picked up.
            If _moldPath Is Nothing Then _moldPath = IO.Path.Combine(Locator.Current.GetService(Of ISchedulerSvc)().DataPath, "Molds")
            Return _moldPath
        End Get
    End Property

    ''' <summary>
    ''' Carte de Mold disponible sur le disque
    ''' </summary>
    ''' <returns></returns>
    ReadOnly Property AvailableMaps As String() Implements IMoldMapSvc.AvailableMaps
        Get
            ' Only maps are listed: a name like "a.xml.bak" does not match.
            Dim path As String() = IO.Directory.GetFiles(MoldPath, "*.xml")
            Dim fileNames = New List(Of String)()
            ' All entries share one directory, so sorting the full paths orders the result by file
            ' name before the extensions are stripped.
            Array.Sort(path)
            For Each file In path
                fileNames.Add(IO.Path.GetFileNameWithoutExtension(file))
            Next
            Return fileNames.ToArray()
        End Get
    End Property

    ''' <summary>
    ''' Carte de Mold disponible sur un USB attaché
    ''' </summary>
    ''' <returns></returns>
    ReadOnly Property AvailableMapsFromUsb As String() Implements IMoldMapSvc.AvailableMapsFromUsb
        Get
            ' Returns Nothing rather than an empty array when there is no drive or no Molds
            ' folder, so callers must check for Nothing before iterating.
            If Not _usbDetect.CheckUsb() Then
                Return Nothing
            End If
            Dim MoldUsbPath As String = IO.Path.Combine(_usbDetect.DriveLetter, "Molds")
            If Not IO.Directory.Exists(MoldUsbPath) Then
                Return Nothing
            End If
            Dim path As String() = IO.Directory.GetFiles(MoldUsbPath, "*.xml")
            Dim fileNames As New List(Of String)()
            Array.Sort(path)
            For Each file In path
                fileNames.Add(IO.Path.GetFileNameWithoutExtension(file))
            Next
            Return fileNames.ToArray()
        End Get
    End Property

    ''' <summary>
    ''' Nom du fichier de Mold
    ''' </summary>
    ''' <returns></returns>
    ReadOnly Property Name As String Implements IMoldMapSvc.Name
        Get
            ' Reading Name goes through ActiveMap and therefore can trigger the first lazy load of
            ' the map.
            Return ActiveMap.Name
        End Get
    End Property

    ''' <summary>
    ''' Incremented on the first lazy load, on LoadDefaultActiveMap, on ActivateMap and when SaveMap
    ''' overwrites the active map, so a caller can compare values to see that the active map
    ''' changed.
    ''' </summary>
    Private _serialNumber As Integer = 0
    ''' <summary>
    ''' Compteur d’activation du fichier de Mold
    ''' </summary>
    ''' <returns></returns>
    ReadOnly Property SerialNumber As Integer Implements IMoldMapSvc.SerialNumber
        Get
            Return _serialNumber
        End Get
    End Property


#Region "Methodes publiques Productions"
    ''' <summary>
    ''' Format string for the mismatch dialog in CheckMoldCount: {0} map name, {1} active nozzle
    ''' count, {2} recipe name, {3} enabled zones, {4} map name again.
    ''' </summary>
    Private _msgCheckMold As String

    Public Property MsgCheckMold As String Implements IMoldMapSvc.MsgCheckMold
        Set(value As String)
            _msgCheckMold = value
        End Set
        Get
            Return _msgCheckMold
        End Get
    End Property
    ''' <summary>
    ''' Vérification de la conformité d’un fichier de Mold par rapport à la recette active.
    ''' </summary>
    ''' <param name="MoldMapName">Nom du fichier de Mold</param>
    ''' <returns><c>soit TRUE pour utiliser le fichier de Mold même s’il y a des différences, soit FALSE</c></returns>
    Public Function CheckMoldCount(MoldMapName As String) As Boolean Implements IMoldMapSvc.CheckMoldCount
        ' A map that cannot be loaded is not treated as a mismatch, so the method returns True for
        ' it.
        Dim MoldMap = LoadMap(MoldMapName)
        If MoldMap IsNot Nothing Then

            Dim recipe As Recipe = Locator.Current.GetService(GetType(ISchedulerSvc)).ActiveRecipe

            ' Example: a map with 12 active nozzles against a recipe with 10 enabled zones shows
            ' the Yes/No dialog; No returns False, Yes returns True. Equal counts return True
            ' without a dialog.
            If MoldMap.ActiveNozzleCount <> Locator.Current.GetService(GetType(ISchedulerSvc)).ActiveRecipe.GetNumberOfEnableZones Then
                Dim result As System.Windows.Forms.DialogResult = MessageBox.Show(String.Format(_msgCheckMold, MoldMap.Name, MoldMap.ActiveNozzleCount, recipe.Name, recipe.GetNumberOfEnableZones, MoldMap.Name), System.Windows.Forms.MessageBoxButtons.YesNo)
                If result = System.Windows.Forms.DialogResult.No Then
                    Return False
                End If
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Activation du fichier de Mold
    ''' </summary>
    ''' <param name="name">Nom du fichier Mold sans l’extension</param>
    ''' <returns></returns>
    Public Function ActivateMap(name As String) As Boolean Implements IMoldMapSvc.ActivateMap
        Dim moldMap = LoadMap(name)
        ' On a failed load the current map, the counter and the setting stay unchanged.
        If moldMap Is Nothing Then Return False
        MapFile = moldMap
        _serialNumber += 1
        ' Saving the name without extension is what lets the next lazy load in ActiveMap find this
        ' map again.
        DirectCast(Locator.Current.GetService(GetType(IRecipeSvc)), IRecipeSvc).SetUserSetting("moldFileName", IO.Path.GetFileNameWithoutExtension(MapFile.Name))
        RaiseEvent MoldChanged(name)
        Return True
    End Function

    Public Function GetMapDate(name As String) As Date Implements IMoldMapSvc.GetMapDate
        Dim MapPath = IO.Path.Combine(MoldPath, name & ".xml")
        ' File.GetCreationTime does not throw for a missing file; it returns a fixed placeholder
        ' time instead.
        Return IO.File.GetCreationTime(MapPath)
    End Function

    Public Function LoadMap(name As String) As MoldMapFile Implements IMoldMapSvc.LoadMap
        Dim moldMap As New MoldMapFile()
        If Not moldMap.Load(name & ".xml", MoldPath) Then
            Return Nothing
        End If
        Return moldMap
    End Function

    Public Function LoadMapFromUsb(name As String) As MoldMapFile Implements IMoldMapSvc.LoadMapFromUsb
        If Not _usbDetect.CheckUsb() Then
            Return Nothing
        End If
        Dim MoldUsbPath As String = IO.Path.Combine(_usbDetect.DriveLetter, "Molds")
        If Not IO.Directory.Exists(MoldUsbPath) Then
            Return Nothing
        End If
        Dim moldMap As New MoldMapFile()
        ' Only the name is passed to LoadFromUsb; the drive and folder checks above only decide
        ' whether it is called.
        If Not moldMap.LoadFromUsb(name) Then
            Return Nothing
        End If
        Return moldMap
    End Function


    Public Function SaveMap(moldMap As MoldMapFile) As Boolean Implements IMoldMapSvc.SaveMap
        If String.IsNullOrWhiteSpace(moldMap.Name) Then
            Return False
        End If
        Dim saved As Boolean = moldMap.Save(MoldPath)
        ' And evaluates both sides, so ActiveMap.Name is read even when the save failed, which can
        ' trigger the first lazy load.
        If saved And moldMap.Name = ActiveMap.Name Then
            ' When the saved map is the active one, MapFile is replaced by a new MoldMapFile built
            ' from it and the counter is bumped, but MoldChanged is not raised.
            MapFile = New MoldMapFile(moldMap)
            _serialNumber += 1
        End If
        Return saved
    End Function

    Public Function SaveMapToDisk(moldMap As MoldMapFile) As Boolean Implements IMoldMapSvc.SaveMapToDisk
        Return SaveMap(moldMap)
    End Function

    ''' <summary>
    ''' Sauvegarde du fichier de Mold sur l’USB
    ''' </summary>
    ''' <param name="moldMap">Fichier de Mold a sauvegarder</param>
    ''' <returns></returns>
    Public Function SaveMapToUsb(moldMap As MoldMapFile) As Boolean Implements IMoldMapSvc.SaveMapToUsb
        If String.IsNullOrWhiteSpace(moldMap.Name) Then
            Return False
        End If
        If Not _usbDetect.CheckUsb() Then
            Return False
        End If
        Dim MoldUsbPath As String = IO.Path.Combine(_usbDetect.DriveLetter, "Molds")
        If Not IO.Directory.Exists(MoldUsbPath) Then
            Return False
        End If
        Return moldMap.Save(MoldUsbPath)
    End Function

    Public Function DeleteMapDisk(name As String) As Boolean Implements IMoldMapSvc.DeleteMapDisk
        If Not IO.Directory.Exists(MoldPath) Then
            Return False
        End If
        Dim path = IO.Path.Combine(MoldPath, name & ".xml")
        Try
            ' A file that is already absent counts as a successful delete.
            If Not IO.File.Exists(path) Then
                Return True
            End If
            ' File.Delete throws on a read-only file, so the attribute is cleared first; any
            ' failure returns False.
            FileHelpers.RemoveReadOnly(path)
            IO.File.Delete(path)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Function DeleteMapUsb(name As String) As Boolean Implements IMoldMapSvc.DeleteMapUsb
        If Not _usbDetect.CheckUsb() Then
            Return False
        End If
        Dim MoldUsbPath As String = IO.Path.Combine(_usbDetect.DriveLetter, "Molds")
        If Not IO.Directory.Exists(MoldUsbPath) Then
            Return False
        End If
        Dim path = IO.Path.Combine(MoldUsbPath, name & ".xml")
        Try
            If Not IO.File.Exists(path) Then
                Return True
            End If
            FileHelpers.RemoveReadOnly(path)
            IO.File.Delete(path)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Function RenameMapDisk(oldName As String, newName As String) As Boolean Implements IMoldMapSvc.RenameMapDisk
        ' Unlike delete, a missing source file makes the rename fail.
        If Not IO.Directory.Exists(MoldPath) Then
            Return False
        End If
        'Verification existence du fichier
        Dim oldPath = IO.Path.Combine(MoldPath, oldName & ".xml")
        If Not IO.File.Exists(oldPath) Then
            Return False
        End If
        Dim newPath = IO.Path.Combine(MoldPath, newName & ".xml")
        Try
            ' Clearing read-only on both paths lets the delete of an existing target and the move
            ' itself go through.
            FileHelpers.RemoveReadOnly(oldPath, newPath)
            If IO.File.Exists(newPath) AndAlso Not String.Equals(oldPath, newPath, StringComparison.OrdinalIgnoreCase) Then
                ' File.Move throws if the target exists, so an existing file with the new name is
                ' replaced. A new name that differs only in letter case is the layout's own file.
                IO.File.Delete(newPath)
            End If
            IO.File.Move(oldPath, newPath)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Function RenameMapUsb(oldName As String, newName As String) As Boolean Implements IMoldMapSvc.RenameMapUsb
        If Not _usbDetect.CheckUsb() Then
            Return False
        End If
        Dim MoldUsbPath As String = IO.Path.Combine(_usbDetect.DriveLetter, "Molds")
        If Not IO.Directory.Exists(MoldUsbPath) Then
            Return False
        End If
        'Verification existence du fichier
        Dim oldPath = IO.Path.Combine(MoldUsbPath, oldName & ".xml")
        If Not IO.File.Exists(oldPath) Then
            Return False
        End If
        Dim newPath = IO.Path.Combine(MoldUsbPath, newName & ".xml")
        Try
            FileHelpers.RemoveReadOnly(oldPath, newPath)
            ' Same rule as RenameMapDisk: an existing file with the new name is deleted first,
            ' unless it differs only in letter case, in which case it is the file being renamed.
            If IO.File.Exists(newPath) AndAlso Not String.Equals(oldPath, newPath, StringComparison.OrdinalIgnoreCase) Then
                IO.File.Delete(newPath)
            End If
            IO.File.Move(oldPath, newPath)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


#End Region


End Class
