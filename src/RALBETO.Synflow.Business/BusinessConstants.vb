' Holds shared paths and limits: trace and error folders under User beside the running assembly,
' two runtime flags, the connected zone count with its last index, and fixed lengths.
Imports RALBETO.Framework.Core

Public Module BusinessConstants
  Public ReadOnly SystemApplicationPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
  Public ReadOnly SystemTracePath As String = System.IO.Path.Combine(SystemApplicationPath, "User", "Traces")
  Public ReadOnly SystemErrorPath As String = System.IO.Path.Combine(SystemApplicationPath, "User", "Errors")
  Public SystemOfflineMode As Boolean = False
  Public SaveTrace As Boolean = False


  Public Const SystemConnectedZones As Byte = 24
  ''' <summary>
  ''' Last zone index, 23; ErrorSvc treats any id above it as the B step of zone id minus 24.
  ''' </summary>
  Public Const SYSTEM_MAX_ZONES_MINUS_ONE As Byte = (SystemConnectedZones - 1)
  Public Const SYSTEM_NAME_LEN As Integer = 32
  Public Const SYSTEM_TX_RCP_LEN As Integer = 238
  Public Const SYSTEM_JBRECIPE_COUNT As Integer = 8
End Module
