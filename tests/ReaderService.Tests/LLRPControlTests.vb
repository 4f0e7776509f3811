''' <summary>The reader control alone against a reader stand-in of its own (127.0.0.13).</summary>
Public Class LLRPControlTests

    <Fact>
    Public Sub AReaderThatDropsWhileReadingGetsItsROSpecBackOnReconnectAndADisableIsWaitedFor()
        Dim Reader = StandIn.Reader("127.0.0.13", "TEST-R3", "02-00-00-00-00-13")
        Dim Ctrl As New LLRPControl("127.0.0.13")
        Try
            Ctrl.Start()
            StandIn.Until(Function() Ctrl.IsIdle, "Idle")
            Ctrl.EnableRead()
            Reader.WaitFor("ENABLE_ROSPEC")
            StandIn.Until(Function() Not Ctrl.IsIdle, "Running")
            ' Killing the reader process while its ROSpec is enabled makes the connection drop in
            ' the middle of reading.
            Reader.Dispose()
            StandIn.Until(Function() Not Ctrl.IsConnected, "the drop")

            ' A new reader on the same address and identity; ENABLE_ROSPEC is awaited without
            ' EnableRead being called again, so the control restores the read by itself.
            Reader = StandIn.Reader("127.0.0.13", "TEST-R3", "02-00-00-00-00-13")
            Reader.WaitFor("ENABLE_ROSPEC")
            Assert.True(Ctrl.DisableReadWithWait(5000))
            Reader.WaitFor("DISABLE_ROSPEC")
        Finally
            Ctrl.ShutdownWithWait(5000)
            ' Reader holds the second process by now if the test got that far; Dispose kills
            ' whichever one is current.
            Reader.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub AnAntennaSetThroughEitherOverloadIsKeptInTheFormTheROSpecReads()
        ' The control is never started and no reader runs, so only its stored antenna
        ' configuration is written and read back.
        Dim Ctrl As New LLRPControl("127.0.0.13")
        Ctrl.SetAntennaConfiguration(New LLRPControl.AntennaConfig(1, 20.5, -70, True))
        Assert.Equal(20.5, Ctrl.GetAntennaTxPower(1))
        Ctrl.SetAntennaConfiguration(New LLRPControl.AntennaConfig(1, 25, -60, False))
        Assert.Equal(-60, Ctrl.GetAntennaRxSensitivity(1))
        Assert.False(Ctrl.GetAntennaConfig(1).Enabled)
    End Sub

End Class
