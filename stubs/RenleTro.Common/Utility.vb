' Stand-in for the maker's RenleTro.Utility library (not to be had): a bounded queue with a wait
' handle, array formatting and a big-endian byte writer.
Imports System.IO
Imports System.Threading

Namespace RenleTro.Utility

    ''' <summary>
    ''' A thread-safe queue of at most Capacity items. WaitDequeue is signalled while items wait.
    ''' </summary>
    Public Class BlockingQueue(Of T)
        Private ReadOnly mItems As New Queue(Of T)
        Private ReadOnly mCapacity As Integer
        Private ReadOnly mHasItems As New ManualResetEvent(False)
        Private ReadOnly mHasRoom As New ManualResetEvent(True)

        Public Sub New(Capacity As Integer)
            mCapacity = Capacity
        End Sub

        Public ReadOnly Property WaitDequeue As WaitHandle
            Get
                Return mHasItems
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                SyncLock mItems
                    Return mItems.Count = 0
                End SyncLock
            End Get
        End Property

        ''' <summary>Adds the item, waiting as long as the queue is full.</summary>
        Public Sub Enqueue(Item As T)
            Enqueue(Item, System.Threading.Timeout.Infinite)
        End Sub

        ''' <summary>Adds the item, waiting up to Timeout ms for room; False when there was none.</summary>
        Public Function Enqueue(Item As T, Timeout As Integer) As Boolean
            Dim deadline = If(Timeout = System.Threading.Timeout.Infinite, Date.MaxValue, Date.UtcNow.AddMilliseconds(Timeout))
            Do
                If TryEnqueue(Item) Then Return True
                Dim left = If(deadline = Date.MaxValue, System.Threading.Timeout.Infinite, CInt(Math.Max(0, (deadline - Date.UtcNow).TotalMilliseconds)))
                If Not mHasRoom.WaitOne(left) Then Return False
            Loop
        End Function

        ''' <summary>Adds the item only if there is room now.</summary>
        Public Function TryEnqueue(Item As T) As Boolean
            SyncLock mItems
                If mItems.Count >= mCapacity Then Return False
                mItems.Enqueue(Item)
                mHasItems.Set()
                If mItems.Count >= mCapacity Then mHasRoom.Reset()
                Return True
            End SyncLock
        End Function

        ''' <summary>Takes the oldest item; throws InvalidOperationException when empty.</summary>
        Public Function Dequeue() As T
            SyncLock mItems
                Dim item = mItems.Dequeue()
                Signal()
                Return item
            End SyncLock
        End Function

        Public Sub Clear()
            SyncLock mItems
                mItems.Clear()
                Signal()
            End SyncLock
        End Sub

        Private Sub Signal()
            If mItems.Count = 0 Then mHasItems.Reset()
            If mItems.Count < mCapacity Then mHasRoom.Set()
        End Sub
    End Class

    Public Module ArrayEx
        ''' <summary>Formats each element with Format and joins them with Separator.</summary>
        Public Function AsString(Of T As IFormattable)(Values() As T, Format As String, Separator As String) As String
            Return String.Join(Separator, Values.Select(Function(v) v.ToString(Format, Nothing)))
        End Function
    End Module

    ''' <summary>Collects values as bytes, most significant byte first.</summary>
    Public Class ByteWriter
        Private ReadOnly mStream As New MemoryStream

        Public Sub Write(Words() As UShort)
            For Each w In Words
                mStream.WriteByte(CByte(w >> 8))
                mStream.WriteByte(CByte(w And &HFF))
            Next
        End Sub

        Public ReadOnly Property Data As Byte()
            Get
                Return mStream.ToArray()
            End Get
        End Property
    End Class

End Namespace
