' Stand-in for the maker's RenleTro.ReturnCodes, which can't be had here:
' the status codes the device stand-ins report (OK = success).
Namespace RenleTro

    Public Enum ReturnCodes As Integer
        OK = 0
        NOT_CONNECTED
        INVALID_PARAMETER
        NO_TAGS_FOUND
        FIELD_FILE_ERROR
    End Enum

End Namespace
