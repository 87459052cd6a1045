' Stand-in for the maker's RenleTro.RFID.ThingMagic.MercuryComm (a ThingMagic M5e reader), which can't be had here.
' A simulated reader behind an attached FTDI device (see RenleTro/FTDI/FTDI.vb). The tags in its field are kept in the
' plain text file named by the environment variable THINGMAGIC_FIELD_FILE, read on every inventory: one tag a line,
' its PC word and EPC words in hex (other lines, such as blank ones or # comments, are skipped). A write to the EPC bank
' (word 0 = the PC word) changes the first tag's line. Without the variable, or without the file, the field is empty.
' Serial (COM port) links are not simulated: they never connect.
Imports RenleTro.Communications
Imports RenleTro.RFID.ThingMagic.C1G2

Namespace RenleTro.RFID.ThingMagic

    Public Class MercuryComm

        ' The environment variable that names the field file.
        Public Const FieldFileSetting As String = "THINGMAGIC_FIELD_FILE"

        Private mStream As ByteStreamIO
        Private ReadOnly mTagBuffer As New List(Of RFIDTag)

        Public ReadOnly Property LastStatusCode As ReturnCodes = ReturnCodes.OK
        Public ReadOnly Property ReaderInfo As New ReaderInformation

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mStream IsNot Nothing AndAlso mStream.IsOpen
            End Get
        End Property

        Public Sub Connect(ByVal ComPort As String, Optional ByVal BaudRate As Integer = 9600)
            Disconnect()
            _LastStatusCode = ReturnCodes.NOT_CONNECTED
        End Sub

        Public Sub Connect(ByVal Stream As ByteStreamIO)
            Disconnect()
            If Stream.Open() Then
                mStream = Stream
                _LastStatusCode = ReturnCodes.OK
            Else
                _LastStatusCode = ReturnCodes.NOT_CONNECTED
            End If
        End Sub

        Public Sub Disconnect()
            If mStream IsNot Nothing Then mStream.Close()
            mStream = Nothing
        End Sub

        ' Runs a command: False (NOT_CONNECTED) without a link, False (INVALID_PARAMETER) when not Valid.
        Private Function Command(Optional ByVal Valid As Boolean = True) As Boolean
            If Not IsConnected Then
                _LastStatusCode = ReturnCodes.NOT_CONNECTED
                Return False
            End If
            _LastStatusCode = If(Valid, ReturnCodes.OK, ReturnCodes.INVALID_PARAMETER)
            Return Valid
        End Function

        Public Function SetBaudRate(ByVal BaudRate As UInteger) As Boolean
            Return Command(BaudRate > 0)
        End Function

        Public Function SetCurrentTagProtocol(ByVal Protocol As UShort) As Boolean
            Return Command(Protocol = ProtocolValue.GEN2)
        End Function

        Public Function SetCurrentRegion(ByVal Region As RegionCodes) As Boolean
            Return Command()
        End Function

        Public Function SetReaderConfiguration(ByVal Code As ReaderConfigCode, ByVal Value As Byte) As Boolean
            Return Command()
        End Function

        ' Power in hundredths of a dBm.
        Public Function SetReadTxPower(ByVal Power As UShort) As Boolean
            Return Command()
        End Function

        Public Function SetWriteTxPower(ByVal Power As UShort) As Boolean
            Return Command()
        End Function

        Public Function SetSingleTagAntennaPort(ByVal TxAntenna As Antennas, ByVal RxAntenna As Antennas) As Boolean
            Return Command(TxAntenna = Antennas.Antenna1 AndAlso RxAntenna = Antennas.Antenna1)
        End Function

        Public Function SetProtocolConfiguration(ByVal Protocol As ProtocolValue, ByVal Key As Byte, ByVal [Option] As Byte?, ByVal Value As Byte?) As Boolean
            Return Command(Protocol = ProtocolValue.GEN2)
        End Function

        Public Function GetCurrentTemperature(ByRef DegreesC As Byte) As Boolean
            If Not Command() Then Return False
            DegreesC = 25
            Return True
        End Function

        Public Function GetBootLoaderVersion() As Boolean
            If Not Command() Then Return False
            ReaderInfo.BootLoaderVersion = GetType(MercuryComm).Assembly.GetName().Version.ToString()
            Return True
        End Function

        Public Function ClearTagBuffer() As Boolean
            If Not Command() Then Return False
            mTagBuffer.Clear()
            Return True
        End Function

        ' One inventory of the field: TagCount gets the number of tags seen, which are added to the buffer.
        Public Function ReadTagMultiple(ByVal Timeout_ms As UShort, ByRef TagCount As Byte) As Boolean
            If Not Command() Then Return False
            Dim Lines As String() = Nothing
            Dim Seen As List(Of Integer) = ReadField(Lines)
            TagCount = CByte(Math.Min(Seen.Count, Byte.MaxValue))
            For Each Index As Integer In Seen
                Dim Tag As New RFIDTag(ParseWords(Lines(Index)))
                If Not mTagBuffer.Exists(Function(t) t.FullEPCHexString = Tag.FullEPCHexString) Then mTagBuffer.Add(Tag)
            Next
            Return True
        End Function

        ' The simulated tags hold an EPC bank only, so this is the same inventory as ReadTagMultiple.
        Public Function ReadTagMultipleWithData(ByVal Antenna As AntennaSelection, ByVal Bank As MemoryBank, ByVal WordAddress As UInteger,
                                                ByVal WordCount As Byte, ByRef TagCount As Byte, ByVal Timeout_ms As UShort) As Boolean
            Return ReadTagMultiple(Timeout_ms, TagCount)
        End Function

        Public Function GetTagsInBuffer(ByVal Flags As MetaDataFlags, ByRef Tags As List(Of RFIDTag)) As Boolean
            If Not Command() Then Return False
            If Tags Is Nothing Then Tags = New List(Of RFIDTag)
            Tags.AddRange(mTagBuffer)
            Return True
        End Function

        ' Writes Data into the EPC bank of the first tag in the field from WordAddress (word 0 = the PC word).
        Public Function C1G2WriteMemoryBank(ByVal Attempts As UInteger, ByVal Bank As MemoryBank, ByVal WordAddress As UInteger, ByVal Data As UShort()) As Boolean
            If Not Command(Bank = MemoryBank.EPC AndAlso Data IsNot Nothing AndAlso Data.Length > 0) Then Return False
            Dim Lines As String() = Nothing
            Dim Seen As List(Of Integer) = ReadField(Lines)
            If Seen.Count = 0 Then
                _LastStatusCode = ReturnCodes.NO_TAGS_FOUND
                Return False
            End If
            Dim Words As New List(Of UShort)(ParseWords(Lines(Seen(0))))
            While Words.Count < WordAddress + Data.Length
                Words.Add(0US)
            End While
            For i As Integer = 0 To Data.Length - 1
                Words(CInt(WordAddress) + i) = Data(i)
            Next
            Lines(Seen(0)) = New RFIDTag(Words.ToArray()).FullEPCHexString
            Try
                IO.File.WriteAllLines(Environment.GetEnvironmentVariable(FieldFileSetting), Lines)
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                _LastStatusCode = ReturnCodes.FIELD_FILE_ERROR
                Return False
            End Try
            Return True
        End Function

        ' Reads the field file into Lines; returns the indexes of the lines that hold a tag.
        Private Shared Function ReadField(ByRef Lines As String()) As List(Of Integer)
            Dim FieldFile As String = Environment.GetEnvironmentVariable(FieldFileSetting)
            Lines = New String() {}
            If Not String.IsNullOrEmpty(FieldFile) AndAlso IO.File.Exists(FieldFile) Then Lines = IO.File.ReadAllLines(FieldFile)
            Dim Seen As New List(Of Integer)
            For i As Integer = 0 To Lines.Length - 1
                If ParseWords(Lines(i)) IsNot Nothing Then Seen.Add(i)
            Next
            Return Seen
        End Function

        ' The hex words of a tag line; Nothing when the line holds none.
        Private Shared Function ParseWords(ByVal Line As String) As UShort()
            Dim Hex As String = String.Concat(Line.Where(Function(c) Not Char.IsWhiteSpace(c)))
            If Hex.Length = 0 OrElse Hex.Length Mod 4 <> 0 OrElse Not Hex.All(AddressOf Uri.IsHexDigit) Then Return Nothing
            Return Enumerable.Range(0, Hex.Length \ 4).Select(Function(i) Convert.ToUInt16(Hex.Substring(i * 4, 4), 16)).ToArray()
        End Function

    End Class

End Namespace
