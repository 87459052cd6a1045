' Stand-in for the tag classes of the maker's tag-data library RenleTro.RFID.EPCglobal.TDS, which can't be had here:
' a tag held as its Gen2 PC word and EPC words, with named fields on bit ranges of the EPC.
Namespace RenleTro.RFID.EPCglobal.TDS

    ''' <summary>Base of every decoded tag encoding.</summary>
    Public MustInherit Class EPCEncoding

        ''' <summary>Returns a zeroed EPC data array of NumWords 16-bit words.</summary>
        Public Shared Function CreateEPCDataArray(ByVal NumWords As Integer) As UInt16()
            Return New UInt16(NumWords - 1) {}
        End Function

    End Class

    ''' <summary>A tag whose PC word has the toggle bit set: its AFI names the encoding (not a GS1 EPC header).
    ''' EPC bits are numbered from 0 (lowest bit of the last word) up to NumBits - 1 (highest bit of the first word).</summary>
    Public MustInherit Class NonEPCTag
        Inherits EPCEncoding

        Protected mNumBits As Integer
        Protected mProtocolControl As UInt16
        Protected mEPCData As UInt16()

        ''' <summary>Name of the encoding scheme, used in error messages.</summary>
        Protected MustOverride ReadOnly Property _EncodingScheme As String
        ''' <summary>Tag URI prefix of the encoding.</summary>
        Public MustOverride ReadOnly Property UriTagPrefix As String
        ''' <summary>Tag-specific text of the encoding.</summary>
        Public MustOverride Function GetEncodingString() As String

        ''' <summary>Application family identifier: bits 7-0 of the PC word.</summary>
        Public ReadOnly Property AFI As Byte
            Get
                Return Functions.GetAFIFromPC(mProtocolControl)
            End Get
        End Property

        Protected Sub InitNonEPCTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
            If EPCData Is Nothing Then Throw New ArgumentNullException("EPCData")
            If EPCData.Length <> Functions.WordsForNumBits(NumBits) Then
                Throw New ArgumentException(String.Format("{0} bits take {1} EPC words; {2} were given.", NumBits, Functions.WordsForNumBits(NumBits), EPCData.Length), "EPCData")
            End If
            mNumBits = NumBits
            mProtocolControl = Gen2PC
            mEPCData = CType(EPCData.Clone(), UInt16())
        End Sub

        ''' <summary>The PC word followed by the EPC words.</summary>
        Public Function GetFullData() As UInt16()
            Dim Data(mEPCData.Length) As UInt16
            Data(0) = mProtocolControl
            Array.Copy(mEPCData, 0, Data, 1, mEPCData.Length)
            Return Data
        End Function

        ''' <summary>The PC word followed by the EPC words, as hex (four digits a word).</summary>
        Public Function GetHexString() As String
            Return Utility.ArrayEx.AsString(GetFullData(), "X4", "")
        End Function

        Protected Function GetEPCField(ByVal Name As String, ByVal MsbBit As Integer, ByVal LsbBit As Integer) As ULong
            CheckBitRange(Name, MsbBit, LsbBit)
            Dim Value As ULong = 0
            For Bit As Integer = MsbBit To LsbBit Step -1
                Value = (Value << 1) Or CULng((mEPCData(WordIndex(Bit)) >> (Bit Mod 16)) And 1US)
            Next
            Return Value
        End Function

        ''' <summary>Reads a field and throws <see cref="EPCFieldOutOfRangeException"/> when it lies outside MinValue-MaxValue.</summary>
        Protected Function GetEPCField(ByVal Name As String, ByVal MsbBit As Integer, ByVal LsbBit As Integer, ByVal MinValue As ULong, ByVal MaxValue As ULong) As ULong
            Dim Value As ULong = GetEPCField(Name, MsbBit, LsbBit)
            If Value < MinValue Or MaxValue < Value Then Throw New EPCFieldOutOfRangeException(_EncodingScheme, Name, Value, MinValue, MaxValue)
            Return Value
        End Function

        Protected Function IsEPCFieldInRange(ByVal Name As String, ByVal MsbBit As Integer, ByVal LsbBit As Integer, ByVal MinValue As ULong, ByVal MaxValue As ULong) As Boolean
            Dim Value As ULong = GetEPCField(Name, MsbBit, LsbBit)
            Return MinValue <= Value And Value <= MaxValue
        End Function

        ''' <summary>Writes a field; a value outside MinValue-MaxValue or wider than the bit range throws <see cref="EPCFieldOutOfRangeException"/>.</summary>
        Protected Sub SetEPCField(ByVal Name As String, ByVal MsbBit As Integer, ByVal LsbBit As Integer, ByVal MinValue As ULong, ByVal MaxValue As ULong, ByVal Value As ULong)
            CheckBitRange(Name, MsbBit, LsbBit)
            Dim Width As Integer = MsbBit - LsbBit + 1
            If Value < MinValue Or MaxValue < Value Then Throw New EPCFieldOutOfRangeException(_EncodingScheme, Name, Value, MinValue, MaxValue)
            If Width < 64 AndAlso (Value >> Width) <> 0 Then Throw New EPCFieldOutOfRangeException(_EncodingScheme, Name, Value, 0, (1UL << Width) - 1UL)
            For Bit As Integer = LsbBit To MsbBit
                Dim Mask As UInt16 = CUShort(1 << (Bit Mod 16))
                If ((Value >> (Bit - LsbBit)) And 1UL) <> 0 Then
                    mEPCData(WordIndex(Bit)) = mEPCData(WordIndex(Bit)) Or Mask
                Else
                    mEPCData(WordIndex(Bit)) = mEPCData(WordIndex(Bit)) And Not Mask
                End If
            Next
        End Sub

        Private Function WordIndex(ByVal Bit As Integer) As Integer
            Return mEPCData.Length - 1 - Bit \ 16
        End Function

        Private Sub CheckBitRange(ByVal Name As String, ByVal MsbBit As Integer, ByVal LsbBit As Integer)
            If LsbBit < 0 Or MsbBit < LsbBit Or MsbBit - LsbBit >= 64 Or MsbBit >= mEPCData.Length * 16 Then
                Throw New ArgumentOutOfRangeException(Name, String.Format("Bits {0}-{1} are not a field of a {2}-word EPC.", MsbBit, LsbBit, mEPCData.Length))
            End If
        End Sub

    End Class

End Namespace
