' Stand-in for part of the maker's tag-data library RenleTro.RFID.EPCglobal.TDS, which can't be had here:
' the Gen2 protocol-control (PC) word helpers, the URI delimiter and the EPC memory comparison.
Namespace RenleTro.RFID.EPCglobal.TDS

    ''' <summary>Gen2 PC word: EPC length in words in bits 15-11, toggle bit 8, AFI in bits 7-0.</summary>
    Public NotInheritable Class Functions

        Public Const MaxPCWords As Integer = 31

        Public Shared Function WordsForNumBits(ByVal NumBits As Integer) As Integer
            Return (NumBits + 15) \ 16
        End Function

        Public Shared Function EncodeProtocolControl(ByVal NumWords As Integer, ByVal NSIToggle As Boolean, ByVal AFI As Byte) As UInt16
            If NumWords < 0 Or NumWords > MaxPCWords Then Throw New ArgumentOutOfRangeException("NumWords", NumWords, "The Gen2 PC length field holds 0 to 31 words.")
            Dim PC As Integer = (NumWords << 11) Or AFI
            If NSIToggle Then PC = PC Or &H100
            Return CUShort(PC)
        End Function

        Public Shared Function GetNumWordsFromPC(ByVal Gen2PC As UInt16) As Integer
            Return Gen2PC >> 11
        End Function

        Public Shared Function GetNSIToggleBitFromPC(ByVal Gen2PC As UInt16) As Boolean
            Return (Gen2PC And &H100US) <> 0
        End Function

        Public Shared Function GetAFIFromPC(ByVal Gen2PC As UInt16) As Byte
            Return CByte(Gen2PC And &HFFUS)
        End Function

        Private Sub New()
        End Sub

    End Class

    Public NotInheritable Class IdentifierConstants
        Public Const DELIM_COLON As String = ":"

        Private Sub New()
        End Sub
    End Class

    Public NotInheritable Class EPCMemory

        ''' <summary>Compares the tag memory (PC word, then the EPC words) of two tags word by word;
        ''' Nothing sorts before any tag.</summary>
        ''' <returns>-1, 0 or 1.</returns>
        Public Shared Function Compare(ByVal v1 As NonEPCTag, ByVal v2 As NonEPCTag) As Integer
            If v1 Is Nothing Then Return If(v2 Is Nothing, 0, -1)
            If v2 Is Nothing Then Return 1
            Dim d1 As UInt16() = v1.GetFullData()
            Dim d2 As UInt16() = v2.GetFullData()
            For i As Integer = 0 To Math.Min(d1.Length, d2.Length) - 1
                If d1(i) <> d2(i) Then Return If(d1(i) < d2(i), -1, 1)
            Next
            Return Math.Sign(d1.Length - d2.Length)
        End Function

        Private Sub New()
        End Sub

    End Class

End Namespace
