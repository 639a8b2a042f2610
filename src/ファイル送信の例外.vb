''' <summary>
''' Signals a failure while reading a local file or sending it.
''' </summary>
Public Class ファイル送信の例外
    Inherits 通信の例外

    Public Sub New(ByVal メッセージ As String)
        MyBase.New(メッセージ)
    End Sub

End Class
