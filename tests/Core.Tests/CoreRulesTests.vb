''' <summary>
''' Checks three rules of the Core model directly, with no server or process involved.
''' AntennaMaster's = and &lt;&gt; ignore per-reader antenna fields such as Reader1Ant1Enabled and
''' Reader2Ant3Pwr but need identical TimeStamps. CoreAuthResponse.ToString on an error prints the
''' code and message without the token. A read pushed through ICoreServiceEvents reaches the Shared
''' RFIDTagReadEvent handler as the same object.
''' </summary>
Public Class CoreRulesTests

    Private Shared Function Row(stamp As Date) As AntennaMaster
        Return New AntennaMaster With {.StationName = "ZENVILIX-STATION-01", .PortalName = "PORTAL-1", .AntennaID = 1,
            .RFIDAntenna = 1, .TxPower = 30.0F, .RxSensitivity = -80, .Enabled = 1, .TimeStamp = stamp}
    End Function

    <Fact>
    Public Sub AntennaMasterEqualityComparesOnlyTheSummaryFieldsWithAnExactTimeStamp()
        Dim stamp As New Date(2024, 1, 15, 8, 0, 0)
        Dim other = Row(stamp)
        other.Reader1Ant1Enabled = True
        other.Reader2Ant3Pwr = 12.5
        Assert.True(Row(stamp) = other)
        ' One tick, the smallest Date step, is enough to make two otherwise identical rows
        ' unequal.
        Assert.True(Row(stamp) <> Row(stamp.AddTicks(1)))
    End Sub

    <Fact>
    Public Sub CoreAuthResponseOnAnErrorShowsTheErrorAndNoToken()
        Dim reply As New CoreAuthResponse(ErrorCode.GENERAL_ERROR, "No Response from Core.")
        ' The token is set after construction, so the expected text shows ToString leaves it out
        ' even when one is present.
        reply.AuthToken = "TOKEN-1"
        Assert.Equal("ErrCode: GENERAL_ERROR - Message: No Response from Core.", reply.ToString())
    End Sub

    <Fact>
    Public Sub APushedReadIsRaisedAsTheSharedRFIDTagReadEvent()
        Dim seen As RFIDTagReadInfo = Nothing
        Dim handler As RFIDTagReadDelegate = Sub(info) seen = info
        ' RFIDTagReadEvent is Shared, so the handler is removed in Finally to keep it from seeing
        ' reads raised by other tests.
        AddHandler CoreCallbackHandler.RFIDTagReadEvent, handler
        Try
            Dim read As New RFIDTagReadInfo With {.EPC = "300833B2DDD9014000000001"}
            DirectCast(New CoreCallbackHandler(), ICoreServiceEvents).RFIDTagRead(read)
            ' Same checks reference identity: the handler got the very object passed in, not an
            ' equal copy.
            Assert.Same(read, seen)
        Finally
            RemoveHandler CoreCallbackHandler.RFIDTagReadEvent, handler
        End Try
    End Sub

End Class
