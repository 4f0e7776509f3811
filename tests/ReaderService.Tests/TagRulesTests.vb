Imports System.Threading
Imports RenleTro.RFID.EPCglobal.TDS

''' <summary>The rules the tag observation rests on: the reader's tag filter and the TID key it files tags under.</summary>
Public Class TagRulesTests

    <Fact>
    Public Sub TagManagerPassesNewThenReReadThenDuplicateAndPurgesAfterTheRemoveTimeout()
        ' Remove after 1200 ms, duplicate window 400 ms, purge pass every 50 ms (200 / 4).
        Dim Mgr As New TagManager(0, 1200, 400, 200)
        Mgr.Start()
        Try
            Assert.Equal(TagManager.TagStatus.New, Mgr.AddTag("E2000001"))
            Assert.Equal(TagManager.TagStatus.ReRead, Mgr.AddTag("E2000001"))
            ' Sleeping 500 ms passes the 400 ms duplicate window but stays inside the 1200 ms
            ' remove timeout, so the next read is expected to be Duplicate rather than New.
            Thread.Sleep(500)
            Assert.Equal(TagManager.TagStatus.Duplicate, Mgr.AddTag("E2000001"))
            Assert.Equal(TagManager.TagStatus.ReRead, Mgr.AddTag("E2000001"))
            ' All four reads of the same tag are expected to count as one production.
            Assert.Equal(1UI, Mgr.ProductionCount)
            ' Waits up to 3000 ms for the tag to leave the list, after which the same TID is
            ' expected to be New again.
            StandIn.Until(Function() Not Mgr.isTagInList("E2000001"), "the purge", 3000)
            Assert.Equal(TagManager.TagStatus.New, Mgr.AddTag("E2000001"))
        Finally
            ' Sits in Finally so the manager is stopped even when an assertion fails.
            Mgr.ShutdownWithWait(2000)
        End Try
    End Sub

    <Fact>
    Public Sub ABadTagLeavesTheProductionCountOnceAndTheCountNeverGoesBelowZero()
        Dim Mgr As New TagManager(0, 60000, 20000, 10000)
        Mgr.AddTag("E2000001")
        Mgr.AddTag("E2000002")
        Mgr.MarkTagBad("E2000001")
        ' Marking the same tag bad twice is expected to reduce the count from 2 only once, to 1.
        Mgr.MarkTagBad("E2000001")
        Assert.Equal(1UI, Mgr.ProductionCount)
        Mgr.ResetProductionCounter()
        ' The count has just been reset to 0, so marking a bad tag must leave it at 0 instead of
        ' going below zero.
        Mgr.MarkTagBad("E2000002")
        Assert.Equal(0UI, Mgr.ProductionCount)
    End Sub

    <Fact>
    Public Sub TagActivityFilesATagUnderItsTIDWordsAsHexOrNothingWithoutATID()
        Dim Epc As New EPCMemory(8US << 11, New UShort() {&H5A07, &HF, &H4240, 0, 0, 0, 0, 0})
        Dim WithTid As New LLRPControl.TagActivity(Epc, 1, -50, New ArrayList From {&HE280US, &HABUS})
        ' Each TID word becomes four hex digits: &HE280 gives "E280" and &HAB gives "00AB", which
        ' join to "E28000AB".
        Assert.Equal("E28000AB", WithTid.SerializedTIDString())
        Assert.Null(New LLRPControl.TagActivity(Epc, 1, -50).SerializedTIDString())
    End Sub

End Class
