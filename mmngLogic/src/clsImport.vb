' Scans a folder tree for media files and appends new rows for them to the in-memory group,
' object, picture, video and music tables held by DataAccess. ExtPtnList and DataAccess must be
' set before ExecImport is called; with no ExtPtnList it does nothing. SearchFiles stages each
' file of one folder in dtImportFiles, filtered by ImportFile and by paths already in
' ObjectDataTable. ExecImport then sorts the staged rows by full path and starts a new group
' whenever the folder path changes between consecutive rows. It hands out group and object IDs
' counting up from one above each table's current maximum.
Imports mmngDataAccess

Public Class clsImport

    '****************************************
    ' Member  変数
    '****************************************
    Private strImportPath As String             '取込対象フォルダパス
    Private strImportFile As String             '取込ファイル種別 0...すべて　1...画像　2...動画　3...音楽
    Private strImportMethod As String           '取込方法 0...最上位階層フォルダのすべてのフォルダを含む 1...最上位階層フォルダは含めない
    Private objExtPtnList As List(Of clsExtPtn) '拡張子、タイプ、処理方法リスト
    Private objGroupList As List(Of clsGroup)
    Private objObjectList As List(Of clsObject)
    Private objPictureList As List(Of clsPicture)
    Private objVideoList As List(Of clsVideo)
    Private objMusicList As List(Of clsMusic)
    Private objDataAccess As clsDataAccess      'データアクセス　メンバ
    ''' <summary>
    ''' Staging table for one import run; its columns are built in the constructor as untyped, and
    ''' so String, columns. Every row read by ExecImport comes from SearchFiles.
    ''' </summary>
    Private dtImportFiles As DataTable

    '****************************************
    ' Public  変数
    '****************************************
    Public Property ImportPath As String
        Get
            Return strImportPath
        End Get
        Set(ByVal value As String)
            strImportPath = value
        End Set
    End Property
    Public Property ImportFile As String
        Get
            Return strImportFile
        End Get
        Set(ByVal value As String)
            strImportFile = value
        End Set
    End Property
    Public Property ImportMethod As String
        Get
            Return strImportMethod
        End Get
        Set(ByVal value As String)
            strImportMethod = value
        End Set
    End Property
    Public Property GroupList As List(Of clsGroup)
        Get
            Return objGroupList
        End Get
        Set(ByVal value As List(Of clsGroup))
            objGroupList = value
        End Set
    End Property
    Public Property ObjectList As List(Of clsObject)
        Get
            Return objObjectList
        End Get
        Set(ByVal value As List(Of clsObject))
            objObjectList = value
        End Set
    End Property
    Public Property PictureList As List(Of clsPicture)
        Get
            Return objPictureList
        End Get
        Set(ByVal value As List(Of clsPicture))
            objPictureList = value
        End Set
    End Property
    Public Property VideoList As List(Of clsVideo)
        Get
            Return objVideoList
        End Get
        Set(ByVal value As List(Of clsVideo))
            objVideoList = value
        End Set
    End Property
    Public Property MusicList As List(Of clsMusic)
        Get
            Return objMusicList
        End Get
        Set(ByVal value As List(Of clsMusic))
            objMusicList = value
        End Set
    End Property
    Public Property ExtPtnList As List(Of clsExtPtn)
        Get
            Return objExtPtnList
        End Get
        Set(ByVal value As List(Of clsExtPtn))
            objExtPtnList = value
        End Set
    End Property
    Public Property DataAccess As clsDataAccess
        Get
            Return objDataAccess
        End Get
        Set(ByVal value As clsDataAccess)
            objDataAccess = value
        End Set
    End Property

    '****************************************
    ' 引 数：なし
    ' 戻り値：なし
    ' 機 能：コンストラクタ
    ' 備 考：無し
    '****************************************
    Public Sub New()
        Dim dtcImportFile As DataColumn
        Dim dtcFileName As DataColumn
        Dim dtcFolderName As DataColumn
        Dim dtcFolderPath As DataColumn
        Dim dtcExt As DataColumn
        Dim dtcType As DataColumn

        strImportPath = ""
        strImportFile = "0"
        ' By default every file type is imported, using method "1".
        strImportMethod = "1"
        ' Left as Nothing until assigned; ExecImport returns at once while it is Nothing.
        objExtPtnList = Nothing

        dtImportFiles = New DataTable

        'データテーブルスキーマ定義
        dtcImportFile = New DataColumn("全パス")
        dtcFileName = New DataColumn("ファイル名")
        dtcFolderName = New DataColumn("格納フォルダ名")
        dtcFolderPath = New DataColumn("格納フォルダパス")
        dtcExt = New DataColumn("拡張子")
        dtcType = New DataColumn("タイプ")
        'スキーマをデータテーブルに定義
        dtImportFiles.Columns.Add(dtcImportFile)
        dtImportFiles.Columns.Add(dtcFileName)
        dtImportFiles.Columns.Add(dtcFolderName)
        dtImportFiles.Columns.Add(dtcFolderPath)
        dtImportFiles.Columns.Add(dtcExt)
        dtImportFiles.Columns.Add(dtcType)

    End Sub

    '****************************************
    ' 引 数：なし
    ' 戻り値：なし
    ' 機 能：自動取込実行
    ' 備 考：無し
    '****************************************
    Public Sub ExecImport()
        Dim drwOld As DataRow
        Dim drwNew As DataRow
        Dim drwGroup As DataRow
        Dim drwObject As DataRow
        Dim drwPicture As DataRow
        Dim drwVideo As DataRow
        Dim drwMusic As DataRow
        Dim lngGroupId As Long
        Dim lngObjectId As Long
        Dim strFolder As String
        Dim lngTmpGroupId As Long

        '拡張子、タイプ、処理方法リストが未設定なら何もしない
        If objExtPtnList Is Nothing Then
            Exit Sub
        End If

        '一時テーブルクリア
        dtImportFiles.Rows.Clear()

        'フォルダパス設定からファイルリスト取得
        If strImportMethod = "0" Then
            ' Method "0" scans the files inside ImportPath and inside every folder below it, one
            ' folder per SearchFiles call. Any method other than "0" or "1" scans nothing and
            ' reports zero files.
            SearchFiles(strImportPath)
            '配下のすべてのフォルダ毎にファイル検索を呼ぶ
            For Each strFolder In IO.Directory.EnumerateDirectories(strImportPath, "*", IO.SearchOption.AllDirectories)
                SearchFiles(strFolder)
            Next
        ElseIf strImportMethod = "1" Then
            '直下のフォルダを取得
            Dim strDirList As IEnumerable(Of String)
            strDirList = From F In IO.Directory.EnumerateDirectories(strImportPath) _
                                Select F
            '直下の各フォルダ毎にファイル検索を呼ぶ
            For Each strFolder In strDirList
                SearchFiles(strFolder)
            Next
        End If

        '押し上げグループID取得
        Try
            ' Sorting descending and taking the first row yields the maximum plus one; for
            ' example, IDs 3, 7 and 5 give 8. An empty table leaves the value at 1.
            Dim dvGroup As DataView = New DataView(objDataAccess.GroupDataTable)
            Dim orderedListLong As OrderedEnumerableRowCollection(Of DataRow) =
                                      From GRP In dvGroup.ToTable()
                                      Order By GRP.Field(Of Integer)("GROUP_ID") Descending
            lngTmpGroupId = 1
            For Each drwGroup In orderedListLong
                lngTmpGroupId = drwGroup("GROUP_ID") + 1
                Exit For
            Next 'drwGroup

            ' Picks the next object ID the same way, reading OBJECT_ID as Long.
            Dim dvObject As DataView = New DataView(objDataAccess.ObjectDataTable)
            Dim orderedList As OrderedEnumerableRowCollection(Of DataRow) =
                                      From OBJ In dvObject.ToTable()
                                      Order By OBJ.Field(Of Long)("OBJECT_ID") Descending
            lngObjectId = 1
            For Each drwObject In orderedList
                lngObjectId = drwObject("OBJECT_ID") + 1
                Exit For
            Next 'drwObject

            '一時テーブルをソート（ソート順：全パス） ※OBJECT、GROUPテーブル登録に使用
            Dim dvImport As DataView = New DataView(dtImportFiles)
            Dim orderedListImport As OrderedEnumerableRowCollection(Of DataRow) =
                                      From IMP In dvImport.ToTable()
                                      Order By IMP.Field(Of String)("全パス")
            strFolder = ""
            For Each drwOld In orderedListImport
                ' Scanning has fully finished before this loop, so the duplicate checks in
                ' SearchFiles saw only objects that existed before this run.
                If strFolder <> drwOld.Field(Of String)("格納フォルダパス") Then
                    drwNew = objDataAccess.GroupDataTable.NewRow()
                    drwNew("GROUP_ID") = lngTmpGroupId
                    ' Kept so that every object row that follows points at the group most recently
                    ' opened.
                    lngGroupId = lngTmpGroupId
                    lngTmpGroupId += 1
                    drwNew("GROUP_NAME") = drwOld("格納フォルダ名")
                    drwNew("GROUP_DATE") = DateTime.MinValue
                    drwNew("GROUP_CATEGORY_ID1") = 0
                    drwNew("GROUP_CATEGORY_ID2") = 0
                    drwNew("GROUP_MEMO") = ""
                    drwNew("HIDDEN_FLAG") = "0"
                    drwNew("OWNER_ID") = ""
                    ' Every imported group gets parent 0, so the folder nesting is not stored.
                    drwNew("PARENT_GROUP_ID") = 0
                    drwNew("UPDATE_DATE_TIME") = Now().ToString("yyyy/MM/dd HH:mm:ss")

                    objDataAccess.GroupDataTable.Rows.Add(drwNew)

                    strFolder = drwOld.Field(Of String)("格納フォルダパス")
                End If

                drwNew = objDataAccess.ObjectDataTable.NewRow()
                drwNew("OBJECT_ID") = lngObjectId
                ' Files whose extension matched no pattern keep an empty type and get OBJECT_TYPE
                ' "0"; they only arrive here when ImportFile is "0" or another value outside "1"
                ' to "3".
                Select Case drwOld("タイプ")
                    Case "picture"
                        drwNew("OBJECT_TYPE") = "1"
                    Case "video"
                        drwNew("OBJECT_TYPE") = "2"
                    Case "music"
                        drwNew("OBJECT_TYPE") = "3"
                    Case Else
                        drwNew("OBJECT_TYPE") = "0"
                End Select
                drwNew("OBJECT_NAME") = drwOld("ファイル名")
                drwNew("OBJECT_FILE_PATH") = drwOld("全パス")
                drwNew("THUMBNAIL_ANGLE") = 0
                drwNew("THUMBNAIL_DISP_METHOD") = 0
                drwNew("FREE_ITEM_ID") = 0
                drwNew("OBJECT_MEMO") = ""
                drwNew("HIDDEN_FLAG") = "0"
                drwNew("EVAL") = 0
                drwNew("GROUP_ID") = lngGroupId

                objDataAccess.ObjectDataTable.Rows.Add(drwNew)

                ' Each typed object gets exactly one detail row sharing its OBJECT_ID; untyped
                ' objects get none.
                If drwOld("タイプ") = "picture" Then
                    drwPicture = objDataAccess.PictureDataTable.NewRow()
                    drwPicture("OBJECT_ID") = lngObjectId
                    drwPicture("PRINT_COUNT") = 0

                    objDataAccess.PictureDataTable.Rows.Add(drwPicture)
                End If
                If drwOld("タイプ") = "video" Then
                    drwVideo = objDataAccess.VideoDataTable.NewRow()
                    drwVideo("OBJECT_ID") = lngObjectId
                    drwVideo("THUMBNAIL_INFO") = "0"

                    objDataAccess.VideoDataTable.Rows.Add(drwVideo)
                End If
                If drwOld("タイプ") = "music" Then
                    drwMusic = objDataAccess.MusicDataTable.NewRow()
                    drwMusic("OBJECT_ID") = lngObjectId
                    drwMusic("PRE_PLAY_POS") = 0

                    objDataAccess.MusicDataTable.Rows.Add(drwMusic)
                End If

                lngObjectId += 1
            Next 'drwOld
            ' The count is the number of staged rows. If an exception stops the loop early, the
            ' rows already added to the DataAccess tables stay there.
            MsgBox(dtImportFiles.Rows.Count & "件のファイルを取り込みました。", MsgBoxStyle.Information, "自動取込")
        Catch ex As Exception
            MsgBox("自動取込でエラーが発生しました。" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Information, "エラー")
        End Try

    End Sub

    '****************************************
    ' 引 数：対象フォルダパス
    ' 戻り値：なし
    ' 機 能：ファイル検索
    ' 備 考：無し
    '****************************************
    Private Sub SearchFiles(ByVal p_strTargetFolderPath As String)
        Try
            Dim drwNew As DataRow
            Dim blnAddCheck As Boolean
            Dim strFileList As IEnumerable(Of String)
            Dim objExtPtn As clsExtPtn
            Dim drwObject As DataRow

            ' Lists only the files directly inside the given folder; ExecImport supplies one
            ' folder per call.
            strFileList = From F In IO.Directory.EnumerateFiles(p_strTargetFolderPath, "*.*") _
                                Select F
            For Each strFilepath In strFileList
                blnAddCheck = True

                drwNew = dtImportFiles.NewRow()
                drwNew("全パス") = strFilepath
                drwNew("ファイル名") = IO.Path.GetFileNameWithoutExtension(strFilepath)
                ' Takes the last segment of the containing folder's path; ExecImport uses it as
                ' the group name.
                drwNew("格納フォルダ名") = IO.Path.GetFileName(IO.Path.GetDirectoryName(strFilepath))
                drwNew("格納フォルダパス") = IO.Path.GetDirectoryName(strFilepath)
                drwNew("拡張子") = IO.Path.GetExtension(strFilepath)
                drwNew("タイプ") = ""
                '拡張子リストの拡張子がマッチする場合、タイプに値を設定する
                For Each objExtPtn In objExtPtnList.Where(Function(PT) PT.Ext = IO.Path.GetExtension(strFilepath).ToLower())
                    drwNew("タイプ") = objExtPtn.Type
                Next 'objExtPtn

                ' ImportFile "0", or any other value, applies no type filter.
                If strImportFile = "1" Then     '取込ファイル種別：画像
                    If drwNew("タイプ") <> "picture" Then
                        blnAddCheck = False
                    End If
                ElseIf strImportFile = "2" Then '取込ファイル種別：動画
                    If drwNew("タイプ") <> "video" Then
                        blnAddCheck = False
                    End If
                ElseIf strImportFile = "3" Then '取込ファイル種別：音楽
                    If drwNew("タイプ") <> "music" Then
                        blnAddCheck = False
                    End If
                End If

                '取込ファイルパスと一致するファイルがObjectテーブルに登録済なら取込対象外
                For Each drwObject In New DataView(objDataAccess.ObjectDataTable).ToTable().AsEnumerable().
                                        Where(Function(OBJ) OBJ.Field(Of String)("OBJECT_FILE_PATH").ToLower() = CStr(drwNew("全パス")).ToLower())
                    blnAddCheck = False

                Next 'drwObject

                If blnAddCheck = True Then
                    dtImportFiles.Rows.Add(drwNew)
                End If

            Next 'strFilepath
        Catch ex As Exception
            ' An exception ends the scan of this folder only. Files already staged from it are
            ' kept, and ExecImport goes on to the next folder.
            MsgBox("自動取込処理中にエラーが発生しました。取込対象確認中にエラー" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Information, "エラー")
        End Try

    End Sub

End Class
