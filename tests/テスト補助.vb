' 設定クラスは共有の状態なので、テストは並行して走らせない。
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module テスト補助

    ''' <summary>
    ''' Discards every line; it is passed wherever a log callback is required.
    ''' </summary>
    Public Sub ログ(ByVal 内容 As String)
    End Sub

    ''' <summary>
    ''' 設定ファイルを消して既定値を読み、この機械のコマンド名にしてセーブします。
    ''' </summary>
    Public Sub 既定の設定にする()
        ' With the file gone, ロードする falls back to defaults, so earlier tests leave no settings
        ' behind.
        File.Delete(設定ファイルのパス())
        設定クラス.ロードする()
        設定クラス.データ.pLaTeXの命令 = "platex"
        設定クラス.データ.upLaTeXの命令 = "uplatex"
        設定クラス.データ.LuaLaTeXの命令 = "lualatex"
        設定クラス.データ.XeLaTeXの命令 = "xelatex"
        設定クラス.データ.dvipdfmxの命令 = "dvipdfmx"
        設定クラス.セーブする()
    End Sub

    ''' <summary>
    ''' 設定クラスが読み書きするファイルのパスです。
    ''' </summary>
    Public Function 設定ファイルのパス() As String
        ' The path property is non-public and shared, so it is read by reflection with no
        ' instance.
        Return CStr(GetType(設定クラス).GetProperty("データファイルのフルパス名", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
    End Function

    Public Function 新しいフォルダー() As String
        ' A new GUID name keeps each call's folder apart from every other.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    End Function

    Public Function 空きポート() As Integer
        ' Port 0 lets the system pick a free port; the listener stops at once, so the port is only
        ' likely, not reserved, to be free later.
        Dim リスナー As New TcpListener(IPAddress.Loopback, 0)
        リスナー.Start()
        Dim ポート番号 As Integer = CType(リスナー.LocalEndpoint, IPEndPoint).Port
        リスナー.Stop()
        Return ポート番号
    End Function

    ''' <summary>
    ''' ループバックでつながったストリームの組を作ります。
    ''' </summary>
    Public Function ストリームの組を作る() As NetworkStream()
        Dim リスナー As New TcpListener(IPAddress.Loopback, 0)
        リスナー.Start()
        ' Connect comes before Accept, and the pending connection waits in the listener's backlog,
        ' so this single thread does not deadlock.
        Dim クライアント As New TcpClient("127.0.0.1", CType(リスナー.LocalEndpoint, IPEndPoint).Port)
        Dim サーバー側 As TcpClient = リスナー.AcceptTcpClient()
        リスナー.Stop()
        Dim 組 As NetworkStream() = {クライアント.GetStream(), サーバー側.GetStream()}
        組(1).ReadTimeout = 10000
        Return 組
    End Function

    ''' <summary>
    ''' 空きポートと作業フォルダーの保存期間を設定クラスでセーブしてから、サーバーを開始します。
    ''' </summary>
    Public Function サーバーを開始する(ByVal ポート番号 As Integer, Optional ByVal 保存期間 As Integer = 1440) As サーバークラス
        既定の設定にする()
        設定クラス.データ.ポート番号 = ポート番号
        設定クラス.データ.作業フォルダーの保存期間 = 保存期間
        設定クラス.セーブする()
        ' The settings are saved first, so the server starts with this port and retention period.
        Dim サーバー As New サーバークラス(AddressOf ログ)
        サーバー.開始する()
        Return サーバー
    End Function

    ''' <summary>
    ''' 本文だけの文書 main.tex と、それが \input{sub} できる sub.tex を新しいフォルダーに作り、main.tex のパスを返します。
    ''' </summary>
    Public Function 文書を作る(ByVal 本文 As String, Optional ByVal 文字コード As Text.Encoding = Nothing) As String
        Dim フォルダー As String = 新しいフォルダー()
        File.WriteAllText(Path.Combine(フォルダー, "sub.tex"), "Hello")
        File.WriteAllText(Path.Combine(フォルダー, "main.tex"), "\documentclass{article}" & vbLf & "\begin{document}" & vbLf & 本文 & vbLf & "\end{document}" & vbLf, If(文字コード, New Text.UTF8Encoding(False)))
        Return Path.Combine(フォルダー, "main.tex")
    End Function

End Module
