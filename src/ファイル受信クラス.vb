''' <summary>
''' Receives one file from a network stream and saves it under the given directory, returning the
''' saved path. The stream must carry a length-prefixed file name, then a Long size, then exactly
''' that many raw bytes. Failures inside the body, including disconnects, are rethrown as ファイル受信の例外,
''' while errors reading the name or size propagate unchanged.
''' </summary>
Public Class ファイル受信クラス

    Private ストリーム As System.Net.Sockets.NetworkStream

    Public Sub New(ByVal ストリーム As System.Net.Sockets.NetworkStream)
        Me.ストリーム = ストリーム
    End Sub

    ''' <summary>
    ''' An empty or Nothing 保存するファイル名 selects the sender's file name, stripped of any directory.
    ''' </summary>
    Public Function 受信する(ByVal 保存先のパス As String, ByVal 保存するファイル名 As String) As String

        'プロトコル内でのファイルのフルパス名は自己完結であるべきなのでファイル名のみを受信
        'けれどもファイルの受信のときにはすでに場所は指定されている
        Dim 受信したファイルのファイル名 As String = (New 文字列受信クラス(ストリーム)).受信する()

        'ファイルのサイズを受信
        Dim ファイルサイズ As Long = (New 整数受信クラス(ストリーム)).Long値を受信する()

        'ファイルを受信
        Try
            '保存するファイル名が未指定なら受信したファイル名を採用する（ファイル名部分のみ）
            If 保存するファイル名 = Nothing Then
                保存するファイル名 = System.IO.Path.GetFileName(受信したファイルのファイル名)
            End If

            ' FileMode.Create overwrites any existing file of that name.
            Using 受信したファイルの書き込みファイルストリーム As New System.IO.FileStream(保存先のパス & "\" & 保存するファイル名, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                Dim buffer(256 - 1) As Byte

                Dim receivedSize As Long = 0
                ' Reads never ask for more than the bytes still missing, so data after the file
                ' stays in the stream; a 600-byte file arrives as 256, 256 and 88.
                While receivedSize < ファイルサイズ
                    Dim 受信バイト数 As Integer
                    Try
                        '未受信の分割された部分を受信する
                        受信バイト数 = ストリーム.Read(buffer, 0, CInt(Math.Min(ファイルサイズ - receivedSize, buffer.Length)))
                    Catch ex As System.IO.IOException
                        '通信切断の例外
                        Throw New 通信切断の例外("通信相手に切断されました。")
                    End Try
                    receivedSize += 受信バイト数
                    If 受信バイト数 = 0 Then
                        '通信が切断されたならば、通信切断の例外
                        Throw New 通信切断の例外("通信相手に切断されました。")
                    End If
                    受信したファイルの書き込みファイルストリーム.Write(buffer, 0, 受信バイト数)
                End While

                受信したファイルの書き込みファイルストリーム.Flush()
                受信したファイルの書き込みファイルストリーム.Close()
            End Using
        Catch e As Exception
            Throw New ファイル受信の例外("ファイルの受信または保存時のエラーです。" & e.Message)
        End Try

        Return 保存先のパス & "\" & 保存するファイル名
    End Function

End Class
