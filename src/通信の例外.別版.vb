''' <summary>
''' 通信を担うクラスでエラーが発生した場合、投げる例外。
''' </summary>
Public MustInherit Class 通信の例外 : Inherits Exception
    ''' <summary>
    ''' Protected, so only derived send and receive exceptions construct it.
    ''' </summary>
    Protected Sub New(メッセージ As String)
        MyBase.New(メッセージ)
    End Sub
End Class
