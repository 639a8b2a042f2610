' Names four text encodings by kanji name and looks them up by that name.
Imports System.Text

Public Class 文字コードクラス

    ' 文字コードは、それを名前で指定できる。
    ' 必要に応じて、名前からデータ(文字コードクラス)を取得できる。

    Public kanji名 As String                 'kanjiコマンドの引数の名前
    Public Encoding As Text.Encoding

    ''' <summary>
    ''' UTF8Encoding(False) writes no byte order mark.
    ''' </summary>
    Public Shared UTF8 As New 文字コードクラス("utf8", New UTF8Encoding(False))
    ''' <summary>
    ''' Each GetEncoding call runs when the shared fields are first initialised, so an encoding the
    ''' runtime cannot supply fails on first use of this class.
    ''' </summary>
    Public Shared ShiftJIS As New 文字コードクラス("sjis", Text.Encoding.GetEncoding(932))
    Public Shared JIS As New 文字コードクラス("jis", Text.Encoding.GetEncoding(50220))
    Public Shared EUC As New 文字コードクラス("euc", Text.Encoding.GetEncoding(51932))

    ''' <summary>
    ''' The comparison ignores case, so "UTF8" finds UTF8, and an unknown name gives Nothing.
    ''' </summary>
    Public Shared ReadOnly Property kanji名から判定する(kanji名 As String) As 文字コードクラス
        Get

            For Each 文字コード As 文字コードクラス In 文字コードの列挙
                If kanji名.ToLower = 文字コード.kanji名.ToLower Then
                    Return 文字コード
                End If
            Next

            Return Nothing

        End Get
    End Property

    Public Shared ReadOnly Property 文字コードの列挙 As 文字コードクラス()
        Get
            Return {UTF8, ShiftJIS, JIS, EUC}
        End Get
    End Property

    Public Sub New(kanji名 As String, Encoding As Text.Encoding)
        Me.kanji名 = kanji名
        Me.Encoding = Encoding
    End Sub

End Class
