' Runs a repeating sync on a long-running background task. Each pass checks that the datastore is
' reachable and has a security token. If not, it clears the token and blocks until reconnection
' yields a new one. Then it invokes the sync action and sleeps for syncTimeMs. Start and Stop
' toggle the shared _running flag. Stop waits for the task and builds a fresh unstarted one,
' because a Task cannot be started twice.
Imports GallaLia
Imports SelvoNia.Structures
Imports System.Threading.Tasks

Class SyncManager
    Public Sub New(datastoreClient As DatastoreClient, syncAction As Action, syncTimeMs As Integer, logger As Action(Of String))
        _datastoreClient = datastoreClient
        _syncTimeMs = syncTimeMs
        ' The task is created unstarted and does nothing until Start.
        _updateTask = CreateUpdateTask()
        _updater = syncAction
        _logger = logger
    End Sub

    Public Sub Start()
        If _running Then Return
        _running = True
        Try
            ' Task.Start throws if the task has already been started, and that exception is
            ' swallowed here.
            _updateTask.Start()
        Catch ex As Exception
            'already running, ignore
        End Try
    End Sub

    Private Function CheckConnection() As Boolean
        Try
            Return ClientFunctions.isUp(_datastoreClient.NetworkDetails)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function CreateUpdateTask() As Task
        Return New Task(AddressOf Update, TaskCreationOptions.LongRunning)
    End Function

    ''' <summary>
    ''' Retries every 5 seconds until Reconnect returns a non-empty token. It never returns
    ''' otherwise, so the update loop stalls while the datastore is unreachable.
    ''' </summary>
    Private Async Function ReEstablishConnection() As Task(Of String)
        Dim retry As Boolean = True
        Dim token As String = Nothing
        While retry = True
            Try
                token = _datastoreClient.Reconnect()
                If String.IsNullOrEmpty(token) Then
                    retry = True
                Else
                    Exit While
                End If
            Catch ex As Exception
                retry = True
            End Try
            Await Task.Delay(5000)
        End While
        Return token
    End Function

    ''' <summary>
    ''' As an Async Sub it cannot be awaited. It returns to the caller at the await, while the
    ''' current pass, including its sleep, runs to the end.
    ''' </summary>
    Public Async Sub [Stop]()
        If (_running = False) Then Return
        _running = False
        Await Task.WhenAll(New List(Of Task)() From {_updateTask})
        _updateTask = CreateUpdateTask()
    End Sub

    Public Sub Update()
        Do While _running = True
            Try
                ' Or evaluates both sides, so the token is read even when the connection check
                ' fails.
                If Not CheckConnection() Or _datastoreClient.NetworkDetails.securityToken Is Nothing Then
                    _datastoreClient.NetworkDetails.securityToken = Nothing
                    ' Result blocks the update thread until a token is obtained.
                    _datastoreClient.NetworkDetails.securityToken = ReEstablishConnection().Result
                End If
                _updater.Invoke()
                ' _running is only checked at the top of the loop, so a Stop waits out this delay.
                Task.Delay(_syncTimeMs).Wait()
            Catch ex As Exception
                ' Exceptions are logged and the loop continues, so a failing sync action retries
                ' every pass.
                _logger.Invoke(String.Format("{0:hh:mm:ss} SyncManager update error: {1}", Now, ex))
            End Try
        Loop
    End Sub

    Private ReadOnly _syncTimeMs As Integer
    Private ReadOnly _datastoreClient As DatastoreClient
    Private ReadOnly _updater As Action
    Private ReadOnly _logger As Action(Of String)
    Private _updateTask As Task
    Private _running As Boolean = False
End Class
