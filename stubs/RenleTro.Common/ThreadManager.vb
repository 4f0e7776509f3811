' Stand-in for the maker's RenleTro.Threading library (not to be had): a worker thread base class
' with a shutdown event.
Imports System.Threading

Namespace RenleTro.Threading

    Public MustInherit Class ThreadManager
        Private mThread As Thread
        Private ReadOnly mShutdownEvent As New ManualResetEvent(False)

        Public MustOverride ReadOnly Property Name As String

        ''' <summary>The worker's body; it returns once ShutdownEvent is set.</summary>
        Protected MustOverride Sub ThreadMain()

        ''' <summary>Set when the thread is asked to stop.</summary>
        Public ReadOnly Property ShutdownEvent As ManualResetEvent
            Get
                Return mShutdownEvent
            End Get
        End Property

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return mThread IsNot Nothing AndAlso mThread.IsAlive
            End Get
        End Property

        Public Overridable Sub Start()
            If IsRunning Then Return
            mShutdownEvent.Reset()
            mThread = New Thread(AddressOf ThreadMain) With {.Name = Name, .IsBackground = True}
            mThread.Start()
        End Sub

        ''' <summary>Asks the thread to stop and returns at once.</summary>
        Public Overridable Sub Shutdown()
            mShutdownEvent.Set()
        End Sub

        ''' <summary>Asks the thread to stop and waits up to Timeout ms; True when it stopped.</summary>
        Public Function ShutdownWithWait(Timeout As Integer) As Boolean
            Shutdown()
            Dim t = mThread
            If t Is Nothing OrElse Thread.CurrentThread Is t Then Return Not IsRunning
            Return t.Join(Timeout)
        End Function

        ''' <summary>Asks every manager to stop, then waits for all within Timeout ms in total.</summary>
        Public Shared Function ShutdownThreads(Timeout As Integer, ParamArray Managers() As ThreadManager) As Boolean
            Dim running = Managers.Where(Function(m) m IsNot Nothing).ToList()
            running.ForEach(Sub(m) m.Shutdown())
            Dim deadline = Date.UtcNow.AddMilliseconds(Timeout)
            Dim allStopped = True
            For Each m In running
                Dim left = CInt(Math.Max(0, (deadline - Date.UtcNow).TotalMilliseconds))
                If m.mThread IsNot Nothing AndAlso Not m.mThread.Join(left) Then allStopped = False
            Next
            Return allStopped
        End Function
    End Class

End Namespace
