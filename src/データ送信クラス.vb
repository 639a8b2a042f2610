''' <summary>
''' データに関係する送信機。
''' </summary>
Public Class データ送信クラス
    ''' <summary>
    ''' Only the send overloads write to this stream; their Using blocks dispose the local source
    ''' streams, not this one.
    ''' </summary>
    Private ストリーム As Net.Sockets.NetworkStream
    ''' <summary>
    ''' ネットワークストリームを用いて、データ送信クラスを構築します。
    ''' </summary>
    ''' <param name="ストリーム"></param>
    Sub New(ストリーム As Net.Sockets.NetworkStream)
        Me.ストリーム = ストリーム
    End Sub

    ''' <summary>
    ''' バイト配列をストリームから吐き出します。
    ''' </summary>
    ''' <param name="データ配列"></param>
    ''' <returns></returns>
    Public Function 送信する(データ配列 As Byte()) As Long
        Try
            ' Wrapping the array lets CopyTo write it in full; a Nothing array makes the
            ' constructor throw, which the Catch rewraps.
            Using ms As New IO.MemoryStream(データ配列)
                ms.CopyTo(ストリーム)
                ' Length equals the array length, so a 10-byte array returns 10.
                Return ms.Length
            End Using
        Catch ex As Exception
            ' Only the original message text is kept; the caught exception is not attached as an
            ' inner exception.
            Throw New データ送信の例外("データ送信時のエラーです。" + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' ファイルをストリームから吐き出します。
    ''' </summary>
    ''' <param name="ファイルのパス">送信したいファイルのパス</param>
    ''' <returns></returns>
    Public Function 送信する(ファイルのパス As String) As Long
        Try
            ' FileMode.Open fails when the file does not exist, and that failure is rewrapped
            ' below.
            Using stream As New IO.FileStream(ファイルのパス, IO.FileMode.Open, IO.FileAccess.Read)
                stream.CopyTo(ストリーム)
                Return stream.Length
            End Using
        Catch ex As Exception
            Throw New データ送信の例外("データ送信時のエラーです。" + ex.Message)
        End Try
    End Function

End Class

''' <summary>
''' データに関係する受信機。
''' </summary>
Public Class データ受信クラス
    Private ストリーム As Net.Sockets.NetworkStream
    ''' <summary>
    ''' ネットワークストリームを用いて、データ受信クラスを構築します。
    ''' </summary>
    ''' <param name="ストリーム"></param>
    Sub New(ストリーム As Net.Sockets.NetworkStream)
        Me.ストリーム = ストリーム
    End Sub


    ''' <summary>
    ''' 現在のストリームから、データを受信します。
    ''' </summary>
    ''' <returns></returns>
    Public Function 受信する() As Byte()
        Try
            Using ms As New IO.MemoryStream
                ストリーム.CopyTo(ms)
                Return ms.ToArray
            End Using
        Catch ex As Exception
            Throw New データ受信の例外("データ受信時のエラーです。" + ex.Message)
        End Try
    End Function


End Class


''' <summary>
''' 送信時に扱う例外です。
''' </summary>
Public Class データ送信の例外 : Inherits 通信の例外
    Sub New(メッセージ As String)
        MyBase.New(メッセージ)
    End Sub
End Class

''' <summary>
''' 受信時に扱う例外です。
''' </summary>
Public Class データ受信の例外 : Inherits 通信の例外
    Sub New(メッセージ As String)
        MyBase.New(メッセージ)
    End Sub
End Class
