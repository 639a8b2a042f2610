Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' 設定値を保持します。
''' </summary>
''' <remarks></remarks>
Public Class 設定クラス

    ''' <summary>
    ''' 設定値を保持するクラスです。
    ''' </summary>
    ''' <remarks></remarks>
    <DataContract(Name:="設定", [Namespace]:="")> _
    Public Class データクラス

#Region "通信設定"

        'すべてのフィールドに、順序を制御する[DataMember]属性をつける。
        '新しいフィールドを追加するときは、既定値セットに追加しておくこと。

        '通信に関わる項目
        <DataMember(Order:=101)> Public ポート番号 As Integer
        ''' <summary>
        ''' Keeps one process-wide set of settings, loaded from and saved to an XML file beside the
        ''' executable with DataContractSerializer. データ is Nothing until ロードする has run; 既定のデータ is a
        ''' separate instance holding the constructor defaults. Fields missing from the XML keep
        ''' their defaults, because the OnDeserializing hook copies every default in before the
        ''' serializer fills the fields that are present. A file that cannot be read or parsed is
        ''' replaced entirely by defaults.
        ''' </summary>
        <DataMember(Order:=102)> Public パスワード As String

        '実行可能なコンパイラの名前一覧(カンマ区切り)(LaTeXのコマンドライン一覧を管理しているテーブルのキー)
        <DataMember(Order:=103)> Public 許可するLaTeXエンジン As String

        '既定のコンパイラの名前(LaTeXのコマンドライン一覧を管理しているテーブルのキー)
        <DataMember(Order:=104)> Public 既定のLaTeXエンジン As String

        'kanjiの上書きを許可するか
        <DataMember(Order:=105)> Public kanjiの変更を許可するか As Boolean

        'DVIファイルを削除するか
        <DataMember(Order:=106)> Public DVIファイルを削除するか As Boolean

#End Region

#Region "コマンド設定"

        'LaTeXコマンドライン
        '名前は"[コマンド]の[命令|引数]"という形式
        <DataMember(Order:=201)> Public pLaTeXの命令 As String
        ''' <summary>
        ''' Argument templates are expanded by パスを展開する. The quotes around "$f" keep a path
        ''' containing spaces as one argument.
        ''' </summary>
        <DataMember(Order:=202)> Public pLaTeXの引数 As String
        <DataMember(Order:=203)> Public upLaTeXの命令 As String
        <DataMember(Order:=204)> Public upLaTeXの引数 As String
        <DataMember(Order:=205)> Public LuaLaTeXの命令 As String
        <DataMember(Order:=206)> Public LuaLaTeXの引数 As String
        <DataMember(Order:=207)> Public XeLaTeXの命令 As String
        <DataMember(Order:=208)> Public XeLaTeXの引数 As String
        <DataMember(Order:=209)> Public dvipdfmxの命令 As String
        <DataMember(Order:=210)> Public dvipdfmxの引数 As String

#End Region

#Region "掃除設定"

        '掃除設定
        '作業フォルダーを保存する期間(分)
        <DataMember(Order:=301)> Public 作業フォルダーの保存期間 As Integer
        '掃除を行う間隔(分)
        <DataMember(Order:=302)> Public 作業フォルダーの掃除間隔 As Integer

#End Region

        '既定値をセット
        Public Sub New()
            ポート番号 = 共通クラス.既定のポート番号
            パスワード = ""
            許可するLaTeXエンジン = "pLaTeX,upLaTeX,LuaLaTeX,XeLaTeX"
            既定のLaTeXエンジン = "pLaTeX"
            ' Encoding override and DVI removal are both on by default.
            kanjiの変更を許可するか = True
            DVIファイルを削除するか = True
            pLaTeXの命令 = "platex.exe"
            pLaTeXの引数 = "-interaction=nonstopmode ""$f"""
            upLaTeXの命令 = "uplatex.exe"
            upLaTeXの引数 = "-interaction=nonstopmode ""$f"""
            LuaLaTeXの命令 = "lualatex.exe"
            LuaLaTeXの引数 = "-cmdx -interaction=nonstopmode ""$f"""
            XeLaTeXの命令 = "xelatex.exe"
            XeLaTeXの引数 = "-interaction=nonstopmode ""$f"""
            dvipdfmxの命令 = "dvipdfmx.exe"
            ' Using $b keeps both files relative to the working folder the process runs in.
            dvipdfmxの引数 = "-o""$b.pdf"" ""$b.dvi"""

            作業フォルダーの保存期間 = 1440 * 7
            作業フォルダーの掃除間隔 = 60
        End Sub

        ''' <summary>
        ''' デシリアライズ中に既定値をセットする処理を上書きする。
        ''' </summary>
        ''' <param name="sc"></param>
        ''' <remarks></remarks>
        <OnDeserializing()> Private Sub データクラス_OnDeserializing(ByVal sc As StreamingContext)
            ' DataContractSerializer does not run the constructor, so this copy is how a
            ' deserialized object gets its defaults. It copies every public field from 既定のデータ.
            For Each f As FieldInfo In GetType(データクラス).GetFields()
                Dim dv As Object = f.GetValue(既定のデータ)
                f.SetValue(Me, dv)
            Next
        End Sub

    End Class

#Region "データプロパティ"

    ''' <summary>
    ''' Stays Nothing until ロードする assigns it.
    ''' </summary>
    Private Shared データの控え As データクラス = Nothing
    ''' <summary>
    ''' Built once by the constructor and used as the source of defaults during deserialization.
    ''' </summary>
    Private Shared 既定のデータの控え As New データクラス

#End Region

    ''' <summary>
    ''' 現在の設定値を取得します。未設定の時は、既定値が含まれます。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property データ() As データクラス
        Get
            Return データの控え
        End Get
    End Property

    ''' <summary>
    ''' 既定の設定値を取得します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property 既定のデータ() As データクラス
        Get
            Return 既定のデータの控え
        End Get
    End Property

#Region "ファイルアクセス"

    ''' <summary>
    ''' 設定ファイルをロードし、設定値がなければ_データ_に既定値をセットします。
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub ロードする()
        ' Any failure, such as a missing file or malformed XML, falls through to a fresh default
        ' instance.
        Try
            'XMLファイルから読み込む
            Using sr As XmlReader = XmlReader.Create(データファイルのフルパス名)
                データの控え = CType(New DataContractSerializer(GetType(データクラス)).ReadObject(sr), データクラス)
            End Using

            '改行コードを統一する
            Dim ReplaceRegex As New Regex("(?<!\r)\n")
            ' Every string field has bare LF converted to CRLF. For example, "a\nb" becomes
            ' "a\r\nb", while an existing "\r\n" is left unchanged.
            For Each f As FieldInfo In GetType(データクラス).GetFields()
                If f.FieldType Is GetType(String) Then
                    Dim fvalue As String = CStr(f.GetValue(データの控え))
                    fvalue = ReplaceRegex.Replace(fvalue, vbCrLf)
                    f.SetValue(データの控え, fvalue)
                End If
            Next
        Catch ex As Exception
            データの控え = New データクラス
        End Try
    End Sub

    ''' <summary>
    ''' 設定値を設定ファイルに書き込みます。
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub セーブする()
        ' The executable's folder is created if missing before the file is written.
        If Not System.IO.Directory.Exists(データフォルダーのパス) Then
            System.IO.Directory.CreateDirectory(データフォルダーのパス)
        End If

        Dim ws As New XmlWriterSettings()
        ws.Indent = True
        ws.IndentChars = vbTab

        'XMLファイルに保存する
        Using sr As XmlWriter = XmlWriter.Create(データファイルのフルパス名, ws)
            Try
                ' A serialization failure is rethrown with the file path in its message; 開始する logs
                ' it and stops.
                Call New DataContractSerializer(GetType(データクラス)).WriteObject( _
                    sr, データの控え)
            Catch ex As Exception
                Throw New Exception(データファイルのフルパス名 & "に設定値を書き込めません。" & ex.Message)
            End Try
        End Using
    End Sub

#End Region

    Private Shared ReadOnly Property データフォルダーのパス() As String
        Get
            ' Settings live in the folder that holds the executable.
            Return My.Application.Info.DirectoryPath
        End Get
    End Property

    Private Shared ReadOnly Property データファイルのフルパス名() As String
        Get
            Return IO.Path.Combine(データフォルダーのパス, "TcpTeXServer.Settings.xml")
        End Get
    End Property

End Class
