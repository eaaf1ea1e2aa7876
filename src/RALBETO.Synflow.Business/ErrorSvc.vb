' Keeps an in-memory log of system and zone errors, can mirror each one to a tab-separated text
' file, and notifies listeners. AddError builds an ErrorData from the zone's current step and
' appends it under a lock. It writes the entry when the saveErrorLog setting is on, then raises
' ErrorChanged with the formatted entry, followed by LogChanged. ClearError, ClearSystemError and
' GetErrors use the same list and lock, and LogChanged tells listeners to fetch a fresh copy
' through GetErrors.
Imports RALBETO.Framework.Core
Imports Splat
Public Class ErrorSvc
  Implements IEnableLogger, IErrorSvc

  ''' <summary>
  ''' Apart from HasError, every access to this list goes through _errorLock.
  ''' </summary>
  Private _errorLog As New List(Of ErrorData)
  Private _settings As ISettingsSvc
  Private _errorLock As New Object

  Public ReadOnly Property HasError() As Boolean
    Get
      Return _errorLog.Count > 0
    End Get
  End Property

  Public Sub New()
    ' Settings are resolved once from the Splat locator, so ISettingsSvc must be registered before
    ' this service is created.
    _settings = CType(Locator.Current.GetService(GetType(ISettingsSvc)), ISettingsSvc)
  End Sub

  ''' <summary>
  ''' Ajout d'une Erreur dans la liste
  ''' </summary>
  ''' <param name="ZoneID">Numero de zone en erreur</param>
  ''' <param name="errorType">Type d'erreur</param>
  Public Sub AddError(ZoneID As Integer, errorType As ErrorLogType) Implements IErrorSvc.AddError

    Dim Data As New ErrorData
    Data.TimeStamp = Now
    Data.ErrorType = errorType
    If ZoneID = -1 Then
      'Erreur Système
      Data.ID = -1
      Data.IsB = False
    Else
      ' For example, 30 maps to zone 6 and reads StepB, while 5 stays zone 5 and reads StepA.
      Dim Zone = CInt(IIf(ZoneID > SYSTEM_MAX_ZONES_MINUS_ONE, ZoneID - SystemConnectedZones, ZoneID))
      With Locator.Current.GetService(Of ISchedulerSvc).Zones(Zone)
        Data.ID = Zone

        If ZoneID > SYSTEM_MAX_ZONES_MINUS_ONE Then
          Data.CycleNumber = .StepB.CycleNumber
          Data.IsB = True
        Else
          Data.CycleNumber = .StepA.CycleNumber
          Data.IsB = False
        End If
      End With
    End If

    SyncLock _errorLock
      _errorLog.Add(Data)
    End SyncLock

    ' The file write runs outside the lock, and _WriteError catches and logs its own failures, so
    ' the events below still fire.
    If CBool(_settings("saveErrorLog")) Then _WriteError(Data)

    'fire ErrorEvent
    RaiseEvent ErrorChanged(_FormatError(Data))

    'Fire
    RaiseEvent LogChanged(Me, New EventArgs)
  End Sub

  ''' <summary>
  ''' Suppression du Fichier Erreur
  ''' </summary>
  Public Sub DeleteErrorFile() Implements IErrorSvc.DeleteErrorFile
    ' Only the current file is removed; the archive copy made by _WriteError stays.
    Dim sFileName As String = SystemErrorPath & "\ErrorFile - Current.txt"
    System.IO.File.Delete(sFileName)
    MsgBox(Language.sTxt("ErrorFileCleared"))

  End Sub

  ''' <summary>
  ''' Ecriture de l'Erreur dans le Fichier
  ''' </summary>
  ''' <param name="errorData">Donnees de l'erreur</param>
  Private Sub _WriteError(errorData As ErrorData)
    Try
      ' Check Directory
      Dim FilePath As String = SystemErrorPath
      If Not IO.Directory.Exists(FilePath) Then
        IO.Directory.CreateDirectory(FilePath)
      End If
      Dim NewDirFileInfo As New System.IO.FileInfo(FilePath)
      If Not NewDirFileInfo.Exists Then
        IO.Directory.CreateDirectory(FilePath)
      End If

      Dim FileError As String = FilePath & "\ErrorFile - Current.txt"

      ' A new file gets a header row first, so each appended line falls under Date, Time, Zone,
      ' isBMove, ErrorCode and description.
      If Not IO.File.Exists(FileError) Then
        'Le Fichier Présent n'existe pas
        Dim fsErrorFileTx As New System.IO.FileStream(FileError, IO.FileMode.Create, IO.FileAccess.Write)
        Dim srErrorFileTx As New IO.StreamWriter(fsErrorFileTx)
        Dim strText As String
        strText = "Date" & Chr(9) & "Time" & Chr(9)
        strText = strText & "Zone" & Chr(9) & "isBMove" & Chr(9) & "ErrorCode" & Chr(9) & "description"
        srErrorFileTx.WriteLine(strText)
        srErrorFileTx.Close()
        fsErrorFileTx = Nothing
      End If

      Dim fsErrorFile As New System.IO.FileStream(FileError, IO.FileMode.Append, IO.FileAccess.Write)
      Dim srErrorFile As New IO.StreamWriter(fsErrorFile)
      Dim strErrorLine As String = String.Empty
      strErrorLine += errorData.TimeStamp.ToString("dd MMM yy") & Chr(9)                 'Date
      strErrorLine += errorData.TimeStamp.ToString("hh:mm:ss tt") & Chr(9)               'time
      ' Zones are written one-based, so a system error (ID -1) appears as 0.
      strErrorLine += (errorData.ID + 1) & Chr(9)                                        'zone id
      strErrorLine += errorData.IsB & Chr(9)                                             'is B
      strErrorLine += errorData.ErrorType & Chr(9)                                       'error code
      strErrorLine += errorData.ErrorDesc                                                'error desc
      srErrorFile.WriteLine(strErrorLine)
      srErrorFile.Close()
      fsErrorFile = Nothing

      ' The header counts as a line. Once the count passes ErrorLogLimit, the file overwrites any
      ' earlier archive and is deleted, so the next write starts a fresh file with a new header.
      If IO.File.ReadAllLines(FileError).Length > _settings("ErrorLogLimit") Then
        IO.File.Copy(FileError, FilePath & "\ErrorFile - Archive.txt", True)
        IO.File.Delete(FileError)
      End If

    Catch ex As Exception
      Me.Log.ErrorException("Error writing error!", ex)
    End Try

  End Sub

  ''' <summary>
  ''' Suppression d'un erreur
  ''' </summary>
  Public Sub ClearError(ZoneID As Integer, errorType As ErrorLogType) Implements IErrorSvc.ClearError
    Dim ErrorCleared As Boolean = False
    SyncLock _errorLock
      ' The loop walks backwards so RemoveAt never shifts entries not yet visited. Every entry
      ' matching both ID and type is removed, and LogChanged fires only if at least one went.
      For i As Integer = _errorLog.Count - 1 To 0 Step -1
        If _errorLog(i).ID = ZoneID And _errorLog(i).ErrorType = errorType Then
          _errorLog.RemoveAt(i)
          ErrorCleared = True
        End If
      Next
    End SyncLock

    If ErrorCleared Then
      RaiseEvent LogChanged(Me, New EventArgs)
    End If

  End Sub

  ''' <summary>
  ''' Empties the whole log, zone errors included, then has the scheduler clear its own errors
  ''' before raising Cleared and then LogChanged.
  ''' </summary>
  Public Sub ClearSystemError() Implements IErrorSvc.ClearSystemError
    SyncLock _errorLock
      _errorLog.Clear()
    End SyncLock

    'Scheduler
    CType(Locator.Current.GetService(GetType(ISchedulerSvc)), ISchedulerSvc).ClearErrors()

    'fire ErrorEvent
    RaiseEvent Cleared()

    'Fire
    RaiseEvent LogChanged(Me, New EventArgs)
  End Sub

  Public Function GetErrors() As IEnumerable(Of Tuple(Of String, String)) Implements IErrorSvc.GetErrors
    Dim errors As New List(Of Tuple(Of String, String))

    ' Builds a formatted copy under the lock, so callers can enumerate it while other threads add
    ' or clear errors.
    SyncLock _errorLock
      For Each item In _errorLog
        errors.Add(_FormatError(item))
      Next
    End SyncLock

    Return errors
  End Function

  Private Function _FormatError(item As ErrorData) As Tuple(Of String, String)
    Dim first As String
    If item.ID = -1 Then
      first = String.Empty
    Else
      ' The A/B suffix is added only for velocity errors: ID 6 with IsB True gives "Zone 7B ",
      ' while any other type gives "Zone 7 ".
      first = String.Format("Zone {0}{1} ", item.ID + 1, IIf(item.ErrorType = ErrorLogType.VelocityError, IIf(item.IsB, "B", "A"), ""))
    End If

    ' The second item is the timestamp as month/day/year followed by 12-hour time with AM/PM.
    Return Tuple.Create(first & item.ErrorDesc, String.Format("{0} {1}", item.TimeStamp.ToString("MM/dd/yyyy"), item.TimeStamp.ToString("hh:mm:ss tt")))
  End Function

  Public Sub FireError() Implements IErrorSvc.FireError
  End Sub

  Public Event ErrorChanged As IErrorSvc.ErrorChangedEventHandler
  Public Event Cleared As IErrorSvc.ClearedEventHandler
  Public Event LogChanged As IErrorSvc.LogChangedEventHandler
End Class
