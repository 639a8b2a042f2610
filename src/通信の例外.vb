''' <summary>
''' Common base for the communication exceptions, so callers can catch them together.
''' </summary>
Public Class 通信の例外
    Inherits System.Exception

    Public Sub New(ByVal メッセージ As String)
        MyBase.New(メッセージ)
    End Sub

End Class
