Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' TeXファイルのビルド処理をするサーバークラス。
''' </summary>
''' <remarks></remarks>
Public Class サーバークラス

#Region "通信スレッドの引数"

    ''' <summary>
    ''' 通信スレッドに渡す値を保持します。
    ''' </summary>
    ''' <remarks></remarks>
    Private Class スレッド引数クラス

        ''' <summary>
        ''' 通信に使用するTcpClientです。
        ''' </summary>
        ''' <remarks></remarks>
        Public TCPクライアント As TcpClient
    End Class

#End Region

    ''' <summary>
    ''' Runs a TCP server that accepts clients on a background thread and handles each connection on
    ''' the thread pool, in its own GUID-named working folder under the temp directory. A session
    ''' exchanges tagged messages: a version check, any number of files, the root source file, then
    ''' a build request. The build runs TeX2PDFクラス and replies with the PDF or an error, after which
    ''' the connection closes. A timer periodically deletes working folders older than the
    ''' configured retention period. 開始する must run first; it loads and re-saves the settings every
    ''' other part reads.
    ''' </summary>
    Private TCPリスナー As TcpListener
    ''' <summary>
    ''' Set up in 開始する to fire first after 3 seconds and then every 作業フォルダーの掃除間隔 minutes. The
    ''' default of 60 gives 3,600,000 ms. 停止する disables it.
    ''' </summary>
    Private 掃除タイマー As Timer
    Private ログを出力する As 共通クラス.ログを出力するデリゲート

    ''' <summary>
    ''' Only the log delegate is held here; client-facing messages travel over the connection
    ''' instead.
    ''' </summary>
    Sub New(ByVal ログを出力する As 共通クラス.ログを出力するデリゲート)
        Me.ログを出力する = ログを出力する
    End Sub

    ''' <summary>
    ''' 作業フォルダーを掃除するタイマーを起動し、通信を待機します。
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub 開始する()
        設定クラス.ロードする()
        ' Saving right after loading writes back any defaults that were filled in. If the file
        ' cannot be written, start-up stops before anything listens.
        Try
            設定クラス.セーブする()
        Catch ex As Exception
            ログを出力する(ex.Message)
            Exit Sub
        End Try

        If Not System.IO.Directory.Exists(作業ルートのパス) Then
            Try
                System.IO.Directory.CreateDirectory(作業ルートのパス)
            Catch ex As Exception
                ログを出力する("作業ルートを作成できません。" & ex.Message)
                Exit Sub
            End Try
        End If

        掃除タイマー = New Timer(AddressOf 掃除する)
        掃除タイマー.Change(3000, 60000 * 設定クラス.データ.作業フォルダーの掃除間隔)
        ログを出力する("掃除タイマーを開始しました。")

        ' Listens on every local interface at the configured port.
        TCPリスナー = New TcpListener(IPAddress.Any, 設定クラス.データ.ポート番号)
        TCPリスナー.Start()
        ログを出力する("Listenを開始しました。")

        ' A background thread does not keep the process alive. It accepts clients until the
        ' listener is stopped.
        Dim 接続待機スレッド As New Thread(AddressOf 接続を待機する)
        接続待機スレッド.IsBackground = True
        接続待機スレッド.Start()
    End Sub

    ''' <summary>
    ''' 通信を停止し、タイマーを停止します。
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub 停止する()
        If TCPリスナー IsNot Nothing Then
            ' Stopping the listener makes the blocked AcceptTcpClient throw SocketException, which
            ' ends the accept loop. Clients already accepted are not closed by this.
            TCPリスナー.Stop()
            ログを出力する("Listenerを閉じました。")
        End If

        ' Change(-1, -1) suspends the timer without disposing it.
        If 掃除タイマー IsNot Nothing Then
            掃除タイマー.Change(-1, -1)
            ログを出力する("掃除タイマーを停止しました。")
        End If
    End Sub

    ''' <summary>
    ''' 作業フォルダーを掃除します。はじめに有効期限が切れている作業フォルダーを抽出し、それら全てを削除します。
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <remarks></remarks>
    Private Sub 掃除する(ByVal obj As Object)
        ログを出力する("掃除を開始しました。")

        ' The whole sweep is one Try, so a folder that cannot be deleted (for example, one still
        ' in use) ends this tick's sweep. Remaining folders are retried on the next tick.
        Try
            Dim 削除したフォルダー数 As Integer = 0

            Dim 現在時刻 As Date = Now()
            Dim データフォルダー一覧 As String() = IO.Directory.GetDirectories(作業ルートのパス)
            For Each データフォルダーのパス As String In データフォルダー一覧
                Dim データ作成時刻 As Date = IO.Directory.GetCreationTime(データフォルダーのパス)
                ' Age is measured in minutes from the folder's creation time. The default
                ' retention of 1440 * 7 is 10,080 minutes, i.e. seven days.
                If (現在時刻 - データ作成時刻).TotalMinutes > 設定クラス.データ.作業フォルダーの保存期間 Then
                    IO.Directory.Delete(データフォルダーのパス, True)
                    削除したフォルダー数 += 1
                End If
            Next

            ログを出力する("掃除を終了しました。" & 削除したフォルダー数 & "個のフォルダーを削除しました。")

        Catch ex As Exception
            ログを出力する("掃除中にエラーが発生しました。" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' 通信を受け付けます。通信が確立する都度、通信スレッドを起動します。
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub 接続を待機する()
        ログを出力する("接続待機スレッドを開始しました。")

        Do
            Try
                ' Acceptするまでブロックされる
                Dim tcp As TcpClient = TCPリスナー.AcceptTcpClient()

                '相手のIPアドレスとポートを表示する
                Dim ep As IPEndPoint = CType(tcp.Client.RemoteEndPoint, IPEndPoint)
                ログを出力する(String.Format("クライアント({0}:{1})と接続しました。", ep.Address, ep.Port))

                'ThreadPoolでTCPサーバーを処理
                Dim args As New スレッド引数クラス
                args.TCPクライアント = tcp
                ' Each client runs on a pool thread, so a long build does not block new
                ' connections. The wrapper object carries the TcpClient to the callback.
                ThreadPool.QueueUserWorkItem(AddressOf 通信する, args)

            Catch ex As System.Net.Sockets.SocketException
                'Listenerが閉じられるとここに来る
                ログを出力する("リスナーが閉じられました。")
                Exit Do
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' クライアントと通信します。はじめにバージョン確認を行い、次にソースファイル群の受信、ビルド、終了処理を行います。
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <remarks></remarks>
    Private Sub 通信する(ByVal obj As Object)
        'コールバックされたときの引数objは、ListenerのAcceptTcpClientの戻り値をキャストする
        Dim tcpClient As TcpClient = CType(obj, スレッド引数クラス).TCPクライアント

        'NetworkStreamを取得する
        Dim ns As NetworkStream = tcpClient.GetStream()

        '読み取り、書き込みのタイムアウトを10秒にする
        'デフォルトはInfiniteで、タイムアウトしない
        '(.NET Framework 2.0以上が必要)
        ns.ReadTimeout = 10000
        ns.WriteTimeout = 10000

        'ストリームとUTF-8で文字をやり取りするためのクラスを作成
        Dim tc As New 通信クラス(ns, ログを出力する)

        ログを出力する("通信を開始しました。")

        ' The Finally closes the stream and client on every exit from this block, including each
        ' Exit Sub below.
        Try
            Dim 作業フォルダーのパス As String
            Try
                作業フォルダーのパス = 作業フォルダーを作成する()
            Catch ex As Exception
                ログを出力する("作業フォルダーを作成できません。")
                Exit Sub
            End Try

            ' Stays Nothing until a Source message arrives, so a Build sent before any Source
            ' passes Nothing to 実行する.
            Dim TeXのルートファイルのパス As String = Nothing

            ' Messages are handled in any order until a Build or an exception ends the session. An
            ' unhandled tag falls through and the loop waits for the next one.
            Do
                Try
                    ' 識別子を受信
                    ログを出力する("識別値の受信を待機しています...")
                    Dim 受信した識別値 As 識別クラス.識別値 = tc.識別を受信する()
                    Select Case 受信した識別値

                        Case 識別クラス.識別値.Version
                            Dim 受信した文字列 As String = tc.文字列を受信する()

                            ' A rejected version gets Error plus a reason, but the loop continues
                            ' and the session stays open.
                            If バージョンチェッククラス.合格か(受信した文字列) Then
                                tc.識別を送信する(識別クラス.識別値.VersionOK)
                            Else
                                tc.識別を送信する(識別クラス.識別値.[Error])
                                tc.文字列を送信する(String.Format("{0} はサーバーが要求するバージョン条件を満たしていません。更新する必要があります。", 受信した文字列))
                            End If

                        Case 識別クラス.識別値.[File]
                            ' File and Source both save into the working folder. Only Source's
                            ' returned path becomes the root, so the last Source received wins.
                            tc.ファイルを受信する(作業フォルダーのパス)

                        Case 識別クラス.識別値.Source
                            TeXのルートファイルのパス = tc.ファイルを受信する(作業フォルダーのパス)

                        Case 識別クラス.識別値.Build
                            Dim ビルドオプション As String = tc.文字列を受信する()

                            Dim PDFルートファイルのパス As String
                            Try
                                ' Build messages go straight to the client through tc.メッセージを送信する
                                ' while the build runs.
                                Dim TeX2PDF As New TeX2PDFクラス(AddressOf tc.メッセージを送信する, ログを出力する)
                                PDFルートファイルのパス = TeX2PDF.実行する(TeXのルートファイルのパス, ビルドオプション)
                            Catch ex As TeX2PDFの例外
                                tc.識別を送信する(識別クラス.識別値.[Error])
                                tc.文字列を送信する(ex.Message)
                                Exit Sub
                            End Try

                            ' A successful reply is the File tag followed by the PDF itself.
                            tc.識別を送信する(識別クラス.識別値.File)
                            tc.ファイルを送信する(PDFルートファイルのパス)

                            Exit Sub
                    End Select
                Catch ex As 通信の例外
                    ログを出力する(ex.Message)
                    Exit Sub
                End Try
            Loop

        Finally
            ns.Close()
            tcpClient.Close()
            ログを出力する("クライアントとの接続を閉じました。")
        End Try
    End Sub

    ''' <summary>
    ''' 作業ルートを取得します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property 作業ルートのパス As String
        Get
            ' Both cleanup and folder creation work under this root: the application's title
            ' folder inside the user's temp path.
            Return IO.Path.Combine(IO.Path.GetTempPath(), My.Application.Info.Title)
        End Get
    End Property

    ''' <summary>
    ''' 作業フォルダーを作成します。
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function 作業フォルダーを作成する() As String
        ' A fresh GUID per connection keeps concurrent sessions from sharing files. A "temp"
        ' subfolder is created inside it as well.
        Dim 作業フォルダーのパス As String = IO.Path.Combine(作業ルートのパス, Guid.NewGuid.ToString())
        IO.Directory.CreateDirectory(作業フォルダーのパス)
        IO.Directory.CreateDirectory(IO.Path.Combine(作業フォルダーのパス, "temp"))
        Return 作業フォルダーのパス
    End Function

End Class
