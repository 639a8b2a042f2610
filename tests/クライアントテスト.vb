''' <summary>
''' Runs クライアントクラス against a real サーバークラス on a free loopback port, both as the built console program
''' and in-process. Dispose stops the server only when a test started one. 受け取ったPDFファイル starts as
''' 未通知, so Assert.Null separates an end notice carrying Nothing from no end notice at all.
''' </summary>
Public Class クライアントテスト
    Implements IDisposable

    Private ReadOnly ポート番号 As Integer = 空きポート()
    Private サーバー As サーバークラス
    Private ReadOnly メッセージ As New List(Of String)
    Private ReadOnly 終了 As New Threading.ManualResetEvent(False)
    Private 受け取ったPDFファイル As String = "未通知"

    Public Sub Dispose() Implements IDisposable.Dispose
        サーバー?.停止する()
    End Sub

    <Fact>
    Public Sub クライアントプログラムでビルドする()
        サーバー = サーバーを開始する(ポート番号)
        Dim TeXファイル As String = 文書を作る("\input{sub}")
        ' The client executable runs under mono, and upload=sub.tex makes it send sub.tex as well
        ' as main.tex.
        Dim 開始情報 As New ProcessStartInfo("mono", String.Format("""{0}"" 127.0.0.1 {1} ""{2}"" upload=sub.tex", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TcpTeXClient.exe"), ポート番号, TeXファイル))
        開始情報.UseShellExecute = False
        開始情報.RedirectStandardOutput = True

        Using プロセス As Process = Process.Start(開始情報)
            ' All output is read before WaitForExit, so a full output pipe cannot stall the child
            ' process.
            Dim 出力 As String = プロセス.StandardOutput.ReadToEnd()
            プロセス.WaitForExit()

            Assert.Equal(0, プロセス.ExitCode)
            Assert.Contains("""" & Path.Combine(Path.GetDirectoryName(TeXファイル), "sub.tex") & """ を送信しました。", 出力)
        End Using
        Assert.True(File.Exists(Path.ChangeExtension(TeXファイル, ".pdf")))
    End Sub

    Private Sub クライアントで実行する()
        ' The start callback clears メッセージ, so only the messages of this run remain.
        Dim クライアント As New クライアントクラス(Sub() メッセージ.Clear(), AddressOf メッセージ.Add, AddressOf 終了を通知する, AddressOf ログ)
        クライアント.実行する("127.0.0.1", ポート番号, 文書を作る("\input{sub}"), "")
        ' The 30-second bound keeps a lost end notice from hanging the test.
        Assert.True(終了.WaitOne(30000))
    End Sub

    Private Sub 終了を通知する(ByVal PDFファイルのフルパス名 As String)
        受け取ったPDFファイル = PDFファイルのフルパス名
        終了.Set()
    End Sub

    <Fact>
    Public Sub バージョンで断られる()
        サーバー = サーバーを開始する(ポート番号)

        クライアントで実行する()

        Assert.Contains(メッセージ, Function(m) m.EndsWith("はサーバーが要求するバージョン条件を満たしていません。更新する必要があります。"))
        Assert.Null(受け取ったPDFファイル)
    End Sub

    <Fact>
    Public Sub サーバーがなければ接続できない()
        クライアントで実行する()

        ' With nothing listening, the last message is the connection failure and the end callback
        ' passes Nothing.
        Assert.Equal("サーバーに接続できませんでした。", メッセージ.Last())
        Assert.Null(受け取ったPDFファイル)
    End Sub

End Class
