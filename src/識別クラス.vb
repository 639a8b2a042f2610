''' <summary>
''' Maps each protocol identifier to a fixed 8-character ASCII code and back. Underscores pad each
''' name so every code has the 8-byte length that 識別受信クラス reads. Unknown has no code of its own: it
''' and any unlisted value become "UNKNOWN_", and any unrecognised string converts back to Unknown.
''' </summary>
Public Class 識別クラス

    ''' <summary>
    ''' Unknown is the default value 0, so an unassigned 識別値 reads as Unknown.
    ''' </summary>
    Enum 識別値
        Unknown
        Version
        VersionOK
        [Error]
        Source
        Build
        Message
        [File]
    End Enum

    Public Shared Function 識別文字列に変換する(ByVal 識別値 As 識別クラス.識別値) As String
        Dim 識別文字列 As String

        Select Case 識別値
            Case 識別クラス.識別値.Version
                識別文字列 = "VERSION_"
            Case 識別クラス.識別値.VersionOK
                識別文字列 = "VEROK___"
            Case 識別クラス.識別値.Error
                識別文字列 = "ERROR___"
            Case 識別クラス.識別値.Source
                識別文字列 = "SOURCE__"
            Case 識別クラス.識別値.Build
                識別文字列 = "BUILD___"
            Case 識別クラス.識別値.Message
                識別文字列 = "MESSAGE_"
            Case 識別クラス.識別値.File
                識別文字列 = "FILE____"
            Case Else
                識別文字列 = "UNKNOWN_"
        End Select

        Return 識別文字列
    End Function

    ''' <summary>
    ''' A string that is not exactly one of the codes, such as a 7-character one, returns Unknown;
    ''' "FILE____" gives File.
    ''' </summary>
    Public Shared Function 識別値に変換する(ByVal 識別文字列 As String) As 識別クラス.識別値
        Dim 識別値 As 識別クラス.識別値

        Select Case 識別文字列
            Case "VERSION_"
                識別値 = 識別クラス.識別値.Version
            Case "VEROK___"
                識別値 = 識別クラス.識別値.VersionOK
            Case "ERROR___"
                識別値 = 識別クラス.識別値.Error
            Case "SOURCE__"
                識別値 = 識別クラス.識別値.Source
            Case "BUILD___"
                識別値 = 識別クラス.識別値.Build
            Case "MESSAGE_"
                識別値 = 識別クラス.識別値.Message
            Case "FILE____"
                識別値 = 識別クラス.識別値.File
            Case Else
                識別値 = 識別クラス.識別値.Unknown
        End Select

        Return 識別値
    End Function


End Class
