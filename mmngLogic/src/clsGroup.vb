' Holds one group record and validates it. CheckValue clears DicErrors, checks the name and memo
' lengths and the date, and adds one message per failing field, keyed by that field's property
' name. Along the way it may rewrite GroupDate from an 8-digit form to a slash-separated one. An
' empty DicErrors after CheckValue means every check passed.
Imports Microsoft.VisualBasic
Imports System

Public Class clsGroup

    '****************************************
    ' Member  変数
    '****************************************
    Private intGroupId As Integer                       'グループID
    Private strGroupName As String                      'グループ名
    Private strGroupDate As String                      'グループ日付
    Private intGroupCategoryId1 As Integer              '分類１
    Private intGroupCategoryId2 As Integer              '分類２
    Private strGroupMemo As String                      'メモ
    Private strHiddenFlag As String                     '非表示フラグ
    Private strOwnerId As String                        '所有者ID
    Private strParentGroupId As String                  '所属グループID
    Private strUpdateDateTime As String                 '更新日時

    ''' <summary>
    ''' Maps a property name ("GroupName", "GroupDate", "GroupMemo") to its error message;
    ''' CheckValue refills it on each call.
    ''' </summary>
    Private objDicErrors As Dictionary(Of String, String)   'エラー内容Dic


    '****************************************
    ' Public  変数
    '****************************************
    Public Property GroupId As Integer
        Get
            Return intGroupId
        End Get
        Set(ByVal value As Integer)
            intGroupId = value
        End Set
    End Property
    Public Property GroupName As String
        Get
            Return strGroupName
        End Get
        Set(ByVal value As String)
            strGroupName = value
        End Set
    End Property
    Public Property GroupDate As String
        Get
            Return strGroupDate
        End Get
        Set(ByVal value As String)
            strGroupDate = value
        End Set
    End Property
    ''' <summary>
    ''' Exposed as Short over an Integer field; only the constructor and this Short setter write the
    ''' field, so the getter's narrowing stays in range.
    ''' </summary>
    Public Property GroupCategory1 As Short
        Get
            Return intGroupCategoryId1
        End Get
        Set(ByVal value As Short)
            intGroupCategoryId1 = value
        End Set
    End Property
    Public Property GroupCategory2 As Short
        Get
            Return intGroupCategoryId2
        End Get
        Set(ByVal value As Short)
            intGroupCategoryId2 = value
        End Set
    End Property
    Public Property GroupMemo As String
        Get
            Return strGroupMemo
        End Get
        Set(ByVal value As String)
            strGroupMemo = value
        End Set
    End Property
    Public Property HiddenFlag As String
        Get
            Return strHiddenFlag
        End Get
        Set(ByVal value As String)
            strHiddenFlag = value
        End Set
    End Property
    Public Property OwnerId As String
        Get
            Return strOwnerId
        End Get
        Set(ByVal value As String)
            strOwnerId = value
        End Set
    End Property
    Public Property ParentGroupId As String
        Get
            Return strParentGroupId
        End Get
        Set(ByVal value As String)
            strParentGroupId = value
        End Set
    End Property
    Public Property UpdateDateTime As String
        Get
            Return strUpdateDateTime
        End Get
        Set(ByVal value As String)
            strUpdateDateTime = value
        End Set
    End Property
    Public Property DicErrors As Dictionary(Of String, String)
        Get
            Return objDicErrors
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            objDicErrors = value
        End Set
    End Property


    '****************************************
    ' 引 数：なし
    ' 戻り値：なし
    ' 機 能：コンストラクタ
    ' 備 考：無し
    '****************************************
    Public Sub New()
        intGroupId = 0
        strGroupName = ""
        strGroupDate = ""
        intGroupCategoryId1 = 0
        intGroupCategoryId2 = 0
        strGroupMemo = ""
        strHiddenFlag = ""
        strOwnerId = ""
        strParentGroupId = ""
        strUpdateDateTime = ""

        ' Created once here. A Nothing assigned through DicErrors makes CheckValue fail at Clear
        ' and end in the message box.
        objDicErrors = New Dictionary(Of String, String)
    End Sub

    '****************************************
    ' 引 数：なし
    ' 戻り値：なし
    ' 機 能：入力された値の整形、入力値チェック
    ' 備 考：無し
    '****************************************
    Public Sub CheckValue()
        Dim strDate As String

        Try
            'エラー識別変数をクリア
            objDicErrors.Clear()

            '    .項目①入力チェック
            If strGroupName.Count > 50 Then
                'エラーコレクションに登録
                objDicErrors.Add("GroupName", "グループ名は５０文字以内で入力してください。")
            End If

            '    .項目②入力チェック
            If strGroupDate <> "" Then
                ' Both conditions are always evaluated, because VB's And does not short-circuit;
                ' this is harmless here since IsNumeric does not depend on the length.
                If strGroupDate.Count = 8 And IsNumeric(strGroupDate) Then
                    'YYYYMMDD⇒YYYY/MM/DDに書式変換
                    strDate = strGroupDate.Substring(0, 4) & "/" & strGroupDate.Substring(4, 2) & "/" _
                            & strGroupDate.Substring(6, 2)
                    ' The reformatted value is written back only if it is a real date. For
                    ' example, "99999999" becomes "9999/99/99", which IsDate rejects, so the
                    ' original string is kept and fails the check below.
                    If IsDate(strDate) Then
                        'YYYY/MM/DDどどちらの形式でもOK
                        strGroupDate = strDate
                    End If
                End If

                'IsDateで日付や時刻を表す文字列であるかどうかをチェック
                If Not IsDate(strGroupDate) Then
                    'エラーコレクションに登録
                    objDicErrors.Add("GroupDate", "日付の形式が正しくありません。")
                End If
            End If

            ' The 255-character limit counts characters the same way as the name check.
            If strGroupMemo.Count > 255 Then
                'エラーコレクションに登録
                objDicErrors.Add("GroupMemo", "メモ２５５文字以内で入力してください。")
            End If
        Catch ex As Exception
            ' Any exception is shown and swallowed, so the caller cannot tell it apart from a
            ' pass. Errors added before the failure stay in DicErrors.
            MsgBox("グループオブジェクトの「入力値チェック」でエラーが発生しました。", MsgBoxStyle.Information, "エラー")
        End Try
    End Sub


End Class
