''' <summary>
''' Writes a string as its UTF-8 byte count, an Integer sent through 整数送信クラス, followed by those
''' bytes without a byte-order mark, then flushes.
''' </summary>
Public Class 文字列送信クラス

    Private ストリーム As System.Net.Sockets.NetworkStream

    Public Sub New(ByVal ストリーム As System.Net.Sockets.NetworkStream)
        Me.ストリーム = ストリーム
    End Sub

    ''' <summary>
    ''' The count is in bytes, not characters: "日本" is 2 characters but 6 UTF-8 bytes.
    ''' </summary>
    Public Sub 送信する(ByVal 文字列 As String)
        'データ本体を作成
        Dim バッファ() As Byte = (New System.Text.UTF8Encoding(False)).GetBytes(文字列)
        'データ本体長を作成
        Dim データ長はInteger値 = バッファ.Length

        'データ本体長送信
        Dim データ長送信クラス = New 整数送信クラス(ストリーム)
        データ長送信クラス.Integer値を送信する(データ長はInteger値)

        'データ本体送信
        Try
            ストリーム.Write(バッファ, 0, バッファ.Length)
        Catch ex As System.IO.IOException
            Throw New 通信切断の例外("通信相手に切断されました。")
        End Try

        ストリーム.Flush()
    End Sub

End Class
