Imports System.Threading

''' <summary>
''' CoreClientControl against the Core stand-in, started in this process on port 8734 (App.config).
''' Tests of one class run one after another, so the stand-in is down outside the test that opens it.
''' </summary>
Public Class CoreClientControlTests

    ''' <summary>
    ''' Upper bound for each wait on an event the control raises from its own threads; WaitOne
    ''' returns False after 20 s, so a missing event fails an assertion instead of blocking the run.
    ''' </summary>
    Private Const WAIT_MS As Integer = 20000

    <Fact>
    Public Sub ConnectsAndTheSignInIsRefusedSoNoObservationIsLogged()
        ' The Core host is opened in this process before the control starts, so the first
        ' connection attempt finds it listening; it is aborted in Finally whatever the outcome.
        Dim host = CoreService.CoreServiceHost.Open(8734)
        Dim ctrl As New CoreClientControl("CoreService", "SERIAL-0001|1")
        Dim connected As New ManualResetEvent(False)
        Dim answered As New ManualResetEvent(False)
        Dim reply As CoreAuthResponse = Nothing
        ' Both handlers are attached before Start, so neither the connection report nor the
        ' sign-in reply can be raised before anyone listens.
        AddHandler ctrl.ConnectionStatusChanged, Sub(s, isConnected)
                                                     If isConnected Then connected.Set()
                                                 End Sub
        AddHandler ctrl.AuthenticationChanged, Sub(s, r)
                                                   reply = r
                                                   answered.Set()
                                               End Sub
        Try
            ctrl.Start()
            Assert.True(connected.WaitOne(WAIT_MS))
            Assert.True(answered.WaitOne(WAIT_MS))
            Assert.True(ctrl.IsConnected)
            Assert.NotNull(reply)
            Assert.True(reply.IsError)
            Assert.Null(reply.AuthToken)

            ' With the sign-in refused there is no token, so LogObservation is expected to return
            ' False for this read.
            Dim obs As New Observation(Now, "300833B2DDD9014000000001", "", "ZENVILIX-STATION-01", 1,
                                       Observation.ObservationType.Read, Nothing, 0, "-55", "PORTAL-1", 0, 0, 0, "")
            Assert.False(ctrl.LogObservation(obs))
        Finally
            ctrl.ShutdownWithWait(5000)
            host.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub WithNoCoreListeningTheCoreIsReportedNotConnected()
        Dim ctrl As New CoreClientControl("CoreService", "SERIAL-0001|1")
        Dim reported As New ManualResetEvent(False)
        ' Starts as True, so the assertion on it passes only if a report of False actually
        ' arrived.
        Dim status As Boolean = True
        Dim signInRaised As Boolean = False
        AddHandler ctrl.ConnectionStatusChanged, Sub(s, isConnected)
                                                     status = isConnected
                                                     reported.Set()
                                                 End Sub
        ' Set by any sign-in reply; with nothing listening on the port the control is expected to
        ' raise none.
        AddHandler ctrl.AuthenticationChanged, Sub(s, r) signInRaised = True
        Try
            ctrl.Start()
            Assert.True(reported.WaitOne(WAIT_MS))
            Assert.False(status)
            Assert.False(ctrl.IsConnected)
            Assert.False(signInRaised)
        Finally
            ctrl.ShutdownWithWait(5000)
        End Try
    End Sub

End Class
