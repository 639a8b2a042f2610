''' <summary>
''' Reads exactly 8 bytes from the stream, decodes them as ASCII and converts them to an identifier,
''' throwing 識別の例外 for Unknown. A disconnect or an IOException raises 通信切断の例外.
''' </summary>
Public Class 識別受信クラス

    Private ストリーム As System.Net.Sockets.NetworkStream

    Public Sub New(ByVal ストリーム As System.Net.Sockets.NetworkStream)
        Me.ストリーム = ストリーム
    End Sub

    Public Function 受信する() As 識別クラス.識別値
        Dim 識別文字列 As String = ""
        Const バッファサイズ As Integer = 8
        Dim バッファ(バッファサイズ - 1) As Byte
        Dim 受信済みバイト数 As Integer = 0

        ' Each chunk is decoded and appended at once, so every Read can reuse offset 0; reads of 5
        ' and 3 bytes join into one 8-character code.
        While 受信済みバイト数 < バッファサイズ
            '受信待機
            Dim 受信バイト数 As Integer
            Try
                '未受信の分割された部分を受信する
                受信バイト数 = ストリーム.Read(バッファ, 0, Math.Min(バッファサイズ - 受信済みバイト数, バッファ.Length))
            Catch ex As System.IO.IOException
                '通信切断の例外
                Throw New 通信切断の例外("通信相手に切断されました。")
            End Try

            受信済みバイト数 += 受信バイト数

            If 受信バイト数 = 0 Then
                '通信が切断されたならば、通信切断の例外
                Throw New 通信切断の例外("通信相手に切断されました。")
            End If

            '今回受信した部分をもって * 文字列化
            識別文字列 = 識別文字列 & System.Text.Encoding.ASCII.GetString(バッファ, 0, 受信バイト数)

        End While

        Dim 識別値 As 識別クラス.識別値 = 識別クラス.識別値に変換する(識別文字列)
        ' This also rejects a received "UNKNOWN_".
        If 識別値 = 識別クラス.識別値.Unknown Then
            Throw New 識別の例外(String.Format("不正な識別値""{0}""を受信しました。", 識別文字列))
        End If
        '受信完了なら、最終的な文字列を返す
        Return 識別値
    End Function

End Class
