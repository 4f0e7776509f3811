Imports System.Threading
Imports RenleTro.Logger
Imports RenleTro.Threading

''' <remarks>
''' This class manages RFID tags to detect the following conditions:
''' - New Tag (tag is added to the list, or the tag's remove timeout has expired)
''' - Duplicate Tag (tag is read again after the duplicate report time has passed)
''' - Reread Tag (tag is read again within the duplicate report time)
''' Tags that have not been refreshed within the remove timeout are purged by the worker thread.
''' </remarks>
Public Class TagManager
    Inherits ThreadManager

#Region "Object Member Variables"
    ''' <summary>
    ''' This is only the initial capacity of the table. The table grows past 300 entries.
    ''' </summary>
    Private Const MAX_TAGS_IN_PROCESS As Integer = 300
    ''' <summary>
    ''' Default purge-pass period, in milliseconds, used by the parameterless constructor.
    ''' </summary>
    Private Const THM_WAKEUP_INTERVAL As Integer = 5000


    ''' <summary>
    ''' All three values are in milliseconds and are read on every AddTag call and every purge pass.
    ''' </summary>
    Public Remove_TimeOut As Integer
    Public Dup_Report_Time As Integer
    Public WakeupInterval As Integer


    Private Const THM_PROCESS_TIMEOUT As Integer = 0
    Private Const THM_REMOVE_TIMEOUT As Integer = 20000
    Private Const THM_DUP_REPORT_TIME As Integer = 20000


    ' Internal table of tags currently in the field, keyed by tag id.
    Private mTagList As Hashtable
    ''' <summary>
    ''' Counts tag ids when they are first added to the table. MarkTagBad lowers it and Clear or
    ''' ResetProductionCounter zero it.
    ''' </summary>
    Private mProductionCounter As UInteger
#End Region

    Public Sub New(ByVal ProductionCount As UInteger)
        mProductionCounter = ProductionCount
        mTagList = New Hashtable(MAX_TAGS_IN_PROCESS)
        Me.Remove_TimeOut = THM_REMOVE_TIMEOUT
        Me.Dup_Report_Time = THM_DUP_REPORT_TIME
        WakeupInterval = THM_WAKEUP_INTERVAL
    End Sub
    Public Sub New(ByVal ProductionCount As UInteger, ByVal RemoveTO As Integer, ByVal DupRptTime As Integer, ByVal Wakeup As Integer)
        mProductionCounter = ProductionCount
        mTagList = New Hashtable(MAX_TAGS_IN_PROCESS)
        Me.Remove_TimeOut = RemoveTO
        Me.Dup_Report_Time = DupRptTime
        ' VB "/" divides as Double and rounds back to Integer with banker's rounding. For example,
        ' 5000 gives 1250 and 10 gives 2.5, which becomes 2. The other constructor does not
        ' divide.
        Me.WakeupInterval = Wakeup / 4
    End Sub
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "TagManager"
        End Get
    End Property
    Enum TagStatus
        [New]
        Duplicate
        ReRead
    End Enum
    Protected Overrides Sub ThreadMain()

        Dim [handles]() As System.Threading.WaitHandle = New System.Threading.WaitHandle() {ShutdownEvent}
        Dim bDone As Boolean = False
        Dim result As Integer = -1

        Dim CurrentTime As DateTime
        Dim KeysToPurge As New ArrayList    ' used for ThreadMain

        Dim TagListEnumerator As IDictionaryEnumerator
        Dim TagListEntry As DictionaryEntry
        Dim TempTagData As TagData

        While Not (bDone)

            Try

                ' Returns 0 when ShutdownEvent is set, or WaitTimeout after WakeupInterval ms.
                ' Each timeout runs one purge pass.
                result = System.Threading.WaitHandle.WaitAny([handles], WakeupInterval, False)
                Select Case result

                    Case 0  ' The shutdown object is tripped, shutdown the application

                        bDone = True

                    Case WaitHandle.WaitTimeout

                        '1 Find out which Tags have timed out
                        CurrentTime = DateTime.Now
                        ' Keys are collected first and removed after enumeration ends, because
                        ' changing a Hashtable invalidates a live enumerator.
                        KeysToPurge.Clear()

                        'Get the locks on the Tag List dictionary
                        SyncLock (mTagList)
                            '   Search for any number of tags that need to be removed and add to list to be purged
                            TagListEnumerator = mTagList.GetEnumerator()
                            Do While TagListEnumerator.MoveNext()

                                TagListEntry = CType(TagListEnumerator.Current, DictionaryEntry)

                                TempTagData = CType(TagListEntry.Value, TagData)

                                If Not TempTagData Is Nothing Then

                                    ' A tag is purged once now is at or past Timestamp +
                                    ' Remove_TimeOut. Timestamp changes only when a tag is added
                                    ' or reported New again, so re-reads do not delay the purge.
                                    ' For example, Timestamp 10:00:00 with 20000 ms becomes due at
                                    ' 10:00:20. With a 5000 ms wakeup, it is removed by about
                                    ' 10:00:25.
                                    If CurrentTime.CompareTo(TempTagData.Timestamp.AddMilliseconds(Remove_TimeOut)) >= 0 Then

                                        KeysToPurge.Add(TagListEntry.Key)

                                    End If

                                End If

                            Loop

                            ' 2- Remove each tag id in the purge list from the tag list.
                            For Each Key As String In KeysToPurge

                                mTagList.Remove(Key)

                            Next
                        End SyncLock

                End Select

            Catch ex As Exception

                ' Errors are logged and the loop goes on. Only the shutdown event ends it.
                AppLogger.LogMsg(LogLevel.Critical, "TagManager: Exception in ThreadMain: {0}", ex.Message)

            End Try

        End While 'End Loop Until Shutdown

        If KeysToPurge IsNot Nothing Then
            KeysToPurge = Nothing
        End If
        If mTagList IsNot Nothing Then
            mTagList = Nothing
        End If
    End Sub
    ''' <summary>
    ''' The counter and the table are reset under the same lock, so AddTag never sees one cleared
    ''' without the other.
    ''' </summary>
    Public Sub Clear()
        SyncLock (mTagList)
            mProductionCounter = 0
            mTagList.Clear()
        End SyncLock
    End Sub
    Public ReadOnly Property ProductionCount As UInteger
        Get
            Return mProductionCounter
        End Get
    End Property
    Public ReadOnly Property TagManagerCount As Integer
        Get
            Return mTagList.Count
        End Get
    End Property
    Public Sub ResetProductionCounter()
        SyncLock (mTagList)
            mProductionCounter = 0
        End SyncLock
    End Sub
    ''' <summary>
    ''' The remove timeout is tested before the duplicate window, so an expired tag reports New even
    ''' if its duplicate window has also passed. A tag reported New again this way does not raise
    ''' the production counter.
    ''' </summary>
    Public Function AddTag(ByVal TagId As String) As TagStatus

        Dim CurrentTime As DateTime
        Dim TagDuration As Integer
        Dim TagTimedOutAt As Integer

        'Verify that the Tag Manager has a copy of the Tag_ID
        SyncLock (mTagList)
            If mTagList.Contains(TagId) Then

                'Set the Current Time And Timeout time of the tag
                CurrentTime = DateTime.Now
                'Get the Tag object from the tag list.
                Dim TagInList As TagData = mTagList.Item(TagId)

                'Compare to see if that tag is removed from the list.
                TagTimedOutAt = CurrentTime.CompareTo(TagInList.Timestamp.AddMilliseconds(Me.Remove_TimeOut))

                ' DuplicateTime is reset by New and Duplicate but not by ReRead. With the defaults
                ' (both 20000 ms), DuplicateTime never lags behind Timestamp, so the New branch
                ' always wins. Duplicate appears only when Dup_Report_Time is shorter than
                ' Remove_TimeOut. For example, with remove 60000 and dup 20000: read at 0 s gives
                ' New, 5 s gives ReRead, 20 s gives Duplicate, and 25 s gives ReRead.
                TagDuration = CurrentTime.CompareTo(TagInList.DuplicateTime.AddMilliseconds(Me.Dup_Report_Time))

                'Has the Tag Timed OUt?
                '   Return New Tag
                '   Restart the Durations
                If TagTimedOutAt >= 0 Then

                    TagInList.Timestamp = CurrentTime
                    TagInList.DuplicateTime = CurrentTime
                    TagInList.Status = TagStatus.New

                    'Has the Tag timedout? = No 
                    'Has the tag time duration Expired, ie waited more than XX Seconds to record a tag again.
                    '   Slow Moving Vehicle (DT#5051)
                    'Yes - Re-report tag with Status Dup
                    '   Record Durations
                ElseIf TagDuration >= 0 Then

                    TagInList.DuplicateTime = CurrentTime
                    TagInList.Status = TagStatus.Duplicate
                Else
                    ' If you get here there has been a re-read within the duplicate report time

                    '   Set Tag Status to TagStatus.Reread

                    TagInList.Status = TagStatus.ReRead

                End If

                Return TagInList.Status
            Else
                ' If you get here the Tag is NOT in the list
                '   Setup Tag data structure (time in = current time, status = New)
                mTagList.Add(TagId, New TagData(TagId))
                mProductionCounter += 1
                Return TagStatus.New
            End If
        End SyncLock

    End Function
    Public Function isTagInList(ByVal TagId As String) As Boolean
        SyncLock (mTagList)
            If mTagList.Contains(TagId) Then
                Return True
            Else
                Return False
            End If
        End SyncLock

    End Function
    Public Sub MarkTagBad(ByVal TagId As String)

        'Verify that the Tag Manager has a copy of the Tag_ID
        SyncLock (mTagList)
            If mTagList.Contains(TagId) Then

                'Get the Tag object from the tag list.
                Dim TagInList As TagData = mTagList.Item(TagId)

                ' A good tag leaves the count once, unless the count was reset since. The tag
                ' stays in the table until purged.
                If TagInList.GoodTag AndAlso mProductionCounter > 0 Then mProductionCounter -= 1
                'Mark the tag as a Bad Tag
                TagInList.GoodTag = False

            End If
        End SyncLock

    End Sub

    Public Class TagData
        Public Timestamp As DateTime
        Public DuplicateTime As DateTime
        Public TagId As String
        Public Status As TagStatus
        Public GoodTag As Boolean

        Public Sub New(ByVal Tag_Id As String)
            TagId = Tag_Id
            ' Both windows start at the first read, so the remove and duplicate deadlines begin
            ' from the same instant.
            Timestamp = DateTime.Now
            DuplicateTime = Timestamp
            Status = TagStatus.New
            GoodTag = True
        End Sub
    End Class
End Class
