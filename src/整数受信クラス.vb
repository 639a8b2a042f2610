Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' 整数を受信するクラス。
''' </summary>
''' <remarks></remarks>
Public Class 整数受信クラス

    ''' <summary>
    ''' Reads fixed-size integers from a network stream by looping until exactly 4 or 8 bytes have
    ''' arrived, then converting them with BitConverter in the machine's byte order. A zero-byte
    ''' read or an IOException from the stream is reported as 通信切断の例外.
    ''' </summary>
    Private ストリーム As NetworkStream

    ''' <summary>
    ''' Integer値を受信します。エラーの場合、タイムアウト以外の例外をスローします。
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Integer値を受信する() As Integer

        'Int32は4バイト
        Dim 必要なバイト数 As Integer = 4

        ' Read may return fewer bytes than requested, so bytes accumulate across calls. For
        ' example, 3 bytes and then 1 fill the buffer in two reads.
        Dim 蓄積バイト数 As Integer = 0

        'byte型配列
        Dim receiveBytes() As Byte = New Byte(必要なバイト数 - 1) {}

        'すべてのデータを受信するかタイムアウトまで繰り返す
        While 蓄積バイト数 < 必要なバイト数

            '受信時にタイムアウトしたときは、SocketExceptionが発生する

            '一度に受信する。
            Dim 受信バイト数 As Integer
            ' Each call asks only for the bytes still missing and writes them at the current
            ' offset.
            Try
                受信バイト数 = ストリーム.Read(receiveBytes, 蓄積バイト数, Math.Min(必要なバイト数 - 蓄積バイト数, receiveBytes.Length))
            Catch ex As IOException
                ' A NetworkStream read timeout surfaces as IOException, so a stalled peer is also
                ' reported as a disconnection here.
                Throw New 通信切断の例外("通信相手に切断されました。")
            End Try

            '蓄積バイト数に加える。
            蓄積バイト数 += 受信バイト数

            '切断されたか調べる
            If 受信バイト数 = 0 Then
                ' A return of 0 means the peer closed the connection before the value was
                ' complete.
                Throw New 通信切断の例外("通信相手に切断されました。")
            End If
        End While
        ' The four bytes are interpreted in the machine's byte order, so both ends must agree on
        ' it.
        Return BitConverter.ToInt32(receiveBytes, 0)
    End Function

    ''' <summary>
    ''' Long値を受信します。
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Long値を受信する() As Long
        'Int64は8バイト
        Dim 必要なバイト数 As Integer = 8

        ' Same accumulation as the Integer case, but for the 8 bytes of an Int64.
        Dim 蓄積バイト数 As Integer = 0

        'byte型配列
        Dim receiveBytes() As Byte = New Byte(必要なバイト数 - 1) {}

        'すべてのデータを受信するかタイムアウトまで繰り返す
        While 蓄積バイト数 < 必要なバイト数

            '受信時にタイムアウトしたときは、SocketExceptionが発生する

            '一度に受信する。
            Dim 受信バイト数 As Integer
            Try
                受信バイト数 = ストリーム.Read(receiveBytes, 蓄積バイト数, Math.Min(必要なバイト数 - 蓄積バイト数, receiveBytes.Length))
            Catch ex As IOException
                ' Timeouts end up here as well, reported as a disconnection.
                Throw New 通信切断の例外("通信相手に切断されました。")
            End Try

            '蓄積バイト数に加える。
            蓄積バイト数 += 受信バイト数

            '切断されたか調べる
            If 受信バイト数 = 0 Then
                Throw New 通信切断の例外("通信相手に切断されました。")
            End If
        End While

        'Int64に変換
        Return BitConverter.ToInt64(receiveBytes, 0)
    End Function

    Sub New(ByVal ストリーム As NetworkStream)
        Me.ストリーム = ストリーム
    End Sub

End Class
