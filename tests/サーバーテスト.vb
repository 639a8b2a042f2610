''' <summary>
''' Plays the client side of the protocol by hand with 通信クラス against a running サーバークラス. It checks
''' the replies for a good build, a TeX error and an outdated client version, and it checks the
''' clean-up of old work folders. セッションする follows the order the server expects: Version with a
''' version string, then on VersionOK the Source file, an extra File and Build with options. Message
''' replies are collected until a final identifier arrives, and 結果 then holds a received file path
''' for File or a string for anything else.
''' </summary>
Public Class サーバーテスト
    Implements IDisposable

    Private ReadOnly ポート番号 As Integer = 空きポート()
    Private サーバー As サーバークラス
    Private ReadOnly メッセージ As New List(Of String)
    Private 結果 As String

    Public Sub Dispose() Implements IDisposable.Dispose
        サーバー?.停止する()
    End Sub

    ''' <summary>
    ''' クライアントのように通信クラスでやり取りし、最後に受けた識別を返します。
    ''' </summary>
    Private Function セッションする(ByVal バージョン As String, ByVal 本文 As String) As 識別クラス.識別値
        Dim TeXファイル As String = 文書を作る("\input{sub}" & 本文)
        Using クライアント As New TcpClient("127.0.0.1", ポート番号)
            Dim 通信 As New 通信クラス(クライアント.GetStream(), AddressOf ログ)
            通信.識別を送信する(識別クラス.識別値.Version)
            通信.文字列を送信する(バージョン)
            Dim 識別値 As 識別クラス.識別値 = 通信.識別を受信する()
            If 識別値 = 識別クラス.識別値.VersionOK Then
                通信.識別を送信する(識別クラス.識別値.Source)
                通信.ファイルを送信する(TeXファイル)
                通信.識別を送信する(識別クラス.識別値.File)
                通信.ファイルを送信する(Path.Combine(Path.GetDirectoryName(TeXファイル), "sub.tex"))
                通信.識別を送信する(識別クラス.識別値.Build)
                通信.文字列を送信する("engine=platex,")
                識別値 = 通信.識別を受信する()
                While 識別値 = 識別クラス.識別値.Message
                    メッセージ.Add(通信.文字列を受信する())
                    識別値 = 通信.識別を受信する()
                End While
            End If
            結果 = If(識別値 = 識別クラス.識別値.File, 通信.ファイルを受信する(新しいフォルダー()), 通信.文字列を受信する())
            Return 識別値
        End Using
    End Function

    <Fact>
    Public Sub ビルドしてPDFを返す()
        サーバー = サーバーを開始する(ポート番号)

        ' 1.0.9 passes the version check and 1.0.8 fails it, matching the cases in 名前テスト.
        Assert.Equal(識別クラス.識別値.File, セッションする("TcpTeXClient 1.0.9", ""))

        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(File.ReadAllBytes(結果), 0, 4))
        Assert.Equal("LaTeXのコンパイルを開始しました。", メッセージ(0))
        Assert.StartsWith("PDFを作成しました。", メッセージ.Last())
    End Sub

    <Fact>
    Public Sub TeXのエラーはErrorで返す()
        サーバー = サーバーを開始する(ポート番号)

        Assert.Equal(識別クラス.識別値.Error, セッションする("TcpTeXClient 1.0.9", "\undefinedcommand"))

        Assert.Equal("LaTeXのコンパイルに失敗しました。", 結果)
        Assert.Contains("> エラー(3) : Undefined control sequence. : \input{sub}\undefinedcommand", メッセージ)
    End Sub

    <Fact>
    Public Sub 古いクライアントはErrorで返す()
        サーバー = サーバーを開始する(ポート番号)

        Assert.Equal(識別クラス.識別値.Error, セッションする("TcpTeXClient 1.0.8", ""))

        Assert.StartsWith("TcpTeXClient 1.0.8 はサーバーが要求するバージョン条件を満たしていません。", 結果)
    End Sub

    <Fact>
    Public Sub 保存期間を過ぎた作業フォルダーを掃除する()
        サーバー = サーバーを開始する(ポート番号, 0)
        ' 作業ルートのパス is non-public, so it is read by reflection.
        Dim 作業ルート As String = CStr(GetType(サーバークラス).GetProperty("作業ルートのパス", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(サーバー))
        Dim 古いフォルダー As String = Directory.CreateDirectory(Path.Combine(作業ルート, "old")).FullName

        Dim 待った時間 As New Stopwatch
        待った時間.Start()
        ' Polls every 100 ms, for at most 10 s.
        While Directory.Exists(古いフォルダー) AndAlso 待った時間.ElapsedMilliseconds < 10000
            Threading.Thread.Sleep(100)
        End While

        Assert.False(Directory.Exists(古いフォルダー))
        ' Removal must take at least 2 s and at most 10 s from the start of polling.
        Assert.InRange(待った時間.ElapsedMilliseconds, 2000, 10000)
    End Sub

End Class
