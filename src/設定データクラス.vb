''' <summary>
''' Holds the user's settings, including command and argument strings for each LaTeX engine,
''' dvipdfmx, the previewer and error display, along with save locations, backup flags, server
''' addresses and a port, next to read-only values fixed by the system.
''' </summary>
Public Class 設定データクラス

    'ユーザーの設定
    Public Property LaTeXコマンドの実行モード As Integer
    ''' <summary>
    ''' Each engine and dvipdfmx gets a command and a separate argument string, kept as a pair of
    ''' properties.
    ''' </summary>
    Public Property pLaTeXの命令 As String
    Public Property pLaTeXの引数 As String
    Public Property upLaTeXの命令 As String
    Public Property upLaTeXの引数 As String
    Public Property LuaLaTeXの命令 As String
    Public Property LuaLaTeXの引数 As String
    Public Property XeLaTeXの命令 As String
    Public Property XeLaTeXの引数 As String
    Public Property dvipdfmxの命令 As String
    Public Property dvipdfmxの引数 As String
    Public Property LaTeXと関連アプリの保存先 As String
    Public Property TeXファイルの保存先 As String
    Public Property PDFファイルの保存先 As String
    Public Property プレビューアのコマンド As String
    Public Property プレビューアの引数 As String
    Public Property エラー表示をする As Boolean
    Public Property エラー表示のコマンド As String
    Public Property エラー表示の引数 As String
    Public Property クライアントにバックアップファイルを残す As Boolean
    Public Property サーバーにバックアップファイルを残す As Boolean
    ''' <summary>
    ''' The user sets three server addresses; a fourth, fixed as localhost, is the read-only
    ''' サーバーのアドレス4.
    ''' </summary>
    Public Property サーバーのアドレス1 As String
    Public Property サーバーのアドレス2 As String
    Public Property サーバーのアドレス3 As String
    Public Property ポート番号 As Integer
    Public Property ビルドオプション As String

    'システムで決められた設定
    ReadOnly Property 既定のLaTeXエンジン As String = "pLaTeX"
    ''' <summary>
    ''' Names are split on single commas and compared ignoring case, so a space beside a comma would
    ''' stop that engine from matching.
    ''' </summary>
    ReadOnly Property 許可するLaTeXエンジン As String = "pLaTeX,upLaTeX,XeLaTeX,LuaLaTeX"
    ''' <summary>
    ''' It has no setter, so it stays localhost.
    ''' </summary>
    ReadOnly Property サーバーのアドレス4 As String = "localhost"

End Class
