' Stand-in for the maker's LLRP library: the reader's transmit power and receive sensitivity
' tables, filled from its capabilities, mapping dBm values to the table indexes LLRP sends.

Namespace RenleTro.RFID.EPCglobal.LLRP

    ''' <summary>
    ''' Index to transmit power in dBm. Add takes the LLRP value, hundredths of a dBm.
    ''' </summary>
    Public Class TransmitPowerTable
        Private ReadOnly mEntries As New SortedDictionary(Of UInt16, Double)

        Public ReadOnly Property Count As Integer
            Get
                Return mEntries.Count
            End Get
        End Property

        Public Sub Clear()
            mEntries.Clear()
        End Sub

        Public Sub Add(Index As UInt16, TransmitPowerValue As Int16)
            mEntries(Index) = TransmitPowerValue / 100.0
        End Sub

        ''' <summary>
        ''' The index whose power is nearest to Power_dBm (the lower index on a tie); 0 when empty.
        ''' </summary>
        Public Function GetTxPowerIndex(Power_dBm As Double) As UInt16
            Return Closest(mEntries, Power_dBm).Key
        End Function

        ''' <summary>
        ''' The table's power nearest to Power_dBm; Power_dBm itself when the table is empty.
        ''' </summary>
        Public Function FindClosestTxPower(Power_dBm As Double) As Double
            If mEntries.Count = 0 Then Return Power_dBm
            Return Closest(mEntries, Power_dBm).Value
        End Function

        Friend Shared Function Closest(Entries As SortedDictionary(Of UInt16, Double), Value As Double) As KeyValuePair(Of UInt16, Double)
            Dim Best As New KeyValuePair(Of UInt16, Double)(0, Value)
            Dim BestDiff As Double = Double.MaxValue
            For Each Entry In Entries
                Dim Diff As Double = Math.Abs(Entry.Value - Value)
                If Diff < BestDiff Then
                    Best = Entry
                    BestDiff = Diff
                End If
            Next
            Return Best
        End Function
    End Class

    ''' <summary>
    ''' Index to receive sensitivity in dBm.
    ''' </summary>
    Public Class ReceiveSensitivityTable
        Private ReadOnly mEntries As New SortedDictionary(Of UInt16, Double)

        Public ReadOnly Property Count As Integer
            Get
                Return mEntries.Count
            End Get
        End Property

        Public Sub Clear()
            mEntries.Clear()
        End Sub

        Public Sub Add(Index As UInt16, ReceiveSensitivityValue As Int16)
            mEntries(Index) = ReceiveSensitivityValue
        End Sub

        ''' <summary>
        ''' The index whose sensitivity is nearest to Sensitivity_dBm (the lower index on a tie); 0
        ''' when empty.
        ''' </summary>
        Public Function GetRxSensitivityIndex(Sensitivity_dBm As Integer) As UInt16
            Return TransmitPowerTable.Closest(mEntries, Sensitivity_dBm).Key
        End Function

        ''' <summary>
        ''' The table's sensitivity nearest to Sensitivity_dBm; Sensitivity_dBm itself when the
        ''' table is empty.
        ''' </summary>
        Public Function FindClosestRxSensitivity(Sensitivity_dBm As Integer) As Integer
            If mEntries.Count = 0 Then Return Sensitivity_dBm
            Return CInt(TransmitPowerTable.Closest(mEntries, Sensitivity_dBm).Value)
        End Function
    End Class

End Namespace
