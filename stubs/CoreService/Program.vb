' Stand-in for the CabineTrack Core service: starts the host and runs until killed (or Enter on a terminal).
Imports System.Configuration
Imports System.Threading

Module Program

    Sub Main(args As String())
        Dim port As Integer = 8733
        Dim setting = ConfigurationManager.AppSettings("Port")
        If args.Length > 0 Then
            port = Integer.Parse(args(0))
        ElseIf Not String.IsNullOrEmpty(setting) Then
            port = Integer.Parse(setting)
        End If

        Dim host = CoreServiceHost.Open(port)
        Console.WriteLine("Core service stand-in listening on {0}", host.BaseAddresses(0))

        If Environment.UserInteractive AndAlso Not Console.IsInputRedirected Then
            Console.WriteLine("Press Enter to stop.")
            If Console.ReadLine() IsNot Nothing Then
                host.Close()
                Return
            End If
        End If
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module
