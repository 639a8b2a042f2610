Imports TcpTeXLibrary.拡張メソッド
Imports System.Text.RegularExpressions
Imports System.IO

''' <summary>
''' TeXファイルをビルドし、PDFを作成するクラス。自動コンパイル処理を含みます。
''' </summary>
''' <remarks></remarks>
Public Class TeX2PDFクラス

    ''' <summary>
    ''' Turns a TeX source file into a PDF by running a configured LaTeX engine one or more times
    ''' and, for pLaTeX and upLaTeX, converting the resulting DVI with dvipdfmx. The single public
    ''' method parses a comma-separated option string, resolves the engine and encoding, and builds
    ''' the command line with パスを展開する. It then launches the external processes and scans their
    ''' output for warnings and errors. Progress text goes through the message delegate and
    ''' diagnostics through the log delegate, both supplied at construction. Build failures are
    ''' raised as subclasses of TeX2PDFの例外, so a caller can catch that one type.
    ''' </summary>
    Private ログを出力する As 共通クラス.ログを出力するデリゲート
    Private メッセージを出力する As 共通クラス.メッセージを出力するデリゲート

    ''' <summary>
    ''' Both delegates are called synchronously from 実行する. The caller decides where messages go; the
    ''' server, for example, passes a method that sends them to the client while the build runs.
    ''' </summary>
    Sub New(ByVal メッセージを出力する As 共通クラス.メッセージを出力するデリゲート, ByVal ログを出力する As 共通クラス.ログを出力するデリゲート)
        Me.メッセージを出力する = メッセージを出力する
        Me.ログを出力する = ログを出力する
    End Sub

    ''' <summary>
    ''' コンパイルとビルドを行い、PDFファイルを作成します。コンパイルとビルドは複数回行われます。
    ''' </summary>
    ''' <param name="TeXファイルのフルパス名"></param>
    ''' <param name="ビルドオプション"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function 実行する(ByVal TeXファイルのフルパス名 As String, ByVal ビルドオプション As String) As String

        'ビルドオプションを実行モードと文字コードに変換し、変数にセット
        Dim LaTeXエンジン As 実行モードクラス = Nothing
        Dim 日本語の文字コード As 文字コードクラス = Nothing
        ' These defaults apply when the option string omits a key: one compile pass, shell escape
        ' off, and warnings counted but not echoed.
        Dim コンパイル回数 As Integer = 1
        Dim shell_escapeを許可するか As Boolean = False
        Dim 警告を表示するか As Boolean = False

        ' Options are "name=value" pairs separated by commas, e.g.
        ' "engine=upLaTeX,repeat=3,warning=1". A pair without "=" is skipped, unknown names are
        ' ignored, and a repeated name takes its last value. A space after a comma becomes part of
        ' the name, so " repeat=3" matches no case.
        For Each m As Match In Regex.Matches(ビルドオプション, "(?<name>[^,]+)=(?<value>[^,]+)")
            Dim 項目 As String = m.Groups("name").Value
            Dim 値 As String = m.Groups("value").Value
            Select Case 項目
                Case "engine"
                    ' If this yields Nothing for an unrecognised name, the default engine is
                    ' chosen below.
                    LaTeXエンジン = 実行モードクラス.エンジン名から判定する(値)
                Case "kanji"
                    日本語の文字コード = 文字コードクラス.kanji名から判定する(値)
                Case "repeat"
                    Dim tmpRepeat As Integer
                    ' A non-numeric value leaves the count at 1. Numbers are clamped to 1..5, so
                    ' "repeat=0" gives 1 and "repeat=9" gives 5.
                    If Integer.TryParse(値, tmpRepeat) Then
                        コンパイル回数 = Math.Max(1, Math.Min(tmpRepeat, 5))
                        ログを出力する(String.Format("コンパイル回数""{0}""の指定がありました。", コンパイル回数))
                    End If
                Case "shellpw"
                    ' Shell escape is granted only when a non-blank password is configured and the
                    ' value matches it exactly. With a blank configured password this option can
                    ' never enable it.
                    If Not String.IsNullOrWhiteSpace(設定クラス.データ.パスワード) AndAlso 値 = 設定クラス.データ.パスワード Then
                        shell_escapeを許可するか = True
                        ログを出力する("外部コマンドが許可されました。")
                    End If
                Case "warning"
                    ' Only the exact value "1" turns echoing on.
                    If 値 = "1" Then
                        警告を表示するか = True
                        ログを出力する("警告表示がONになりました。")
                    End If
            End Select
        Next

        '指定されていなければ既定のエンジンを使用
        If LaTeXエンジン Is Nothing Then
            LaTeXエンジン = 実行モードクラス.既定の実行モード
        End If
        ' The permission check runs before any process is launched, so a disallowed engine fails
        ' with コンパイルの例外 and nothing starts.
        If Not LaTeXエンジン.許可されているか Then
            Throw New コンパイルの例外("このサーバーでは" & LaTeXエンジン.エンジン名 & "の実行は許可されていません。")
        End If
        ログを出力する("実行モードが" & LaTeXエンジン.エンジン名 & "に設定されました。")


        'PDFファイルの名前を作成
        Dim DVIファイルのパス As String = IO.Path.ChangeExtension(TeXファイルのフルパス名, ".dvi")
        ' Both output paths sit beside the source with the extension swapped, e.g. main.tex gives
        ' main.dvi and main.pdf in the same folder.
        Dim PDFファイルのパス As String = IO.Path.ChangeExtension(TeXファイルのフルパス名, ".pdf")

        'コンパイル回数分ビルドを繰り返す
        ' 指定された実行モードでLaTeXをコンパイルします
        Dim ワーキングフォルダー As String = IO.Path.GetDirectoryName(TeXファイルのフルパス名)
        Dim LaTeXの命令 As String = LaTeXエンジン.コマンド.命令
        ' Backslashes become forward slashes before expansion, so "$f" inserts a path like
        ' C:/work/main.tex. The process runs in the source's own folder, so relative outputs land
        ' next to the source.
        Dim LaTeXの引数 As String = パスを展開する(LaTeXエンジン.コマンド.引数, TeXファイルのフルパス名.Replace("\"c, "/"c))

        '出力系
        Dim 出力の文字コード As 文字コードクラス = LaTeXエンジン.コマンド.出力の文字コード

        ' The -kanji handling applies only to these two engines. Other engines keep the command's
        ' own output encoding.
        If LaTeXエンジン Is 実行モードクラス.pLaTeX OrElse LaTeXエンジン Is 実行モードクラス.upLaTeX Then
            ' When overriding is allowed and the client named an encoding, that encoding goes onto
            ' the command line and is also used to decode the engine's output. The insertion uses
            ' the same option/file split shown at the shell-escape step.
            If 設定クラス.データ.kanjiの変更を許可するか AndAlso 日本語の文字コード IsNot Nothing Then
                ' kanjiの変更を許可する場合、TeXのkanjiコードは、文字コード指定があればそれを使用する
                If Regex.IsMatch(LaTeXの引数, "-kanji=\S+") Then
                    ' オプションに-kanji=XXXXXがあればそれを置き換える(が、まだ使われないはず)
                    LaTeXの引数 = Regex.Replace(LaTeXの引数, "-kanji=\S+", "-kanji=" & 日本語の文字コード.kanji名)
                Else
                    ' オプションに-kanji=XXXXXがない場合、TeXファイルの先頭に付加
                    LaTeXの引数 = Regex.Replace(LaTeXの引数, "(?<option>(-\S+\s+)*)(?<file>.+)", "${option}-kanji=" & 日本語の文字コード.kanji名 & " ${file}")
                End If
                出力の文字コード = 日本語の文字コード
            Else
                ' TeXファイルで使われているkanjiコードを読み取る
                Dim m As Match = Regex.Match(LaTeXの引数, "-kanji=(?<name>\S+)")
                ' Without an override, the encoding is read back from any -kanji= already in the
                ' configured arguments, so output is decoded the way the engine was told to write
                ' it. An unrecognised name leaves the command's default in place.
                If m.Success Then
                    Dim 文字コードオブジェクト As 文字コードクラス = 文字コードクラス.kanji名から判定する(m.Groups("name").Value)
                    If 文字コードオブジェクト IsNot Nothing Then
                        出力の文字コード = 文字コードオブジェクト
                    End If
                End If
            End If
        End If
        ログを出力する("文字コードが" & 出力の文字コード.kanji名 & "に設定されました。")

        ' shell escapeを許可する場合、オプションに-shell-escapeを追加
        If shell_escapeを許可するか Then
            ' The leading "-xxx " options are captured and the new switch goes after them. For
            ' example, -interaction=nonstopmode "C:/w/a.tex" becomes -interaction=nonstopmode
            ' -shell-escape "C:/w/a.tex".
            LaTeXの引数 = Regex.Replace(LaTeXの引数, "(?<option>(-\S+\s+)*)(?<file>.+)", "${option}-shell-escape ${file}")
        End If

        ' Each pass is a full engine run with identical arguments. Repeated runs let LaTeX pick up
        ' references it only learns from a previous run.
        For i As Integer = 1 To コンパイル回数
            ' The counters restart every pass, so the reported totals and the error check cover
            ' the current pass only.
            Dim 警告の総数 As Integer = 0
            Dim エラーの総数 As Integer = 0

            'LaTeXをコンパイルして警告とエラーを数え上げる
            Try
                Using LaTeXのプロセス As New Process
                    LaTeXのプロセス.StartInfo.WorkingDirectory = ワーキングフォルダー
                    LaTeXのプロセス.StartInfo.FileName = LaTeXの命令
                    LaTeXのプロセス.StartInfo.Arguments = LaTeXの引数
                    ' Redirecting standard output requires UseShellExecute to be False.
                    LaTeXのプロセス.StartInfo.UseShellExecute = False
                    LaTeXのプロセス.StartInfo.RedirectStandardOutput = True
                    LaTeXのプロセス.StartInfo.RedirectStandardInput = False
                    ' Output is decoded with the chosen encoding so that Japanese log text is read
                    ' correctly.
                    LaTeXのプロセス.StartInfo.StandardOutputEncoding = 出力の文字コード.Encoding
                    LaTeXのプロセス.StartInfo.CreateNoWindow = True

                    If Not LaTeXのプロセス.Start() Then
                        Throw New プロセスの例外("LaTeXのプロセスを起動できません。")
                    End If

                    メッセージを出力する("LaTeXのコンパイルを開始しました。")
                    ログを出力する("LaTeXのプロセスを開始しました。")
                    Dim エラーのタイトル As String = ""
                    Do
                        ' Output is read line by line until the stream ends (Nothing). Draining it
                        ' before WaitForExit keeps the child from blocking on a full pipe.
                        Dim ログ出力 As String = LaTeXのプロセス.StandardOutput.ReadLine()
                        If ログ出力 Is Nothing Then Exit Do
                        If ログ出力.Contains("Warning:") Then
                            警告の総数 += 1
                            If 警告を表示するか Then
                                メッセージを出力する("> 警告 : " & ログ出力)
                            End If
                        End If
                        ' A line starting with "!" is an error title. It is held until an "l.<n>"
                        ' line supplies its location; if another "!" arrives first, the held title
                        ' is sent without a location. Lines of three characters or fewer are
                        ' ignored.
                        If ログ出力.Length > 3 AndAlso ログ出力.Substring(0, 1) = "!" Then
                            エラーの総数 += 1
                            If エラーのタイトル <> "" Then
                                メッセージを出力する("> エラー : " & エラーのタイトル)
                            End If
                            エラーのタイトル = ログ出力.Substring(2)
                        End If
                        ' Example: after "! Undefined control sequence." the title is "Undefined
                        ' control sequence.". Then "l.12 \foo" has its first space at index 4, so
                        ' 行数 = Substring(2, 2) = "12" and 場所 = "\foo".
                        If ログ出力.Length > 3 AndAlso ログ出力.Substring(0, 2) = "l." Then
                            Dim 行数 As String = ログ出力.Substring(2, ログ出力.IndexOf(" "c) - 2)
                            Dim 場所 As String = ログ出力.Substring(ログ出力.IndexOf(" "c) + 1)
                            メッセージを出力する("> エラー(" & 行数 & ") : " & エラーのタイトル & " : " & 場所)
                            エラーのタイトル = ""
                        End If
                    Loop
                    ' The exit code is not inspected. Success is judged by the error count and by
                    ' the output files.
                    LaTeXのプロセス.WaitForExit()
                    LaTeXのプロセス.Close()
                    ログを出力する("LaTeXのプロセスを終了しました。")
                End Using
            Catch ex As Exception
                ' Every exception raised inside the Try is rewrapped here with the original
                ' message appended, including the プロセスの例外 thrown when Start fails.
                Throw New プロセスの例外("LaTeXのプロセスのエラーが発生しました。" & vbCrLf & ex.Message)
            End Try

            If コンパイル回数 > 1 Then
                メッセージを出力する(String.Format("LaTeXのコンパイル [{0}/{1}] を終了しました。 (エラー {2}，警告 {3})", i, コンパイル回数, エラーの総数, 警告の総数))
            Else
                メッセージを出力する(String.Format("LaTeXのコンパイルを終了しました。 (エラー {0}，警告 {1})", エラーの総数, 警告の総数))
            End If
            ログを出力する("エラー数と警告数を通知しました。")

            ' Any "!" line aborts the build after the pass in which it appeared, so later passes
            ' and the DVI conversion do not run.
            If エラーの総数 > 0 Then
                Throw New コンパイルの例外("LaTeXのコンパイルに失敗しました。")
            End If

            ' Select Case True takes the first branch whose condition holds. DVI engines only need
            ' the .dvi to exist after each pass, while PDF engines must have produced the PDF. An
            ' engine matching neither branch gets no output check here.
            Select Case True
                Case LaTeXエンジン Is 実行モードクラス.pLaTeX OrElse LaTeXエンジン Is 実行モードクラス.upLaTeX
                    If Not IO.File.Exists(DVIファイルのパス) Then
                        Throw New コンパイルの例外("DVIの作成に失敗しました。")
                    End If
                Case LaTeXエンジン Is 実行モードクラス.LuaLaTeX OrElse LaTeXエンジン Is 実行モードクラス.XeLaTeX
                    If IO.File.Exists(PDFファイルのパス) Then
                        メッセージを出力する("PDFを作成しました。")
                    Else
                        Throw New コンパイルの例外("PDFの作成に失敗しました。")
                    End If
            End Select
        Next

        ' DVIからPDFを作成する(dvipdfmx)
        If LaTeXエンジン Is 実行モードクラス.pLaTeX OrElse LaTeXエンジン Is 実行モードクラス.upLaTeX Then
            ' With a template such as -o"$b.pdf" "$b.dvi", $b becomes the bare file name, so both
            ' paths are resolved against the working folder.
            Dim DVIPDFMXの命令 As String = コマンドクラス.dvipdfmx.命令
            Dim DVIPDFMXの引数 As String = パスを展開する(コマンドクラス.dvipdfmx.引数, TeXファイルのフルパス名.Replace("\"c, "/"c))
            Dim エラーログ As String = ""
            Try
                Using DVIPDFMXのプロセス As New Process
                    DVIPDFMXのプロセス.StartInfo.WorkingDirectory = ワーキングフォルダー
                    DVIPDFMXのプロセス.StartInfo.FileName = DVIPDFMXの命令
                    DVIPDFMXのプロセス.StartInfo.Arguments = DVIPDFMXの引数
                    DVIPDFMXのプロセス.StartInfo.UseShellExecute = False
                    ' Only standard error is redirected, and it is read to the end before waiting.
                    ' The summary line searched below comes from it.
                    DVIPDFMXのプロセス.StartInfo.RedirectStandardError = True
                    DVIPDFMXのプロセス.StartInfo.StandardErrorEncoding = コマンドクラス.dvipdfmx.出力の文字コード.Encoding
                    DVIPDFMXのプロセス.StartInfo.CreateNoWindow = True

                    If Not DVIPDFMXのプロセス.Start() Then
                        Throw New プロセスの例外("dvipdfmxのプロセスを起動できません。")
                    End If

                    メッセージを出力する("PDFのビルドを開始しました。")
                    ログを出力する("dvipdfmxプロセスを開始しました。")
                    エラーログ = DVIPDFMXのプロセス.StandardError.ReadToEnd()
                    DVIPDFMXのプロセス.WaitForExit()
                    DVIPDFMXのプロセス.Close()
                    ログを出力する("dvipdfmxのプロセスを終了しました。")
                End Using
            Catch ex As Exception
                Throw New プロセスの例外("dvipdfmxのプロセスのエラーが発生しました。" & vbCrLf & ex.Message)
            End Try
            ' The last stderr line containing "written" is shown with the success message. If no
            ' line matches, the parentheses are empty.
            Dim dvipdfMessage As String = ""
            Using sr As New StringReader(エラーログ)
                Dim line As String
                While sr.Peek() > -1
                    line = sr.ReadLine()
                    If line.Contains("written") Then
                        dvipdfMessage = line
                    End If
                End While
            End Using
            ' Success is judged only by whether the PDF exists.
            If IO.File.Exists(PDFファイルのパス) Then
                メッセージを出力する("PDFを作成しました。(" & dvipdfMessage & ")")
            Else
                Throw New ビルドの例外("ビルド時のエラーです。PDFの作成に失敗しました。")
            End If
            ' The DVI is removed only after the PDF has been confirmed.
            If 設定クラス.データ.DVIファイルを削除するか Then
                IO.File.Delete(DVIファイルのパス)
            End If
        End If

        ' The same path is returned for every engine; for LuaLaTeX and XeLaTeX it was already
        ' checked inside the loop.
        Return PDFファイルのパス
    End Function

End Class

#Region "例外クラス"

''' <summary>
''' TeXのビルドに関する例外です。
''' </summary>
''' <remarks></remarks>
Public Class TeX2PDFの例外
    Inherits System.Exception
    ''' <summary>
    ''' Base of the build exceptions. The server catches this type and sends its message to the
    ''' client.
    ''' </summary>
    Public Sub New(ByVal メッセージ As String)
        MyBase.New(メッセージ)
    End Sub
End Class

''' <summary>
''' LaTeXのコンパイルに関する例外です。
''' </summary>
''' <remarks></remarks>
Public Class コンパイルの例外
    Inherits TeX2PDFの例外
    ''' <summary>
    ''' Raised for a disallowed engine, TeX errors, or a missing DVI or PDF after a pass.
    ''' </summary>
    Public Sub New(ByVal メッセージ As String)
        MyBase.New(メッセージ)
    End Sub
End Class

''' <summary>
''' LaTeXのビルドに関する例外です。
''' </summary>
''' <remarks></remarks>
Public Class ビルドの例外
    Inherits TeX2PDFの例外
    ''' <summary>
    ''' Raised when dvipdfmx finished but no PDF exists.
    ''' </summary>
    Public Sub New(ByVal メッセージ As String)
        MyBase.New(メッセージ)
    End Sub
End Class

''' <summary>
''' DVIからPDFを作成する処理に関する例外です。
''' </summary>
''' <remarks></remarks>
Public Class PDF作成の例外
    Inherits TeX2PDFの例外
    Public Sub New(ByVal メッセージ As String)
        MyBase.New(メッセージ)
    End Sub
End Class

'''<summary>
''' 使用外部アプリケーションを起動する処理に関する例外です。
''' </summary>
''' <remarks></remarks>
Public Class プロセスの例外
    Inherits TeX2PDFの例外
    ''' <summary>
    ''' Raised when an external process cannot be started or fails while it is being driven; the
    ''' underlying message is appended.
    ''' </summary>
    Public Sub New(ByVal メッセージ As String)
        MyBase.New(メッセージ)
    End Sub
End Class

#End Region
