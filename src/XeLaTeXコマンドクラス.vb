''' <summary>
''' Binds the XeLaTeX command to the shared settings, so assigning 命令 or 引数 changes 設定クラス.データ itself
''' rather than a copy held here, while the read-only 既定の命令 and 既定の引数 come from 設定クラス.既定のデータ and the
''' constructor just passes its values to コマンドクラス.
''' </summary>
Public Class XeLaTeXコマンドクラス : Inherits コマンドクラス

    Public Overrides Property 命令 As String
        Get
            Return 設定クラス.データ.XeLaTeXの命令
        End Get
        Set(value As String)
            設定クラス.データ.XeLaTeXの命令 = value
        End Set
    End Property

    Public Overrides Property 引数 As String
        Get
            Return 設定クラス.データ.XeLaTeXの引数
        End Get
        Set(value As String)
            設定クラス.データ.XeLaTeXの引数 = value
        End Set
    End Property

    Public Overrides ReadOnly Property 既定の命令 As String
        Get
            Return 設定クラス.既定のデータ.XeLaTeXの命令
        End Get
    End Property

    Public Overrides ReadOnly Property 既定の引数 As String
        Get
            Return 設定クラス.既定のデータ.XeLaTeXの引数
        End Get
    End Property

    Public Sub New(表示名 As String, 出力の文字コード As 文字コードクラス)
        MyBase.New(表示名, 出力の文字コード)
    End Sub

End Class
