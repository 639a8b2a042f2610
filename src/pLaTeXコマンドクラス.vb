''' <summary>
''' Binds the pLaTeX command to the shared settings, with 命令 and 引数 reading and writing the pLaTeX
''' fields of 設定クラス.データ directly, the defaults read from 設定クラス.既定のデータ, and a constructor that only
''' forwards the display name and encoding to コマンドクラス.
''' </summary>
Public Class pLaTeXコマンドクラス : Inherits コマンドクラス

    Public Overrides Property 命令 As String
        Get
            Return 設定クラス.データ.pLaTeXの命令
        End Get
        Set(value As String)
            設定クラス.データ.pLaTeXの命令 = value
        End Set
    End Property

    Public Overrides Property 引数 As String
        Get
            Return 設定クラス.データ.pLaTeXの引数
        End Get
        Set(value As String)
            設定クラス.データ.pLaTeXの引数 = value
        End Set
    End Property

    Public Overrides ReadOnly Property 既定の命令 As String
        Get
            Return 設定クラス.既定のデータ.pLaTeXの命令
        End Get
    End Property

    Public Overrides ReadOnly Property 既定の引数 As String
        Get
            Return 設定クラス.既定のデータ.pLaTeXの引数
        End Get
    End Property

    Public Sub New(表示名 As String, 出力の文字コード As 文字コードクラス)
        MyBase.New(表示名, 出力の文字コード)
    End Sub

End Class
