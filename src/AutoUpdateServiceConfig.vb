Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' The state of the service's operations, shared by every call. It is kept on disk beside the
''' service, so a new start reads the state that the last run left.
''' </summary>
Public Class AutoUpdateServiceConfig

    Private Shared ReadOnly FilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AutoUpdateServiceConfig.json")

    <JsonProperty("State")>
    Private _state As AutoUpdaterState = AutoUpdaterState.eStateIdle

    ''' <summary>
    ''' Every change of state is saved at once.
    ''' </summary>
    <JsonIgnore()>
    Public Property State As AutoUpdaterState
        Get
            Return _state
        End Get
        Set(value As AutoUpdaterState)
            _state = value
            Save()
        End Set
    End Property

    Public Status As AutoUpdaterStatus
    Public Operation As AutoUpdateOperation = AutoUpdateOperation.eOperationNone
    Public Progress As Integer
    Public StatusText As String = ""
    Public ErrorMessage As String = ""
    Public ErrorTrace As String = ""
    Public UpdateForceUpdate As Boolean
    Public UpdateBackupProgress As Integer

    ''' <summary>
    ''' The arguments of the operation that a restart of the service resumes.
    ''' </summary>
    Public RestartArguments As String()

    ''' <summary>
    ''' Loaded again from the configuration database by each operation, so it is not saved.
    ''' </summary>
    <JsonIgnore()>
    Public DataModels As List(Of ObriviaDataModel)

    Public Shared Function Load() As AutoUpdateServiceConfig
        If File.Exists(FilePath) Then
            Return JsonConvert.DeserializeObject(Of AutoUpdateServiceConfig)(File.ReadAllText(FilePath))
        End If
        Return New AutoUpdateServiceConfig()
    End Function

    Public Sub Save()
        SyncLock FilePath
            File.WriteAllText(FilePath, JsonConvert.SerializeObject(Me, Formatting.Indented))
        End SyncLock
    End Sub

End Class
