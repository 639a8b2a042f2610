''' <summary>
''' Tests 通信クラス and the raw data classes over a real loopback socket pair, made fresh in the
''' constructor, with one stream for sending and one for receiving. Values must be received in the
''' same order and as the same kinds as they were sent. Each failure maps to its own exception: an
''' unknown identifier, a closed peer, a file cut short, a missing file to send, and raw transfers
''' from missing input or on a closed stream.
''' </summary>
Public Class 通信テスト

    Private ReadOnly 送信側 As NetworkStream
    Private ReadOnly 受信側 As NetworkStream
    Private ReadOnly 送信 As 通信クラス
    Private ReadOnly 受信 As 通信クラス
    Private ReadOnly フォルダー As String = 新しいフォルダー()

    Public Sub New()
        Dim 組 As NetworkStream() = ストリームの組を作る()
        送信側 = 組(0)
        受信側 = 組(1)
        送信 = New 通信クラス(送信側, AddressOf ログ)
        受信 = New 通信クラス(受信側, AddressOf ログ)
    End Sub

    <Fact>
    Public Sub 各種の値を送受信する()
        Dim 元のファイル As String = Path.Combine(フォルダー, "元.bin")
        ' 内容(1000) gives 1001 bytes, because the bound is the last index.
        Dim 内容(1000) As Byte
        ' Seed 1 makes the content the same on every run.
        Call New Random(1).NextBytes(内容)
        File.WriteAllBytes(元のファイル, 内容)
        Dim 保存先 As String = Directory.CreateDirectory(Path.Combine(フォルダー, "保存先")).FullName

        送信.識別を送信する(識別クラス.識別値.VersionOK)
        送信.Integer値を送信する(-123456)
        送信.Long値を送信する(1L << 40)
        送信.文字列を送信する("日本語のテキスト")
        送信.ファイルを送信する(元のファイル)
        送信.メッセージを送信する("")

        Assert.Equal(識別クラス.識別値.VersionOK, 受信.識別を受信する())
        Assert.Equal(-123456, 受信.Integer値を受信する())
        Assert.Equal(1L << 40, 受信.Long値を受信する())
        Assert.Equal("日本語のテキスト", 受信.文字列を受信する())
        Dim 保存したファイル As String = 受信.ファイルを受信する(保存先)
        ' The file is saved under its original name in the target folder, and the returned path
        ' points to that file.
        Assert.Equal(内容, File.ReadAllBytes(Path.Combine(保存先, "元.bin")))
        Assert.Equal(内容, File.ReadAllBytes(保存したファイル))
        ' メッセージを送信する arrives as a Message identifier followed by a string.
        Assert.Equal(識別クラス.識別値.Message, 受信.識別を受信する())
        Assert.Equal("", 受信.文字列を受信する())
    End Sub

    <Fact>
    Public Sub 知らない識別は例外()
        送信側.Write(Text.Encoding.ASCII.GetBytes("UNKNOWN_"), 0, 8)

        Dim 例外 = Assert.Throws(Of 識別の例外)(Sub() 受信.識別を受信する())
        Assert.Contains("UNKNOWN_", 例外.Message)
    End Sub

    <Fact>
    Public Sub 相手が閉じたら通信切断の例外()
        送信.識別を送信する(識別クラス.識別値.Build)
        送信側.Write({10, 0, 0, 0, 65}, 0, 5)
        送信側.Close()

        ' The identifier sent before closing still arrives; only reads past the end fail.
        Assert.Equal(識別クラス.識別値.Build, 受信.識別を受信する())
        Assert.Throws(Of 通信切断の例外)(Sub() 受信.文字列を受信する())
        Assert.Throws(Of 通信切断の例外)(Sub() 受信.識別を受信する())
        ' 閉じた相手への送信も、いずれ通信切断の例外になる。
        Assert.Throws(Of 通信切断の例外)(Sub()
                                           ' The first writes may still be accepted into buffers,
                                           ' so up to 100 are tried.
                                           For i As Integer = 1 To 100
                                               受信.メッセージを送信する("")
                                           Next
                                       End Sub)
    End Sub

    <Fact>
    Public Sub 途中で切れたファイルはファイル受信の例外()
        Dim 送信器 As New 文字列送信クラス(送信側)
        送信器.送信する("a.bin")
        送信.Long値を送信する(100)
        送信側.Write(New Byte(9) {}, 0, 10)
        送信側.Close()

        Assert.Throws(Of ファイル受信の例外)(Sub() 受信.ファイルを受信する(フォルダー))
    End Sub

    <Fact>
    Public Sub ないファイルはファイル送信の例外()
        Assert.Throws(Of ファイル送信の例外)(Sub() 送信.ファイルを送信する(Path.Combine(フォルダー, "ない.tex")))
    End Sub

    <Fact>
    Public Sub 生のデータを相手が閉じるまで受信する()
        Dim ファイル As String = Path.Combine(フォルダー, "生.bin")
        File.WriteAllBytes(ファイル, {4, 5})
        Dim 送信器 As New データ送信クラス(送信側)

        ' 送信する returns the number of bytes written; arrays and files go out back to back with no
        ' framing.
        Assert.Equal(3L, 送信器.送信する(New Byte() {1, 2, 3}))
        Assert.Equal(2L, 送信器.送信する(ファイル))
        送信側.Close()

        ' The receiver reads until the sender closes, so both sends come back joined.
        Assert.Equal(New Byte() {1, 2, 3, 4, 5}, New データ受信クラス(受信側).受信する())
    End Sub

    <Fact>
    Public Sub 生のデータの例外()
        Dim 送信器 As New データ送信クラス(送信側)
        Assert.Throws(Of データ送信の例外)(Sub() 送信器.送信する(Path.Combine(フォルダー, "ない.bin")))
        ' A null array counts as a send failure too.
        Assert.Throws(Of データ送信の例外)(Sub() 送信器.送信する(CType(Nothing, Byte())))

        受信側.Close()
        ' Receiving on a stream already closed raises データ受信の例外.
        Assert.Throws(Of データ受信の例外)(Sub() Call New データ受信クラス(受信側).受信する())
    End Sub

End Class
