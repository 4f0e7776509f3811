' Stand-in for the maker's LLRP library: the reader's transmit power and receive sensitivity
' tables, filled from its capabilities, mapping dBm values to the table indexes LLRP sends.

Namespace RenleTro.RFID.EPCglobal.LLRP

    ''' <summary>
    ''' Index to a value in dBm, as a reader's capability table lists them.
    ''' </summary>
    Public MustInherit Class DbmTable
        Protected ReadOnly mEntries As New SortedDictionary(Of UInt16, Double)

        Public ReadOnly Property Count As Integer
            Get
                Return mEntries.Count
            End Get
        End Property

        Public Sub Clear()
            mEntries.Clear()
        End Sub

        ''' <summary>
        ''' The entry whose value is nearest to Value (the lower index on a tie); index 0 with Value
        ''' itself when the table is empty.
        ''' </summary>
        Protected Function Closest(Value As Double) As KeyValuePair(Of UInt16, Double)
            Dim Best As New KeyValuePair(Of UInt16, Double)(0, Value)
            Dim BestDiff As Double = Double.MaxValue
            For Each Entry In mEntries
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
    ''' Index to transmit power in dBm. Add takes the LLRP value, hundredths of a dBm.
    ''' </summary>
    Public Class TransmitPowerTable
        Inherits DbmTable

        Public Sub Add(Index As UInt16, TransmitPowerValue As Int16)
            mEntries(Index) = TransmitPowerValue / 100.0
        End Sub

        Public Function GetTxPowerIndex(Power_dBm As Double) As UInt16
            Return Closest(Power_dBm).Key
        End Function

        Public Function FindClosestTxPower(Power_dBm As Double) As Double
            Return Closest(Power_dBm).Value
        End Function
    End Class

    ''' <summary>
    ''' Index to receive sensitivity in dBm.
    ''' </summary>
    Public Class ReceiveSensitivityTable
        Inherits DbmTable

        Public Sub Add(Index As UInt16, ReceiveSensitivityValue As Int16)
            mEntries(Index) = ReceiveSensitivityValue
        End Sub

        Public Function GetRxSensitivityIndex(Sensitivity_dBm As Integer) As UInt16
            Return Closest(Sensitivity_dBm).Key
        End Function

        Public Function FindClosestRxSensitivity(Sensitivity_dBm As Integer) As Integer
            Return CInt(Closest(Sensitivity_dBm).Value)
        End Function
    End Class

End Namespace
