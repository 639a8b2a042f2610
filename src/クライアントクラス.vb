' Runs a remote build on a background thread: 実行する packs the address, port, TeX path and build
' options into a スレッド引数クラス and starts 別スレッドで実行する, which reports through the four delegates given
' to the constructor. The worker connects over TCP, sends a Version identifier with the
' application title and version, then loops on identifiers from the server. On VersionOK it
' uploads the TeX file, any files named by upload= options, and the Build options; Message is
' shown, Error ends the loop, and File saves the returned file beside the TeX file and ends it.
' The outer Finally passes the received path, or Nothing, to 終了を通知する.
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text.RegularExpressions

Public Class クライアントクラス

    ''' <summary>
    ''' These callbacks are invoked from the worker thread, not from the thread that called 実行する.
    ''' </summary>
    Dim 開始を通知する As 共通クラス.開始を通知するデリゲート
    Dim メッセージを出力する As 共通クラス.メッセージを出力するデリゲート
    Dim 終了を通知する As 共通クラス.終了を通知するデリゲート
    Dim ログを出力する As 共通クラス.ログを出力するデリゲート

    Public Sub New(開始を通知する As 共通クラス.開始を通知するデリゲート, メッセージを出力する As 共通クラス.メッセージを出力するデリゲート, 終了を通知する As 共通クラス.終了を通知するデリゲート, ログを出力する As 共通クラス.ログを出力するデリゲート)

        Me.開始を通知する = 開始を通知する
        Me.メッセージを出力する = メッセージを出力する
        Me.終了を通知する = 終了を通知する
        Me.ログを出力する = ログを出力する

    End Sub

    Public Sub 実行する(アドレス As String, ポート番号 As Integer, TeXファイルのフルパス名 As String, ビルドオプション As String)

        ' The thread is marked as background so an unfinished build does not keep the process
        ' alive, and 実行する returns without waiting for it.
        Dim スレッド As Thread

        スレッド = New Thread(AddressOf 別スレッドで実行する)
        スレッド.IsBackground = True
        Dim 引数 As New スレッド引数クラス
        引数.アドレス = アドレス
        引数.ポート番号 = ポート番号
        引数.TeXファイルのフルパス名 = TeXファイルのフルパス名
        引数.ビルドオプション = ビルドオプション
        スレッド.Start(引数)

    End Sub

#Region "スレッド引数クラス"

    ''' <summary>
    ''' Thread.Start accepts a single Object, so the four values travel together in this class.
    ''' </summary>
    Private Class スレッド引数クラス
        Public アドレス As String
        Public ポート番号 As Integer
        Public TeXファイルのフルパス名 As String
        Public ビルドオプション As String
    End Class

#End Region

    Private Sub 別スレッドで実行する(obj As Object)

        Dim PDFファイルのフルパス名 As String = Nothing
        開始を通知する()

        Try
            Dim 引数 As スレッド引数クラス = obj
            Dim アドレス As String = 引数.アドレス
            Dim ポート番号 As Integer = 引数.ポート番号
            Dim TeXファイルのフルパス名 As String = 引数.TeXファイルのフルパス名
            Dim ビルドオプション As String = 引数.ビルドオプション

            Dim TCPクライアント As TcpClient
            Dim ネットワークストリーム As NetworkStream
            Dim 通信制御 As 通信クラス
            Dim ローカルエンドポイント As IPEndPoint, リモートエンドポイント As IPEndPoint
            Dim 識別値 As 識別クラス.識別値

            Try
                メッセージを出力する(String.Format("サーバーに接続しています。 ({0}:{1})", アドレス, ポート番号))
                TCPクライアント = New TcpClient(アドレス, ポート番号)
                メッセージを出力する("サーバーに接続しました。")
                リモートエンドポイント = TCPクライアント.Client.RemoteEndPoint
                ローカルエンドポイント = TCPクライアント.Client.LocalEndPoint
                ログを出力する(String.Format("サーバーに接続しました。 (リモート{0}:{1}，ローカル{2}:{3})", リモートエンドポイント.Address, リモートエンドポイント.Port, ローカルエンドポイント.Address, ローカルエンドポイント.Port))
            Catch ex As SocketException
                メッセージを出力する("サーバーに接続できませんでした。")
                ログを出力する("サーバーに接続できませんでした。")
                ' Leaving here still runs the outer Finally, so 終了を通知する is called with Nothing.
                Exit Sub
            End Try

            ネットワークストリーム = TCPクライアント.GetStream
            ネットワークストリーム.ReadTimeout = 10000
            ネットワークストリーム.WriteTimeout = 10000
            通信制御 = New 通信クラス(ネットワークストリーム, ログを出力する)
            ログを出力する("通信を開始しました。")
            ' With the 10000 ms timeouts set above, a stalled server makes a stream call fail
            ' instead of blocking, and the Finally closes the stream and client however the
            ' exchange ends.
            Try
                通信制御.識別を送信する(識別クラス.識別値.Version)
                通信制御.文字列を送信する(String.Format("{0} {1}.{2}.{3}", My.Application.Info.Title, My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build))
                ' Only Error, File or a 通信の例外 end this loop; VersionOK, Message and any unlisted
                ' identifier go back to waiting.
                While True
                    Try
                        ログを出力する("識別値の受信を待機しています...")
                        識別値 = 通信制御.識別を受信する
                        Select Case 識別値
                            Case 識別クラス.識別値.VersionOK
                                通信制御.識別を送信する(識別クラス.識別値.Source)
                                通信制御.ファイルを送信する(TeXファイルのフルパス名)
                                If Not ビルドオプション.EndsWith(",") Then ビルドオプション &= ","  'オプションの区切りは必ずコンマ1文字とする
                                ' For "x,upload=fig.png" the options become "x,upload=fig.png,"
                                ' and the lazy group stops at the first comma, capturing fig.png;
                                ' that trailing comma is also sent with Build.
                                Dim コレクション As MatchCollection = Regex.Matches(ビルドオプション, "upload=(?<value>.*?),")
                                For Each Mc As Match In コレクション
                                    ' Upload names are resolved against the TeX file's folder, and
                                    ' names whose file does not exist are skipped without a
                                    ' message.
                                    Dim 転送するファイルのパス名 As String = Path.Combine(Path.GetDirectoryName(TeXファイルのフルパス名), Mc.Groups("value").Value)
                                    If File.Exists(転送するファイルのパス名) Then
                                        通信制御.識別を送信する(識別クラス.識別値.File)
                                        通信制御.ファイルを送信する(転送するファイルのパス名)
                                        メッセージを出力する(String.Format("""{0}"" を送信しました。", 転送するファイルのパス名))
                                        ログを出力する(String.Format("""{0}"" を送信しました。", 転送するファイルのパス名))
                                    End If
                                Next
                                通信制御.識別を送信する(識別クラス.識別値.Build)
                                通信制御.文字列を送信する(ビルドオプション)
                            Case 識別クラス.識別値.Message
                                Dim 文字列 As String
                                文字列 = 通信制御.文字列を受信する
                                メッセージを出力する(文字列)
                            ' The loop ends here without a received file, so 終了を通知する gets Nothing.
                            Case 識別クラス.識別値.Error
                                Dim 文字列 As String
                                文字列 = 通信制御.文字列を受信する
                                メッセージを出力する(文字列)
                                Exit While
                            Case 識別クラス.識別値.File
                                Try
                                    Dim 受信したファイルの保存先フォルダ As String = Path.GetDirectoryName(TeXファイルのフルパス名)
                                    ' The returned path becomes the value passed to 終了を通知する; if
                                    ' the receive fails it stays Nothing, and the loop ends either
                                    ' way.
                                    PDFファイルのフルパス名 = 通信制御.ファイルを受信する(受信したファイルの保存先フォルダ)
                                    メッセージを出力する("PDFファイルを受信しました。" & vbCrLf & PDFファイルのフルパス名)
                                Catch ex As ファイル受信の例外
                                    メッセージを出力する("PDFファイルを受信できません。" & vbCrLf & ex.Message)
                                    ログを出力する("ファイルの作成に失敗しました。")
                                End Try
                                Exit While
                        End Select
                    Catch ex As 通信の例外
                        ログを出力する(ex.Message)
                        ' A communication failure is only logged, not shown through メッセージを出力する.
                        Exit While
                    End Try
                End While
            Finally
                ネットワークストリーム.Close()
                TCPクライアント.Close()
                ログを出力する("サーバーとの接続を閉じました。")
            End Try
        Finally
            終了を通知する(PDFファイルのフルパス名)
        End Try

    End Sub

End Class
