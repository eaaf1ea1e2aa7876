Namespace Core
    ''' <summary>
    ''' Settings kept in an XML file, one element a setting: &lt;settings&gt;&lt;name&gt;value&lt;/name&gt;...
    ''' Values come back as the strings the file holds, or as the objects last stored.
    ''' </summary>
    Public Class SettingsSvc
        Implements ISettingsSvc

        Private ReadOnly _fileName As String
        Private ReadOnly _values As New Dictionary(Of String, Object)
        Private ReadOnly _lock As New Object

        Public Sub New(fileName As String)
            _fileName = fileName
            Dim doc As New XmlDocument
            ' Load throws on a missing or malformed file, so construction fails instead of
            ' starting with no settings.
            doc.Load(fileName)
            For Each elem As XmlElement In doc.DocumentElement.ChildNodes.OfType(Of XmlElement)()
                ' Only element children of the root are read, and a repeated element name keeps
                ' its last value.
                _values(elem.Name) = elem.InnerText
            Next
        End Sub

        Default Public Property Item(name As String) As Object Implements ISettingsSvc.Item
            Get
                SyncLock _lock
                    ' An unknown name throws here, while the setter below adds it instead.
                    If Not _values.ContainsKey(name) Then Throw New KeyNotFoundException("Unknown setting '" & name & "'")
                    Return _values(name)
                End SyncLock
            End Get
            Set(value As Object)
                SyncLock _lock
                    _values(name) = value
                End SyncLock
            End Set
        End Property

        Public Sub Save() Implements ISettingsSvc.Save
            Dim doc As New XmlDocument
            Dim root As XmlElement = doc.AppendChild(doc.CreateElement("settings"))
            SyncLock _lock
                For Each pair In _values
                    ' Values are written with the current culture, so a Single 12.5 becomes "12,5"
                    ' under a comma-decimal culture, and every key must be a valid XML element
                    ' name.
                    root.AppendChild(doc.CreateElement(pair.Key)).InnerText = Convert.ToString(pair.Value, Globalization.CultureInfo.CurrentCulture)
                Next
            End SyncLock
            ' The file is rewritten outside the lock, and non-element nodes of the loaded file are
            ' not carried over.
            doc.Save(_fileName)
        End Sub
    End Class
End Namespace
