''' <summary>
''' Layouts are kept in two stores, disk and USB; listing, loading, renaming, saving and deleting
''' each have a separate member per store.
''' </summary>
Public Interface IMoldMapSvc
    ''' <summary>
    ''' Listes des moules disponibles
    ''' </summary>
    ReadOnly Property AvailableMaps() As String()

    ''' <summary>
    ''' Listes des mapMoulds disponibles depuis USB
    ''' </summary>
    ReadOnly Property AvailableMapsFromUsb() As String()


    ''' <summary>
    ''' Le moule actuellement actif
    ''' </summary>
    ReadOnly Property ActiveMap() As MoldMapFile

    ''' <summary>
    ''' Charge le moule par défaut actif
    ''' </summary>
    Function LoadDefaultActiveMap() As MoldMapFile


    ReadOnly Property Name() As String

    ReadOnly Property SerialNumber() As Integer

    Property MsgCheckMold() As String

    ''' <summary>
    ''' Check if the number of valve used in the recipe match with the mapMold
    ''' </summary>
    ''' <returns></returns>
    Function CheckMoldCount(ByVal name As String) As Boolean


    ''' <summary>   ''' Active le moule dont le nom est fourni.    ''' </summary>
    Function ActivateMap(ByVal name As String) As Boolean

    ''' <summary>Supprime  le moule dont le nom est fourni disque </summary>
    Function DeleteMapDisk(ByVal name As String) As Boolean

    ''' <summary>  Retourne  la date du moule dont le nom est fourni </summary>
    Function GetMapDate(ByVal name As String) As Date

    ''' <summary> Charge les données du moule fourni.</summary>
    Function LoadMap(ByVal name As String) As MoldMapFile

    ''' <summary> Charge mapmold depuis USB</summary>
    Function LoadMapFromUsb(ByVal name As String) As MoldMapFile

    ''' <summary> Renomme le mapmold sur disque</summary>
    Function RenameMapDisk(ByVal oldName As String, ByVal newName As String) As Boolean

    ''' <summary> Renomme le mapmold depuis USB</summary>
    Function RenameMapUsb(ByVal oldName As String, ByVal newName As String) As Boolean


    ''' <summary>
    ''' Unlike SaveMapToDisk and SaveMapToUsb, the contract does not fix which store this save
    ''' writes to.
    ''' </summary>
    Function SaveMap(ByVal moldMap As MoldMapFile) As Boolean


    ''' <summary>Enregistre un moule sur disque uniquement.</summary>
    Function SaveMapToDisk(ByVal moldMap As MoldMapFile) As Boolean

    ''' <summary>Enregistre un moule sur USB uniquement.</summary>
    Function SaveMapToUsb(ByVal moldMap As MoldMapFile) As Boolean

    ''' <summary>Supprime  le moule  USB</summary>
    Function DeleteMapUsb(ByVal name As String) As Boolean

    ReadOnly Property MoldPath As String

    ''' <summary>
    ''' Handlers receive only the mold name, not the MoldMapFile itself.
    ''' </summary>
    Event MoldChanged(ByVal name As String)

    ''' <summary>
    ''' Settable, unlike the read-only ActiveMap, so callers can assign a layout here.
    ''' </summary>
    Property MapFile() As MoldMapFile

End Interface
