''' <summary>
''' Writes an identifier as its 8-byte ASCII code from 識別クラス and flushes, the form 識別受信クラス expects;
''' an IOException becomes 通信切断の例外.
''' </summary>
Public Class 識別送信クラス

    Private ストリーム As System.Net.Sockets.NetworkStream

    Public Sub New(ByVal ストリーム As System.Net.Sockets.NetworkStream)
        Me.ストリーム = ストリーム
    End Sub

    Public Sub 送信する(ByVal 識別値 As 識別クラス.識別値)
        Dim 識別文字列 As String = 識別クラス.識別文字列に変換する(識別値)

        'データ本体を作成
        Dim バッファ() As Byte = System.Text.Encoding.ASCII.GetBytes(識別文字列)

        'データ本体送信
        Try
            ストリーム.Write(バッファ, 0, バッファ.Length)
        Catch ex As System.IO.IOException
            Throw New 通信切断の例外("通信相手に切断されました。")
        End Try

        ストリーム.Flush()
    End Sub

End Class
