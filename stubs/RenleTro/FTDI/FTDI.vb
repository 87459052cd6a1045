' Stand-in for the maker's RenleTro.FTDI library (FTDI USB devices), which can't be had here.
' No USB bus is read: the attached devices come from the environment variable FTDI_DEVICES,
' entries "VID:PID:SERIAL" (hex VID and PID) separated by ";", e.g. "0403:A629:RG900SIM1".
' Without it no device is attached.
Namespace RenleTro.FTDI

    Public NotInheritable Class FTDI

        ' The environment variable that lists the attached devices.
        Public Const DevicesSetting As String = "FTDI_DEVICES"

        Public Enum StatusCode
            FT_OK = 0
            FT_DEVICE_NOT_FOUND = 2
        End Enum

        Public Enum Data_Bits As Byte
            DATA_BITS_8 = 8
        End Enum

        Public Enum Parity As Byte
            PARITY_NONE = 0
        End Enum

        Public Enum Stop_Bits As Byte
            STOP_BITS_1 = 0
        End Enum

        Public Class DeviceInfo
            ' VID in the high 16 bits, PID in the low 16 bits.
            Public Property ID As UInteger
            Public Property SerialNumber As String
        End Class

        Private Sub New()
        End Sub

    End Class

    Public NotInheritable Class FTDIUSBPort

        ' Lists the attached devices; False (and FT_DEVICE_NOT_FOUND) when a setting entry can't be read.
        Public Shared Function GetDeviceList(ByRef DeviceList As List(Of FTDI.DeviceInfo), ByRef Status As FTDI.StatusCode) As Boolean
            DeviceList = New List(Of FTDI.DeviceInfo)
            Status = FTDI.StatusCode.FT_OK
            Dim Setting As String = Environment.GetEnvironmentVariable(FTDI.DevicesSetting)
            If String.IsNullOrEmpty(Setting) Then Return True
            For Each Entry As String In Setting.Split(";"c)
                If Entry.Trim() = String.Empty Then Continue For
                Dim Parts() As String = Entry.Trim().Split(":"c)
                Dim Vid, Pid As UShort
                If Parts.Length <> 3 OrElse
                   Not UShort.TryParse(Parts(0), Globalization.NumberStyles.HexNumber, Nothing, Vid) OrElse
                   Not UShort.TryParse(Parts(1), Globalization.NumberStyles.HexNumber, Nothing, Pid) Then
                    Status = FTDI.StatusCode.FT_DEVICE_NOT_FOUND
                    Return False
                End If
                DeviceList.Add(New FTDI.DeviceInfo With {.ID = (CUInt(Vid) << 16) Or Pid, .SerialNumber = Parts(2)})
            Next
            Return True
        End Function

        ' Finds the first attached device with the ID; Device is Nothing when there is none.
        Public Shared Function FindByID(ByVal ID As UInteger, ByRef Device As FTDI.DeviceInfo) As Boolean
            Dim Devices As List(Of FTDI.DeviceInfo) = Nothing
            Device = Nothing
            If GetDeviceList(Devices, Nothing) Then Device = Devices.FirstOrDefault(Function(d) d.ID = ID)
            Return Device IsNot Nothing
        End Function

        ' True while a device with the serial number is attached.
        Friend Shared Function IsAttached(ByVal SerialNumber As String) As Boolean
            Dim Devices As List(Of FTDI.DeviceInfo) = Nothing
            Return GetDeviceList(Devices, Nothing) AndAlso Devices.Exists(Function(d) d.SerialNumber = SerialNumber)
        End Function

    End Class

    ' The device end of an open link.
    Public Class FTDIStream

        Private ReadOnly mConnection As FTDIUSBConnection

        Friend Sub New(ByVal Connection As FTDIUSBConnection)
            mConnection = Connection
        End Sub

        ' The chip ID of the device, here derived from its serial number (FNV-1a); False when the link is closed.
        Public Function GetChipID(ByRef ChipID As UInteger) As Boolean
            If Not mConnection.IsOpen Then Return False
            Dim Hash As ULong = 2166136261UL
            For Each c As Char In mConnection.SerialNumber
                Hash = ((Hash Xor AscW(c)) * 16777619UL) And &HFFFFFFFFUL
            Next
            ChipID = CUInt(Hash)
            Return True
        End Function

    End Class

    ' A link to the attached device with the serial number; it opens only while that device is attached.
    Public Class FTDIUSBConnection : Inherits Communications.ByteStreamIO

        Private mOpen As Boolean

        Public ReadOnly Property SerialNumber As String
        Public ReadOnly Property BaudRate As Integer
        Public ReadOnly Property FTDIStream As FTDIStream

        Public Sub New(ByVal SerialNumber As String, ByVal BaudRate As Integer, ByVal DataBits As FTDI.Data_Bits, ByVal Parity As FTDI.Parity, ByVal StopBits As FTDI.Stop_Bits)
            Me.SerialNumber = SerialNumber
            Me.BaudRate = BaudRate
            Me.FTDIStream = New FTDIStream(Me)
        End Sub

        Public Overrides Function Open() As Boolean
            mOpen = BaudRate > 0 AndAlso FTDIUSBPort.IsAttached(SerialNumber)
            Return mOpen
        End Function

        Public Overrides Sub Close()
            mOpen = False
        End Sub

        ' Closed once the device is no longer attached.
        Public Overrides ReadOnly Property IsOpen As Boolean
            Get
                Return mOpen AndAlso FTDIUSBPort.IsAttached(SerialNumber)
            End Get
        End Property

    End Class

End Namespace
