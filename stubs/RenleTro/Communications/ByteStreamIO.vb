' Stand-in for the maker's RenleTro.Communications.ByteStreamIO, which can't be had here:
' the base of a byte-stream link to a device that can be opened and closed.
Namespace RenleTro.Communications

    Public MustInherit Class ByteStreamIO

        ' Opens the link; False when the device does not answer.
        Public MustOverride Function Open() As Boolean

        Public MustOverride Sub Close()

        Public MustOverride ReadOnly Property IsOpen() As Boolean

    End Class

End Namespace
