' Stand-in for an LLRP RFID reader: start-up, options and the console commands.
Imports System.Configuration
Imports System.Net
Imports System.Threading
Imports RenleTro.RFID.Impinj.LLRP

Module Program

    Private Const USAGE As String =
        "Usage: ReaderStub.exe [address] [port] [--serial S] [--mac 02-00-00-00-00-01] [--antennas N]" & vbLf &
        "         [--txpower from:to:step|list] [--rxsens from:to:step|list] [--model N] [--firmware V] [--tags FILE]" & vbLf &
        "  address defaults to 127.0.0.1 (loopback only), port to 5084; other defaults are in ReaderStub.exe.config." & vbLf &
        "Console: a tag line 'EPC-hex [antenna] [rssi] [TID-hex]' (EPC - for an empty one) reports that tag while a ROSpec is enabled;" & vbLf &
        "  'gpi <port> high|low' sends a GPI event; 'status' lists the ROSpecs; 'help' shows this."

    ''' <summary>
    ''' Option name to the appSettings key it overrides.
    ''' </summary>
    Private ReadOnly Options As New Dictionary(Of String, String) From {
        {"--serial", "SerialNumber"}, {"--mac", "MACAddress"}, {"--antennas", "AntennaCount"},
        {"--txpower", "TxPowerTable_dBm"}, {"--rxsens", "RxSensitivityTable_dBm"}, {"--model", "ModelName"},
        {"--firmware", "FirmwareVersion"}, {"--tags", "TagsFile"}}

    Function Main(args As String()) As Integer
        Dim Settings As New Dictionary(Of String, String)
        For Each Key As String In ConfigurationManager.AppSettings.AllKeys
            Settings(Key) = ConfigurationManager.AppSettings(Key)
        Next

        Dim Positional As New List(Of String)
        Dim i As Integer = 0
        While i < args.Length
            If Options.ContainsKey(args(i)) AndAlso i + 1 < args.Length Then
                Settings(Options(args(i))) = args(i + 1)
                i += 2
            ElseIf args(i).StartsWith("-") Then
                Console.Error.WriteLine(USAGE)
                Return 2
            Else
                Positional.Add(args(i))
                i += 1
            End If
        End While

        Dim Address As IPAddress = Nothing
        Dim Port As Integer = 5084
        ' Only a loopback address is accepted, unlike a real LLRP reader, which clients reach over
        ' the network; an address that does not parse gets the same message and exit code 2.
        If Not IPAddress.TryParse(If(Positional.Count > 0, Positional(0), "127.0.0.1"), Address) OrElse Not IPAddress.IsLoopback(Address) Then
            Console.Error.WriteLine("ReaderStub: listens on a loopback address (127.x.x.x) only.")
            Return 2
        End If
        If Positional.Count > 1 AndAlso Not Integer.TryParse(Positional(1), Port) Then
            Console.Error.WriteLine(USAGE)
            Return 2
        End If

        ' This reader understands the Impinj extensions.
        ParameterFactory.Register()
        MessageFactory.Register()

        Dim Rdr As Reader
        Try
            Rdr = New Reader(Settings)
            Rdr.Listen(Address, Port)
        Catch ex As Exception
            Console.Error.WriteLine("ReaderStub: " & ex.Message)
            Return 1
        End Try

        Dim ConsoleThread As New Thread(Sub() ReadConsole(Rdr)) With {.IsBackground = True}
        ConsoleThread.Start()
        ' Serves until the process is stopped; stdin closing only ends the console commands.
        Rdr.AcceptLoop()
        Return 0
    End Function

    Private Sub ReadConsole(Rdr As Reader)
        Do
            Dim Line As String = Console.ReadLine()
            If Line Is Nothing Then Exit Do
            Line = Line.Trim()
            Dim Words As String() = Line.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
            If Words.Length = 0 OrElse Line.StartsWith("#") Then Continue Do
            Select Case Words(0).ToLowerInvariant()
                Case "help", "?"
                    Console.WriteLine(USAGE)
                Case "status"
                    Rdr.PrintStatus()
                Case "gpi"
                    Dim PortNum As UShort
                    If Words.Length = 3 AndAlso UShort.TryParse(Words(1), PortNum) AndAlso PortNum > 0 AndAlso
                            {"high", "low", "1", "0"}.Contains(Words(2).ToLowerInvariant()) Then
                        Rdr.SendGPIEvent(PortNum, {"high", "1"}.Contains(Words(2).ToLowerInvariant()))
                    Else
                        Console.WriteLine("usage: gpi <port> high|low")
                    End If
                Case Else
                    Rdr.ReportTag(Line)
            End Select
        Loop
    End Sub

End Module
