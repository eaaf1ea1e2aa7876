Imports RALBETO.Synflow.Business

Public Class ErrorLogTests
    Private Shared ReadOnly CurrentFile As String = Path.Combine(BusinessConstants.SystemErrorPath, "ErrorFile - Current.txt")

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with the error folder
    ''' deleted.
    ''' </summary>
    Public Sub New()
        If Directory.Exists(BusinessConstants.SystemErrorPath) Then Directory.Delete(BusinessConstants.SystemErrorPath, True)
    End Sub

    <Fact>
    Public Sub ErrorsAreWrittenAnnouncedAndArchivedPastTheLimit()
        ' The limit counts file lines including the header, as the line counts asserted below
        ' show.
        Using h As New Harness(settingValues:="ErrorLogLimit=3")
            Dim announced As New List(Of String)
            AddHandler h.Errors.ErrorChanged, Sub(item) announced.Add(item.Item1)
            Dim changes As Integer = 0
            AddHandler h.Errors.LogChanged, Sub(sender, e) changes += 1
            h.Errors.AddError(-1, ErrorLogType.CommunicationLost)
            h.Errors.AddError(30, ErrorLogType.VelocityError)
            ' Id -1 is announced without a zone, while 30 is the B move of zone 7 (30 - 24 + 1).
            Assert.Equal({"Communication lost with the controller", "Zone 7B Velocity out of range"}, announced)
            Assert.Equal(2, changes)
            Assert.True(h.Errors.HasError)

            Dim lines As String() = File.ReadAllLines(CurrentFile)
            Assert.Equal(3, lines.Length)
            Assert.Equal("Date" & vbTab & "Time" & vbTab & "Zone" & vbTab & "isBMove" & vbTab & "ErrorCode" & vbTab & "description", lines(0))
            ' The system error is written as zone 0 with ErrorCode 5.
            Assert.EndsWith(vbTab & "0" & vbTab & "False" & vbTab & "5" & vbTab & "Communication lost with the controller", lines(1))
            Assert.EndsWith(vbTab & "7" & vbTab & "True" & vbTab & "2" & vbTab & "Velocity out of range", lines(2))

            ' The fourth line passes the limit of 3: the file becomes the archive.
            h.Errors.AddError(6, ErrorLogType.CycleIncompleteError)
            ' Header plus three errors makes four lines, past the limit of 3, so the current file
            ' moved to the archive whole.
            Assert.False(File.Exists(CurrentFile))
            Assert.Equal(4, File.ReadAllLines(Path.Combine(BusinessConstants.SystemErrorPath, "ErrorFile - Archive.txt")).Length)
            h.Errors.AddError(6, ErrorLogType.CycleIncompleteError)
            ' The new current file holds a fresh header and the one new error.
            Assert.Equal(2, File.ReadAllLines(CurrentFile).Length)
        End Using
    End Sub

    <Fact>
    Public Sub ClearErrorRemovesBothMovesOfAZoneAndClearSystemErrorAll()
        Using h As New Harness(settingValues:="saveErrorLog=False")
            h.Errors.AddError(6, ErrorLogType.VelocityError)
            h.Errors.AddError(30, ErrorLogType.VelocityError)
            h.Errors.AddError(7, ErrorLogType.VelocityError)
            h.Errors.AddError(6, ErrorLogType.CycleIncompleteError)
            ' With saveErrorLog False the errors stay in memory and no current file is written.
            Assert.False(File.Exists(CurrentFile))

            Dim changes As Integer = 0
            AddHandler h.Errors.LogChanged, Sub(sender, e) changes += 1
            h.Errors.ClearError(6, ErrorLogType.VelocityError)
            ' Clearing id 6 also removed id 30, the B move of the same zone, but kept zone 6's
            ' cycle-incomplete error.
            Assert.Equal({"Zone 8A Velocity out of range", "Zone 7 Cycle incomplete"}, h.Errors.GetErrors().Select(Function(e) e.Item1))
            h.Errors.ClearError(6, ErrorLogType.VelocityError)
            ' The second clear found nothing to remove, so LogChanged fired only once.
            Assert.Equal(1, changes)

            Dim cleared As Boolean = False
            AddHandler h.Errors.Cleared, Sub() cleared = True
            ' ClearSystemError removes every remaining error, zone errors included, and raises
            ' Cleared.
            h.Errors.ClearSystemError()
            Assert.True(cleared)
            Assert.Empty(h.Errors.GetErrors())
            Assert.False(h.Errors.HasError)
        End Using
    End Sub
End Class
