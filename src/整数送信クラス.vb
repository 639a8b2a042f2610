''' <summary>
''' Writes Integer and Long values to a network stream as their BitConverter bytes, 4 and 8 bytes in
''' the machine's byte order, and turns an IOException into 通信切断の例外.
''' </summary>
Public Class 整数送信クラス

    Private ストリーム As System.Net.Sockets.NetworkStream

    Public Sub New(ByVal ストリーム As System.Net.Sockets.NetworkStream)
        Me.ストリーム = ストリーム
    End Sub

    '4バイト整数
    Public Sub Integer値を送信する(ByVal 整数値 As Integer)
        ' No flush happens here; callers such as 文字列送信クラス flush after sending the body.
        Dim バッファ() As Byte = BitConverter.GetBytes(整数値)

        'データ本体送信
        Try
            ストリーム.Write(バッファ, 0, バッファ.Length)
        Catch ex As System.IO.IOException
            Throw New 通信切断の例外("通信相手に切断されました。")
        End Try
    End Sub

    Public Sub Long値を送信する(ByVal 整数値 As Long)
        Dim バッファ() As Byte = BitConverter.GetBytes(整数値)

        'データ本体送信
        Try
            ストリーム.Write(バッファ, 0, バッファ.Length)
        Catch ex As System.IO.IOException
            Throw New 通信切断の例外("通信相手に切断されました。")
        End Try
    End Sub

End Class
