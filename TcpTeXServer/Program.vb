''' <summary>
''' サーバークラスを起動し、標準入力に1行(または終わり)が来たら停止します。
''' </summary>
Module Program

    Sub Main()
        Dim サーバー As New サーバークラス(AddressOf Console.WriteLine)
        サーバー.開始する()
        ' Blocks until a line or end of input arrives, and only then stops the server.
        Console.ReadLine()
        サーバー.停止する()
    End Sub

End Module
