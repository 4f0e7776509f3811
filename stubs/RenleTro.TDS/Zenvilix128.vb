' Stand-in for the maker's MELLELIO.CabineTrack.TagStructure library (Zenvilix128 tag format); the real layout is the maker's and
' not known, so this one is our own. Zenvilix128 layout, 128 bits = 8 EPC words, most significant first (hex digits 1-32):
'   bits 127-120 (hex 1-2)   header, &H5A marks a Zenvilix128
'   bits 119-112 (hex 3-4)   IdType, 0 to 255
'   bits 111-80  (hex 5-12)  UnitId, unsigned, 0 to 4294967295
'   bits 79-0    (hex 13-32) reserved: ignored when decoding, written as 0
Imports RenleTro.RFID.EPCglobal.TDS

Namespace MELLELIO.CabineTrack.TagStructure

    Public Class Zenvilix128 : Inherits EPCEncoding

        Public Const HEADER As Byte = &H5A
        Public Const WORD_COUNT As Integer = 8
        ''' <summary>PC word of an 8-word EPC: the length field (bits 15-11) holds 8.</summary>
        Public Const PC_BITS As UShort = WORD_COUNT << 11

        Public ReadOnly Property IdType As Byte
        Public ReadOnly Property UnitId As Long

        Public Sub New(IdType As Byte, UnitId As UInteger)
            MyBase.New(PC_BITS, EncodeWords(IdType, UnitId))
            Me.IdType = IdType
            Me.UnitId = UnitId
        End Sub

        Private Shared Function EncodeWords(IdType As Byte, UnitId As UInteger) As UShort()
            Dim words(WORD_COUNT - 1) As UShort
            words(0) = CUShort(CInt(HEADER) << 8 Or IdType)
            words(1) = CUShort(UnitId >> 16)
            words(2) = CUShort(UnitId And &HFFFFUI)
            Return words
        End Function

        ''' <summary>The Zenvilix128 an EPC hex string holds, or Nothing when it is not one.</summary>
        Public Shared Function TryConvertTagHexToZenvilix128(Hex As String) As Zenvilix128
            Dim words = HexToWords(Hex)
            If words Is Nothing OrElse words.Length <> WORD_COUNT OrElse (words(0) >> 8) <> HEADER Then Return Nothing
            Return New Zenvilix128(CByte(words(0) And &HFF), (CUInt(words(1)) << 16) Or words(2))
        End Function

    End Class

    Public NotInheritable Class Zenvilix128Factory
        Private Sub New()
        End Sub

        ''' <summary>Registers Zenvilix128 in EPCEncodingFactory, so tags in that format are created as Zenvilix128.</summary>
        Public Shared Sub Register()
            EPCEncodingFactory.Register(GetType(Zenvilix128).FullName,
                Function(m) Zenvilix128.TryConvertTagHexToZenvilix128(New EPCEncoding(m).GetHexStringFull()))
        End Sub
    End Class

End Namespace
