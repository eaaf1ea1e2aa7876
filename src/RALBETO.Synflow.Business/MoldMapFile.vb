Imports System.IO
Imports System.Xml
Imports RALBETO.Framework.Core
Imports RALBETO.Framework.Core.UI

''' <summary>
''' Holds one mold map: its name, its nozzle list and its image. The image comes either from a disk
''' file (_imageSourcedFromFile) or from an in-memory drawing (_image), and GetImage decides which
''' one to hand to the display.
''' </summary>
Public Class MoldMapFile
    Implements IMoldMapSource    ' implements IMoldMapSource interface
  Dim WithEvents _usbDetect As UsbDetect    ' class to detect insertion of usb device
  Public Property IsUsb As Boolean = False  ' flag to indicate if file to be loaded from USB

  ' constant filename extensions used
  Private Const MapExtension = ".xml"   ' mold map file

  ' coordinate mapping to photo
  Private _name As String = String.Empty 'image file for this mold (use Name property to access this)
  Private _nozzles As New List(Of Nozzle)   ' nozzle information
  ' declare file used for image, if loaded from file (use _imageFile to access this)
  Private _ifile As String

  ' declare image
  Private _image As Drawing.Image = Nothing                ' temporary imgae (if 'sourced' from drawing object) that needs to be saved
  Private _imageSourcedFromFile As Boolean = False  ' flag to indicate if image from disk file
  ''' <summary>
  ''' This is a cache filled by GetImage. Every method that changes the image sets it back to
  ''' Nothing so the next GetImage rebuilds it.
  ''' </summary>
  Private _imageInService As Drawing.Image = Nothing       ' image used for mapping

  ''' <summary>
  ''' SaveAs stores _imageFile here before SaveImage or SaveImageFile rewrites it.
  ''' </summary>
  Private _savedImageFilePath As String    ' hold original file path during operation

  ' Define interface change events
  Public Event ImageChanged(obj As Object, e As EventArgs) Implements IMoldMapSource.ImageChanged
  Public Event NozzleCountChanged(obj As Object, e As EventArgs) Implements IMoldMapSource.NozzleCountChanged

  ' properties of file
  Private Property _imageFile As String
    Get
      Return _ifile
    End Get
    Set(value As String)
      _ifile = value
    End Set
  End Property

  Public Property Name() As String Implements IMoldMapSource.Name
    Get
      Return _name
    End Get
    Set(value As String)
      ' set name, but force to filename only (no path)
      _name = Path.GetFileNameWithoutExtension(value)
    End Set
  End Property
  ''' <summary>
  ''' index must lie in 0..Count-1, or the list throws ArgumentOutOfRangeException.
  ''' </summary>
  Default Public Property Nozzles(index As Integer) As Nozzle
    Get
      Return _nozzles(index)
    End Get
    Set(value As Nozzle)
      _nozzles(index) = value
    End Set
  End Property


  ''' <summary>
  ''' Counts only visible nozzles, while Count includes hidden ones.
  ''' </summary>
  Public ReadOnly Property ActiveNozzleCount As Integer
    Get
      Return (From n As Nozzle In _nozzles
              Where (n.Visible)).Count
    End Get
  End Property
  Public Property Count As Integer
    Get
      Return _nozzles.Count
    End Get
    Set(value As Integer)
      ' Shrinking removes nozzles from the end. Growing appends default nozzles whose ID is their
      ' index; going from 3 to 5 adds IDs 3 and 4. Existing nozzles keep their settings.
      If (_nozzles.Count <> value) Then
        If (value < _nozzles.Count) Then
          While value < _nozzles.Count
            _nozzles.RemoveAt(value)
          End While
        Else
          For i = _nozzles.Count To value - 1
            _nozzles.Add(New Nozzle(i))
          Next
        End If
        RaiseEvent NozzleCountChanged(Me, New EventArgs)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Two Nothing operands are equal. The image is compared by object reference, so two separate
  ''' Image objects with identical pixels compare unequal. Nozzles are compared position by
  ''' position.
  ''' </summary>
  Public Shared Operator =(lhs As MoldMapFile, rhs As MoldMapFile) As Boolean
    If lhs Is Nothing Then
      Return rhs Is Nothing
    ElseIf rhs Is Nothing Then
      Return False
    End If
    ' do not test image filename (if it exists)... just do a ojbect test
    If lhs.Name <> rhs.Name Then
      Return False
    ElseIf lhs._imageFile <> rhs._imageFile Then
      Return False
    ElseIf lhs._image IsNot rhs._image Then
      Return False
    ElseIf lhs.Count <> rhs.Count Then
      Return False
    End If
    For i As Integer = 0 To lhs.Count - 1
      If lhs.Nozzles(i) <> rhs.Nozzles(i) Then
        Return False
      End If
    Next i
    Return True
  End Operator

  Public Shared Operator <>(lhs As MoldMapFile, rhs As MoldMapFile) As Boolean
    Return Not (lhs = rhs)
  End Operator

  ' Define default constructor
  Public Sub New()
    FileSystem.Reset()
    ' connect to the USB file detection system.. and check if USB connected
    _usbDetect = CType(Splat.Locator.Current.GetService(GetType(UsbDetect), Nothing), UsbDetect)
    _usbDetect.CheckUsb()
  End Sub

  ''' <summary>
  ''' Each nozzle is copied, so editing the copy leaves the source unchanged. _image refers to the
  ''' same Image object as the source.
  ''' </summary>
  Public Sub New(ByVal src As MoldMapFile)
    Name = src.Name
    _imageFile = src._imageFile
    _image = src._image
    _imageSourcedFromFile = src._imageSourcedFromFile
    _imageInService = src._imageInService
    _usbDetect = src._usbDetect
    For Each n As Nozzle In src._nozzles
      _nozzles.Add(New Nozzle(n))
    Next n

  End Sub


  ' set default image and save to file
  Public Sub SetToDefaultImage()
    ' draw a generic blank image
    Dim img As New Bitmap(UI.MoldMap.StdSize.Width, UI.MoldMap.StdSize.Height)
    ' Disposing the Graphics releases drawing resources only. The bitmap stays usable.
    Dim g As Graphics = Graphics.FromImage(img)
    g.Clear(Color.White)
    g.Dispose()

    'store image
    SetImage(img)
  End Sub

  ' Set image
  Public Sub SetImage(ByVal image As Drawing.Image)
    ' Switches the source to the in-memory image. _imageFile is kept; SaveAs writes the image as
    ' a .bmp named after the map.
    _image = image
    _imageSourcedFromFile = False
    _imageInService = Nothing
    RaiseEvent ImageChanged(Me, New EventArgs)
  End Sub

  ' Set Image to a file (usually src is a temporary location,and dest is in mold area)
  Public Sub SetImageFile(ByVal path As String, ByVal moldPath As String)
    ' get file sources paths
    Dim fp1 As ImageFileParts = GetImageFileParts(path, moldPath)
    ' A bare file name resolves into moldPath; "a.bmp" with moldPath "C:\Molds" gives SrcPath
    ' "C:\Molds\a.bmp".
    ' A map with no image file yet has nothing to compare with.
    Dim fp2 As ImageFileParts = If(_imageFile Is Nothing, New ImageFileParts, GetImageFileParts(_imageFile, moldPath))

    ' see if new file is different than current file
    If fp1.SrcPath <> fp2.SrcPath Or Not _imageSourcedFromFile Then
      If File.Exists(fp1.SrcPath) Then
        ' set image to new source
        _imageFile = fp1.SrcPath
        ' clear out drawing object (if any)
        _image = Nothing
        _imageSourcedFromFile = True
        _imageInService = Nothing
        RaiseEvent ImageChanged(Me, New EventArgs)
      Else
        ' This reports failure by throwing, not by returning False, so callers must catch.
        Throw New FileNotFoundException(path)
      End If
    End If

  End Sub

  ' load from file
  Public Function Load(ByVal file As String, ByVal moldPath As String) As Boolean
    ' Start with clean set of data
    Name = Nothing    ' this will clear image name as well
    ' The old data is cleared before any check runs, so a failed load leaves an empty map rather
    ' than the previous one.
    _nozzles.Clear()
    _imageFile = Nothing
    _image = Nothing
    _imageSourcedFromFile = False
    _imageInService = Nothing

    ' get name of mold... (i.e. remove any path info and the .xml extension if any)
    Dim mapName As String = System.IO.Path.GetFileNameWithoutExtension(file)

    ' get name of map file
    Dim mapFile As String = System.IO.Path.Combine(moldPath, mapName & MapExtension)

    ' make u that filename is valid
    If String.IsNullOrWhiteSpace(mapName) OrElse Not System.IO.File.Exists(mapFile) Then
      FileSystem.Reset()
      Return False
    End If

    ' create an XML document
    Dim mapDoc As New XmlDocument
    Try
      ' read XML file
      mapDoc.Load(mapFile)

      ' decode data
      If mapDoc.DocumentElement.Name <> "moldmap" Then
        ' Any failure, including malformed XML or a non-integer x or y, ends in the Catch, which
        ' returns False with the nozzle list emptied.
        Throw New Exception("Document root not 'moldmap'")
      ElseIf Not mapDoc.DocumentElement.HasAttribute("image") Then
        Throw New Exception("Missing 'image' attribute")
      End If
      ' Only the file name of the image attribute is kept, so the image is always looked for
      ' inside moldPath.
      Dim imagefile As String = Path.GetFileName(mapDoc.DocumentElement.GetAttribute("image"))
      Dim iindex As Integer = 0
      ' iindex counts only nozzle elements, so IDs run 0..n-1 in document order. Other elements
      ' are skipped.
      For Each node As XmlNode In mapDoc.DocumentElement.ChildNodes
        If node.NodeType = XmlNodeType.Element Then
          If node.Name = "nozzle" Then
            ' decode nozzle data
            _nozzles.Add(New Nozzle(iindex, CType(node, XmlElement)))
            iindex += 1
          End If
        End If
      Next
      _imageFile = Path.Combine(moldPath, imagefile)
      ' A missing image file is not an error. The map still loads and GetImage falls back to a
      ' blank default image.
      If System.IO.File.Exists(_imageFile) Then
        _imageSourcedFromFile = True
      Else
        _imageFile = Nothing
      End If
      ' Name is set only once everything has been decoded.
      Name = mapName

      Return True

    Catch ex As Exception
      _nozzles.Clear()
      FileSystem.Reset()
      Return False

    End Try

  End Function

  ' Directly load from USB stick
  Public Function LoadFromUsb(ByVal moldName As String) As Boolean

    ' see if name specified
    If String.IsNullOrWhiteSpace(moldName) Then 'Trick to see if string variable assigned a value
      Return False
    End If

    ' Start with clean set of data
    Name = Nothing    ' this will clear image name as well
    _nozzles.Clear()
    _imageFile = Nothing
    _image = Nothing
    _imageSourcedFromFile = False
    _imageInService = Nothing

    ' see if USB loaded
    If Not _usbDetect.CheckUsb() Then
      Return False
    End If

    ' get top level folder
    Const MoldFolderName As String = "Molds"
    ' Maps and images on the stick sit directly in the Molds folder at the drive root, e.g.
    ' E:\Molds\Mold1.xml and E:\Molds\Mold1.bmp.
    Dim molds As String = Path.Combine(_usbDetect.DriveLetter, MoldFolderName)

    ' does this folder exist?    
    If Not Directory.Exists(molds) Then
      Return False
    End If

    ' OK,  now see if the specified mold exists on USB
    Dim moldPath As String = System.IO.Path.Combine(molds, moldName & MapExtension)
    If Not File.Exists(moldPath) Then
      FileSystem.Reset()
      Return False
    End If

    ' create an XML document
    Dim mapDoc As New XmlDocument
    Try
      ' read XML file
      mapDoc.Load(moldPath)

      ' decode data
      If mapDoc.DocumentElement.Name <> "moldmap" Then
        Throw New Exception("Document root not 'moldmap'")
      ElseIf Not mapDoc.DocumentElement.HasAttribute("image") Then
        Throw New Exception("Missing 'image' attribute")
      End If
      Dim imagefile As String = Path.GetFileName(mapDoc.DocumentElement.GetAttribute("image"))
      Dim iindex As Integer = 0
      For Each node As XmlNode In mapDoc.DocumentElement.ChildNodes
        If node.NodeType = XmlNodeType.Element Then
          If node.Name = "nozzle" Then
            ' decode nozzle data
            _nozzles.Add(New Nozzle(iindex, CType(node, XmlElement)))
            iindex += 1
          End If
        End If
      Next
      _imageFile = System.IO.Path.Combine(molds, imagefile)
      If File.Exists(_imageFile) Then
        _imageSourcedFromFile = True
      Else
        _imageFile = Nothing
      End If
      Name = moldName

      Return True

    Catch ex As Exception
      _nozzles.Clear()
      FileSystem.Reset()
      Return False

    End Try

  End Function

  ' save to file
  Public Function Save(ByVal moldPath As String) As Boolean
    Try
      ' make u that filename is valid
      If String.IsNullOrWhiteSpace(Name) Then
        Throw New Exception("Must use SaveAs")
      End If

      ' ok, save as proper file
      Return SaveAs(Name, moldPath)
    Catch ex As Exception
      Return False
    End Try
  End Function

  Public Function SaveAs(ByVal name As String, ByVal moldPath As String) As Boolean

    ' Save to provided filename (ignoring any path information)
    Try
      ' there should be nozzles
      If Count = 0 Then
        Throw New Exception("Must have nozzles defined")
      End If

      ' save current image file location
      _savedImageFilePath = _imageFile

      ' save image
      Dim ok As Boolean
      ' The image is saved first. If that fails, no XML file is written.
      If _imageSourcedFromFile Then
        ok = SaveImageFile(moldPath)
      Else
        ok = SaveImage(name, moldPath)
      End If
      If Not ok Then
        Return False
      End If


      ' create an empty doc for the file
      Dim doc As New XmlDocument

      ' create map tag
      Const RootName = "moldmap"
      Dim mapElem As XmlElement = doc.CreateElement(RootName)

      ' define attributes
      mapElem.SetAttribute("image", GetImageFileParts(_imageFile, moldPath).Filename)

      ' add nozzles to document
      For Each nozzle As Nozzle In _nozzles
        mapElem.AppendChild(nozzle.CreateElement(doc))
      Next

      ' add root to document
      doc.AppendChild(mapElem)


      ' save map file 
      doc.Save(Path.Combine(moldPath, Path.GetFileName(name) & MapExtension))
      ' Puts back the image path held before the image was saved, so the map keeps reading its
      ' image from the same place after a save.
      _imageFile = _savedImageFilePath
      Return True

    Catch ex As Exception
      Return False
    End Try


  End Function

  ' This saves image a to file and sets name of image object.. (to relative location in mold folder)
  ' Immidately after successfully save... internal name of image object is adjusted to new location/path
  Private Function SaveImage(ByVal name As String, ByVal moldPath As String) As Boolean

    ' if no existing image was gives.. create a default one
    If _image Is Nothing Then
      ' SetToDefaultImage also raises ImageChanged.
      SetToDefaultImage()
    End If

    ' the image file is named after the map it is saved with
    _imageFile = System.IO.Path.Combine(moldPath, Path.GetFileName(name) & ".bmp")

    Try
      ' store image to file
      _image.Save(_imageFile)

      Return True

    Catch ex As Exception
      Return False
    End Try

  End Function

  Private Function SaveImageFile(ByVal moldPath As String) As Boolean

    ' get name of file part of image path
    Dim imageName As String = Path.GetFileName(_imageFile)

    ' Calculate path where current image associated with mold (resides)
    Dim imagePath As String = System.IO.Path.Combine(moldPath, imageName)
    ' A copy is made only when the image is not already at that spot in moldPath.
    If _imageFile <> imagePath Then
      Try
        ' create filename from current path...
        Dim srcFile As String = System.IO.Path.GetFileName(_imageFile)

        ' check if same file exists at new location
        If srcFile = imageName And System.IO.File.Exists(imagePath) Then
          Return True ' their all ok....
        End If

        ' copy file
        System.IO.File.Copy(_imageFile, imagePath)

        ' reset name of file now
        _imageFile = imagePath

      Catch ex As Exception
        Return False
      End Try
    End If
    Return True

  End Function

  Private Function GetImageFileParts(ByVal imagePath As String, ByVal moldPath As String) As ImageFileParts
    Dim parts As New ImageFileParts With {
    .Filename = Path.GetFileName(imagePath),
    .DestPath = Path.Combine(moldPath, Path.GetFileName(imagePath))
    }
    ' A path with no directory part is taken to be in moldPath already.
    If String.IsNullOrEmpty(Path.GetDirectoryName(imagePath)) Then
      parts.SrcPath = parts.DestPath
    Else
      parts.SrcPath = imagePath
    End If
    Return parts
  End Function

  ' Define interface functions 
  Function GetNozzle(index As Integer) As IMoldMapNozzle Implements IMoldMapSource.GetNozzle
    Return Nozzles(index)
  End Function
  Function GetAllNozzles() As IEnumerable(Of IMoldMapNozzle) Implements IMoldMapSource.GetAllNozzles
    ' Returns the live list, so changes made through it change this map.
    Return _nozzles
  End Function
  Function GetImage() As Drawing.Image Implements IMoldMapSource.GetImage
    ' if image not instantiated
    If _imageInService Is Nothing Then
      ' if image from file
      If _imageSourcedFromFile AndAlso File.Exists(_imageFile) Then
        ' read file image and then make copy of it, and then release the file image
        Dim img As Drawing.Image = Drawing.Image.FromFile(_imageFile)
        _imageInService = New Bitmap(img)
        img.Dispose()
      End If

      ' if still got no image
      If _imageInService Is Nothing Then
        ' if image not provided
        If _image Is Nothing Then
          ' use a default image
          SetToDefaultImage()
        End If
        ' provide image
        _imageInService = _image
      End If
    End If

    ' provide image for use
    Return _imageInService
  End Function

  Function GetCount() As Integer Implements IMoldMapSource.GetCount
    Return Count
  End Function

  ' Structure used to organize file path information
  Private Structure ImageFileParts
    Public Filename As String     ' only name of file (no path info)
    Public SrcPath As String      ' location where file can be READ FROM
    Public DestPath As String     ' location where file can be copied TO
  End Structure




  ' nozzle class
  Public Class Nozzle
    Implements IMoldMapNozzle
    Public ReadOnly ID As Integer
    Public Location As Point
    Public Controllable As Boolean
    Public Visible As Boolean
    Public DisplayID As Integer

    Public Shared Operator =(lhs As Nozzle, rhs As Nozzle) As Boolean
      If lhs Is Nothing Then
        Return rhs Is Nothing
      ElseIf rhs Is Nothing Then
        Return False
      Else
        ' ID is not part of nozzle equality.
        Return ((lhs.Location = rhs.Location) AndAlso (lhs.Controllable = rhs.Controllable) AndAlso (lhs.Visible = rhs.Visible) AndAlso (lhs.DisplayID = rhs.DisplayID))
      End If
    End Operator

    Public Shared Operator <>(lhs As Nozzle, rhs As Nozzle) As Boolean
      Return Not (lhs = rhs)
    End Operator

    Public Property NozzleLocation As Point Implements IMoldMapNozzle.NozzleLocation
      Get
        Return Location
      End Get
      Set(value As Point)
        Location = value
      End Set
    End Property

    Public Property NozzleVisible As Boolean Implements IMoldMapNozzle.NozzleVisible
      Get
        Return Visible
      End Get
      Set(value As Boolean)
        Visible = value
      End Set
    End Property

    Public Property NozzleDisplayID As Integer Implements IMoldMapNozzle.NozzleDisplayID
      Get
        Return DisplayID
      End Get
      Set(value As Integer)
        DisplayID = value
      End Set
    End Property

    Friend Sub New(ByVal id As Integer)
      Me.ID = id
      Me.Location.X = 0
      Me.Location.Y = 0
      Me.Controllable = True
      Me.Visible = True
      Me.DisplayID = id + 1
    End Sub


    Friend Sub New(src As Nozzle)
      ' just copy values of source to destination 
      Me.ID = src.ID
      Me.Location = src.Location
      Me.Controllable = src.Controllable
      Me.Visible = src.Visible
      Me.DisplayID = src.DisplayID
    End Sub

    Friend Sub New(ByVal id As Integer, ByVal elem As XmlElement)
      ' set ID
      Me.ID = id

      ' get requires infotmation
      Dim required() As String = {"x", "y"}
      For Each s As String In required
        If Not elem.HasAttribute(s) Then
          Throw New Exception("nozzle  missing '" & s & "' attribute")
        End If
      Next

      ' set coordinates from load
      Me.Location.X = Integer.Parse(elem.GetAttribute("x"))
      Me.Location.Y = Integer.Parse(elem.GetAttribute("y"))

      ' set defaults for other attributes
      Me.Controllable = CBool(GetAttribute(Of Boolean)(elem, "controllable", AddressOf Boolean.Parse, True))
      Me.Visible = CBool(GetAttribute(Of Boolean)(elem, "visible", AddressOf Boolean.Parse, True))
      ' The XML default for displayID is ID + 1, and CreateElement leaves the attribute out when
      ' it equals ID + 1, so values survive a save and load. For example, ID 2 with DisplayID 3
      ' writes no attribute and reads back as 3.
      Me.DisplayID = CInt(GetAttribute(Of Integer)(elem, "displayID", AddressOf Integer.Parse, id + 1))

    End Sub

    ''' <summary>
    ''' Returns Object, so callers convert the result with CBool or CInt.
    ''' </summary>
    Private Function GetAttribute(Of T)(ByVal elem As XmlElement, ByVal attributeName As String, parser As Func(Of String, T), defaultValue As T) As Object
      If elem.HasAttribute(attributeName) Then
        Return parser(elem.GetAttribute(attributeName))
      Else
        Return defaultValue
      End If
    End Function

    Friend Function CreateElement(ByVal doc As XmlDocument) As XmlElement
      ' Nozzle element
      Dim nozzleElem As XmlElement = doc.CreateElement(ElementName)

      ' tie values to attributes
      nozzleElem.SetAttribute("x", Location.X.ToString)
      nozzleElem.SetAttribute("y", Location.Y.ToString)
      SetAttribute(Of Boolean)(nozzleElem, "controllable", Controllable, True)
      SetAttribute(Of Boolean)(nozzleElem, "visible", Visible, True)
      SetAttribute(Of Integer)(nozzleElem, "displayID", DisplayID, ID + 1)

      ' all set
      Return nozzleElem
    End Function

    Private Sub SetAttribute(Of T As IComparable)(elem As XmlElement, attributeName As String, value As T, defaultValue As T)
      ' Attributes equal to their default are not written. Load supplies the same defaults, so
      ' leaving them out changes nothing.
      If value.CompareTo(defaultValue) = 0 Then
        Return
      Else
        elem.SetAttribute(attributeName, value.ToString)
      End If
    End Sub

    Friend Const ElementName = "nozzle"
  End Class

End Class
