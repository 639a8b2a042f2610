''' <summary>
''' Runs TeX2PDFクラス directly on small generated documents and checks the PDF it writes, the messages
''' and log lines it reports, and the exceptions it throws. The constructor saves default settings
''' before each test, because settings are shared state. Changes a test makes to 設定クラス.データ or to a
''' コマンドクラス command are therefore overwritten before the next test in this class. ビルドする passes the
''' Add methods of the two lists as callbacks, so messages and log lines pile up across every build
''' within one test.
''' </summary>
Public Class TeX2PDFテスト

    Private ReadOnly メッセージ As New List(Of String)
    Private ReadOnly ログの行 As New List(Of String)

    Public Sub New()
        既定の設定にする()
    End Sub

    Private Function ビルドする(ByVal TeXファイル As String, ByVal ビルドオプション As String) As String
        Return New TeX2PDFクラス(AddressOf メッセージ.Add, AddressOf ログの行.Add).実行する(TeXファイル, ビルドオプション)
    End Function

    <Theory>
    <InlineData("platex")>
    <InlineData("uplatex")>
    <InlineData("lualatex")>
    <InlineData("xelatex")>
    Public Sub 各エンジンでPDFを作る(ByVal エンジン As String)
        Dim TeXファイル As String = 文書を作る("Hello")

        ' Options are comma-terminated key=value pairs, for example engine=lualatex, with the
        ' trailing comma.
        Dim PDFファイル As String = ビルドする(TeXファイル, "engine=" & エンジン & ",")

        ' A PDF file starts with the ASCII bytes %PDF, so the first four bytes show a real PDF was
        ' written.
        Assert.Equal("%PDF", Encoding.ASCII.GetString(File.ReadAllBytes(PDFファイル), 0, 4))
        Assert.Contains(メッセージ, Function(m) m.StartsWith("PDFを作成しました。"))
        ' For each engine, no .dvi may be left beside the source file.
        Assert.False(File.Exists(Path.ChangeExtension(TeXファイル, ".dvi")))
    End Sub

    <Fact>
    Public Sub 警告の表示と繰り返し()
        Dim TeXファイル As String = 文書を作る("\ref{none}")

        ビルドする(TeXファイル, "engine=pLaTeX,warning=1,repeat=2,")

        Assert.Contains(メッセージ, Function(m) m.StartsWith("> 警告 : LaTeX Warning: Reference `none'"))
        ' With repeat=2 the compile runs twice, and each pass reports its number as [n/total].
        Assert.Contains(メッセージ, Function(m) m.StartsWith("LaTeXのコンパイル [1/2] を終了しました。 (エラー 0，警告 "))
        Assert.Contains(メッセージ, Function(m) m.StartsWith("LaTeXのコンパイル [2/2] を終了しました。"))
    End Sub

    <Fact>
    Public Sub EUCのファイルを既定のエンジンでビルドする()
        ' Code page 51932 is EUC-JP; the options give only the kanji code, so the log must show
        ' pLaTeX chosen as the default engine.
        Dim TeXファイル As String = 文書を作る("日本語", Encoding.GetEncoding(51932))

        Dim PDFファイル As String = ビルドする(TeXファイル, "kanji=euc,")

        Assert.True(File.Exists(PDFファイル))
        Assert.Contains("実行モードがpLaTeXに設定されました。", ログの行)
        Assert.Contains("文字コードがeucに設定されました。", ログの行)
    End Sub

    <Fact>
    Public Sub 正しいパスワードでだけ外部コマンドを許す()
        設定クラス.データ.パスワード = "pw"
        ' \write18 runs a shell command only when shell escape is on; the test looks for the
        ' created file beside main.tex.
        Dim TeXファイル As String = 文書を作る("\immediate\write18{touch made}x")
        Dim 作られるファイル As String = Path.Combine(Path.GetDirectoryName(TeXファイル), "made")

        ビルドする(TeXファイル, "shellpw=wrong,")
        Assert.False(File.Exists(作られるファイル))

        ビルドする(TeXファイル, "shellpw=pw,")
        Assert.True(File.Exists(作られるファイル))
    End Sub

    <Fact>
    Public Sub 許可されていないエンジン()
        設定クラス.データ.許可するLaTeXエンジン = "pLaTeX,upLaTeX"

        ' The allowed list holds only pLaTeX and upLaTeX, so asking for xelatex must fail with a
        ' message naming the engine.
        Dim 例外 = Assert.Throws(Of コンパイルの例外)(Sub() ビルドする(文書を作る("x"), "engine=xelatex,"))

        Assert.Contains("XeLaTeX", 例外.Message)
    End Sub

    <Fact>
    Public Sub LaTeXのエラーを行番号つきで伝える()
        Dim TeXファイル As String = 文書を作る("\undefinedcommand")

        Assert.Throws(Of コンパイルの例外)(Sub() ビルドする(TeXファイル, "engine=platex,"))

        ' The 3 is the source line: the body of the generated main.tex is always its third line.
        Assert.Contains("> エラー(3) : Undefined control sequence. : \undefinedcommand", メッセージ)
        Assert.Contains("LaTeXのコンパイルを終了しました。 (エラー 1，警告 0)", メッセージ)
    End Sub

    <Fact>
    Public Sub 出力がなければ例外()
        ' ページのない文書では、DVIもPDFもできない。
        Dim 例外 = Assert.Throws(Of コンパイルの例外)(Sub() ビルドする(文書を作る(""), "engine=platex,"))
        ' An empty body yields no pages, so DVI engines fail at the DVI step and direct-PDF
        ' engines at the PDF step.
        Assert.Equal("DVIの作成に失敗しました。", 例外.Message)
        例外 = Assert.Throws(Of コンパイルの例外)(Sub() ビルドする(文書を作る(""), "engine=xelatex,"))
        Assert.Equal("PDFの作成に失敗しました。", 例外.Message)

        ' dvipdfmxの代わりに何もしないコマンドを使うと、PDFができない。
        コマンドクラス.dvipdfmx.命令 = "true"
        ' Here LaTeX succeeds but the converter writes nothing, which surfaces as ビルドの例外 rather
        ' than コンパイルの例外.
        Assert.Throws(Of ビルドの例外)(Sub() ビルドする(文書を作る("x"), "engine=platex,"))
    End Sub

    <Fact>
    Public Sub 起動できないコマンド()
        コマンドクラス.pLaTeX.命令 = "no-such-latex"

        ' An empty option string selects the default engine, pLaTeX, whose command cannot be
        ' started.
        Assert.Throws(Of プロセスの例外)(Sub() ビルドする(文書を作る("x"), ""))
    End Sub

End Class
