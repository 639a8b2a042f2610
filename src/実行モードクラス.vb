''' <summary>
''' Pairs a LaTeX engine name with the コマンドクラス instance that runs it, offering four shared modes and
''' none for dvipdfmx. エンジン名から判定する compares names ignoring case and returns Nothing when none match,
''' so 既定の実行モード falls back to pLaTeX when the configured default engine is unknown. 許可されているか splits
''' the allowed-engines setting on commas and compares each piece untrimmed, so "pLaTeX,LuaLaTeX"
''' permits LuaLaTeX but not XeLaTeX, while "pLaTeX, LuaLaTeX" would not match LuaLaTeX.
''' </summary>
Public Class 実行モードクラス

    ' 実行モードは、内部ではコマンドクラスで表し、
    ' 実際にコマンドを実行するときにもコマンドクラスのデータを用いる。
    ' 
    ' 利用者からは実行モードを新しく追加できるとするならば、実行モードクラスを管理し、
    ' コマンドクラスの列挙を隠し、表示名を用いるようにしなければならない。

    Public コマンド As コマンドクラス
    Public エンジン名 As String

    Public Shared pLaTeX As New 実行モードクラス(コマンドクラス.pLaTeX, "pLaTeX")
    Public Shared upLaTeX As New 実行モードクラス(コマンドクラス.upLaTeX, "upLaTeX")
    Public Shared LuaLaTeX As New 実行モードクラス(コマンドクラス.LuaLaTeX, "LuaLaTeX")
    Public Shared XeLaTeX As New 実行モードクラス(コマンドクラス.XeLaTeX, "XeLaTeX")

    Private Shared ReadOnly Property 実行モードの列挙 As 実行モードクラス()
        Get
            Return {pLaTeX, upLaTeX, LuaLaTeX, XeLaTeX}
        End Get
    End Property

    Public Shared Function エンジン名から判定する(エンジン名 As String) As 実行モードクラス

        For Each 実行モード As 実行モードクラス In 実行モードの列挙
            If エンジン名.ToLower = 実行モード.エンジン名.ToLower Then
                Return 実行モード
            End If
        Next

        Return Nothing

    End Function

    Public Shared ReadOnly Property 既定の実行モード As 実行モードクラス
        Get

            Return If(実行モードクラス.エンジン名から判定する(設定クラス.データ.既定のLaTeXエンジン), 実行モードクラス.pLaTeX)

        End Get
    End Property

    Public Sub New(コマンド As コマンドクラス, エンジン名 As String)
        Me.コマンド = コマンド
        Me.エンジン名 = エンジン名
    End Sub

    Public ReadOnly Property 許可されているか As Boolean
        Get

            Dim 文字列 As String = 設定クラス.データ.許可するLaTeXエンジン
            Dim 許可するエンジン名の配列() As String = 文字列.Split(","c)

            For Each 許可するエンジン名 As String In 許可するエンジン名の配列
                If エンジン名.ToLower = 許可するエンジン名.ToLower Then
                    Return True
                End If
            Next

            Return False

        End Get
    End Property

End Class
