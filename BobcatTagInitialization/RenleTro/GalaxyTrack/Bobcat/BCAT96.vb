Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Utility
Imports RenleTro.GalaxyTrack.Bobcat.MelleLio

Namespace RenleTro.GalaxyTrack.Bobcat
    ''' <summary>Top-level BCAT-96 encoding class.</summary>
    <CLSCompliant(False)>
    Partial Public Class BCAT96
        Inherits MelleLioTag
        Implements IComparable(Of BCAT96)
        Implements IEquatable(Of BCAT96)

        'BCAT-96 is always NumBits==96
        Public Const NumBits As Integer = 96
        ''' <summary>
        ''' The tag type string inside the URI prefix and all URI patterns. Both overridden
        ''' properties return it, so changing it changes which URIs are accepted.
        ''' </summary>
        Public Const EncodingScheme As String = "BCAT-96"

#Region "URI Tag Syntax URIs"
        Protected Overrides ReadOnly Property _EncodingScheme As String
            Get
                Return EncodingScheme
            End Get
        End Property
        Protected Overrides ReadOnly Property _UriTagType As String
            Get
                Return EncodingScheme
            End Get
        End Property
        Public Const UriTagType As String = EncodingScheme

        '''<summary>Tag URI prefix for this encoding scheme.</summary>
        Public Const UriRegexPatternPrefix As String = MelleLioTag.UriMelleLioTagTypePrefix & EncodingScheme & ":"
        ''' <summary>
        ''' Matches one digit from 0 to 3.
        ''' </summary>
        Private Const RegexPatFilter As String = "[0-3]" ' 2 bits
        Private Const RegexPatExpNumber As String = "[0-9]{1,6}"
        Private Const RegexPatLapTime As String = "[0-9]{1,4}"
        Private Const RegexPatMogulLoopCnt As String = "([0-9]{1,6})"
        '''<summary>Regular expression that matches the tag body (excluding URI namespace specifier).</summary>
        Public Const UriRegexPatternTagBody As String = RegexPatFilter & "\." & RegexPatExpNumber & "\." & RegexPatLapTime & "\." & RegexPatLapTime & "\." & RegexPatLapTime & "\." & RegexPatLapTime & "\." & RegexPatMogulLoopCnt
        '''<summary>Regular expression that matches the full tag encoding.</summary>
        Public Const UriRegexPatternTag As String = "^(?i)" & MelleLioTag.UriMelleLioTagTypePrefix & EncodingScheme & ":(?-i)" & UriRegexPatternTagBody & "$"
        '''<summary>Regular expression that matches the short tag encoding (without URI namespace specifier).</summary>
        Public Const UriRegexPatternTagShort As String = "^(?i)" & EncodingScheme & ":(?-i)" & UriRegexPatternTagBody & "$"
#End Region

#Region "Encoding-Scheme Constants and Enumerations"

        'BCAT-96 filter values are limited to 3 bits (0-7)
        Public Const MinFilterValue As Byte = 0
        Public Const MaxFilterValue As Byte = 7

        ''' <summary>The EXP
        ''' value has a dedicated range.</summary>
        Public Const MinEXPNumberRefLength As Integer = 6
        Public Const MaxEXPNumberRefLength As Integer = 6
        Public Const MinEXPNumericValue As UInteger = 1
        ''' <summary>
        ''' 999999 is the largest six-digit number and fits the 24-bit EXP field, whose largest
        ''' value is 16777215.
        ''' </summary>
        Public Const MaxEXPNumericValue As UInteger = 999999
        'For operational readability
        Public Const MinMogulLoopCnt As UShort = 1
        ''' <summary>
        ''' The loop count field is 8 bits (79-72), so 255 is its largest storable value and zero is
        ''' excluded.
        ''' </summary>
        Public Const MaxMogulLoopCnt As UShort = 255

        ''' <summary>
        ''' Lap times are 12-bit fields, for example bits 35 down to 24.
        ''' </summary>
        Public Const MinLapTime As UShort = 1 'Not 0
        Public Const MaxLapTime As UShort = 4095 '2^12(4096) - 1

        ''' <summary>
        ''' Values 3-7 are reserved. A filter's AFI form is the value with bit 3 set, so SingleItem
        ''' 0 is AFI 8.
        ''' </summary>
        Public Enum FilterValues As Byte
            SingleItem = 0
            ''' <summary>All others: the filter the program writes (AFI 8).</summary>
            Other = 0
            Grouping = 1
            Pallet = 2
            _Reserved_3 = 3
            _Reserved_4 = 4
            _Reserved_5 = 5
            _Reserved_6 = 6
            _Reserved_7 = 7
        End Enum


#End Region

#Region "BCAT-96 Properties"
        Public Property FilterValue As FilterValues
            Get
                ' The filter is the AFI with bit 3 cleared, so AFI 9 reads back as Grouping (1). A
                ' value above 7 makes the getter throw EPCFieldOutOfRangeException.
                Dim val As FilterValues = AFIToFilterValue(AFI)
                ValidateFilterValue(val)
                Return val
            End Get
            Set(value As FilterValues)
                ValidateFilterValue(value)
                ' This replaces the whole protocol control word, so the word count and NSI toggle
                ' are rebuilt along with the AFI.
                mProtocolControl = FilterValueToGen2PC(value)
            End Set
        End Property

        ''' <summary>
        ''' Field layout of the 96 bits: EXPNumber 23-0, MinRCTime 35-24, MaxRCTime 47-36,
        ''' MinMogulTime 59-48, MaxMogulTime 71-60, MogulLoopCount 79-72 and Reserved_1 95-80. Bit
        ''' ranges used by setters, getters and IsValid must stay identical.
        ''' </summary>
        Public Property Reserved_1() As Byte
            Get
                ' The range 0 to 0 is the same one IsValid checks for this 16-bit field.
                Return CByte(GetEPCField("Reserved_1", 95, 80, 0, 0))
            End Get
            Set(value As Byte)
                SetEPCField("Reserved_1", 95, 80, 0, 0, value)
            End Set
        End Property

        ''' <summary>EXP number that identifies the test program to be run on the reader
        ''' to test the tag.</summary>
        Public Property EXPNumber() As ULong
            Get
                ' The getter passes no range, so a value read from tag memory is returned even if
                ' it lies outside 1-999999.
                Return GetEPCField("EXPNumber", 23, 0)
            End Get
            Set(value As ULong)
                SetEPCField("EXPNumber", 23, 0, MinEXPNumericValue, MaxEXPNumericValue, value)
            End Set
        End Property

        ''' <summary> Minimum Roller Coaster time.  This is the average lap time that is considered the time it should take the loco to complete the track without incident.</summary>
        Public Property MinRCTime() As ULong
            Get
                Return GetEPCField("MinRCTime", 35, 24)
            End Get
            Set(value As ULong)
                SetEPCField("MinRCTime", 35, 24, MinLapTime, MaxLapTime, value)
            End Set
        End Property

        ''' <summary> Maximum Roller Coaster time.  This is the average lap time that is considered the time it should take the loco to complete the track with slight incident.  If the loco takes longer, it is considered in failure.</summary>
        Public Property MaxRCTime() As ULong
            Get
                Return GetEPCField("MaxRCTime", 47, 36)
            End Get
            Set(value As ULong)
                SetEPCField("MaxRCTime", 47, 36, MinLapTime, MaxLapTime, value)
            End Set
        End Property

        ''' <summary> Minimum Mogul time.  This is the average lap time that is considered the time it should take the loco to complete the track with heavy scuffing due to the loco wheels contact with the plexiglass on the back of the Mogul Track.</summary>
        Public Property MinMogulTime() As ULong
            Get
                Return GetEPCField("MinMogulTime", 59, 48)
            End Get
            Set(value As ULong)
                SetEPCField("MinMogulTime", 59, 48, MinLapTime, MaxLapTime, value)
            End Set
        End Property

        ''' <summary> Maximum Mogul time.  This is the average lap time that is considered the time it should take the loco to complete the track with significant scuffing due to the loco wheels contact with the plexiglass on the back of the Mogul Track.  If the loco takes longer, it is considered in failure.</summary>
        Public Property MaxMogulTime() As ULong
            Get
                Return GetEPCField("MaxMogulTime", 71, 60)
            End Get
            Set(value As ULong)
                SetEPCField("MaxMogulTime", 71, 60, MinLapTime, MaxLapTime, value)
            End Set
        End Property

        ''' <summary> Mogul Loop Cnt.  This represents the maximum number of random loops that will occur on the mogul track.</summary>
        Public Property MogulLoopCount() As ULong
            Get
                Return GetEPCField("MogulLoopCount", 79, 72)
            End Get
            Set(value As ULong)
                SetEPCField("MogulLoopCount", 79, 72, MinMogulLoopCnt, MaxMogulLoopCnt, value)
            End Set
        End Property

        ''' <summary>The (only) Unique Item Reference value (serial number) is sufficient
        ''' to uniquely identify an EPC Tag Data Instance</summary>
        Public ReadOnly Property UniqueId As ULong
            Get
                ' Reads the same bits as EXPNumber.
                Return GetEPCField("EXPNumber", 23, 0)
            End Get
        End Property

        ''' <summary>The (only) Unique Item Reference value (serial number) is sufficient
        ''' to uniquely identify an EPC Tag Data Instance</summary>
        Public ReadOnly Property UniqueData() As String
            Get
                ' The EXP number in decimal with no padding, for example 1234 gives "1234".
                Return String.Format("{0}", EXPNumber)
            End Get
        End Property
#End Region

        ''' <summary>Required by <see cref="NonEPCTag"/> abstract class</summary>
        Public Overrides Function GetEncodingString() As String
            ' The filter formats by enum name, for example "Grouping:1234". It throws if the
            ' stored filter is out of range.
            Return String.Format("{0}:{1}", FilterValue, UniqueData)
        End Function

        ''' <summary>Minimal text display for this EPC Tag Data Instance.</summary>
        Public Function GetDisplayString() As String
            Return UniqueData
        End Function

#Region "IComparable"
        ''' <summary>Compares this <see cref="BCAT96"/> object to another object.</summary>
        ''' <param name="obj">The object to compare with.</param>
        ''' <returns>-1 if this instance is less than <paramref name="obj"/>, 0 if it is equal and 1 if it is greater.</returns>
        Public Function CompareTo(obj As Object) As Integer
            ' An object that is not a MelleLioTag is passed as Nothing.
            Return Compare(Me, TryCast(obj, MelleLioTag))
        End Function

        ''' <summary>Compares the current instance with another object of the same type as this <see cref="BCAT96"/> object.</summary>
        ''' <param name="other">An object to compare with this instance.</param>
        ''' <returns>-1 if this instance is less than <paramref name="other"/>, 0 if it is equal and 1 if it is greater.</returns>
        Public Function CompareTo(other As BCAT96) As Integer Implements IComparable(Of BCAT96).CompareTo
            Return Compare(Me, other)
        End Function
#End Region

#Region "IEquatable"

        ''' <summary>Returns a value indicating whether this instance equals another <see cref="BCAT96"/>  object.</summary>
        ''' <param name="other">An <see cref="BCAT96"/> object to compare with this instance.</param>
        ''' <returns>True if the other object is equal to this one, otherwise, False.</returns>
        Public Overloads Function Equals(other As BCAT96) As Boolean Implements IEquatable(Of BCAT96).Equals
            ' Equality is decided by the EPC memory comparison, not field by field.
            Return Compare(Me, other) = 0
        End Function

#End Region

        ''' <summary>Compares one <see cref="MelleLioTag"/> object to another.</summary>
        ''' <param name="v1">An <see cref="MelleLioTag"/> object.</param>
        ''' <param name="v2">An <see cref="MelleLioTag"/> object.</param>
        ''' <returns>-1 if <paramref name="v1"/> is less than <paramref name="v2"/>, 0
        ''' if  <paramref name="v1"/> equals <paramref name="v2"/>, and 1 if <paramref name="v1"/> is greater
        ''' than <paramref name="v2"/>.</returns>
        Public Shared Function Compare(v1 As MelleLioTag, v2 As MelleLioTag) As Integer
            'Compare internal EPCData
            Return EPCMemory.Compare(v1, v2)
        End Function

        ''' <summary>Indicates whether the contents of this <see cref="BCAT96"/> are consistent.</summary>
        ''' <returns>True if this <see cref="BCAT96"/> is valid, otherwise False.</returns>
        Public Function IsValid() As Boolean
            Dim Val As Boolean
            'BCAT-96 Reserved_1 defined
            Val = IsEPCFieldInRange("Reserved_1", 95, 80, 0, 0)
            If Val Then Val = IsEXPNumberValid(GetEPCField("EXPNumber", 23, 0))
            If Val Then Val = IsMinRCLapValid(GetEPCField("MinRCTime", 35, 24))
            If Val Then Val = IsMaxRCLapValid(GetEPCField("MaxRCTime", 47, 36))
            If Val Then Val = IsMinMglLapValid(GetEPCField("MinMogulTime", 59, 48))
            If Val Then Val = IsMaxMglLapValid(GetEPCField("MaxMogulTime", 71, 60))
            If Val Then Val = IsMglLoopCntValid(GetEPCField("MogulLoopCount", 79, 72))
            Return Val
        End Function
        ''' <summary>Try parsing the data of an EPC Tag Data Instance and convert to an
        ''' instance of the <see cref="BCAT96"/> class.</summary>
        ''' <param name="Data">Seven 16-bit words: the Gen2 PC word followed by the six EPC data words.</param>
        ''' <returns>If successful, the top-level parent <see cref="BCAT96"/> instance;
        ''' otherwise, null (Nothing in Visual Basic) is returned.</returns>
        Public Shared Function TryConvertTagDataToBCAT96(ByVal Data As UShort()) As BCAT96
            If Data Is Nothing Then Return Nothing
            ' One PC word plus six EPC words: 96 bits are 6 words of 16 bits.
            If Data.Length <> 7 Then Return Nothing
            Dim Gen2PC As UInt16 = Data(0)
            Dim EPCData As UInt16() = ArrayEx.GetSubset(Data, 1, 6)
            Return TryConvertTagDataToBCAT96(Gen2PC, EPCData)
        End Function

        ''' <summary>Try parsing the data of an EPC Tag Data Instance and convert to an
        ''' instance of the <see cref="BCAT96"/> class.</summary>
        ''' <param name="Gen2PC">Gen 2 PC 16-bit value present at the start of the Reserved EPC Memory Bank.
        ''' This value indicates the number of 16-bit EPC words in the memory bank.</param>
        ''' <param name="EPCData">An array of 16-bit words. This array always contains 6 elements (0-5) representing
        ''' the EPC segment of the 96-bit/6-word Reserved EPC Memory Bank.</param>
        ''' <returns>If successful, the top-level parent <see cref="BCAT96"/> instance;
        ''' otherwise, null (Nothing in Visual Basic) is returned.</returns>
        Public Shared Function TryConvertTagDataToBCAT96(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As BCAT96
            If EPCData Is Nothing Then Return Nothing
            If EPCData.Length <> 6 Then Return Nothing
            ' Returns Nothing when the data decodes to a different tag type.
            Return TryCast(TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), BCAT96)
        End Function

        ''' <summary>Try parsing the data of an EPC Tag Data Instance and convert to an
        ''' instance of the <see cref="BCAT96"/> class.</summary>
        ''' <param name="HexString">String expression of the entire hex-encoded EPC Tag Data Instance,
        ''' consisting of the Gen2PC word and the six EPC data words.</param>
        ''' <returns>If successful, the top-level parent <see cref="BCAT96"/> instance;
        ''' otherwise, null (Nothing in Visual Basic) is returned.</returns>
        Public Shared Function TryConvertTagHexToBCAT96(ByVal HexString As String) As BCAT96
            If String.IsNullOrEmpty(HexString) Then Return Nothing
            ' Returns Nothing when the hex decodes to a different tag type.
            Return TryCast(TryConvertTagHexToEPCEncoding(HexString), BCAT96)
        End Function

        ''' <summary>Try parsing the data of an EPC Tag Data Instance and convert to an
        ''' instance of the <see cref="BCAT96"/> class.</summary>
        ''' <param name="RawURI">The raw Tag URI to be parsed.</param>
        ''' <returns>If successful, the top-level parent <see cref="BCAT96"/> instance;
        ''' otherwise, null (Nothing in Visual Basic) is returned.</returns>
        Public Shared Function TryConvertRawURItoBCAT96(ByVal RawURI As String) As BCAT96
            If String.IsNullOrEmpty(RawURI) Then Return Nothing
            Return TryCast(TryConvertRawURIToEPCEncoding(RawURI), BCAT96)
        End Function

        ''' <summary>Returns the <see cref="EPCEncoding"/> associated with the hex-encoded EPC Tag Data Instance,
        ''' consisting of the Gen2PC word and the six EPC data words.</summary>
        ''' <param name="TagHex">String expression of the entire hex-encoded EPC Tag Data Instance.</param>
        ''' <returns>The <see cref="EPCEncoding"/> instance assocated with the EPC Tag Data Instance
        ''' binary representation.  If the encoding cannot be parsed, null is returned.</returns>
        Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
            Try
                'Always return a null/Nothing instance on failure (return value).
                Dim Encoding As EPCEncoding = Nothing
                ' The Boolean result is not used. The out argument is returned as it is, and any
                ' exception also yields Nothing.
                EPCEncodingFactory.TryParseHex(TagHex, Encoding)
                Return Encoding
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>Returns the <see cref="EPCEncoding"/> associated with the Gen2PC and EPC data instances.</summary>
        ''' <param name="Gen2PC">Gen 2 PC 16-bit value present at the start of the Reserved EPC Memory Bank.
        ''' This value indicates the number of 16-bit EPC words in the memory bank.</param>
        ''' <param name="EPCData">An array of 16-bit words. This array always contains 6 elements (0-5) representing
        ''' the EPC segment of the 96-bit/6-word Reserved EPC Memory Bank.</param>
        ''' <returns>The <see cref="EPCEncoding"/> instance assocated with the EPC Tag Data Instance
        ''' binary representation.  If the encoding cannot be parsed, null is returned.</returns>
        Public Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As EPCEncoding
            Try
                'Quick (not robust) method follows
                Dim TagHex As String = Gen2PC.ToString("X4") & ArrayEx.AsString(EPCData, "X4", "")
                'Always return a null/Nothing instance on failure (return value).
                Dim Encoding As EPCEncoding = Nothing
                EPCEncodingFactory.TryParseHex(TagHex, Encoding)
                Return Encoding
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>Returns the <see cref="EPCEncoding"/> associated with the raw Tag URI.</summary>
        ''' <param name="RawURI">The raw Tag URI to be parsed.</param>
        ''' <returns>The <see cref="EPCEncoding"/> instance assocated with the EPC Tag Data Instance
        ''' binary representation.  If the encoding cannot be parsed, null is returned.</returns>
        Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
            Try
                'Always return a null/Nothing instance on failure (return value).
                Dim Encoding As EPCEncoding = Nothing
                EPCEncodingFactory.TryParseRawUri(RawURI, Encoding)
                Return Encoding
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>Parses a URN encoding and returns the <see cref="BCAT96"/>
        ''' object instance representing the tag.</summary>
        ''' <param name="Uri">Encoding URI string.  Leading "urn:mellelio:tag:" namespace
        ''' is optional.</param>
        ''' <exception cref="EPCUriInvalidException">The Uri does not match the BCAT-96 tag encoding.</exception>
        Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As BCAT96
            ' A URI without the namespace gets the prefix added, so only the full pattern needs to
            ' be tested next.
            If Regex.IsMatch(Uri, UriMelleLioTagEncodingRegexPatternTagShort) Then Uri = UriMelleLioTagTypePrefix & Uri
            If Regex.Match(Uri, UriRegexPatternTag).Success Then
                Dim Split As String() = Uri.Split(":"c)
                ' Splitting "urn:mellelio:tag:BCAT-96:body" on colons gives five parts, so index 4
                ' is the body. Its seven dot-separated values are filter, EXP, MinRC, MaxRC,
                ' MinMogul, MaxMogul and loop count.
                Dim Values As String() = Split(4).Split("."c)
                Dim FilterValue As FilterValues = CType(CByte(Values(0)), FilterValues)
                Dim ExpNumber As UInteger = CUInt(Values(1))
                Dim MinRCTime As UShort = CUShort(CShort(Values(2)))
                Dim MaxRCTime As UShort = CUShort(CShort(Values(3)))
                Dim MinMogulTime As UShort = CUShort(CShort(Values(4)))
                Dim MaxMogulTime As UShort = CUShort(CShort(Values(5)))
                Dim MogulLoopCnt As UShort = CUShort(CShort(Values(6)))
                ' The constructor takes the fields in reverse of their URI order: loop count
                ' first and EXP number last, with each Max before its Min.
                Return New BCAT96(FilterValue, MogulLoopCnt, MaxMogulTime, MinMogulTime, MaxRCTime, MinRCTime, ExpNumber)
            Else
                ' A URI that does not match the full pattern is reported with the scheme name and
                ' the URI as given after prefixing.
                Throw New EPCUriInvalidException(EncodingScheme, Uri)
            End If
        End Function

        Public Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As BCAT96) As Boolean
            Try
                ' Any failure, including a regex mismatch, a numeric conversion error or a field
                ' range error, sets Tag to Nothing and returns False instead of throwing.
                Tag = ParseTagEncodingURI(Str)
                Return True
            Catch ex As Exception
                Tag = Nothing
                Return False
            End Try
        End Function

        ''' <summary>Convert from FilterValue to 8-bit Afi field value (AFI Bit 3 set).</summary>
        Public Shared Function FilterValueToAFI(ByVal FilterValue As FilterValues) As Byte
            ' Worked value: Pallet (2) Or 8 gives AFI 10 (0x0A).
            Return CByte(FilterValue Or 8) 'BCAT-96 differs here (AFI is always Incremental)
        End Function

        ''' <summary>Convert from 8-bit Afi field value to FilterValue (AFI Bit 3 cleared).</summary>
        Public Shared Function AFIToFilterValue(ByVal AFI As Byte) As FilterValues
            ' Worked value: AFI 10 gives Pallet (2), and AFI 11 gives the reserved value 3.
            Return CType(CByte(AFI And Not 8), FilterValues) 'AFI with Bit 3 cleared
        End Function

        ''' <summary>Convert from FilterValue to 16-bit ProtocolControl field value.</summary>
        Public Shared Function FilterValueToGen2PC(ByVal FilterValue As FilterValues) As UInt16
            ' The word count is derived from NumBits (96), and the NSI toggle is always set.
            Return Functions.EncodeProtocolControl(Functions.WordsForNumBits(NumBits), True, FilterValueToAFI(FilterValue))
        End Function

        ''' <summary>Convert from 16-bit ProtocolControl field value to FilterValue.</summary>
        Public Shared Function Gen2PCToFilterValue(ByVal Gen2PC As UInt16) As FilterValues
            Return AFIToFilterValue(Functions.GetAFIFromPC(Gen2PC))
        End Function

        ''' <summary>Validate 16-bit ProtocolControl field value.</summary>
        Public Shared Function IsValidGen2PC(ByVal Gen2PC As UInt16) As Boolean
            'Length in words bits match expectation
            If Functions.GetNumWordsFromPC(Gen2PC) <> Functions.WordsForNumBits(NumBits) Then Return False
            If Not Functions.GetNSIToggleBitFromPC(Gen2PC) Then Return False 'NSI toggle bit must be set
            Dim AFI As Byte = Functions.GetAFIFromPC(Gen2PC)
            Try 'The factory's AFI list (8-10) confirms range, as the constructor does
                If Not BCAT96Factory.Instance.IsValidAFI(AFI) Then Return False
            Catch ex As Exception
                Return False
            End Try
            Return True
        End Function

#Region "Encoder/Decoder Methods and Overrides"
        ''' <summary>Validates the filter value range.</summary>
        ''' <param name="FilterValue">The <see cref="FilterValues"/> UInt8 bit value.</param>
        Protected Shared Sub ValidateFilterValue(ByVal FilterValue As FilterValues)
            ' FilterValues is Byte-based, so the lower bound of 0 can never fail and only values
            ' above 7 throw.
            If FilterValue < MinFilterValue Or MaxFilterValue < FilterValue Then
                Throw New EPCFieldOutOfRangeException(EncodingScheme, "Filter", FilterValue, MinFilterValue, MaxFilterValue)
            End If
        End Sub
        ''' <summary>Validates the EXP number range and returns the encoded value.</summary>
        ''' <param name="ExpNumber">The <see cref="EXPNumber"/> UInt32 bit value.</param>
        Protected Shared Function EncodeEXPNumber(ByVal ExpNumber As UInt32) As ULong
            ' Zero throws, and an accepted value is returned unchanged.
            If ExpNumber < MinEXPNumericValue Or MaxEXPNumericValue < ExpNumber Then
                Throw New EPCFieldOutOfRangeException(EncodingScheme, "EXPNumber", ExpNumber, MinEXPNumericValue, MaxEXPNumericValue)
            End If
            Return ExpNumber
        End Function
        ''' <summary>Validates an encoded EXPNumber value and return indication of EXPNumber validity.</summary>
        ''' <param name="EncodedEXPNumber">The encoded EXPNumber value.</param>
        ''' <returns>True if the value is valid, false otherwise.</returns>
        Protected Shared Function IsEXPNumberValid(ByVal EncodedEXPNumber As ULong) As Boolean
            Dim Valid As Boolean = True
            ' Zero and values above 999999 are invalid.
            If EncodedEXPNumber < MinEXPNumericValue Or MaxEXPNumericValue < EncodedEXPNumber Then Valid = False
            Return Valid
        End Function

        ''' <summary>Validates a minimum Roller Coaster lap time.</summary>
        ''' <param name="MinRCLapTime">The encoded lap time value.</param>
        ''' <returns>True if the value is in range (1-4095), false otherwise.</returns>
        Protected Shared Function IsMinRCLapValid(ByVal MinRCLapTime As ULong) As Boolean
            Dim Valid As Boolean = True
            ' Worked values: 0 and 4096 are invalid, 1 and 4095 are valid.
            If MinRCLapTime < MinLapTime Or MaxLapTime < MinRCLapTime Then
                Valid = False
            End If
            Return Valid
        End Function
        Protected Shared Function IsMaxRCLapValid(ByVal MaxRCLapTime As ULong) As Boolean
            Dim Valid As Boolean = True
            If MaxRCLapTime < MinLapTime Or MaxLapTime < MaxRCLapTime Then
                Valid = False
            End If
            Return Valid
        End Function
        Protected Shared Function IsMinMglLapValid(ByVal MinMogulLapTime As ULong) As Boolean
            Dim Valid As Boolean = True
            If MinMogulLapTime < MinLapTime Or MaxLapTime < MinMogulLapTime Then
                Valid = False
            End If
            Return Valid
        End Function
        Protected Shared Function IsMaxMglLapValid(ByVal MaxMogulLapTime As ULong) As Boolean
            Return True
        End Function
        Protected Shared Function IsMglLoopCntValid(ByVal MogulLoopCnt As ULong) As Boolean
            Dim Valid As Boolean = True
            ' The field is 8 bits, so for a value read from the tag only 0 can fail.
            If MogulLoopCnt < MinMogulLoopCnt Or MaxMogulLoopCnt < MogulLoopCnt Then
                Valid = False
            End If
            Return Valid
        End Function
#End Region


        ''' <summary>Initializes a <see cref="BCAT96"/> with the given filter and EXP number; the other
        ''' fields start at zero and are set through their properties.</summary>
        Public Sub New(ByVal FilterValue As FilterValues, ByVal EXPNumber As ULong)
            Me.New(FilterValueToGen2PC(FilterValue), EPCEncoding.CreateEPCDataArray(Functions.WordsForNumBits(NumBits)))
            Me.EXPNumber = EXPNumber
        End Sub

        ''' <summary>Initializes a <see cref="BCAT96"/> from all its fields (loop count first, EXP number last).</summary>
        Public Sub New(ByVal FilterValue As FilterValues, ByVal MogulLoopCount As ULong, ByVal MaxMogulTime As ULong, ByVal MinMogulTime As ULong, ByVal MaxRCTime As ULong, ByVal MinRCTime As ULong, ByVal EXPNumber As ULong)
            Me.New(FilterValue, EXPNumber)
            Me.MogulLoopCount = MogulLoopCount
            Me.MaxMogulTime = MaxMogulTime
            Me.MinMogulTime = MinMogulTime
            Me.MaxRCTime = MaxRCTime
            Me.MinRCTime = MinRCTime
        End Sub

        ''' <summary>Initializes an <see cref="BCAT96"/>-class instance.</summary>
        ''' <remarks>This constructor is typically invoked through the <see cref="BCAT96Factory"/>
        ''' class.  See documentation there for details.</remarks>
        Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
            ' Only AFI 8, 9 and 10 (filter 0-2 with bit 3 set) are accepted. The reserved filters
            ' 3-7 (AFI 11-15) are rejected here before any data is stored. This list must match
            ' BCAT96Factory.IsValidAFI.
            Dim afi As Byte = Functions.GetAFIFromPC(Gen2PC)
            Select Case afi
                Case 8, 9, 10 'SingleItem, Grouping, Pallet with AFI Bit 3 set
                Case Else
                    Throw New ArgumentException(String.Format("The given Gen2 PC 0x{0:x4} has an invalid AFI value of 0x{1:x2}, which does not correspond to a valid applicable filter value.", Gen2PC, afi), "Gen2PC")
            End Select
            ' EPCData is passed on without a length check here.
            InitMelleLioTag(NumBits, Gen2PC, EPCData)
        End Sub

    End Class

End Namespace
