''' <summary>
''' Signals that a received 8-byte identifier matched no known value.
''' </summary>
Public Class 識別の例外
    Inherits 通信の例外

    Public Sub New(ByVal メッセージ As String)
        MyBase.New(メッセージ)
    End Sub

End Class
