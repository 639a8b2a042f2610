''' <summary>
''' クライアントクラスでTeXファイルをサーバーに送ってビルドし、PDFファイルのフルパス名を出力します。
''' </summary>
Module Program

    ''' <summary>
    ''' Main waits on this after calling 実行する, so the end callback, not the return of 実行する, decides
    ''' when Main goes on.
    ''' </summary>
    Private ReadOnly 終了 As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Stays Nothing unless the end callback delivers a path; Nothing makes Main exit with code 1.
    ''' </summary>
    Private 受け取ったPDFファイルのフルパス名 As String

    Function Main(ByVal 引数 As String()) As Integer
        If 引数.Length < 3 Then
            Console.Error.WriteLine("使い方: TcpTeXClient アドレス ポート番号 TeXファイル [ビルドオプション]")
            Return 1
        End If

        Dim クライアント As New クライアントクラス(AddressOf 開始を通知する, AddressOf Console.WriteLine, AddressOf 終了を通知する, AddressOf Console.Error.WriteLine)
        クライアント.実行する(引数(0), CInt(引数(1)), IO.Path.GetFullPath(引数(2)), If(引数.Length > 3, 引数(3), ""))
        終了.WaitOne()

        If 受け取ったPDFファイルのフルパス名 Is Nothing Then
            Return 1
        End If
        Console.WriteLine(受け取ったPDFファイルのフルパス名)
        Return 0
    End Function

    Private Sub 開始を通知する()
    End Sub

    Private Sub 終了を通知する(ByVal PDFファイルのフルパス名 As String)
        受け取ったPDFファイルのフルパス名 = PDFファイルのフルパス名
        終了.Set()
    End Sub

End Module
