Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Utility

Namespace RenleTro.GalaxyTrack.Bobcat.MelleLio
    ''' <summary>Base class for MelleLio-related tags.</summary>
    <CLSCompliant(False)>
    <System.Diagnostics.DebuggerDisplay("{ToString(),nq}")>
    Public MustInherit Class MelleLioTag
        Inherits NonEPCTag
#Region "IdPat URI Declarations"
        Public Const UrnMelleLioNamespaceId As String = "mellelio"
        ''' <summary>
        ''' The namespace adds three colon-separated segments before the tag type, which places the
        ''' body at index 4 after splitting.
        ''' </summary>
        Public Const UriMelleLioTagTypePrefix As String = "urn:" & UrnMelleLioNamespaceId & ":tag:"

        '''<summary>Regular expression for a valid MelleLio tag type pattern ([a-z]+-[0-9]+).</summary>
        Public Const UriMelleLioTagTypeRegexPattern As String = "[a-z]+-[0-9]+"
        '''<summary>Regular expression for a valid MelleLio tag body pattern (".+").</summary>
        Public Const UriMelleLioTagBodyRegexPattern As String = ".+"
        '''<summary>Regular expression for a valid MelleLio tag encoding pattern ("^urn:mellelio:tag:[a-z]+-[0-9]+:.+$").</summary>
        Public Const UriMelleLioTagEncodingRegexPattern As String = "^urn:" & UrnMelleLioNamespaceId & ":tag:" & UriMelleLioTagTypeRegexPattern & ":" & UriMelleLioTagBodyRegexPattern & "$"
        ''' <summary>
        ''' The same as the full encoding pattern without the "urn:mellelio:tag:" namespace.
        ''' </summary>
        Public Const UriMelleLioTagEncodingRegexPatternTagShort As String = "^" & UriMelleLioTagTypeRegexPattern & ":" & UriMelleLioTagBodyRegexPattern & "$"
#End Region

#Region "Properties"

        ''' <summary>Header byte of the EPC data (upper byte of the first word).</summary>
        Public ReadOnly Property Header As Byte
            Get
                ' The length is checked before indexing so that an empty array gets a descriptive
                ' message.
                If mEPCData.Length < 1 Then Throw New Exception("The EPC Data does not contain at least one word.")
                ' Worked value: word 0x1234 gives header 0x12.
                Return CByte(mEPCData(0) >> 8)  'Splits EPC Header and Sub-Header
            End Get
        End Property
        ''' <summary>Sub-header byte of the EPC data (lower byte of the first word).</summary>
        Public ReadOnly Property SubHeader As Byte
            Get
                If mEPCData.Length < 1 Then Throw New Exception("The EPC Data does not contain at least one word.")
                ' Worked value: word 0x1234 gives sub-header 0x34.
                Return CByte(mEPCData(0) And &HFFUS) 'Splits EPC Header and Sub-Header
            End Get
        End Property

#End Region

        ''' <summary>Tag URI prefix, for example 'urn:mellelio:tag:BCAT-96:'</summary>
        Public Overrides ReadOnly Property UriTagPrefix As String
            Get
                Dim t = _UriTagType
                ' With no tag type the prefix is Nothing, not a partial "urn:mellelio:tag:".
                If t Is Nothing Then Return Nothing
                Return UriMelleLioTagTypePrefix & t & IdentifierConstants.DELIM_COLON
            End Get
        End Property

        ''' <summary>Provides the tag-type-specific part of the overriden <see cref="UriTagPrefix"/> property -
        ''' for example, "BCAT-96" as part of 'urn:mellelio:tag:BCAT-96'.</summary>
        ''' <value>The tag type - for example, 'BCAT-96'.</value>
        Protected MustOverride ReadOnly Property _UriTagType As String

        Protected Sub New()
        End Sub

        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte)
            ' These constructors always set the NSI toggle, which BCAT96.IsValidGen2PC requires.
            Dim Gen2PC As UInt16 = Functions.EncodeProtocolControl(Functions.WordsForNumBits(NumBits), True, AFI)
            Dim EPCData As UInt16() = EPCEncoding.CreateEPCDataArray(Functions.WordsForNumBits(NumBits))
            InitMelleLioTag(NumBits, Gen2PC, EPCData)
        End Sub

        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal Header As Byte, ByVal SubHeader As Byte)
            Dim Gen2PC As UInt16 = Functions.EncodeProtocolControl(Functions.WordsForNumBits(NumBits), True, AFI)
            Dim EPCData As UInt16() = CreateEPCDataArray(Functions.WordsForNumBits(NumBits), Header, SubHeader)
            InitMelleLioTag(NumBits, Gen2PC, EPCData)
        End Sub
        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal EPCData As UInt16())
            Dim Gen2PC As UInt16 = Functions.EncodeProtocolControl(Functions.WordsForNumBits(NumBits), True, AFI)
            InitMelleLioTag(NumBits, Gen2PC, EPCData)
        End Sub

        Protected Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
            InitMelleLioTag(NumBits, Gen2PC, EPCData)
        End Sub

        Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
            InitNonEPCTag(NumBits, Gen2PC, EPCData)
        End Sub

        ''' <summary>
        ''' The base initialization runs first, so a header mismatch throws only after the tag data
        ''' has been set.
        ''' </summary>
        Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16(), ByVal ExpectedHeaderByte As Byte, ByVal ExpectedSubHeaderByte As Byte)
            Dim HeaderByte As Byte
            Dim SubHeaderByte As Byte
            InitMelleLioTag(NumBits, Gen2PC, EPCData)
            ' An empty EPCData array throws IndexOutOfRangeException here.
            HeaderByte = CByte(EPCData(0) >> 8)
            If HeaderByte <> ExpectedHeaderByte Then Throw New ArgumentException(String.Format("The encoded header byte value 0x{0:X02} does not match the expected header byte value 0x{1:X02}.", HeaderByte, ExpectedHeaderByte), "EPCData")
            SubHeaderByte = CByte(EPCData(0) And &HFFUS) 'Splits EPC Header and Sub-Header
            If SubHeaderByte <> ExpectedSubHeaderByte Then Throw New ArgumentException(String.Format("The encoded sub-header byte value 0x{0:X02} does not match the expected sub-header byte value 0x{1:X02}.", SubHeaderByte, ExpectedSubHeaderByte), "EPCData")
        End Sub

        ''' <summary>Creates EPCData array for 16-bit words with the Header and SubHeader fields set.</summary>
        ''' <param name="NumWords">The length of the EPCData array in words.</param>
        ''' <param name="Header">The encoding Header value.</param>
        ''' <param name="SubHeader">The encoding subHeader value.</param>
        ''' <returns>EPCData array for 16-bit words with the Header and SubHeader fields set.</returns>
        Protected Shared Function CreateEPCDataArray(ByVal NumWords As Integer, ByVal Header As Byte, ByVal SubHeader As Byte) As UInt16()
            ' The upper bound NumWords - 1 gives NumWords elements. NumWords 0 gives an empty
            ' array, and the next line then throws IndexOutOfRangeException.
            Dim aryData(NumWords - 1) As UInt16
            ' Worked value: Header 0x12 and SubHeader 0x34 give word 0x1234. All other words stay
            ' zero.
            aryData(0) = (CType(Header, UInt16) << 8) Or SubHeader
            Return aryData
        End Function

    End Class

End Namespace
