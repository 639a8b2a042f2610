''' <summary>
''' クライアントとサーバーの共通情報を保持します。
''' </summary>
''' <remarks></remarks>
Public Class 共通クラス

    ''' <summary>
    ''' 既定のポート番号です。
    ''' </summary>
    Public Const 既定のポート番号 As Integer = 57012

    ''' <summary>
    ''' Holds the default port and the callback signatures used to report log lines, user messages,
    ''' start and completion.
    ''' </summary>
    Public Delegate Sub メッセージを出力するデリゲート(ByVal 内容 As String)

    Public Delegate Sub ログを出力するデリゲート(ByVal 内容 As String)

    Public Delegate Sub 終了を通知するデリゲート(ByVal PDFファイルのフルパス名 As String)

    Public Delegate Sub 開始を通知するデリゲート()

End Class
