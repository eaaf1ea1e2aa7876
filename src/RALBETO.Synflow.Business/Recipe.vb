' Holds one recipe: a name, a size flag and a fixed array of zones, each with two move steps (A
' and B) plus open and close calibration values. A recipe can be built empty, copied from another
' recipe, decoded from a packed byte buffer, or loaded and saved through the IRecipeSvc taken from
' the Splat locator. GetZippedBuffer and PopulateFromZippedBuffer share one fixed byte layout, so
' an offset changed in one must be changed in the other. The flat indexed properties such as
' EnableA, DistB and OpenCalibrate read and write the same Zone objects held in Zones.
Imports RALBETO.Framework.Core
Imports RALBETO.Framework.Communication
Imports Splat

Public Class Recipe
    Implements IEnableLogger

#Region " Constructors / Destructor "
    ''' <summary>
    ''' Every slot gets an empty Zone here because the array starts filled with Nothing, and the
    ''' accessors below dereference Zones(index) directly.
    ''' </summary>
    Public Sub New()

        _recipeSvc = Locator.Current.GetService(Of IRecipeSvc)()

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            Zones(i) = New Zone()
        Next i
    End Sub

    ''' <summary>
    ''' Deep copy: each Zone and its two MoveSteps are new objects, so later edits to this recipe
    ''' leave src unchanged. Name goes through the setter, so it is cut to SYSTEM_NAME_LEN again.
    ''' </summary>
    Public Sub New(ByVal src As Recipe)

        _recipeSvc = Locator.Current.GetService(Of IRecipeSvc)()

        Name = src.Name
        Flag8_16mm = src.Flag8_16mm

        For i As Integer = 0 To Zones.Count - 1
            Zones(i) = New Zone(src.Zones(i))
        Next
    End Sub

    Public Sub New(ByVal zippedBuffer As Byte(), ByVal offset As Integer)
        ' Runs the parameterless constructor first so the zones exist and the service is set
        ' before the buffer is decoded.
        Me.New()
        PopulateFromZippedBuffer(zippedBuffer, offset)
    End Sub

    Public Sub New(ByVal fileName As String, Optional ByVal defaultDirectory As String = Nothing)
        Me.New()

        ' The service's result must be a Recipe; its values are copied in by _Initialize rather
        ' than this object being replaced.
        Dim recipe As Recipe = CType(_recipeSvc.GetRecipe(fileName, defaultDirectory), Recipe)
        _Initialize(recipe)
    End Sub


#End Region

    Private _recipeSvc As IRecipeSvc

    ''' <summary>
    ''' Copies field by field through the indexed properties into the zones built by New(), the same
    ''' copy CopyRecipe makes.
    ''' </summary>
    Private Sub _Initialize(ByVal recipe As Recipe)
        Me.Flag8_16mm = recipe.Flag8_16mm
        Me.Name = recipe.Name

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            Me.EnableA(i) = recipe.EnableA(i)
            Me.HoldA(i) = recipe.HoldA(i)
            Me.DistA(i) = recipe.DistA(i)
            Me.FrvPctA(i) = recipe.FrvPctA(i)
            Me.EnableB(i) = recipe.EnableB(i)
            Me.HoldB(i) = recipe.HoldB(i)
            Me.DistB(i) = recipe.DistB(i)
            Me.FrvPctB(i) = recipe.FrvPctB(i)
            Me.OpenCalibrate(i) = recipe.OpenCalibrate(i)
            Me.CloseCalibrate(i) = recipe.CloseCalibrate(i)
        Next i

    End Sub

#Region " Public Members "

    ''' <summary>
    ''' One move of a zone, held in public fields. Equality compares all four values, Distance as an
    ''' exact Single comparison.
    ''' </summary>
    Public Class MoveStep
        Public Enable As Boolean
        Public Hold As Boolean
        Public Distance As Single
        Public FrvPct As Integer

        Friend Sub New()
        End Sub

        Friend Sub New(ByVal src As MoveStep)
            Me.Enable = src.Enable
            Me.Hold = src.Hold
            Me.Distance = src.Distance
            Me.FrvPct = src.FrvPct
        End Sub

        Public Shared Operator =(ByVal lhs As MoveStep, ByVal rhs As MoveStep) As Boolean
            If lhs.Enable <> rhs.Enable Then Return False
            If lhs.Hold <> rhs.Hold Then Return False
            If lhs.Distance <> rhs.Distance Then Return False
            If lhs.FrvPct <> rhs.FrvPct Then Return False
            Return True
        End Operator

        Public Shared Operator <>(ByVal lhs As MoveStep, ByVal rhs As MoveStep) As Boolean
            Return Not (lhs = rhs)
        End Operator
    End Class

    ''' <summary>
    ''' Equality checks both calibration values first, then both steps through MoveStep's operators.
    ''' </summary>
    Public Class Zone
        Public StepA As MoveStep
        Public StepB As MoveStep

        Public CalibrateOpen As Integer
        Public CalibrateClose As Integer

        Friend Sub New()
            StepA = New MoveStep()
            StepB = New MoveStep()
        End Sub

        Friend Sub New(ByVal src As Zone)
            StepA = New MoveStep(src.StepA)
            StepB = New MoveStep(src.StepB)

            CalibrateClose = src.CalibrateClose
            CalibrateOpen = src.CalibrateOpen
        End Sub

        Public Shared Operator =(ByVal lhs As Zone, ByVal rhs As Zone) As Boolean
            If lhs.CalibrateClose <> rhs.CalibrateClose Then Return False
            If lhs.CalibrateOpen <> rhs.CalibrateOpen Then Return False
            If lhs.StepA <> rhs.StepA Then Return False
            If lhs.StepB <> rhs.StepB Then Return False
            Return True
        End Operator

        Public Shared Operator <>(ByVal lhs As Zone, ByVal rhs As Zone) As Boolean
            Return Not (lhs = rhs)
        End Operator
    End Class

    ' 24 zones exactly.
    Public ReadOnly Zones(SYSTEM_MAX_ZONES_MINUS_ONE) As Zone

    Public Flag8_16mm As Boolean = False

    Private _sName As String = String.Empty

    Public Property Name As String
        Get
            Return _sName
        End Get
        Set(ByVal value As String)
            ' Keeps at most SYSTEM_NAME_LEN characters; the IIf keeps the Substring length within
            ' the string, so a shorter name is kept whole. The value must not be Nothing, since
            ' its Length is read.
            _sName = value.Substring(0, IIf(value.Length > SYSTEM_NAME_LEN, SYSTEM_NAME_LEN, value.Length))
        End Set
    End Property

    ''' <summary>
    ''' A zone counts as active when its close calibration is nonzero; no other field plays a part.
    ''' Being Default, recipe(i) reads this.
    ''' </summary>
    Default Public ReadOnly Property Active(ByVal index) As Boolean
        Get
            Return Zones(index).CalibrateClose <> 0
        End Get
    End Property

    Public ReadOnly Property MaximumDestination() As Integer
        Get
            ' 10 when Flag8_16mm is set, otherwise 18.
            Return IIf(Flag8_16mm, 10, 18)
        End Get
    End Property

    Public Property MonitorA(ByVal index) As Boolean
        Get
            ' True only for the exact pattern the setter's True branch writes: enabled, not
            ' holding, 100 percent and a distance of exactly 7.5 (flag set) or 15. Distance is
            ' compared for exact equality, so 14.9 reads as False.
            If (Zones(index).StepA.Enable And Not Zones(index).StepA.Hold And Zones(index).StepA.FrvPct = 100 And Zones(index).StepA.Distance = IIf(Flag8_16mm, 7.5, 15)) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Both branches leave step A enabled and not holding; True writes 100% over the full
            ' distance (7.5 or 15 by Flag8_16mm), False writes 80% over 2.
            If value Then
                Zones(index).StepA.Enable = True
                Zones(index).StepA.Hold = False
                Zones(index).StepA.FrvPct = 100
                Zones(index).StepA.Distance = IIf(Flag8_16mm, 7.5, 15)
            Else
                Zones(index).StepA.Enable = True
                Zones(index).StepA.Hold = False
                Zones(index).StepA.FrvPct = 80
                Zones(index).StepA.Distance = 2
            End If
        End Set
    End Property


    Public Property EnableA(ByVal index) As Boolean
        Get
            Return Zones(index).StepA.Enable
        End Get
        Set(ByVal value As Boolean)
            Zones(index).StepA.Enable = value
        End Set
    End Property

    Public Property HoldA(ByVal index) As Boolean
        Get
            Return Zones(index).StepA.Hold
        End Get
        Set(ByVal value As Boolean)
            Zones(index).StepA.Hold = value
        End Set
    End Property

    Public Property DistA(ByVal index) As Single
        Get
            Return Zones(index).StepA.Distance
        End Get
        Set(ByVal value As Single)
            Zones(index).StepA.Distance = value
        End Set
    End Property

    Public Property FrvPctA(ByVal index) As Integer
        Get
            Return Zones(index).StepA.FrvPct
        End Get
        Set(ByVal value As Integer)
            Zones(index).StepA.FrvPct = value
        End Set
    End Property

    Public Property EnableB(ByVal index) As Boolean
        Get
            Return Zones(index).StepB.Enable
        End Get
        Set(ByVal value As Boolean)
            Zones(index).StepB.Enable = value
        End Set
    End Property

    Public ReadOnly Property GetNumberOfMove As Integer
        Get
            ' Returns 2 as soon as any zone has step B enabled, otherwise 1.
            For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
                If EnableB(i) Then
                    Return 2
                End If
            Next
            Return 1
        End Get
    End Property

    Public ReadOnly Property GetNumberOfEnableZones As Integer
        Get
            ' The property name holds the running count; three zones with nonzero CloseCalibrate
            ' give 3.
            GetNumberOfEnableZones = 0
            For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
                If Me.Active(i) Then
                    GetNumberOfEnableZones = GetNumberOfEnableZones + 1
                End If
            Next
            Return GetNumberOfEnableZones
        End Get
    End Property

    Public Property HoldB(ByVal index As Integer) As Boolean
        Get
            Return Zones(index).StepB.Hold
        End Get
        Set(ByVal value As Boolean)
            Zones(index).StepB.Hold = value
        End Set
    End Property

    Public Property DistB(ByVal index As Integer) As Single
        Get
            Return Zones(index).StepB.Distance
        End Get
        Set(ByVal value As Single)
            Zones(index).StepB.Distance = value
        End Set
    End Property

    Public Property FrvPctB(ByVal index As Integer) As Integer
        Get
            Return Zones(index).StepB.FrvPct
        End Get
        Set(ByVal value As Integer)
            Zones(index).StepB.FrvPct = value
        End Set
    End Property

    Public Property OpenCalibrate(ByVal index) As Integer
        Get
            Return Zones(index).CalibrateOpen
        End Get
        Set(ByVal value As Integer)
            Zones(index).CalibrateOpen = value
        End Set
    End Property

    Public Property CloseCalibrate(ByVal index) As Integer
        Get
            Return Zones(index).CalibrateClose
        End Get
        Set(ByVal value As Integer)
            Zones(index).CalibrateClose = value
        End Set
    End Property

    ''' <summary>
    ''' Compares name, then flag, then the zones in order; both operands must be non-Nothing, since
    ''' their members are read directly.
    ''' </summary>
    Public Shared Operator =(ByVal lhs As Recipe, ByVal rhs As Recipe) As Boolean
        If lhs.Name <> rhs.Name Then Return False
        If lhs.Flag8_16mm <> rhs.Flag8_16mm Then Return False

        For i As Integer = 0 To lhs.Zones.Count - 1
            If lhs.Zones(i) <> rhs.Zones(i) Then Return False
        Next

        Return True
    End Operator

    Public Shared Operator <>(ByVal lhs As Recipe, ByVal rhs As Recipe) As Boolean
        Return Not (lhs = rhs)
    End Operator

    ''' <summary>
    ''' Values are written into this recipe's existing zones, so no Zone or MoveStep objects end up
    ''' shared with rec.
    ''' </summary>
    Public Sub CopyRecipe(rec As Recipe)

        With rec

            Me.Flag8_16mm = .Flag8_16mm
            Me.Name = .Name

            For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE

                Me.EnableA(i) = .EnableA(i)
                Me.HoldA(i) = .HoldA(i)
                Me.DistA(i) = .DistA(i)
                Me.FrvPctA(i) = .FrvPctA(i)

                Me.EnableB(i) = .EnableB(i)
                Me.HoldB(i) = .HoldB(i)
                Me.DistB(i) = .DistB(i)
                Me.FrvPctB(i) = .FrvPctB(i)

                Me.OpenCalibrate(i) = .OpenCalibrate(i)
                Me.CloseCalibrate(i) = .CloseCalibrate(i)

            Next i

        End With

    End Sub


    Public Function GetZippedBuffer() As Byte()
        ' Fixed 239-byte layout: name 0-32, step A enable 33-35, hold 36-38, distance 39-62,
        ' percentage 63-86; step B the same at 87-140; flag at 141; open words 142-189; close
        ' words 190-237. The per-zone offsets assume one byte or word per zone for 24 zones.
        Dim zippedBuffer(238) As Byte

        Dim index As Integer = 0

        ' Each character becomes one byte through Convert.ToByte, which throws for characters
        ' above 255; at most 33 are written.
        For Each letter In Name
            zippedBuffer(index) = Convert.ToByte(letter)
            index += 1
            If index = 33 Then Exit For
        Next

        ' Zero bytes after the name are what PopulateFromZippedBuffer trims back off.
        Array.Clear(zippedBuffer, index, 34 - index)

        Dim logicalArray(24) As Byte

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            ' CByte(True) is 255 and CByte(False) is 0; the decoder's CBool turns any nonzero byte
            ' back into True.
            logicalArray(i) = CByte(Me.Zones(i).StepA.Enable)
        Next

        ' Only the first 3 bytes that F24To3 returns for the 24 flags are stored.
        Array.Copy(AsciiHexHelpers.F24To3(logicalArray, SYSTEM_MAX_ZONES_MINUS_ONE), 0, zippedBuffer, 33, 3)

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            logicalArray(i) = CByte(Me.Zones(i).StepA.Hold)
        Next

        Array.Copy(AsciiHexHelpers.F24To3(logicalArray, SYSTEM_MAX_ZONES_MINUS_ONE), 0, zippedBuffer, 36, 3)

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            ' Stored in tenths, so 7.5 becomes 75. CByte rounds and throws outside 0 to 255, so
            ' distances must lie between 0 and 25.5, and only one decimal survives the round trip.
            zippedBuffer(39 + i) = CByte(Me.Zones(i).StepA.Distance * 10.0F)
        Next

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            ' The percentage must fit in a byte, 0 to 255.
            zippedBuffer(63 + i) = CByte(Me.Zones(i).StepA.FrvPct)
        Next

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            logicalArray(i) = CByte(Me.Zones(i).StepB.Enable)
        Next

        Array.Copy(AsciiHexHelpers.F24To3(logicalArray, SYSTEM_MAX_ZONES_MINUS_ONE), 0, zippedBuffer, 87, 3)

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            logicalArray(i) = CByte(Me.Zones(i).StepB.Hold)
        Next

        Array.Copy(AsciiHexHelpers.F24To3(logicalArray, SYSTEM_MAX_ZONES_MINUS_ONE), 0, zippedBuffer, 90, 3)

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            zippedBuffer(93 + i) = CByte(Me.Zones(i).StepB.Distance * 10.0F)
        Next

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            zippedBuffer(117 + i) = CByte(Me.Zones(i).StepB.FrvPct)
        Next

        zippedBuffer(141) = CByte(Me.Flag8_16mm)

        ' Copy to PLC 190H (0 based index) for NP device  (Linq 424 use 0300H) 
        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            ' Each calibration takes a two-byte word, so zone i sits at 142 + 2i; zone 2 uses
            ' bytes 146 and 147.
            PutWord(zippedBuffer, 142 + i * 2, Me.Zones(i).CalibrateOpen)
        Next

        ' Copy to PLC 1BEH (0 based index) for NP device  (Linq 444 use 0302H) 
        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            PutWord(zippedBuffer, 190 + i * 2, Me.Zones(i).CalibrateClose)
        Next

        Return zippedBuffer
    End Function

    Public Sub Save(ByVal fileName As String, ByVal fileLocation As String)
        ' Persistence is left entirely to the service, which is handed this object as it is.
        _recipeSvc.SaveRecipe(Me, fileName, fileLocation)
    End Sub

#End Region

#Region " Private Members "

    Private Sub PopulateFromZippedBuffer(ByVal zippedBuffer As Byte(), ByVal offset As Integer)
        ' Rejects a buffer with fewer than SYSTEM_TX_RCP_LEN bytes after offset before any field
        ' is changed.
        If zippedBuffer.Count - offset < SYSTEM_TX_RCP_LEN Then
            Throw New ArgumentException("Recipe buffer must contain at least " & (offset + SYSTEM_TX_RCP_LEN).ToString() & " bytes.")
        End If

        ' The 33-byte name field is read as ASCII and trailing zero characters are trimmed; the
        ' setter then cuts the result to SYSTEM_NAME_LEN.
        Me.Name = System.Text.Encoding.ASCII.GetString(zippedBuffer, offset, 33)
        Me.Name = Me.Name.TrimEnd(New Char())

        Dim arrayBoolean() As Byte = AsciiHexHelpers.F3To24(zippedBuffer, offset + 33, SYSTEM_MAX_ZONES_MINUS_ONE)

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            Me.Zones(i).StepA.Enable = CBool(arrayBoolean(i))
        Next

        arrayBoolean = AsciiHexHelpers.F3To24(zippedBuffer, offset + 36, SYSTEM_MAX_ZONES_MINUS_ONE)

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            Me.Zones(i).StepA.Hold = CBool(arrayBoolean(i))
        Next

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            ' Reverses the tenths scaling: byte 75 gives 7.5.
            Me.Zones(i).StepA.Distance = CSng(zippedBuffer(offset + 39 + i) / 10.0)
        Next

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            Me.Zones(i).StepA.FrvPct = CInt(zippedBuffer(offset + 63 + i))
        Next

        arrayBoolean = AsciiHexHelpers.F3To24(zippedBuffer, offset + 87, SYSTEM_MAX_ZONES_MINUS_ONE)

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            Me.Zones(i).StepB.Enable = CBool(arrayBoolean(i))
        Next

        arrayBoolean = AsciiHexHelpers.F3To24(zippedBuffer, offset + 90, SYSTEM_MAX_ZONES_MINUS_ONE)

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            Me.Zones(i).StepB.Hold = CBool(arrayBoolean(i))
        Next

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            Me.Zones(i).StepB.Distance = CSng(zippedBuffer(offset + 93 + i) / 10.0)
        Next

        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            Me.Zones(i).StepB.FrvPct = CInt(zippedBuffer(offset + 117 + i))
        Next

        ' Any nonzero byte sets the flag.
        Me.Flag8_16mm = CBool(zippedBuffer(offset + 141))

        ' Copy to PLC 190H (0 based index) for NP device  (Linq 424 use 0300H)
        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            ' Words are read high byte first, matching PutWord.
            Me.Zones(i).CalibrateOpen = GetWord(zippedBuffer, offset + 142 + i * 2)
        Next

        ' Copy to PLC 1BEH (0 based index) for NP device  (Linq 444 use 0302H)
        For i As Integer = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            Me.Zones(i).CalibrateClose = GetWord(zippedBuffer, offset + 190 + i * 2)
        Next
    End Sub

    Private Function GetWord(ByVal buffer As Byte(), ByVal offset As Integer) As Integer
        ' High byte first: bytes 3 and 232 give 3 * 256 + 232 = 1000, and results range from 0 to
        ' 65535.
        Return buffer(offset) * 256 + buffer(offset + 1)
    End Function

    Private Sub PutWord(ByVal buffer As Byte(), ByVal offset As Integer, ByVal value As Integer)
        ' Writes high byte then low byte, so 1000 gives 3 and 232; CByte throws for values above
        ' 65535 or below 0.
        buffer(offset) = CByte(value \ 256)
        buffer(offset + 1) = CByte(value Mod 256)
    End Sub

#End Region

End Class
