' Stand-in for the maker's RenleTro.Logger library (not to be had): severity levels, a module of
' shared logging calls and a logger that appends to a text file.
Imports System.IO

Namespace RenleTro.Logger

    ''' <summary>Severities, least severe first; VB names are case-insensitive, so DEBUG is Debug.</summary>
    Public Enum LogLevel
        DebugVerbose = 0
        Verbose
        Internals
        Debug
        DebugMsg
        Track
        Info
        Info5
        Notice
        Warning
        Errs
        Errors
        ErrorMsg
        [Error]
        Error3
        Error4
        Critical
        FatalError
    End Enum

    Public MustInherit Class LoggerBase
        Public Property Level As LogLevel
        Public MustOverride Sub Write(level As LogLevel, text As String)
    End Class

    ''' <summary>
    ''' Appends each message at or above its level to Logs/ReaderService.log beside the program
    ''' (AppDomain base directory).
    ''' </summary>
    Public Class FileLogger
        Inherits LoggerBase

        Private ReadOnly mLock As New Object

        Public ReadOnly Property FileName As String

        Public Sub New(level As LogLevel)
            Me.Level = level
            Dim folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs")
            Directory.CreateDirectory(folder)
            FileName = Path.Combine(folder, "ReaderService.log")
        End Sub

        Public Overrides Sub Write(level As LogLevel, text As String)
            SyncLock mLock
                File.AppendAllText(FileName, $"{Now:yyyy-MM-dd HH:mm:ss.fff} [{level}] {text}{Environment.NewLine}")
            End SyncLock
        End Sub
    End Class

    Public Module AppLogger
        Private ReadOnly mLoggers As New List(Of LoggerBase)

        ''' <summary>Adds a logger; a FileLogger takes the place of one already writing the same file.</summary>
        Public Sub Add(logger As LoggerBase)
            Dim file = TryCast(logger, FileLogger)
            SyncLock mLoggers
                If file IsNot Nothing Then mLoggers.RemoveAll(Function(l) TypeOf l Is FileLogger AndAlso DirectCast(l, FileLogger).FileName = file.FileName)
                mLoggers.Add(logger)
            End SyncLock
        End Sub

        ''' <summary>Writes to each logger whose level the message reaches.</summary>
        Public Sub LogMsg(level As LogLevel, format As String, ParamArray args() As Object)
            Write(level, format, args, False)
        End Sub

        ''' <summary>Writes to every logger, whatever its level.</summary>
        Public Sub LogMsgUncond(level As LogLevel, format As String, ParamArray args() As Object)
            Write(level, format, args, True)
        End Sub

        Private Sub Write(level As LogLevel, format As String, args() As Object, always As Boolean)
            Dim text = If(args Is Nothing OrElse args.Length = 0, format, String.Format(format, args))
            SyncLock mLoggers
                For Each l In mLoggers
                    If always OrElse level >= l.Level Then
                        Try
                            l.Write(level, text)
                        Catch ex As IOException
                        End Try
                    End If
                Next
            End SyncLock
        End Sub
    End Module

End Namespace
