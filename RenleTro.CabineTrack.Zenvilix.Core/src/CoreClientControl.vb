Imports System.ServiceModel
Imports System.Threading
Imports RenleTro.Logger

''' <summary>
''' Keeps a duplex CoreClient connected to the Core on its own thread and signs the station in with
''' AuthenticateStation(SerialNum) on each connect. A lost connection is reopened after a pause.
''' </summary>
Public Class CoreClientControl
    Inherits RenleTro.Threading.ThreadManager

    Private Const RECONNECT_PAUSE_MS As Integer = 5000
    Private Const CHECK_INTERVAL_MS As Integer = 1000

    Private ReadOnly mEndpointName As String
    Private ReadOnly mSerialNum As String
    Private ReadOnly mLock As New Object
    Private mClient As CoreClient
    Private mAuthToken As String
    Private mConnected As Boolean
    Private mReported As Boolean

    ''' <summary>Raised on the first connect attempt and on every change after it.</summary>
    Public Event ConnectionStatusChanged(sender As Object, IsConnected As Boolean)

    ''' <summary>The Core's answer to AuthenticateStation; Nothing when the Core gave no answer.</summary>
    Public Event AuthenticationChanged(sender As Object, AuthReply As CoreAuthResponse)

    Public Sub New(endpointConfigurationName As String, SerialNum As String)
        mEndpointName = endpointConfigurationName
        mSerialNum = SerialNum
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "CoreClientControl"
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            SyncLock mLock
                Return mConnected AndAlso mClient IsNot Nothing AndAlso mClient.State = CommunicationState.Opened
            End SyncLock
        End Get
    End Property

    Protected Overrides Sub ThreadMain()
        AppLogger.LogMsg(LogLevel.Track, "CoreClientControl: started, endpoint {0}", mEndpointName)
        Do
            Dim pause = CHECK_INTERVAL_MS
            If Not IsConnected Then
                DropClient()
                If Not Connect() Then pause = RECONNECT_PAUSE_MS
            End If
            If ShutdownEvent.WaitOne(pause) Then Exit Do
        Loop

        Dim c As CoreClient
        Dim token As String
        SyncLock mLock
            c = mClient
            token = mAuthToken
        End SyncLock
        If c IsNot Nothing AndAlso c.State = CommunicationState.Opened Then
            Try
                If token IsNot Nothing Then c.StationLogOff(token)
                c.Unsubscribe()
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Warning, "CoreClientControl: log off failed: {0}", ex.Message)
            End Try
        End If
        ' No event for a stop that was asked for: a control started in this one's place may already
        ' have reported its own connection.
        SyncLock mLock
            mClient = Nothing
            mAuthToken = Nothing
            mConnected = False
        End SyncLock
        If c IsNot Nothing Then AbortQuietly(c)
        AppLogger.LogMsg(LogLevel.Track, "CoreClientControl: stopped")
    End Sub

    ''' <summary>Opens a client, subscribes and signs in; False when the Core could not be reached.</summary>
    Private Function Connect() As Boolean
        Dim c As CoreClient = Nothing
        Try
            c = New CoreClient(New InstanceContext(New CoreCallbackHandler), mEndpointName)
            c.Open()
            c.Subscribe()
            SyncLock mLock
                mClient = c
            End SyncLock
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Warning, "CoreClientControl: cannot connect to the Core: {0}", ex.Message)
            If c IsNot Nothing Then AbortQuietly(c)
            SetConnected(False)
            Return False
        End Try
        SetConnected(True)

        Dim reply As CoreAuthResponse = Nothing
        Try
            reply = c.AuthenticateStation(mSerialNum)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Warning, "CoreClientControl: AuthenticateStation failed: {0}", ex.Message)
            Fault(c)
        End Try
        SyncLock mLock
            mAuthToken = If(reply IsNot Nothing AndAlso Not reply.IsError, reply.AuthToken, Nothing)
        End SyncLock
        AppLogger.LogMsg(LogLevel.Info, "CoreClientControl: sign-in reply: {0}", If(reply Is Nothing, "none", reply.ToString))
        RaiseEvent AuthenticationChanged(Me, reply)
        Return True
    End Function

    Private Sub SetConnected(value As Boolean)
        Dim changed As Boolean
        SyncLock mLock
            changed = Not mReported OrElse mConnected <> value
            mConnected = value
            mReported = True
        End SyncLock
        If changed Then RaiseEvent ConnectionStatusChanged(Me, value)
    End Sub

    ''' <summary>Marks the connection lost so the thread reopens it.</summary>
    Private Sub Fault(c As CoreClient)
        SyncLock mLock
            If c IsNot mClient Then Return
            mAuthToken = Nothing
        End SyncLock
        AbortQuietly(c)
    End Sub

    Private Sub DropClient()
        Dim c As CoreClient
        SyncLock mLock
            c = mClient
            mClient = Nothing
            mAuthToken = Nothing
        End SyncLock
        If c IsNot Nothing Then
            AbortQuietly(c)
            SetConnected(False)
        End If
    End Sub

    ''' <summary>Mono builds the channel, and connects, on first use: Abort of a client that never
    ''' connected tries again and throws.</summary>
    Private Shared Sub AbortQuietly(c As CoreClient)
        Try
            c.Abort()
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Debug, "CoreClientControl: abort: {0}", ex.Message)
        End Try
    End Sub

    Private Function CurrentClient() As CoreClient
        SyncLock mLock
            Return mClient
        End SyncLock
    End Function

    ''' <summary>The station's antenna rows from the Core; Nothing when not connected or on error.</summary>
    Public Function GetAntennaListByStation(station As String) As List(Of AntennaMaster)
        Dim c = CurrentClient()
        If c Is Nothing Then Return Nothing
        Try
            Return c.GetAntennaListByStation(station)
        Catch ex As FaultException
            AppLogger.LogMsg(LogLevel.Warning, "CoreClientControl.GetAntennaListByStation refused: {0}", ex.Message)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "CoreClientControl.GetAntennaListByStation failed: {0}", ex.Message)
            Fault(c)
        End Try
        Return Nothing
    End Function

    ''' <summary>Sends one observation with the session's token (Nothing before sign-in, which the Core refuses); False when not connected, on refusal or error.</summary>
    Public Function LogObservation(obs As Observation) As Boolean
        Dim c As CoreClient
        Dim token As String
        SyncLock mLock
            c = mClient
            token = mAuthToken
        End SyncLock
        If c Is Nothing Then
            AppLogger.LogMsg(LogLevel.Debug, "CoreClientControl.LogObservation: not connected to the Core")
            Return False
        End If
        Try
            Dim resp = c.LogObservation(token, obs)
            If resp Is Nothing OrElse resp.IsError Then
                AppLogger.LogMsg(LogLevel.Warning, "CoreClientControl.LogObservation refused: {0}", If(resp Is Nothing, "no reply", resp.ErrMsg))
                Return False
            End If
            Return True
        Catch ex As FaultException
            AppLogger.LogMsg(LogLevel.Warning, "CoreClientControl.LogObservation refused: {0}", ex.Message)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "CoreClientControl.LogObservation failed: {0}", ex.Message)
            Fault(c)
        End Try
        Return False
    End Function

End Class
