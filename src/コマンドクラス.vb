''' <summary>
''' Base for the five build commands: each subclass maps 命令 and 引数 onto its own fields of 設定クラス.データ
''' and 既定のデータ, while this class keeps only the display name and output encoding. The shared
''' instances are all created with UTF8, and コマンドの列挙 builds a new array on each call in the order
''' pLaTeX, upLaTeX, LuaLaTeX, XeLaTeX, dvipdfmx.
''' </summary>
Public MustInherit Class コマンドクラス

    ' コマンドクラスは、コマンドとその表示名、出力の文字コードを組だけをメンバに持ち、
    ' 読み込み専用の静的変数にコマンドクラスの組をいくつか用意する。
    ' 
    ' 利用者は、読み込み専用の静的変数を用いて、コマンドクラスを列挙する。
    ' コマンドは、利用者が接する部分なので、主にコマンドを表す文字列で扱う。

    Public 表示名 As String
    Public 出力の文字コード As 文字コードクラス

    Public Shared pLaTeX As New pLaTeXコマンドクラス("pLaTeX", 文字コードクラス.UTF8)
    Public Shared upLaTeX As New upLaTeXコマンドクラス("upLaTeX", 文字コードクラス.UTF8)
    Public Shared LuaLaTeX As New LuaLaTeXコマンドクラス("LuaLaTeX", 文字コードクラス.UTF8)
    Public Shared XeLaTeX As New XeLaTeXコマンドクラス("XeLaTeX", 文字コードクラス.UTF8)
    Public Shared dvipdfmx As New dvipdfmxコマンドクラス("dvipdfmx", 文字コードクラス.UTF8)

    Public Shared ReadOnly Property コマンドの列挙 As コマンドクラス()
        Get
            Return {pLaTeX, upLaTeX, LuaLaTeX, XeLaTeX, dvipdfmx}
        End Get
    End Property

    Public MustOverride Property 命令 As String
    Public MustOverride Property 引数 As String

    Public MustOverride ReadOnly Property 既定の命令 As String
    Public MustOverride ReadOnly Property 既定の引数 As String

    Public Sub New(表示名 As String, 出力の文字コード As 文字コードクラス)
        Me.表示名 = 表示名
        Me.出力の文字コード = 出力の文字コード
    End Sub

End Class
