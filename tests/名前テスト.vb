''' <summary>
''' Checks the lookups keyed by name: the version rule for client names, path placeholders, engine
''' and kanji-code lookups, and that each command reads and writes its own settings fields. The
''' constructor restores default settings, because some checks change 設定クラス.データ.
''' </summary>
Public Class 名前テスト

    Public Sub New()
        既定の設定にする()
    End Sub

    <Theory>
    <InlineData("TcpTeXClient 1.0.9", True)>
    <InlineData("TcpTeXClient 1.0.8", False)>
    <InlineData("TextEditor 1.3.0", True)>
    <InlineData("Altair 1.66.9", False)>
    <InlineData("Other 9.9.9", False)>
    <InlineData("TcpTeXClient", False)>
    Public Sub バージョンチェック(ByVal バージョン文字列 As String, ByVal 合格 As Boolean)
        ' Name and version decide together: TcpTeXClient 1.0.9 passes but 1.0.8 fails, a bare name
        ' fails, and an unknown program fails whatever its version.
        Assert.Equal(合格, バージョンチェッククラス.合格か(バージョン文字列))
    End Sub

    <Fact>
    Public Sub パスを展開する()
        ' With /w/d/a.tex, $b gives a, $n gives a.tex, $e gives tex, $p gives /w/d and $f gives
        ' the full path.
        Assert.Equal("-o""a.pdf"" a.tex tex /w/d ""/w/d/a.tex""", 拡張メソッド.パスを展開する("-o""$b.pdf"" $n $e $p ""$f""", "/w/d/a.tex"))
        ' An empty template yields Nothing, not an empty string.
        Assert.Null(拡張メソッド.パスを展開する("", "/w/d/a.tex"))
    End Sub

    <Fact>
    Public Sub 実行モード()
        Assert.Same(実行モードクラス.LuaLaTeX, 実行モードクラス.エンジン名から判定する("lualatex"))
        Assert.Null(実行モードクラス.エンジン名から判定する("tex"))

        Assert.Same(実行モードクラス.pLaTeX, 実行モードクラス.既定の実行モード)
        設定クラス.データ.既定のLaTeXエンジン = "UPLATEX"
        ' Engine names match without regard to case, and an unknown default name falls back to
        ' pLaTeX.
        Assert.Same(実行モードクラス.upLaTeX, 実行モードクラス.既定の実行モード)
        設定クラス.データ.既定のLaTeXエンジン = "tex"
        Assert.Same(実行モードクラス.pLaTeX, 実行モードクラス.既定の実行モード)

        設定クラス.データ.許可するLaTeXエンジン = "platex,XeLaTeX"
        ' The allowed list is also matched without regard to case.
        Assert.True(実行モードクラス.pLaTeX.許可されているか)
        Assert.False(実行モードクラス.LuaLaTeX.許可されているか)
    End Sub

    <Fact>
    Public Sub 文字コード()
        Assert.Same(文字コードクラス.ShiftJIS, 文字コードクラス.kanji名から判定する("SJIS"))
        Assert.Null(文字コードクラス.kanji名から判定する("latin1"))
        ' kanji names are listed in this fixed order.
        Assert.Equal({"utf8", "sjis", "jis", "euc"}, 文字コードクラス.文字コードの列挙.Select(Function(c) c.kanji名))
    End Sub

    <Fact>
    Public Sub コマンドは設定の各自の項目を読み書きする()
        For Each コマンド As コマンドクラス In コマンドクラス.コマンドの列挙
            コマンド.命令 = コマンド.表示名 & "の命令の値"
            コマンド.引数 = コマンド.表示名 & "の引数の値"
        Next

        For Each コマンド As コマンドクラス In コマンドクラス.コマンドの列挙
            ' Each command's field names are its display name followed by の命令 and の引数.
            Dim 命令の項目 = GetType(設定クラス.データクラス).GetField(コマンド.表示名 & "の命令")
            Dim 引数の項目 = GetType(設定クラス.データクラス).GetField(コマンド.表示名 & "の引数")
            Assert.Equal(コマンド.表示名 & "の命令の値", 命令の項目.GetValue(設定クラス.データ))
            Assert.Equal(コマンド.表示名 & "の引数の値", 引数の項目.GetValue(設定クラス.データ))
            ' A command's defaults must equal the same fields in the default settings.
            Assert.Equal(命令の項目.GetValue(設定クラス.既定のデータ), コマンド.既定の命令)
            Assert.Equal(引数の項目.GetValue(設定クラス.既定のデータ), コマンド.既定の引数)
        Next
    End Sub

End Class
