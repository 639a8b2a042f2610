''' <summary>
''' Reads a string written by 文字列送信クラス: an Integer byte count followed by that many UTF-8 bytes.
''' Partial reads accumulate in a memory stream until the count is reached.
''' </summary>
Public Class 文字列受信クラス

    Private ストリーム As System.Net.Sockets.NetworkStream

    Public Sub New(ByVal ストリーム As System.Net.Sockets.NetworkStream)
        Me.ストリーム = ストリーム
    End Sub

    Public Function 受信する() As String
        'まずデータ本体長を受信（整数受信クラスの役割）
        Dim データ長はInteger値 As Integer = (New 整数受信クラス(ストリーム)).Integer値を受信する()

        'バッファを作成
        Using ms As New System.IO.MemoryStream
            Const バッファサイズ As Integer = 256
            Dim バッファ(バッファサイズ - 1) As Byte
            Dim 受信済みバイト数 As Integer = 0

            '一回のRead呼び出しで受信される保証はないので、データ長に足りなければループ
            While 受信済みバイト数 < データ長はInteger値
                '受信待機
                Dim 受信バイト数 As Integer
                Try
                    '未受信の分割された部分を受信する
                    受信バイト数 = ストリーム.Read(バッファ, 0, Math.Min(データ長はInteger値 - 受信済みバイト数, バッファ.Length))
                Catch ex As System.IO.IOException
                    '通信切断の例外
                    Throw New 通信切断の例外("通信相手に切断されました。")
                End Try

                受信済みバイト数 += 受信バイト数

                ' A zero-byte read means the peer closed the connection; without this check the
                ' loop would never end.
                If 受信バイト数 = 0 Then
                    '通信が切断されたならば、通信切断の例外
                    Throw New 通信切断の例外("通信相手に切断されました。")
                End If

                '今回受信した部分をもって書き込む
                ms.Write(バッファ, 0, 受信バイト数)
            End While
            ' GetBuffer may return a larger array than the data, so only 受信済みバイト数 bytes are
            ' decoded, and a count of zero yields an empty string.
            ms.Flush()

            '受信完了なら、最終的な文字列を返す
            Dim 受信した文字列 = (New System.Text.UTF8Encoding(False)).GetString(ms.GetBuffer(), 0, 受信済みバイト数)
            ms.Close()
            Return 受信した文字列
        End Using

    End Function

End Class
