Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.ServiceModel

''' <summary>The stand-ins: Core, G400 board, readers 1 and 2 on the test addresses.</summary>
Public Class StandInsFixture
    Implements IDisposable

    ''' <summary>
    ''' Created in the order Core, G400, reader 1, reader 2; a field still Nothing means its process
    ''' was never started.
    ''' </summary>
    Public Core, G400, Reader1, Reader2 As StandIn

    Public Sub New()
        Try
            Core = StandIn.Core()
            G400 = StandIn.G400()
            Reader1 = StandIn.Reader("127.0.0.11", "TEST-R1", "02-00-00-00-00-11")
            Reader2 = StandIn.Reader("127.0.0.12", "TEST-R2", "02-00-00-00-00-12")
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Overridable so StationFixture can shut its manager down first and then call this; the
    ''' Nothing checks cover a partly built fixture.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        For Each S In {Reader1, Reader2, G400, Core}
            If S IsNot Nothing Then S.Dispose()
        Next
    End Sub
End Class

Public Class ServiceStartStopTests
    Implements IClassFixture(Of StandInsFixture)

    Private ReadOnly F As StandInsFixture

    Public Sub New(Fixture As StandInsFixture)
        F = Fixture
    End Sub

    <Fact>
    Public Sub OnStartOpensTheHostAndStartsTheManagerOnStopTurnsTheLightsOffAndClosesTheReaders()
        Dim Svc As New SvcMain()
        ' A function, so the private mReaderSvcHost field is read anew on each call and reflects
        ' its value after OnStart and again after OnStop.
        Dim Host = Function() DirectCast(GetType(SvcMain).GetField("mReaderSvcHost", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Svc), ServiceHost)
        ' Marks taken before OnStart so the waits below accept only lines the readers print during
        ' this run, not lines from earlier tests sharing the fixture.
        Dim Mark1 = F.Reader1.Mark, Mark2 = F.Reader2.Mark

        ' OnStart takes a String() of arguments, so the argument array wraps an empty String() as
        ' its one element.
        Run(Svc, "OnStart", {New String() {}})
        Try
            Assert.Equal(CommunicationState.Opened, Host().State)
            F.G400.WaitFor("output 2 (red) -> On")
            F.Reader1.WaitFor("ENABLE_EVENTS_AND_REPORTS", Mark1)
            F.Reader2.WaitFor("ENABLE_EVENTS_AND_REPORTS", Mark2)
            F.Core.WaitFor("AuthenticateStation")
        Finally
            ' A new mark, so each Off line must come from OnStop rather than from earlier output.
            Dim LightsMark = F.G400.Mark
            Run(Svc, "OnStop", Nothing)
            Assert.Equal(CommunicationState.Closed, Host().State)
            For Each Light In {"green", "amber", "red"}
                F.G400.WaitFor($"({Light}) -> Off", LightsMark)
            Next
            F.Reader1.WaitFor("CLOSE_CONNECTION", Mark1)
            F.Reader2.WaitFor("CLOSE_CONNECTION", Mark2)
        End Try
    End Sub

    ''' <summary>Runs the service's Protected OnStart or OnStop, as the service host does.</summary>
    Private Shared Sub Run(Svc As SvcMain, Name As String, Args As Object())
        ' Reflection lets the test call the Protected methods; any exception they throw comes back
        ' wrapped in TargetInvocationException.
        GetType(SvcMain).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Svc, Args)
    End Sub

    <Fact>
    Public Sub OnStartFailsWhenTheHostCannotOpenAndOnStopStillEnds()
        ' The discovery port (127.0.0.1:3702) is taken, so the host faults while it opens.
        Dim Busy As New TcpListener(IPAddress.Loopback, 3702)
        Busy.Start()
        Try
            Dim Svc As New SvcMain()
            ' OnStart's failure surfaces through Invoke's wrapper; OnStop is then called on the
            ' same service and must still return.
            Assert.Throws(Of TargetInvocationException)(
                Sub() Run(Svc, "OnStart", {New String() {}}))
            Run(Svc, "OnStop", Nothing)
        Finally
            ' Stopped in Finally so port 3702 is free again for other tests that open the host.
            Busy.Stop()
        End Try
    End Sub

End Class
