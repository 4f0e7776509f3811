' Example: a CoreClient asks the Core (here its stand-in) for its version, a sign-in and antenna rows.
Module Program

    Sub Main()
        Dim client As New CoreClient(New InstanceContext(New CoreCallbackHandler), "CoreService")
        Try
            Console.WriteLine("GetVersion: {0}", client.GetVersion())
            Console.WriteLine("AuthenticateStation: {0}", client.AuthenticateStation("SERIAL-0001|1"))
            For Each station In {"ZENVILIX-STATION-01", "NO-SUCH-STATION"}
                Dim rows = client.GetAntennaListByStation(station)
                Console.WriteLine("GetAntennaListByStation({0}): {1} rows", station, rows.Count)
                rows.ForEach(Sub(r) Console.WriteLine("  " & r.ToString()))
            Next
        Finally
            ' Under Mono, Close on a duplex net.tcp channel does not return; Abort ends the session.
            client.Abort()
        End Try
    End Sub

End Module
