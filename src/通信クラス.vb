''' <summary>
''' Performs each typed send or receive on one network stream with the matching helper class, then
''' logs it through the supplied delegate. The log line is written only after the operation returns,
''' so nothing is logged when it throws. Both ends must call matching operations in the same order,
''' since each value is read by its position in the stream.
''' </summary>
Public Class 通信クラス
    Private ログを出力する As 共通クラス.ログを出力するデリゲート
    Private ストリーム As System.Net.Sockets.NetworkStream

    Public Sub New(ByVal ストリーム As System.Net.Sockets.NetworkStream, ByVal ログを出力する As 共通クラス.ログを出力するデリゲート)
        Me.ストリーム = ストリーム
        Me.ログを出力する = ログを出力する
    End Sub

#Region "個別送受信操作"

#Region "識別"

    ''' <summary>
    ''' String.Format prints the enum name, such as "Message", not its number.
    ''' </summary>
    Public Sub 識別を送信する(ByVal 識別値 As 識別クラス.識別値)
        With New 識別送信クラス(ストリーム)
            .送信する(識別値)
        End With
        ログを出力する(String.Format("識別値""{0}""を送信しました。", 識別値))
    End Sub

    ''' <summary>
    ''' A received "UNKNOWN_" or an unrecognised code throws 識別の例外 before anything is logged.
    ''' </summary>
    Public Function 識別を受信する() As 識別クラス.識別値
        Dim 識別値 As 識別クラス.識別値

        With New 識別受信クラス(ストリーム)
            識別値 = .受信する()
        End With
        ログを出力する(String.Format("識別値""{0}""を受信しました。", 識別値))

        Return 識別値
    End Function

#End Region

#Region "Integer"
    '4バイト整数変換＋
    Public Sub Integer値を送信する(ByVal 整数値 As Integer)

        With New 整数送信クラス(ストリーム)
            .Integer値を送信する(整数値)
        End With
        ログを出力する(String.Format("Integer値""{0}""を送信しました。", 整数値))
    End Sub

    Public Function Integer値を受信する() As Integer
        Dim 整数値 As Integer

        With New 整数受信クラス(ストリーム)
            整数値 = .Integer値を受信する()
        End With
        ログを出力する(String.Format("Integer値""{0}""を受信しました。", 整数値))

        Return 整数値
    End Function

    Public Sub Long値を送信する(ByVal 整数値 As Long)
        With New 整数送信クラス(ストリーム)
            .Long値を送信する(整数値)
            ログを出力する(String.Format("Long値""{0}""を送信しました。", 整数値))
        End With
    End Sub

    Public Function Long値を受信する() As Long
        Dim 整数 As Long

        With New 整数受信クラス(ストリーム)
            整数 = .Long値を受信する()
        End With
        ログを出力する(String.Format("Long値""{0}""を受信しました。", 整数))

        Return 整数
    End Function
#End Region

#Region "文字列"

    ''' <summary>
    ''' Only the first 16 characters of the string are logged.
    ''' </summary>
    Public Sub 文字列を送信する(ByVal 文字列 As String)
        With New 文字列送信クラス(ストリーム)
            .送信する(文字列)
        End With
        ログを出力する(String.Format("文字列""{0}""を送信しました。", Left(文字列, 16)))
    End Sub

    Public Function 文字列を受信する() As String
        Dim 文字列 As String

        With New 文字列受信クラス(ストリーム)
            文字列 = .受信する()
        End With
        ログを出力する(String.Format("文字列""{0}""を受信しました。", Left(文字列, 16)))

        Return 文字列
    End Function

#End Region

#Region "ファイル"

    ''' <summary>
    ''' The log shows only the file name, the same name that is sent to the peer.
    ''' </summary>
    Public Sub ファイルを送信する(ByVal ファイルのフルパス名 As String)

        With New ファイル送信クラス(ストリーム)
            .送信する(ファイルのフルパス名)
        End With
        ログを出力する(String.Format("ファイル""{0}""を送信しました。", System.IO.Path.GetFileName(ファイルのフルパス名)))

    End Sub

    ''' <summary>
    ''' Saves into the application's directory under the sender's file name.
    ''' </summary>
    Public Function ファイルを受信する() As String
        Return ファイルを受信する(My.Application.Info.DirectoryPath)
    End Function

    ''' <summary>
    ''' Passing Nothing as the name keeps the file name sent by the peer.
    ''' </summary>
    Public Function ファイルを受信する(ByVal 保存先のパス As String) As String
        Return ファイルを受信する(保存先のパス, Nothing)
    End Function

    Public Function ファイルを受信する(ByVal 保存先のパス As String, ByVal 保存するファイル名 As String) As String
        Dim 保存したファイルのフルパス名 As String

        With New ファイル受信クラス(ストリーム)
            保存したファイルのフルパス名 = .受信する(保存先のパス, 保存するファイル名)
        End With
        ログを出力する(String.Format("ファイル""{0}""を受信しました。", System.IO.Path.GetFileName(保存したファイルのフルパス名)))

        Return 保存したファイルのフルパス名
    End Function

#End Region

#End Region

#Region "送受信操作"

    '確実にサーバーへ識別を送信してから文字列を送信する
    Public Sub メッセージを送信する(ByVal 内容 As String)
        識別を送信する(識別クラス.識別値.Message)
        文字列を送信する(内容)
    End Sub
#End Region

End Class
