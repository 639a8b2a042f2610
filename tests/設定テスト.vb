''' <summary>
''' Round-trips settings through the file and checks how ロードする treats files that are incomplete or
''' unreadable. Items missing from a readable file take defaults, while a file that cannot be parsed
''' falls back to defaults.
''' </summary>
Public Class 設定テスト

    Public Sub New()
        既定の設定にする()
    End Sub

    <Fact>
    Public Sub セーブしてロードする()
        設定クラス.データ.ポート番号 = 12345
        設定クラス.データ.パスワード = "一行目" & vbCrLf & "二行目"
        設定クラス.セーブする()
        設定クラス.データ.ポート番号 = 1

        設定クラス.ロードする()

        Assert.Equal(12345, 設定クラス.データ.ポート番号)
        ' Line breaks inside a value survive the save and reload.
        Assert.Equal("一行目" & vbCrLf & "二行目", 設定クラス.データ.パスワード)
    End Sub

    <Fact>
    Public Sub ファイルにない項目は既定値になる()
        File.WriteAllText(設定ファイルのパス(), "<設定><ポート番号>1234</ポート番号><作業フォルダーの掃除間隔>5</作業フォルダーの掃除間隔></設定>")

        設定クラス.ロードする()

        Assert.Equal(1234, 設定クラス.データ.ポート番号)
        Assert.Equal(5, 設定クラス.データ.作業フォルダーの掃除間隔)
        Assert.Equal("platex.exe", 設定クラス.データ.pLaTeXの命令)
        Assert.Equal(1440 * 7, 設定クラス.データ.作業フォルダーの保存期間)
    End Sub

    <Fact>
    Public Sub 読めないファイルなら既定値になる()
        File.WriteAllText(設定ファイルのパス(), "<設定><ポート番号>abc</ポート番号>")

        設定クラス.ロードする()

        Assert.Equal(共通クラス.既定のポート番号, 設定クラス.データ.ポート番号)
        Assert.Equal("dvipdfmx.exe", 設定クラス.データ.dvipdfmxの命令)
    End Sub

End Class
