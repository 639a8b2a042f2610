''' <summary>
''' Sends a local file over a network stream in the order ファイル受信クラス reads it: the bare file name as
''' a length-prefixed string, the file length as a Long, then the raw bytes in 4 KB chunks. Failures
''' after the name is sent, including failure to open the file, become ファイル送信の例外.
''' </summary>
Public Class ファイル送信クラス

    Private ストリーム As System.Net.Sockets.NetworkStream

    Public Sub New(ByVal ストリーム As System.Net.Sockets.NetworkStream)
        Me.ストリーム = ストリーム
    End Sub

    Public Sub 送信する(ByVal ファイルのフルパス名 As String)
        'プロトコル内でのファイルのフルパス名は自己完結であるべきなのでファイル名のみを送信
        Dim ファイル名 As String = System.IO.Path.GetFileName(ファイルのフルパス名)

        '識別は呼び出し側で行われています。

        'ファイル名を送信する
        Dim ファイル名送信クラス As New 文字列送信クラス(ストリーム)
        ファイル名送信クラス.送信する(ファイル名)

        Try
            'ファイルを送信する
            Using 送信するファイルのストリーム As New System.IO.FileStream(ファイルのフルパス名, IO.FileMode.Open, IO.FileAccess.Read)
                ' The length goes out before any content, so the receiver knows exactly how many
                ' bytes follow.
                Dim ファイル長はLong As Long = 送信するファイルのストリーム.Length

                Dim ファイル長送信クラス As New 整数送信クラス(ストリーム)
                ファイル長送信クラス.Long値を送信する(ファイル長はLong)

                Dim buffer(4096 - 1) As Byte '4096 = 4KB

                Dim sendedSize As Long = 0
                While sendedSize < ファイル長はLong
                    Dim readSize As Integer = 送信するファイルのストリーム.Read(buffer, 0, buffer.Length)
                    sendedSize += readSize
                    ' Stops early if the file yields fewer bytes than its reported length.
                    If readSize = 0 Then
                        Exit While
                    End If
                    ストリーム.Write(buffer, 0, readSize)
                End While

                送信するファイルのストリーム.Close()
            End Using
            'データ送信結果通知
            ストリーム.Flush()
        Catch e As Exception
            Throw New ファイル送信の例外("ファイルの読み込みまたは送信時のエラーです。" & e.Message)
        End Try

    End Sub

End Class
