''' <summary>
''' Binds the upLaTeX command to the shared settings: 命令 and 引数 read and write the upLaTeX fields of
''' 設定クラス.データ with no state kept here, 既定の命令 and 既定の引数 read 設定クラス.既定のデータ, and the constructor only
''' passes the display name and encoding up to コマンドクラス.
''' </summary>
Public Class upLaTeXコマンドクラス : Inherits コマンドクラス

    Public Overrides Property 命令 As String
        Get
            Return 設定クラス.データ.upLaTeXの命令
        End Get
        Set(value As String)
            設定クラス.データ.upLaTeXの命令 = value
        End Set
    End Property

    Public Overrides Property 引数 As String
        Get
            Return 設定クラス.データ.upLaTeXの引数
        End Get
        Set(value As String)
            設定クラス.データ.upLaTeXの引数 = value
        End Set
    End Property

    Public Overrides ReadOnly Property 既定の命令 As String
        Get
            Return 設定クラス.既定のデータ.upLaTeXの命令
        End Get
    End Property

    Public Overrides ReadOnly Property 既定の引数 As String
        Get
            Return 設定クラス.既定のデータ.upLaTeXの引数
        End Get
    End Property

    Public Sub New(表示名 As String, 出力の文字コード As 文字コードクラス)
        MyBase.New(表示名, 出力の文字コード)
    End Sub

End Class
