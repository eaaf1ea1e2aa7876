Namespace Core
    ''' <summary>
    ''' A mold map as the display sees it: an image with nozzles placed on it.
    ''' </summary>
    Public Interface IMoldMapSource
        Event ImageChanged(obj As Object, e As EventArgs)
        Event NozzleCountChanged(obj As Object, e As EventArgs)
        Property Name As String
        Function GetNozzle(index As Integer) As IMoldMapNozzle
        Function GetAllNozzles() As IEnumerable(Of IMoldMapNozzle)
        Function GetImage() As Image
        Function GetCount() As Integer
    End Interface

    Public Interface IMoldMapNozzle
        Property NozzleLocation As Point
        Property NozzleVisible As Boolean
        Property NozzleDisplayID As Integer
    End Interface

    Public Module MoldMapSourceHelper
        ''' <summary>
        ''' Lays the nozzles out evenly, row by row, in a grid over the area; an empty area (Nothing)
        ''' means the whole image. Each nozzle sits in the middle of its cell.
        ''' </summary>
        Public Sub ResetNozzleLocations(source As IMoldMapSource, area As Rectangle)
            Dim count As Integer = source.GetCount()
            If count = 0 Then Return
            If area.IsEmpty Then area = New Rectangle(Point.Empty, source.GetImage().Size)
            Dim columns As Integer = CInt(Math.Ceiling(Math.Sqrt(count)))
            Dim rows As Integer = CInt(Math.Ceiling(count / columns))
            For i As Integer = 0 To count - 1
                source.GetNozzle(i).NozzleLocation = New Point(area.X + CInt(area.Width * ((i Mod columns) + 0.5) / columns),
                                                               area.Y + CInt(area.Height * ((i \ columns) + 0.5) / rows))
            Next
        End Sub
    End Module
End Namespace
