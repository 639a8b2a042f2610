''' <summary>
''' Signals a failure while receiving a file or writing it to disk.
''' </summary>
Public Class ファイル受信の例外
    Inherits 通信の例外

    Public Sub New(ByVal メッセージ As String)
        MyBase.New(メッセージ)
    End Sub

End Class
