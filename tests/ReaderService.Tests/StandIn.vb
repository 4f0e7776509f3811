Imports System.IO
Imports System.Threading

''' <summary>
''' A stand-in run as its own process, as a user runs it: lines typed on its console, lines it prints kept to wait on.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public Const WAIT_MS As Integer = 20000

    Private ReadOnly mProcess As Process
    Private ReadOnly mLines As New List(Of String)

    ''' <param name="Folder">the stand-in's folder under stubs/, e.g. "ReaderStub"</param>
    Public Sub New(Folder As String, Exe As String, Args As String, ReadyText As String)
        Dim Dir = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", Folder, "bin", "Debug"))
        mProcess = New Process With {.StartInfo = New ProcessStartInfo("mono", Exe & " " & Args) With {
            .WorkingDirectory = Dir, .UseShellExecute = False,
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}}
        AddHandler mProcess.OutputDataReceived, AddressOf OnLine
        AddHandler mProcess.ErrorDataReceived, AddressOf OnLine
        mProcess.Start()
        mProcess.BeginOutputReadLine()
        mProcess.BeginErrorReadLine()
        WaitFor(ReadyText)
    End Sub

    Private Sub OnLine(sender As Object, e As DataReceivedEventArgs)
        If e.Data Is Nothing Then Return
        SyncLock mLines
            mLines.Add(e.Data)
            Monitor.PulseAll(mLines)
        End SyncLock
    End Sub

    ''' <summary>How many lines it has printed so far: a mark to wait on later lines only.</summary>
    Public ReadOnly Property Mark As Integer
        Get
            SyncLock mLines
                Return mLines.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>The lines printed from the mark on that hold the text.</summary>
    Public Function Lines(Text As String, Optional From As Integer = 0) As List(Of String)
        SyncLock mLines
            Return mLines.Skip(From).Where(Function(l) l.Contains(Text)).ToList()
        End SyncLock
    End Function

    ''' <summary>The first line from the mark on that holds the text; fails the test when none comes in time.</summary>
    Public Function WaitFor(Text As String, Optional From As Integer = 0, Optional Timeout_ms As Integer = WAIT_MS) As String
        Dim Deadline = Date.Now.AddMilliseconds(Timeout_ms)
        SyncLock mLines
            Do
                Dim Found = mLines.Skip(From).FirstOrDefault(Function(l) l.Contains(Text))
                If Found IsNot Nothing Then Return Found
                Dim Left = CInt((Deadline - Date.Now).TotalMilliseconds)
                If Left <= 0 Then Throw New Xunit.Sdk.XunitException($"No line with '{Text}' in {Timeout_ms} ms; printed:{vbLf}{String.Join(vbLf, mLines)}")
                Monitor.Wait(mLines, Left)
            Loop
        End SyncLock
    End Function

    Public Sub Type(Line As String)
        mProcess.StandardInput.WriteLine(Line)
        mProcess.StandardInput.Flush()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not mProcess.HasExited Then mProcess.Kill()
            mProcess.WaitForExit(5000)
        Catch ex As InvalidOperationException
        End Try
        mProcess.Dispose()
    End Sub

    Public Shared Function Reader(Address As String, Serial As String, MAC As String) As StandIn
        Return New StandIn("ReaderStub", "ReaderStub.exe", $"{Address} 5084 --serial {Serial} --mac {MAC}", "listening on")
    End Function

    Public Shared Function G400() As StandIn
        Return New StandIn("G400Stub", "G400Stub.exe", "10011", "listening on")
    End Function

    Public Shared Function Core() As StandIn
        Return New StandIn("CoreService", "CoreService.exe", "8745", "listening on")
    End Function

    ''' <summary>Waits until the condition holds; fails the test when it does not in time.</summary>
    Public Shared Sub Until(Condition As Func(Of Boolean), What As String, Optional Timeout_ms As Integer = WAIT_MS)
        Dim Deadline = Date.Now.AddMilliseconds(Timeout_ms)
        While Not Condition()
            If Date.Now > Deadline Then Throw New Xunit.Sdk.XunitException("Timed out waiting for " & What)
            Thread.Sleep(50)
        End While
    End Sub

End Class
