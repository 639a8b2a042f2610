''' <summary>
''' Binds the dvipdfmx command to the shared settings: 命令 and 引数 get and set the dvipdfmx fields of
''' 設定クラス.データ, 既定の命令 and 既定の引数 read the same fields from 設定クラス.既定のデータ, and the constructor only
''' hands the display name and encoding to コマンドクラス.
''' </summary>
Public Class dvipdfmxコマンドクラス : Inherits コマンドクラス

    Public Overrides Property 命令 As String
        Get
            Return 設定クラス.データ.dvipdfmxの命令
        End Get
        Set(value As String)
            設定クラス.データ.dvipdfmxの命令 = value
        End Set
    End Property

    Public Overrides Property 引数 As String
        Get
            Return 設定クラス.データ.dvipdfmxの引数
        End Get
        Set(value As String)
            設定クラス.データ.dvipdfmxの引数 = value
        End Set
    End Property

    Public Overrides ReadOnly Property 既定の命令 As String
        Get
            Return 設定クラス.既定のデータ.dvipdfmxの命令
        End Get
    End Property

    Public Overrides ReadOnly Property 既定の引数 As String
        Get
            Return 設定クラス.既定のデータ.dvipdfmxの引数
        End Get
    End Property

    Public Sub New(表示名 As String, 出力の文字コード As 文字コードクラス)
        MyBase.New(表示名, 出力の文字コード)
    End Sub

End Class
