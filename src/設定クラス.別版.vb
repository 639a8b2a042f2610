' Shares the live and default settings objects and fixes the settings file's path.
Imports System.IO

Public Class 設定クラス

    Private Shared ReadOnly 設定ファイル As String = Path.Combine(AppProperty.LocalApplicationFolder, "preference.ini")

    Public Shared Property データ As New 設定データクラス
    Public Shared Property 既定のデータ As New 設定データクラス

End Class
