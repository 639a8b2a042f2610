Imports System.Text.RegularExpressions

''' <summary>
''' Decides whether a client may proceed by parsing a "&lt;title&gt;
''' &lt;major&gt;.&lt;minor&gt;.&lt;build&gt;" string and comparing it with a minimum version fixed
''' per recognised title; unknown titles and unparsable strings are rejected.
''' </summary>
Public Class バージョンチェッククラス

    ''' <summary>
    ''' 要求されているバージョンを満たすかを返します。
    ''' </summary>
    ''' <param name="バージョン文字列">通信先から送信されたバージョン文字列</param>
    ''' <returns>要求されているバージョンを満たしているならTrue、更新を求めるならFalseが返されます。</returns>
    ''' <remarks></remarks>
    Public Shared Function 合格か(ByVal バージョン文字列 As String) As Boolean
        ' The pattern is unanchored and the title is lazy but must be followed by a space and
        ' digits. For example, "My Tool 2.0.1-beta" yields title "My Tool" and version 2.0.1, and
        ' the trailing text is ignored.
        Dim バージョンのパターン As Match = Regex.Match(バージョン文字列, "(?<title>.+?) (?<major>\d+)\.(?<minor>\d+)\.(?<build>\d+)")
        If Not バージョンのパターン.Success Then
            Return False
        End If

        Dim 送信元 As String = バージョンのパターン.Groups("title").Value
        Dim メジャーバージョン As Integer = バージョンのパターン.Groups("major").Value
        Dim マイナーバージョン As Integer = バージョンのパターン.Groups("minor").Value
        Dim ビルド番号 As Integer = バージョンのパターン.Groups("build").Value
        ' Version compares component by component, so 1.10.0 counts as newer than 1.9.0.
        Dim 送られてきた最新バージョン As New Version(メジャーバージョン, マイナーバージョン, ビルド番号)

        ' 必要なバージョン検知用コード
        Select Case 送信元
            ' Titles must match exactly, including case.
            Case "TcpTeXClient"
                'TcpTeXClient の相性(ver1.0.9以上)
                Return 送られてきた最新バージョン >= New Version(1, 0, 9)

            Case "TextEditor"
                'TextEditorの相性(ver1.3.0以上)
                Return 送られてきた最新バージョン >= New Version(1, 3, 0)

            Case "Altair"
                'Altairの相性
                Return 送られてきた最新バージョン >= New Version(1, 67, 0)

            Case Else
                'その他の送信元は承認しない
                Return False

        End Select
    End Function

End Class
