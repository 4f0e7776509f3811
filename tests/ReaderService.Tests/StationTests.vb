Imports System.Reflection
Imports System.Threading

''' <summary>
''' The stand-ins and one started system manager,
''' shared by the tests of <see cref="StationTests"/>. Ready once the licence chain has tried reader 2's key.
''' </summary>
Public Class StationFixture
    Inherits StandInsFixture

    ''' <summary>
    ''' Each key is serial|MAC, matching the --serial and --mac arguments the fixture passes to
    ''' readers 1 and 2.
    ''' </summary>
    Public Const KEY1 As String = "TEST-R1|02-00-00-00-00-11"
    Public Const KEY2 As String = "TEST-R2|02-00-00-00-00-12"

    ''' <summary>
    ''' One manager serves every test in StationTests, so each test sees the state earlier ones
    ''' left; this is why they take marks before acting.
    ''' </summary>
    Public Manager As clsSystemManager
    ''' <summary>Each state the manager told its StateChanged listeners it entered.</summary>
    Public ReadOnly StatesEntered As New List(Of clsSystemManager.SysState)

    Public Sub New()
        Try
            Manager = New clsSystemManager()
            ' Attached before Start, so the first state the manager enters is recorded.
            AddHandler Manager.StateChanged, Sub(M, OldState, NewState) StatesEntered.Add(NewState)
            Manager.Start()
            ' Reader 2's refusal comes after both readers reach Idle and reader 1's key is
            ' refused, hence the longer 40 s limit.
            Core.WaitFor($"AuthenticateStation '{KEY2}': refused", Timeout_ms:=40000)
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>A Protected member of the manager (the service keeps them so).</summary>
    Public Function Field(Name As String) As Object
        ' GetField returns Nothing for a name with no match, and GetValue then throws
        ' NullReferenceException.
        Return GetType(clsSystemManager).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Manager)
    End Function

    Public Overrides Sub Dispose()
        ' The manager is shut down before the base class kills the processes, so it stops while
        ' its readers, board and Core still answer.
        If Manager IsNot Nothing Then Manager.ShutdownWithWait(15000)
        MyBase.Dispose()
    End Sub
End Class

''' <summary>The station's jobs through clsSystemManager, as the service joins them, against the stand-ins.</summary>
Public Class StationTests
    Implements IClassFixture(Of StationFixture)

    Private ReadOnly F As StationFixture

    Public Sub New(Fixture As StationFixture)
        F = Fixture
    End Sub

    <Fact>
    Public Sub BothReadersReachIdleAndAfterReader1sKeyIsRefusedReader2sIsTried()
        ' Each reader's key is tried once it is Idle: serial|MAC, as its reader reported them over LLRP.
        Dim Tried = F.Core.Lines("AuthenticateStation")
        ' Exactly two attempts so far; because the fixture waited for reader 2's refusal, reader
        ' 1's key is the first line.
        Assert.Equal(2, Tried.Count)
        Assert.Contains($"'{StationFixture.KEY1}': refused", Tried(0))
        Assert.Contains($"'{StationFixture.KEY2}': refused", Tried(1))
    End Sub

    <Fact>
    Public Sub TheManagerEntersStartupAndTellsItsListenersOnce()
        ' Signed out, the manager stays in Startup.
        Assert.Equal(clsSystemManager.SysState.Startup, Assert.Single(F.StatesEntered))
    End Sub

    <Fact>
    Public Sub ReaderModeSettingsReachTheReaderControl()
        ' Reader 2's settings: DenseReader_M4, Dual_Target, Session2. BuildROSpec puts them into each enabled
        ' antenna's settings, which come from the Core's rows after a sign-in (refused here), so the control's
        ' configuration is as far as they go.
        Dim Config = DirectCast(F.Field("mRFIDCtrl2"), LLRPControl).GetRFIDConfig()
        Assert.Equal(LLRPControl.RFIDMode.RFIDModeIdentifier.DenseReader_M4, Config.ReaderMode)
        Assert.Equal(LLRPControl.RFIDMode.RFIDSearchMode.Dual_Target, Config.SearchMode)
        Assert.Equal(LLRPControl.RFIDMode.RFIDSession.Session2, Config.Session)
    End Sub

    <Fact>
    Public Sub ASensorTriggerEnablesReadsTheScanWindowEndsThemAndANewTriggerRestartsIt()
        ' Marks before the trigger, so an ENABLE_ROSPEC or DISABLE_ROSPEC from an earlier test is
        ' not matched.
        Dim Mark = F.Reader2.Mark
        F.Reader2.Type("gpi 1 high")
        F.Reader2.WaitFor("ENABLE_ROSPEC", Mark)
        ' 1.2 s is well inside the 2 s window, so the second trigger arrives while reading is
        ' still enabled.
        Thread.Sleep(1200)
        ' Timed from here: a window counted from the first trigger would end about 0.8 s after
        ' this point, under the 1800 ms lower bound.
        Dim Retrigger = Date.Now
        F.Reader2.Type("gpi 1 high")
        F.Reader2.WaitFor("DISABLE_ROSPEC", Mark)
        ' The 2 s window (RFID_Reader2_ScanTime_Sec) counts from the second trigger.
        Assert.InRange((Date.Now - Retrigger).TotalMilliseconds, 1800, 4000)
        ' A new mark after the disable; the tag line typed next is expected to be refused by the
        ' reader because no ROSpec is enabled.
        Dim Ended = F.Reader2.Mark
        F.Reader2.Type("300833B2DDD90140000000FF 1 -50 E2000001")
        Assert.Contains("no ROSpec enabled", F.Reader2.WaitFor("Not reported", Ended))
    End Sub

    <Fact>
    Public Sub TagReportsBecomeObservationsAtTheCoreOnlyWhenNew()
        Dim Mark = F.Core.Mark, ReaderMark = F.Reader2.Mark
        F.Reader2.Type("gpi 1 high")
        F.Reader2.WaitFor("ENABLE_ROSPEC", ReaderMark)
        ' Each typed line is EPC, antenna, RSSI, TID, as the Core lines asserted below show; the
        ' first and third lines are the same tag.
        F.Reader2.Type("5A07000F424000000000000000000000 1 -50 E2000011")
        F.Reader2.Type("300833B2DDD9014000000001 2 -61 E2000012")
        F.Reader2.Type("5A07000F424000000000000000000000 1 -50 E2000011")
        F.Reader2.Type("300833B2DDD9014000000002 1 -55 E2000013")
        ' The last tag reaching the Core means the earlier ones were already handled.
        F.Core.WaitFor("TID E2000013", Mark)

        ' Header 5A marks a Zenvilix128, so hex 07 gives IdType 7 and hex 000F4240 gives UnitId
        ' 1000000; the EPC headed 30 is not one and shows IdType 0 and UnitId 0.
        Dim Zenvilix = F.Core.Lines("TID E2000011", Mark)
        ' A single line shows the repeated tag was sent to the Core only once.
        Assert.Single(Zenvilix)
        Assert.Contains("EPC 5A07000F424000000000000000000000 TID E2000011 antenna 1 RSSI -50 portal PORTAL-2 type Detection IdType 7 UnitId 1000000:", Zenvilix(0))
        ' The Core refuses the observation because no station key was accepted; the test only
        ' checks that it arrived.
        Assert.Contains("refused", Zenvilix(0))
        Assert.Contains("EPC 300833B2DDD9014000000001 TID E2000012 antenna 2 RSSI -61 portal PORTAL-2 type Detection IdType 0 UnitId 0:",
                        Assert.Single(F.Core.Lines("TID E2000012", Mark)))
        ' Waits for the scan window to close by itself, leaving reader 2 not reading for later
        ' tests.
        F.Reader2.WaitFor("DISABLE_ROSPEC", ReaderMark)
    End Sub

    <Fact>
    Public Sub G400BoardGetsRedOnConnectAndInputChangesSetTheFlags()
        ' Red was switched On when the manager connected to the board during the fixture's setup,
        ' so the whole output is searched without a mark.
        Assert.NotEmpty(F.G400.Lines("output 2 (red) -> On"))

        ' Sets input 3 to 0, which the board treats as on.
        F.G400.Type("in 3 0")
        StandIn.Until(Function() F.Field("G400_Input3_isOn"), "input 3 on")

        ' Snapshot: bit i is input i, 0 = on; only input 0 is on.
        F.G400.Type("snap 0x3FE")
        ' 0x3FE is binary 11 1111 1110: bit 0 is clear and bits 1 to 9 are set, so input 0 turns
        ' on and input 3 goes off again.
        StandIn.Until(Function() F.Field("G400_Input0_isOn") AndAlso Not F.Field("G400_Input3_isOn"), "the snapshot")
        ' Inputs 1 to 9, including input 3 set on above, must all read off after the snapshot.
        For i = 1 To 9
            Assert.False(F.Field($"G400_Input{i}_isOn"), $"input {i}")
        Next
    End Sub

    <Fact>
    Public Sub AReaderLostWhileReadingIsReportedAndReconnectsWhenItIsBack()
        Dim Lost As New ManualResetEvent(False), Back As New ManualResetEvent(False), Idle As New ManualResetEvent(False)
        Dim OnConnection = Sub(IsConnected As Boolean) If IsConnected Then Back.Set() Else Lost.Set()
        ' Idle counts only once Back is set, so an Idle reported before the drop is ignored.
        Dim OnStatus = Sub(Ctrl As LLRPControl, Status As LLRPControl.CtrlState) If Back.WaitOne(0) AndAlso Status = LLRPControl.CtrlState.Idle Then Idle.Set()
        ' Handlers on the shared manager are removed in Finally, so later tests do not trigger
        ' them.
        AddHandler F.Manager.SysMgr_RFID2_ConnectionStatusChanged, OnConnection
        AddHandler F.Manager.SysMgr_RFID2_StatusChange, OnStatus
        Try
            Dim Mark = F.Reader2.Mark
            F.Reader2.Type("gpi 1 high")
            F.Reader2.WaitFor("ENABLE_ROSPEC", Mark)
            ' Kills reader 2's process while its ROSpec is enabled.
            F.Reader2.Dispose()
            Assert.True(Lost.WaitOne(StandIn.WAIT_MS), "loss reported")
            ' The null-conditional gives Nothing when the field holds no control, and Assert.False
            ' fails on Nothing as well.
            Assert.False(DirectCast(F.Field("mRFIDCtrl2"), LLRPControl)?.IsConnected)

            ' Replaces the fixture's Reader2, so the fixture disposes the new process at the end.
            F.Reader2 = StandIn.Reader("127.0.0.12", "TEST-R2", "02-00-00-00-00-12")
            Assert.True(Back.WaitOne(StandIn.WAIT_MS), "reconnected")
            Assert.True(Idle.WaitOne(StandIn.WAIT_MS), "Idle again")
        Finally
            RemoveHandler F.Manager.SysMgr_RFID2_ConnectionStatusChanged, OnConnection
            RemoveHandler F.Manager.SysMgr_RFID2_StatusChange, OnStatus
        End Try
    End Sub

End Class

''' <summary>A manager started while reader 1, whose key the Core client starts with, is still away.</summary>
Public Class TagsBeforeTheCoreClientTests

    <Fact>
    Public Sub ATagReadBeforeTheCoreClientExistsIsNotFiledAndIsSentOnALaterRead()
        ' This test starts its own processes and manager with reader 1 absent, so it uses no class
        ' fixture.
        Dim Core = StandIn.Core(), G400 = StandIn.G400(), Reader2 = StandIn.Reader("127.0.0.12", "TEST-R2", "02-00-00-00-00-12")
        ' Created only later; it stays Nothing until then, and the cleanup loop skips it.
        Dim Reader1 As StandIn = Nothing
        Dim Manager As New clsSystemManager()
        Try
            Manager.Start()
            Reader2.WaitFor("ENABLE_EVENTS_AND_REPORTS")
            Reader2.Type("gpi 1 high")
            Reader2.WaitFor("ENABLE_ROSPEC")
            Reader2.Type("300833B2DDD9014000000021 1 -50 E2000021")
            Reader2.WaitFor("RO_ACCESS_REPORT")
            ' Gives the manager time to handle the report before its tag list is inspected.
            Thread.Sleep(500)
            ' mTagMgrReader2 is Shared, so it is read with BindingFlags.Static and no instance.
            Dim TagMgr = DirectCast(GetType(clsSystemManager).GetField("mTagMgrReader2", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), TagManager)
            ' The tag is not in the list, so it was not filed while no Core client existed and
            ' still counts as new later.
            Assert.False(TagMgr.isTagInList("E2000021"))
            Reader2.WaitFor("DISABLE_ROSPEC")

            ' Once reader 1 is up, the Core client signs in with its key, which the Core's
            ' AuthenticateStation line confirms.
            Reader1 = StandIn.Reader("127.0.0.11", "TEST-R1", "02-00-00-00-00-11")
            Core.WaitFor($"AuthenticateStation '{StationFixture.KEY1}'")
            Dim Mark = Reader2.Mark
            Reader2.Type("gpi 1 high")
            Reader2.WaitFor("ENABLE_ROSPEC", Mark)
            Reader2.Type("300833B2DDD9014000000021 1 -50 E2000021")
            ' The same TID now reaches the Core, so the earlier read left nothing behind that
            ' would hold it back.
            Core.WaitFor("TID E2000021")
        Finally
            Manager.ShutdownWithWait(15000)
            For Each S In {Reader1, Reader2, G400, Core}
                If S IsNot Nothing Then S.Dispose()
            Next
        End Try
    End Sub

End Class
