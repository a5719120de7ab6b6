''' <summary>
''' One object (file) of a group, as AddAllObjectListFromObjectId reads it from the OBJECT table.
''' </summary>
Public Class clsObject

    '****************************************
    ' Member  変数
    '****************************************
    Private lngObjectId As Long                         'オブジェクトID
    ''' <summary>
    ''' clsImport stores 0 for a file whose extension matches no pattern. The import test expects
    ''' {3, 0, 1, 2} for an mp3, a txt, a jpg and an MP4.
    ''' </summary>
    Private intObjectType As Short                      'オブジェクトタイプ 1...画像 2...動画 3...音楽
    Private strObjectName As String                     'オブジェクト名
    Private strObjectFilePath As String                 'オブジェクトファイルパス
    ''' <summary>
    ''' MainWindow passes this value, together with the file path, to the viewer for each node.
    ''' </summary>
    Private intThumbnailAngle As Integer                'サムネールアングル
    ''' <summary>
    ''' Held as a string, while clsImport writes the number 0 into THUMBNAIL_DISP_METHOD.
    ''' </summary>
    Private strThumbnailDispMethod As String            'サムネール表示方法
    Private intFreeItemId As Short                      'フリー項目ID
    Private strObjectMemo As String                     'オブジェクトメモ
    ''' <summary>
    ''' Newly imported objects get "0".
    ''' </summary>
    Private strHiddenFlag As String                     '隠しフラグ
    ''' <summary>
    ''' Newly imported objects get 0.
    ''' </summary>
    Private intEval As Short                            '評価
    ''' <summary>
    ''' Held as a string even though GROUP_ID is numeric in the tables. MainWindow converts with
    ''' CStr when filtering, and the tests read it back with CInt, for example 4 and 5 for two newly
    ''' imported folder groups.
    ''' </summary>
    Private strGroupId As String                        'グループID

    '****************************************
    ' Public  変数
    '****************************************
    Public Property ObjectId As Long
        Get
            ' Imported objects are numbered from the highest existing OBJECT_ID plus 1.
            Return lngObjectId
        End Get
        Set(ByVal value As Long)
            lngObjectId = value
        End Set
    End Property
    Public Property ObjectType As Short
        Get
            Return intObjectType
        End Get
        Set(ByVal value As Short)
            intObjectType = value
        End Set
    End Property
    Public Property ObjectName As String
        Get
            Return strObjectName
        End Get
        Set(ByVal value As String)
            strObjectName = value
        End Set
    End Property
    Public Property ObjectFilePath As String
        Get
            Return strObjectFilePath
        End Get
        Set(ByVal value As String)
            strObjectFilePath = value
        End Set
    End Property
    Public Property ThumbnailAngle As Integer
        Get
            Return intThumbnailAngle
        End Get
        Set(ByVal value As Integer)
            intThumbnailAngle = value
        End Set
    End Property
    Public Property ThumbnailDispMethod As String
        Get
            Return strThumbnailDispMethod
        End Get
        Set(ByVal value As String)
            strThumbnailDispMethod = value
        End Set
    End Property
    Public Property FreeItemId As Short
        Get
            Return intFreeItemId
        End Get
        Set(ByVal value As Short)
            intFreeItemId = value
        End Set
    End Property
    Public Property ObjectMemo As String
        Get
            Return strObjectMemo
        End Get
        Set(ByVal value As String)
            strObjectMemo = value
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
    Public Property Eval As Short
        Get
            Return intEval
        End Get
        Set(ByVal value As Short)
            intEval = value
        End Set
    End Property
    Public Property GroupId As String
        Get
            Return strGroupId
        End Get
        Set(ByVal value As String)
            strGroupId = value
        End Set
    End Property

    '****************************************
    ' 引 数：なし
    ' 戻り値：なし
    ' 機 能：コンストラクタ
    ' 備 考：無し
    '****************************************
    Public Sub New()
        ' The defaults are zero for numbers and empty strings for text, never Nothing. Comparisons
        ' and bindings on a new object therefore never meet a null string. A type of 0 here is the
        ' same value import uses for an unmatched file.
        lngObjectId = 0
        intObjectType = 0
        strObjectName = ""
        strObjectFilePath = ""
        intThumbnailAngle = 0
        strThumbnailDispMethod = ""
        intFreeItemId = 0
        strObjectMemo = ""
        strHiddenFlag = ""
        intEval = 0
        ' An empty group ID belongs to no group until a reader or caller sets it.
        strGroupId = ""
    End Sub

End Class
