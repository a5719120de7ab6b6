' Holds one mapping from a file extension to a media type and a processing pattern. clsImport
' compares a scanned file's lowercased extension, taken with its leading dot, against Ext and
' copies Type into the staged file row, where "picture", "video" and "music" pick the detail
' table.
Imports Microsoft.VisualBasic
Imports System

Public Class clsExtPtn


    '****************************************
    ' Member  変数
    '****************************************
    Private strExt As String            '拡張子
    Private strType As String           'タイプ（画像、動画など）
    Private strProcPtn As String        '処理パターン（表示方法 uri、opencv、music）

    '****************************************
    ' Public  変数
    '****************************************
    Public Property Ext As String
        Get
            Return strExt
        End Get
        Set(ByVal value As String)
            strExt = value
        End Set
    End Property
    Public Property Type As String
        Get
            Return strType
        End Get
        Set(ByVal value As String)
            strType = value
        End Set
    End Property
    Public Property ProcPtn As String
        Get
            Return strProcPtn
        End Get
        Set(ByVal value As String)
            strProcPtn = value
        End Set
    End Property


    '****************************************
    ' 引 数：なし
    ' 戻り値：なし
    ' 機 能：コンストラクタ
    ' 備 考：無し
    '****************************************
    Public Sub New()
        ' Starts every field as an empty string, so the getters never return Nothing.
        strExt = ""
        strType = ""
        strProcPtn = ""
    End Sub

    '****************************************
    ' 引 数：なし
    ' 戻り値：なし
    ' 機 能：コンストラクタ
    ' 備 考：無し
    '****************************************
    Public Sub New(ByVal p_strExt As String, ByVal p_strType As String, ByVal p_strProcPtn As String)
        ' Values are stored exactly as given; to match in clsImport, p_strExt must be lowercase
        ' and keep its leading dot, for example ".jpg".
        strExt = p_strExt
        strType = p_strType
        strProcPtn = p_strProcPtn
    End Sub

End Class
