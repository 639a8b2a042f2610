''' <summary>
''' Expands placeholders in a command-line template from one file path: $f full path, $n file name,
''' $b name without extension, $e extension without the dot, $p folder.
''' </summary>
Public Module 拡張メソッド
    Public Function パスを展開する(ByVal s As String, ByVal ファイルのフルパス名 As String) As String
        'パス展開処理
        ' $f,$n,$b,$e,$pをファイルのフルパス名から作った値に置き換えます。
        'この処理でコマンドライン引数を作成します。

        If String.IsNullOrEmpty(s) Then
            ' An empty or Nothing template gives Nothing rather than "".
            Return Nothing
        End If

        If s.Contains("$f") Then
            ' Replacements run in order, so text inserted for $f is itself scanned by the later
            ' placeholders. Example: for /w/main.tex, $n is main.tex, $b is main and $e is tex.
            s = s.Replace("$f", ファイルのフルパス名)
        End If
        If s.Contains("$n") Then
            s = s.Replace("$n", IO.Path.GetFileName(ファイルのフルパス名))
        End If
        If s.Contains("$b") Then
            s = s.Replace("$b", IO.Path.GetFileNameWithoutExtension(ファイルのフルパス名))
        End If
        If s.Contains("$e") Then
            s = s.Replace("$e", IO.Path.GetExtension(ファイルのフルパス名).TrimStart("."c))
        End If
        If s.Contains("$p") Then
            s = s.Replace("$p", IO.Path.GetDirectoryName(ファイルのフルパス名).TrimEnd("\"c))
        End If

        Return s
    End Function

End Module
