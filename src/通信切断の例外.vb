''' <summary>
''' Raised when a read or write fails with an IOException, or a read returns zero bytes.
''' </summary>
Public Class 通信切断の例外
    Inherits 通信の例外

    Public Sub New(ByVal メッセージ As String)
        MyBase.New(メッセージ)
    End Sub

End Class
