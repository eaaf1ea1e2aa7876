' Loads per-zone simulation timings from simulation\SimulationSequencer.xml beside the executing
' assembly and exposes them as indexed properties scaled to milliseconds. The constructor
' deserializes the file, first writing a default file when none exists, and stores the list in the
' Shared SimSeqObj. Every instance therefore reads and writes the same list, and each new instance
' reloads it. Each zone has two open/close pairs; Time1 and Time2 sum one pair each, and
' TotalCycletime takes the largest sum over the zones being simulated. Within this class, only
' createXMLFile calls _SaveSequencerFile.
Imports System.IO
Imports System.Reflection
Imports System.Xml.Serialization
Imports Splat
Imports RALBETO.Framework.Core
Imports RALBETO.Framework.Communication

Public Class SimulationSequencer

#Region "ApiAddOnConfiguration XML Serialization "
    ''' <summary>
    ''' Sets the XML shape of the file: a SimulationSequencerFile root with one Sequence element per
    ''' zone, each value stored as an attribute.
    ''' </summary>
    Public Class SimulationSequencerFile

        Private _Sequences As List(Of Sequence)
        ''' <summary>
        ''' XmlElement makes each list item a repeated Sequence element directly under the root,
        ''' with no wrapping list element.
        ''' </summary>
        <XmlElement("Sequence")>
        Public Property Sequences As List(Of Sequence)
            Get
                Return _Sequences
            End Get
            Set(ByVal value As List(Of Sequence))
                _Sequences = value
            End Set
        End Property

        ''' <summary>
        ''' Starts with an empty list so a new instance can be filled before it is serialized.
        ''' </summary>
        Public Sub New()
            Me.Sequences = New List(Of Sequence)
        End Sub

        Public Class Sequence
            Private _ZoneID As Integer
            <XmlAttribute()>
            Public Property ZoneID As Integer
                Get
                    Return _ZoneID
                End Get
                Set(ByVal value As Integer)
                    _ZoneID = value
                End Set
            End Property

            Private _OpenTime1 As Single
            <XmlAttribute()>
            Public Property OpenTime1 As Single
                Get
                    Return _OpenTime1
                End Get
                Set(ByVal value As Single)
                    _OpenTime1 = value
                End Set
            End Property

            Private _CloseTime1 As Single
            <XmlAttribute()>
            Public Property CloseTime1 As Single
                Get
                    Return _CloseTime1
                End Get
                Set(ByVal value As Single)
                    _CloseTime1 = value
                End Set
            End Property


            Private _OpenTime2 As Single
            <XmlAttribute()>
            Public Property OpenTime2 As Single
                Get
                    Return _OpenTime2
                End Get
                Set(ByVal value As Single)
                    _OpenTime2 = value
                End Set
            End Property

            Private _CloseTime2 As Single
            <XmlAttribute()>
            Public Property CloseTime2 As Single
                Get
                    Return _CloseTime2
                End Get
                Set(ByVal value As Single)
                    _CloseTime2 = value
                End Set
            End Property

        End Class
    End Class

    ''' <summary>
    ''' Writes defaults for every zone: zone i gets both open times equal to i * 0.5 and both close
    ''' times equal to 2.0, so zone 4 has 2.0 and 2.0. The defaults are saved to disk, not returned.
    ''' </summary>
    Public Sub createXMLFile()
        Dim SimSeq As New SimulationSequencerFile
        SimSeq.Sequences = New List(Of SimulationSequencerFile.Sequence)
        For i = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
            SimSeq.Sequences.Add(New SimulationSequencerFile.Sequence)
            Dim sequence As SimulationSequencerFile.Sequence = SimSeq.Sequences(i)
            sequence.ZoneID = i
            sequence.OpenTime1 = i * 0.5
            sequence.CloseTime1 = 2.0
            sequence.OpenTime2 = i * 0.5
            sequence.CloseTime2 = 2.0
        Next
        _SaveSequencerFile(SimSeq)
    End Sub

    Public Sub New()
        ' Replaces the Shared list, so any changes made through earlier instances and not saved
        ' are discarded.
        SimSeqObj = _readSequencerFile(Of SimulationSequencerFile)().Sequences
    End Sub

    Public Shared SimSeqObj As List(Of SimulationSequencerFile.Sequence)

    Public Function _readSequencerFile(Of T)() As T
        ' The path is built from the folder holding the executing assembly, not from the working
        ' directory.
        Dim myXmlFile As String = New FileInfo(Assembly.GetExecutingAssembly().Location).Directory.FullName & "\simulation\SimulationSequencer.xml"
        If Not File.Exists(myXmlFile) Then
            ' A missing file is replaced with defaults so the deserializer has a file to open.
            createXMLFile()
        End If
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(T))
        Dim model As T
        Using reader As FileStream = New FileStream(myXmlFile, FileMode.Open)
            ' The file must deserialize as T, which the constructor sets to
            ' SimulationSequencerFile.
            model = CType(serializer.Deserialize(reader), T)
        End Using
        Return model
    End Function

    Public Shared Sub _SaveSequencerFile(Of T)(ByVal theObj As T)
        Dim savLocation As String = New FileInfo(Assembly.GetExecutingAssembly().Location).Directory.FullName & "\simulation\SimulationSequencer.xml"
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(T))
        ' A fresh deployment has no simulation folder yet.
        Directory.CreateDirectory(Path.GetDirectoryName(savLocation))
        ' StreamWriter replaces any existing file at this path.
        Using writer As StreamWriter = New StreamWriter(savLocation)
            serializer.Serialize(writer, theObj)
        End Using
    End Sub

#End Region

    Public ReadOnly Property TotalCycletime() As Single
        Get
            ' The property name holds the running maximum, starting from 1.0, so with no zones
            ' simulated the result is 1.0.
            TotalCycletime = 1.0
            ' This user setting limits how many leading zones are counted; it is held as an Object
            ' and used late-bound.
            Dim NumOfPins As Object = Locator.Current.GetService(GetType(IRecipeSvc)).GetUserSetting("NumberOfPinsToSimulate")
            For i = 0 To SYSTEM_MAX_ZONES_MINUS_ONE
                ' Uses each counted zone's total of both pairs in milliseconds. With the defaults,
                ' zone i totals 4000 + 1000i, so four pins give 7000.
                If i < NumOfPins AndAlso Time1(i) + Time2(i) > TotalCycletime Then
                    TotalCycletime = Time1(i) + Time2(i)
                End If
            Next
            Return TotalCycletime
        End Get
    End Property

    Default Public Property opentime1(ByVal id) As Single
        Get
            ' Reads return the stored value times 1000, so 1.5 in the file reads as 1500.
            Return SimSeqObj(id).OpenTime1 * 1000
        End Get
        Set(ByVal value As Single)
            SimSeqObj(id).OpenTime1 = value
        End Set
    End Property

    Public Property closetime1(ByVal id) As Single
        Get
            Return SimSeqObj(id).CloseTime1 * 1000
        End Get
        Set(ByVal value As Single)
            SimSeqObj(id).CloseTime1 = value
        End Set
    End Property

    Public Property opentime2(ByVal id) As Single
        Get
            Return SimSeqObj(id).OpenTime2 * 1000
        End Get
        Set(ByVal value As Single)
            SimSeqObj(id).OpenTime2 = value
        End Set
    End Property

    Public Property closetime2(ByVal id) As Single
        Get
            Return SimSeqObj(id).CloseTime2 * 1000
        End Get
        Set(ByVal value As Single)
            SimSeqObj(id).CloseTime2 = value
        End Set
    End Property

    Public ReadOnly Property Time1(ByVal id) As Single
        Get
            ' A negative pair total is clamped to 0; otherwise the total is scaled by 1000, so 2.0
            ' + 1.5 gives 3500.
            If (SimSeqObj(id).CloseTime1 + SimSeqObj(id).OpenTime1) < 0 Then
                Return 0
            Else
                Return (SimSeqObj(id).CloseTime1 + SimSeqObj(id).OpenTime1) * 1000
            End If
        End Get
    End Property

    Public ReadOnly Property Time2(ByVal id) As Single
        Get
            ' Same clamping and scaling for the second pair.
            If (SimSeqObj(id).CloseTime2 + SimSeqObj(id).OpenTime2) < 0 Then
                Return 0
            Else
                Return (SimSeqObj(id).CloseTime2 + SimSeqObj(id).OpenTime2) * 1000
            End If

        End Get
    End Property
End Class
