' Computes a hardware ID string and reports which parts a given ID was built from, both through
' ActivationLicenseProvider. GetHardwareId runs the provider's initialization and computation
' under the provider's shared lock. DecodeHardwareFlags wraps the ID in a LicenseLoader, passes it
' to ValidateKey and copies back six found flags. NativeRecord is a fixed-layout structure for
' native interop.
Imports System.Runtime.InteropServices
Imports Licensing
Imports Support

Namespace Licensing
    Partial Friend Class ActivationLicenseProvider
        Inherits System.ComponentModel.LicenseProvider

#Region "Native Methods"
        ''' <summary>
        ''' A VB structure is laid out sequentially by default, so the field order and MarshalAs
        ''' sizes fix the native layout. _path holds 260 characters, _fullPath 132, and _digest 8
        ''' bytes.
        ''' </summary>
        Friend Structure NativeRecord
            Public _handle As IntPtr
            Public _size As Integer

            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> _
            Public _path As String

            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=132)> _
            Public _fullPath As String

            Public _flags As UInteger

            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> _
            Public _digest As Byte()

            Public _kind As Integer

            Public _count As UInteger
            Public _accessedTicks As UInteger
            Public _parentHandle As IntPtr

            Public _startTime As NativeTime
            Public _endTime As NativeTime
            Public _lastSeen As NativeTime

            Public _isActive As Boolean
            Public _expiresAt As NativeTime
            Public _validUntil As NativeTime

            Public _major As Integer
            Public _minor As Integer
        End Structure
#End Region

    End Class
End Namespace


Namespace IntelliLock.Licensing
    Friend Class HardwareID
        Public Overloads Shared Function GetHardwareId(ByVal bIgnoreComponentBoards As Boolean, ByVal bIncludeNICAddress As Boolean, ByVal bIncludeHDSerial As Boolean, ByVal bIncludeVolumeSerial As Boolean, ByVal bCompoundHWID As Boolean, ByVal bDynamicHWID As Boolean) As String
            Dim result As String

            ' Initialization and computation run under one lock, so other threads using the same
            ' lock cannot interleave with them.
            SyncLock ActivationLicenseProvider.[SyncLock]
                ActivationLicenseProvider.InitializeProvider(False)
                ' The argument order differs from this method's parameter order: HD serial and
                ' volume serial go before the NIC flag. Keep this mapping if either signature
                ' changes.
                result = ActivationLicenseProvider.ComputeHardwareId(bIgnoreComponentBoards, bIncludeHDSerial, bIncludeVolumeSerial, bIncludeNICAddress, bCompoundHWID, bDynamicHWID)
            End SyncLock

            Return result
        End Function

        Public Overloads Shared Sub DecodeHardwareFlags(ByVal sHWID As String, <System.Runtime.InteropServices.Out()> ByRef HasNIC As Boolean, <System.Runtime.InteropServices.Out()> ByRef HasHD As Boolean, <System.Runtime.InteropServices.Out()> ByRef HasVolumeSerial As Boolean, <System.Runtime.InteropServices.Out()> ByRef HasSystemUUID As Boolean, <System.Runtime.InteropServices.Out()> ByRef IsCompound As Boolean, <System.Runtime.InteropServices.Out()> ByRef IsDynamic As Boolean)
            ' When flag 96 is set, the method returns without assigning the ByRef outputs, so the
            ' caller's variables keep their prior values.
            If StringResources.CheckFlag(96) Then
                Return
            End If

            Dim loader As New ActivationLicenseProvider.LicenseLoader
            loader.EnableValidation = True
            loader.EnableLogging = True
            loader.EnableTelemetry = True
            loader.AllowSharing = True
            loader.EnableUpdates = True
            loader.EnableHardwareCheck = True
            loader.ActiveKeyName = sHWID

            ' Each result starts False, so any flag that ValidateKey does not set reads as False.
            Dim foundNic As Boolean = False
            Dim foundHD As Boolean = False
            Dim foundUUID As Boolean = False
            Dim foundVolume As Boolean = False
            Dim foundCompound As Boolean = False
            Dim foundDynamic As Boolean = False
            ' ValidateKey takes the flags in the order NIC, HD, UUID, volume, compound, dynamic.
            ' The assignments below match by name, not by position.
            ActivationLicenseProvider.ValidateKey(0, loader, foundNic, foundHD, foundUUID, foundVolume, foundCompound, foundDynamic)

            HasNIC = foundNic
            HasVolumeSerial = foundVolume
            HasHD = foundHD
            HasSystemUUID = foundUUID
            IsCompound = foundCompound
            IsDynamic = foundDynamic

        End Sub

    End Class
End Namespace
