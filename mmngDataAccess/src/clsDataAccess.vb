' Keeps a media catalogue as twelve in-memory DataTables that mirror the sections of one XML file,
' and moves that data between the file and the tables. The constructor fixes each table's columns,
' types and primary key. ReadData empties the tables, fills them from the file's ITEM elements and
' accepts changes, so rows start Unchanged. Callers then edit the live tables through the
' properties; ModCheckData looks at row states to spot unsaved edits, and Preserve rebuilds the
' whole file from the rows that are not deleted before accepting changes. The file path in
' strXmlPath is shared state, set by ReadData or by Preserve with a path and used by Preserve
' without one.
Imports System.IO

''' <summary>
''' One instance owns one set of tables. Because the properties hand out the table objects
''' themselves rather than copies, edits made by callers show up in each row's RowState, and that
''' state is what ModCheckData reads and what DataPreserve skips deleted rows by.
''' </summary>
Public Class clsDataAccess


    ''' <summary>
    ''' Each table starts empty here and gets its columns and primary key in the constructor; later
    ''' only a property setter replaces the object.
    ''' </summary>
    Private dtGroup As New DataTable                  'グループデータテーブル(mmtouch_info.xml)
    Private dtObject As New DataTable                 'オブジェクトデータテーブル(mmtouch_info.xml)
    Private dtPicture As New DataTable                'ピクチャーデータテーブル(mmtouch_info.xml)
    Private dtVideo As New DataTable                  'ビデオデータテーブル(mmtouch_info.xml)
    Private dtMusic As New DataTable                  'オーディオデータテーブル(mmtouch_info.xml)
    Private dtPlayList As New DataTable               '再生リストデータテーブル(mmtouch_info.xml)
    Private dtAutoImport As New DataTable             'オートインポートデータテーブル(mmtouch_info.xml)
    Private dtCategory As New DataTable               'カテゴリーデータテーブル(mmtouch_info.xml)
    Private dtFreeItem As New DataTable               'フリー項目データテーブル(mmtouch_info.xml)
    Private dtOwner As New DataTable                  '持ち主データテーブル(mmtouch_info.xml)
    Private dtPlayListMst As New DataTable            '再生リストマスタデータテーブル(mmtouch_info.xml)
    Private dtSettings As New DataTable               '設定データテーブル(mmtouch_info.xml)

    ''' <summary>
    ''' ReadData sets this before it checks the file exists, and Preserve(path) sets it before
    ''' saving; Preserve() writes to whatever value was stored last.
    ''' </summary>
    Private strXmlPath As String                      'xmlファイル名
    ''' <summary>
    ''' Only ReadData writes this, and nothing resets it on success, so the text is meaningful only
    ''' right after ReadData returns False.
    ''' </summary>
    Private strErrMessage As String = ""
    ''' <summary>
    ''' Setting this without reading lets Preserve() write the current tables to a new file.
    ''' </summary>
    Public Property XmlPath() As String               'XMLファイル名
        Get
            Return strXmlPath
        End Get
        Set(ByVal Value As String)
            strXmlPath = Value
        End Set
    End Property
    ''' <summary>
    ''' These setters swap the whole table object. ReadData, ModCheckData and DataPreserve then work
    ''' on the new table by the column names defined in New, so a replacement table must have those
    ''' same columns or the next read or save fails in its Catch.
    ''' </summary>
    Public Property GroupDataTable() As DataTable     'グループデータテーブル
        Get
            Return dtGroup
        End Get
        Set(ByVal value As DataTable)
            dtGroup = value
        End Set
    End Property
    Public Property ObjectDataTable() As DataTable    'オブジェクトデータテーブル
        Get
            Return dtObject
        End Get
        Set(ByVal value As DataTable)
            dtObject = value
        End Set
    End Property
    Public Property PictureDataTable() As DataTable    'ピクチャーデータテーブル
        Get
            Return dtPicture
        End Get
        Set(ByVal value As DataTable)
            dtPicture = value
        End Set
    End Property
    Public Property VideoDataTable() As DataTable    'ビデオデータテーブル
        Get
            Return dtVideo
        End Get
        Set(ByVal value As DataTable)
            dtVideo = value
        End Set
    End Property
    Public Property MusicDataTable() As DataTable    'オーディオデータテーブル
        Get
            Return dtMusic
        End Get
        Set(ByVal value As DataTable)
            dtMusic = value
        End Set
    End Property
    Public Property PlayListDataTable() As DataTable    '再生リストデータテーブル
        Get
            Return dtPlayList
        End Get
        Set(ByVal value As DataTable)
            dtPlayList = value
        End Set
    End Property
    Public Property AutoImport() As DataTable           'オートインポートデータテーブル
        Get
            Return dtAutoImport
        End Get
        Set(ByVal value As DataTable)
            dtAutoImport = value
        End Set
    End Property
    Public Property CategoryDataTable() As DataTable    'カテゴリデータテーブル
        Get
            Return dtCategory
        End Get
        Set(ByVal value As DataTable)
            dtCategory = value
        End Set
    End Property
    Public Property FreeItemDataTable() As DataTable    'フリー項目データテーブル
        Get
            Return dtFreeItem
        End Get
        Set(ByVal value As DataTable)
            dtFreeItem = value
        End Set
    End Property
    Public Property OwnerDataTable() As DataTable    '持ち主データテーブル
        Get
            Return dtOwner
        End Get
        Set(ByVal value As DataTable)
            dtOwner = value
        End Set
    End Property
    Public Property SettingsDataTable() As DataTable    '設定データテーブル
        Get
            Return dtSettings
        End Get
        Set(ByVal value As DataTable)
            dtSettings = value
        End Set
    End Property
    ''' <summary>
    ''' Filled only by ReadData; a failed save reports through a message box and leaves this
    ''' unchanged.
    ''' </summary>
    Public ReadOnly Property ErrMessage() As String    'エラーメッセージ
        Get
            Return strErrMessage
        End Get
    End Property

    ''' <summary>
    ''' Builds the schema once per instance. Columns created without a type default to String, so
    ''' values such as HIDDEN_FLAG, OWNER_ID and EVAL are held as text. Setting PrimaryKey makes the
    ''' key columns unique and non-null, so Rows.Add raises a constraint error on a duplicate or
    ''' missing key, which ReadData turns into False.
    ''' </summary>
    Sub New()

        '================================
        'グループデータテーブルの項目設定
        '================================
        Dim colGROUP_ID As New DataColumn("GROUP_ID", Type.GetType("System.Int32"))         'グループID
        Dim colGROUP_NAME As New DataColumn("GROUP_NAME")                                   'グループ名
        ' GROUP_DATE is the only DateTime column; ReadData and DataPreserve both pass it through
        ' RtnDateYYYYMMDD, so the stored value carries no time of day.
        Dim colGROUP_DATE As New DataColumn("GROUP_DATE", Type.GetType("System.DateTime"))  'グループ日付
        Dim colGROUP_CATEGORY_ID1 As New DataColumn("GROUP_CATEGORY_ID1", Type.GetType("System.Int32"))    'カテゴリID1
        Dim colGROUP_CATEGORY_ID2 As New DataColumn("GROUP_CATEGORY_ID2", Type.GetType("System.Int32"))    'カテゴリID2
        Dim colGROUP_MEMO As New DataColumn("GROUP_MEMO")                                   'メモ
        Dim colHIDDEN_FLAG As New DataColumn("HIDDEN_FLAG")                                 '隠しフラグ
        Dim colOWNER_ID As New DataColumn("OWNER_ID")                                       '持ち主ID
        Dim colPARENT_GROUP_ID As New DataColumn("PARENT_GROUP_ID", Type.GetType("System.Int32"))          'グループ番号
        ' Unlike GROUP_DATE this is a String column, so the update stamp is read and written back
        ' as plain text with no date conversion.
        Dim colUPDATE_DATE_TIME As New DataColumn("UPDATE_DATE_TIME")                       'グループ更新日付
        dtGroup.Columns.Add(colGROUP_ID)
        dtGroup.Columns.Add(colGROUP_NAME)
        dtGroup.Columns.Add(colGROUP_DATE)
        dtGroup.Columns.Add(colGROUP_CATEGORY_ID1)
        dtGroup.Columns.Add(colGROUP_CATEGORY_ID2)
        dtGroup.Columns.Add(colGROUP_MEMO)
        dtGroup.Columns.Add(colHIDDEN_FLAG)
        dtGroup.Columns.Add(colOWNER_ID)
        dtGroup.Columns.Add(colPARENT_GROUP_ID)
        dtGroup.Columns.Add(colUPDATE_DATE_TIME)

        Dim PrimaryKeyColumnsG(0) As DataColumn
        PrimaryKeyColumnsG(0) = colGROUP_ID
        ' A one-element array because the key is the single GROUP_ID column; ReadData takes it
        ' from the ITEM's GROUP_ID attribute.
        dtGroup.PrimaryKey = PrimaryKeyColumnsG
        '================================
        'オブジェクトデータテーブルの項目設定
        '================================
        Dim colOBJECT_ID As New DataColumn("OBJECT_ID", Type.GetType("System.Int64"))       'オブジェクトID
        ' OBJECT_ID is Int64 here and in the picture, video and music tables, so those rows match
        ' an object row by the same key value.
        Dim colOBJECT_TYPE As New DataColumn("OBJECT_TYPE", Type.GetType("System.Int32"))   'オブジェクトタイプ
        Dim colOBJECT_NAME As New DataColumn("OBJECT_NAME")                                 'オブジェクト名
        Dim colOBJECT_FILE_PATH As New DataColumn("OBJECT_FILE_PATH")                       'オブジェクトファイルパス
        Dim colTHUMBNAIL_ANGLE As New DataColumn("THUMBNAIL_ANGLE")                         'サムネールアングル
        Dim colTHUMBNAIL_DISP_METHOD As New DataColumn("THUMBNAIL_DISP_METHOD")             'サムネール表示方法
        Dim colFREE_ITEM_ID As New DataColumn("FREE_ITEM_ID")                               'フリー項目ID
        Dim colOBJECT_MEMO As New DataColumn("OBJECT_MEMO")                                 'オブジェクトメモ
        Dim colHIDDEN_FLAG_OB As New DataColumn("HIDDEN_FLAG")                              '隠しフラグ
        Dim colEVAL As New DataColumn("EVAL")                                               '評価
        ' Holds a GROUP_ID value of dtGroup, but no DataRelation joins the two tables, so the link
        ' is by value only and removing a group row leaves its object rows in place.
        Dim colGROUP_ID_OB As New DataColumn("GROUP_ID", Type.GetType("System.Int32"))      'グループ番号
        dtObject.Columns.Add(colOBJECT_ID)
        dtObject.Columns.Add(colOBJECT_TYPE)
        dtObject.Columns.Add(colOBJECT_NAME)
        dtObject.Columns.Add(colOBJECT_FILE_PATH)
        dtObject.Columns.Add(colTHUMBNAIL_ANGLE)
        dtObject.Columns.Add(colTHUMBNAIL_DISP_METHOD)
        dtObject.Columns.Add(colFREE_ITEM_ID)
        dtObject.Columns.Add(colOBJECT_MEMO)
        dtObject.Columns.Add(colHIDDEN_FLAG_OB)
        dtObject.Columns.Add(colEVAL)
        dtObject.Columns.Add(colGROUP_ID_OB)

        Dim PrimaryKeyColumnsO(0) As DataColumn
        PrimaryKeyColumnsO(0) = colOBJECT_ID
        dtObject.PrimaryKey = PrimaryKeyColumnsO
        '================================
        'ピクチャーデータテーブルの項目設定
        '================================
        Dim colP_OBJECT_ID As New DataColumn("OBJECT_ID", Type.GetType("System.Int64"))       'オブジェクトID
        Dim colPRINT_COUNT As New DataColumn("PRINT_COUNT", Type.GetType("System.Int32"))       'プリント回数

        ' One picture row per object, keyed by that object's id; it adds only a print count to the
        ' object row.
        dtPicture.Columns.Add(colP_OBJECT_ID)
        dtPicture.Columns.Add(colPRINT_COUNT)

        Dim PrimaryKeyColumnsP(0) As DataColumn
        PrimaryKeyColumnsP(0) = colP_OBJECT_ID
        dtPicture.PrimaryKey = PrimaryKeyColumnsP
        '================================
        'ビデオデータテーブルの項目設定
        '================================
        Dim colV_OBJECT_ID As New DataColumn("OBJECT_ID", Type.GetType("System.Int64"))       'オブジェクトID
        Dim colTHUMBNAIL_INFO As New DataColumn("THUMBNAIL_INFO")       'サムネール情報

        dtVideo.Columns.Add(colV_OBJECT_ID)
        dtVideo.Columns.Add(colTHUMBNAIL_INFO)

        Dim PrimaryKeyColumnsV(0) As DataColumn
        PrimaryKeyColumnsV(0) = colV_OBJECT_ID
        dtVideo.PrimaryKey = PrimaryKeyColumnsV
        '================================
        'オーディオデータテーブルの項目設定
        '================================
        Dim colM_OBJECT_ID As New DataColumn("OBJECT_ID", Type.GetType("System.Int64"))       'オブジェクトID
        Dim colPRE_PLAY_POS As New DataColumn("PRE_PLAY_POS")       '前回再生位置

        dtMusic.Columns.Add(colM_OBJECT_ID)
        dtMusic.Columns.Add(colPRE_PLAY_POS)

        Dim PrimaryKeyColumnsM(0) As DataColumn
        PrimaryKeyColumnsM(0) = colM_OBJECT_ID
        dtMusic.PrimaryKey = PrimaryKeyColumnsM
        '================================
        '再生リストデータテーブルの項目設定
        '================================
        Dim colPLAY_LIST_ID As New DataColumn("PLAY_LIST_ID", Type.GetType("System.Int32"))     '再生リストID
        Dim colPL_OBJECT_ID As New DataColumn("OBJECT_ID", Type.GetType("System.Int32"))       'オブジェクトID
        Dim colSORT_NO As New DataColumn("SORT_NO", Type.GetType("System.Int32"))               'ソート番号
        dtPlayList.Columns.Add(colPLAY_LIST_ID)
        dtPlayList.Columns.Add(colPL_OBJECT_ID)
        dtPlayList.Columns.Add(colSORT_NO)

        ' Size 1 gives two slots: the playlist key is the pair of list id and object id, so one
        ' object may sit in several lists but only once in each.
        Dim PrimaryKeyColumnsPL(1) As DataColumn
        PrimaryKeyColumnsPL(0) = colPLAY_LIST_ID
        PrimaryKeyColumnsPL(1) = colPL_OBJECT_ID
        dtPlayList.PrimaryKey = PrimaryKeyColumnsPL
        '================================
        '自動インポートデータテーブルの項目設定
        '================================
        Dim colIMPORT_PATH As New DataColumn("IMPORT_PATH")                                 'インポートパス
        ' IMPORT_FILE and IMPORT_METHOD are Int16; DataPreserve writes them through RepNullInt,
        ' which widens them to Integer without loss.
        Dim colIMPORT_FILE As New DataColumn("IMPORT_FILE", Type.GetType("System.Int16"))   'インポートファイル
        Dim colIMPORT_METHOD As New DataColumn("IMPORT_METHOD", Type.GetType("System.Int16"))   'インポート方法
        dtAutoImport.Columns.Add(colIMPORT_PATH)
        dtAutoImport.Columns.Add(colIMPORT_FILE)
        dtAutoImport.Columns.Add(colIMPORT_METHOD)

        Dim PrimaryKeyColumnsAI(0) As DataColumn
        ' One row per import path; string keys compare under the table's CaseSensitive setting,
        ' which is off by default for a standalone DataTable, so two paths differing only in case
        ' collide.
        PrimaryKeyColumnsAI(0) = colIMPORT_PATH
        dtAutoImport.PrimaryKey = PrimaryKeyColumnsAI
        '================================
        'カテゴリーデータテーブルの項目設定
        '================================
        Dim colGROUP_CATEGORY_KIND As New DataColumn("GROUP_CATEGORY_KIND")                   'カテゴリ種別
        Dim colGROUP_CATEGORY_ID As New DataColumn("GROUP_CATEGORY_ID", Type.GetType("System.Int32"))                   'カテゴリID
        Dim colGROUP_CATEGORY_NAME As New DataColumn("GROUP_CATEGORY_NAME")                   'カテゴリ名
        Dim colSORT_NO_C As New DataColumn("SORT_NO", Type.GetType("System.Int32"))           'ソート番号
        dtCategory.Columns.Add(colGROUP_CATEGORY_KIND)
        dtCategory.Columns.Add(colGROUP_CATEGORY_ID)
        dtCategory.Columns.Add(colGROUP_CATEGORY_NAME)
        dtCategory.Columns.Add(colSORT_NO_C)

        ' Keyed by kind and id together, so the same GROUP_CATEGORY_ID may appear once under each
        ' kind.
        Dim PrimaryKeyColumnsC(1) As DataColumn
        PrimaryKeyColumnsC(0) = colGROUP_CATEGORY_KIND
        PrimaryKeyColumnsC(1) = colGROUP_CATEGORY_ID
        dtCategory.PrimaryKey = PrimaryKeyColumnsC

        '================================
        'フリー項目データテーブルの項目設定
        '================================
        Dim colFREE_ITEM_ID_F As New DataColumn("FREE_ITEM_ID", Type.GetType("System.Int32"))  'フリー項目ID
        Dim colFREE_ITEM_NAME As New DataColumn("FREE_ITEM_NAME")                             'フリー項目名
        Dim colSORT_NO_F As New DataColumn("SORT_NO", Type.GetType("System.Int32"))           'ソート番号
        dtFreeItem.Columns.Add(colFREE_ITEM_ID_F)
        dtFreeItem.Columns.Add(colFREE_ITEM_NAME)
        dtFreeItem.Columns.Add(colSORT_NO_F)

        Dim PrimaryKeyColumnsF(0) As DataColumn
        PrimaryKeyColumnsF(0) = colFREE_ITEM_ID_F
        dtFreeItem.PrimaryKey = PrimaryKeyColumnsF
        '================================
        '持ち主データテーブルの項目設定
        '================================
        Dim colOWNER_ID_O As New DataColumn("OWNER_ID")                                           '持ち主ID
        Dim colOWNER_NAME As New DataColumn("OWNER_NAME")                                         '持ち主名
        Dim colSORT_NO_O As New DataColumn("SORT_NO", Type.GetType("System.Int32"))                    'ソート順
        ' OWNER_ID is a String column here and in dtGroup, so owners are matched by text.
        dtOwner.Columns.Add(colOWNER_ID_O)
        dtOwner.Columns.Add(colOWNER_NAME)
        dtOwner.Columns.Add(colSORT_NO_O)

        Dim PrimaryKeyColumnsOW(0) As DataColumn
        PrimaryKeyColumnsOW(0) = colOWNER_ID_O
        dtOwner.PrimaryKey = PrimaryKeyColumnsOW
        '================================
        '再生リスト　マスタデータテーブルの項目設定
        '================================
        Dim colPLAY_LIST_ID_M As New DataColumn("PLAY_LIST_ID", Type.GetType("System.Int32"))     '再生リストID
        Dim colPLAY_LIST_NAME As New DataColumn("PLAY_LIST_NAME")         '再生リスト名
        Dim colSORT_NO_pl As New DataColumn("SORT_NO", Type.GetType("System.Int32"))                    'ソート順
        dtPlayListMst.Columns.Add(colPLAY_LIST_ID_M)
        dtPlayListMst.Columns.Add(colPLAY_LIST_NAME)
        dtPlayListMst.Columns.Add(colSORT_NO_pl)

        ' The playlist master keys names by PLAY_LIST_ID, the same value used in the first key
        ' column of dtPlayList.
        Dim PrimaryKeyColumnsPM(0) As DataColumn
        PrimaryKeyColumnsPM(0) = colPLAY_LIST_ID_M
        dtPlayListMst.PrimaryKey = PrimaryKeyColumnsPM

        '================================
        '設定データテーブルの項目設定
        '================================
        Dim colSET_KEY As New DataColumn("SET_KEY")                                               '設定キー
        Dim colSET_VALUE As New DataColumn("SET_VALUE")                                         '設定値
        dtSettings.Columns.Add(colSET_KEY)
        dtSettings.Columns.Add(colSET_VALUE)

        Dim PrimaryKeyColumnsS(0) As DataColumn
        PrimaryKeyColumnsS(0) = colSET_KEY
        dtSettings.PrimaryKey = PrimaryKeyColumnsS
    End Sub

    ''' <summary>
    '''指定されたXMLファイルをロードして各DataTableを作成します
    ''' </summary>
    ''' <param name="p_strXmlPath">XMLファイル名</param>
    Public Function ReadData(ByVal p_strXmlPath As String) As Boolean


        'XMLデータの読み込み
        Dim l_resRow As DataRow
        Dim l_xeMain As XElement

        ' The path is stored before any check, so even a read that fails changes where Preserve()
        ' will write.
        strXmlPath = p_strXmlPath
        'データテーブルがある場合はクリアする
        dtGroup.Rows.Clear()
        dtObject.Rows.Clear()
        dtPicture.Rows.Clear()
        dtVideo.Rows.Clear()
        dtMusic.Rows.Clear()
        dtPlayList.Clear()
        dtAutoImport.Clear()
        dtCategory.Rows.Clear()
        dtFreeItem.Rows.Clear()
        dtOwner.Rows.Clear()
        dtPlayListMst.Rows.Clear()
        dtSettings.Rows.Clear()
        'XMLファイルの確認
        If Not File.Exists(strXmlPath) Then                          '該当ファイルがない場合は処理を終了
            strErrMessage = "データファイルが存在しません。"
            Return False
        End If
        Try
            ' Loads the whole document at once; malformed XML throws here and becomes a read error
            ' message.
            l_xeMain = XElement.Load(strXmlPath)
        Catch ex1 As Exception
            strErrMessage = "データファイル読み込み時にエラーが発生しました。" & ex1.Message
            Return False
        End Try

        ' One Try covers all twelve sections, so an error in a later section stops the load while
        ' earlier sections stay filled and accepted.
        Try
            ' ＩＴＥＭの値を XElementオブジェクトに設定します
            Dim xml1 As IEnumerable(Of XElement) = _
                From GR In l_xeMain.<GROUP>.<ITEM> _
                Select GR
            ' l_xeMain is the root element, so this walks root/GROUP/ITEM without checking the
            ' root's name; a missing GROUP section gives an empty sequence and no rows.
            For Each GR As XElement In xml1
                l_resRow = dtGroup.NewRow
                ' The attribute text is converted by the Int32 column; text that is not an integer
                ' throws and the Catch returns False.
                l_resRow("GROUP_ID") = GR.@GROUP_ID
                l_resRow("GROUP_NAME") = GR.<GROUP_NAME>.Value
                ' RtnDateYYYYMMDD drops the time; a missing or unparsable date gives Date's
                ' default value, not a null.
                l_resRow("GROUP_DATE") = RtnDateYYYYMMDD(GR.<GROUP_DATE>.Value)
                ' DataPreserve writes 0 for a null category ID, so saved files reload cleanly; an
                ' empty element here would not convert to Int32 and would fail the load.
                l_resRow("GROUP_CATEGORY_ID1") = GR.<GROUP_CATEGORY_ID1>.Value
                l_resRow("GROUP_CATEGORY_ID2") = GR.<GROUP_CATEGORY_ID2>.Value
                l_resRow("GROUP_MEMO") = GR.<GROUP_MEMO>.Value
                l_resRow("HIDDEN_FLAG") = GR.<HIDDEN_FLAG>.Value
                l_resRow("OWNER_ID") = GR.<OWNER_ID>.Value
                l_resRow("PARENT_GROUP_ID") = GR.<PARENT_GROUP_ID>.Value
                l_resRow("UPDATE_DATE_TIME") = GR.<UPDATE_DATE_TIME>.Value

                ' Rows.Add enforces the primary key, so two ITEMs with the same GROUP_ID raise a
                ' constraint error and the read returns False.
                dtGroup.Rows.Add(l_resRow)
            Next
            ' Marks the loaded rows Unchanged, so ModCheckData reports only edits made after the
            ' load.
            dtGroup.AcceptChanges()

            ' オブジェクトの値を XElementオブジェクトに設定します
            Dim xmlOb As IEnumerable(Of XElement) = _
                From OB In l_xeMain.<OBJECT>.<ITEM> _
                Select OB
            For Each OB As XElement In xmlOb
                l_resRow = dtObject.NewRow
                ' Converted by the Int64 column, so object ids beyond the Int32 range load here.
                l_resRow("OBJECT_ID") = OB.@OBJECT_ID
                l_resRow("OBJECT_TYPE") = OB.<OBJECT_TYPE>.Value
                l_resRow("OBJECT_NAME") = OB.<OBJECT_NAME>.Value
                l_resRow("OBJECT_FILE_PATH") = OB.<OBJECT_FILE_PATH>.Value
                l_resRow("THUMBNAIL_ANGLE") = OB.<THUMBNAIL_ANGLE>.Value
                l_resRow("THUMBNAIL_DISP_METHOD") = OB.<THUMBNAIL_DISP_METHOD>.Value
                l_resRow("FREE_ITEM_ID") = OB.<FREE_ITEM_ID>.Value
                l_resRow("OBJECT_MEMO") = OB.<OBJECT_MEMO>.Value
                l_resRow("HIDDEN_FLAG") = OB.<HIDDEN_FLAG>.Value
                l_resRow("EVAL") = OB.<EVAL>.Value
                l_resRow("GROUP_ID") = OB.<GROUP_ID>.Value
                dtObject.Rows.Add(l_resRow)
            Next
            dtObject.AcceptChanges()

            ' ピクチャーの値を XElementオブジェクトに設定します
            Dim xmlPC As IEnumerable(Of XElement) = _
                From OB In l_xeMain.<PICTURE>.<ITEM> _
                Select OB
            For Each OB As XElement In xmlPC
                l_resRow = dtPicture.NewRow
                ' Picture, video and music rows take their key from an OBJECT_ID attribute,
                ' matching how DataPreserve writes them.
                l_resRow("OBJECT_ID") = OB.@OBJECT_ID
                l_resRow("PRINT_COUNT") = OB.<PRINT_COUNT>.Value
                dtPicture.Rows.Add(l_resRow)
            Next
            dtPicture.AcceptChanges()

            ' ビデオの値を XElementオブジェクトに設定します
            Dim xmlMS As IEnumerable(Of XElement) = _
                From OB In l_xeMain.<VIDEO>.<ITEM> _
                Select OB
            For Each OB As XElement In xmlMS
                l_resRow = dtVideo.NewRow
                l_resRow("OBJECT_ID") = OB.@OBJECT_ID
                l_resRow("THUMBNAIL_INFO") = OB.<THUMBNAIL_INFO>.Value
                dtVideo.Rows.Add(l_resRow)
            Next
            dtVideo.AcceptChanges()
            ' オーディオの値を XElementオブジェクトに設定します
            Dim xmlMSC As IEnumerable(Of XElement) = _
                From MSC In l_xeMain.<MUSIC>.<ITEM> _
                Select MSC
            For Each MSC As XElement In xmlMSC
                l_resRow = dtMusic.NewRow
                l_resRow("OBJECT_ID") = MSC.@OBJECT_ID
                l_resRow("PRE_PLAY_POS") = MSC.<PRE_PLAY_POS>.Value
                dtMusic.Rows.Add(l_resRow)
            Next
            dtMusic.AcceptChanges()
            ' 再生リストの値を XElementオブジェクトに設定します
            Dim xmlPL As IEnumerable(Of XElement) = _
                From PL In l_xeMain.<PLAY_LIST>.<ITEM> _
                Select PL
            For Each PL As XElement In xmlPL
                l_resRow = dtPlayList.NewRow
                ' Both key values come from attributes and together must be unique in the table.
                l_resRow("PLAY_LIST_ID") = PL.@PLAY_LIST_ID
                l_resRow("OBJECT_ID") = PL.@OBJECT_ID
                l_resRow("SORT_NO") = PL.<SORT_NO>.Value
                dtPlayList.Rows.Add(l_resRow)
            Next
            dtPlayList.AcceptChanges()
            ' 自動インポートの値を XElementオブジェクトに設定します
            Dim xmlAI As IEnumerable(Of XElement) = _
                From AI In l_xeMain.<AUTO_IMPORT>.<ITEM> _
                Select AI
            For Each AI As XElement In xmlAI
                l_resRow = dtAutoImport.NewRow
                ' The import path is the key and comes from an attribute, the two Int16 settings
                ' from child elements.
                l_resRow("IMPORT_PATH") = AI.@IMPORT_PATH
                l_resRow("IMPORT_FILE") = AI.<IMPORT_FILE>.Value
                l_resRow("IMPORT_METHOD") = AI.<IMPORT_METHOD>.Value
                dtAutoImport.Rows.Add(l_resRow)
            Next
            dtAutoImport.AcceptChanges()
            ' カテゴリーの値を XElementオブジェクトに設定します
            Dim xmlCA As IEnumerable(Of XElement) = _
                From OB In l_xeMain.<CATEGORY>.<ITEM> _
                Select OB
            For Each OB As XElement In xmlCA
                l_resRow = dtCategory.NewRow
                ' Kind and id together form the key; both are attributes, as DataPreserve writes
                ' them.
                l_resRow("GROUP_CATEGORY_KIND") = OB.@GROUP_CATEGORY_KIND
                l_resRow("GROUP_CATEGORY_ID") = OB.@GROUP_CATEGORY_ID
                l_resRow("GROUP_CATEGORY_NAME") = OB.<GROUP_CATEGORY_NAME>.Value
                l_resRow("SORT_NO") = OB.<SORT_NO>.Value
                dtCategory.Rows.Add(l_resRow)
            Next
            dtCategory.AcceptChanges()
            ' フリー項目の値を XElementオブジェクトに設定します
            Dim xmlFR As IEnumerable(Of XElement) = _
                From OB In l_xeMain.<FREE_ITEM>.<ITEM> _
                Select OB
            For Each OB As XElement In xmlFR
                l_resRow = dtFreeItem.NewRow
                l_resRow("FREE_ITEM_ID") = OB.@FREE_ITEM_ID
                l_resRow("FREE_ITEM_NAME") = OB.<FREE_ITEM_NAME>.Value
                l_resRow("SORT_NO") = OB.<SORT_NO>.Value
                dtFreeItem.Rows.Add(l_resRow)
            Next
            dtFreeItem.AcceptChanges()
            ' 持ち主の値を XElementオブジェクトに設定します
            Dim xmlOW As IEnumerable(Of XElement) = _
                From OB In l_xeMain.<OWNER>.<ITEM> _
                Select OB
            For Each OB As XElement In xmlOW
                l_resRow = dtOwner.NewRow
                ' OWNER_ID is stored as text, as in dtGroup.
                l_resRow("OWNER_ID") = OB.@OWNER_ID
                l_resRow("OWNER_NAME") = OB.<OWNER_NAME>.Value
                l_resRow("SORT_NO") = OB.<SORT_NO>.Value
                dtOwner.Rows.Add(l_resRow)
            Next
            dtOwner.AcceptChanges()
            ' 再生リストマスタの値を XElementオブジェクトに設定します
            Dim xmlPLM As IEnumerable(Of XElement) = _
                From OB In l_xeMain.<PLAY_LIST_MASTER>.<ITEM> _
                Select OB
            For Each OB As XElement In xmlPLM
                l_resRow = dtPlayListMst.NewRow
                l_resRow("PLAY_LIST_ID") = OB.@PLAY_LIST_ID
                l_resRow("PLAY_LIST_NAME") = OB.<PLAY_LIST_NAME>.Value
                l_resRow("SORT_NO") = OB.<SORT_NO>.Value
                dtPlayListMst.Rows.Add(l_resRow)
            Next
            dtPlayListMst.AcceptChanges()
            ' 設定の値を XElementオブジェクトに設定します
            Dim xmlSE As IEnumerable(Of XElement) = _
                From OB In l_xeMain.<SETTINGS>.<ITEM> _
                Select OB
            For Each OB As XElement In xmlSE
                l_resRow = dtSettings.NewRow
                ' Each ITEM gives one setting; a repeated SET_KEY fails the load on the primary
                ' key.
                l_resRow("SET_KEY") = OB.@SET_KEY
                l_resRow("SET_VALUE") = OB.<SET_VALUE>.Value
                dtSettings.Rows.Add(l_resRow)
            Next
            dtSettings.AcceptChanges()

        Catch ex2 As Exception
            ' The fixed prefix says parsing failed, and the exception's own message follows it.
            strErrMessage = "データファイルを解析中にエラーが発生しました。" & ex2.Message
            Return False
        End Try
        ' True only after all twelve sections are loaded and accepted.
        Return True
    End Function

    ''' <summary>
    ''' テーブル更新チェック
    ''' </summary>
    Public Function ModCheckData() As Boolean

        'データファイルの更新チェック
        For Each dr As DataRow In dtGroup.Rows
            ' Any state other than Unchanged (Added, Modified or Deleted) counts as unsaved; the
            ' first such row returns True without looking further.
            If dr.RowState <> DataRowState.Unchanged Then
                Return True
            End If
        Next

        For Each dr As DataRow In dtObject.Rows
            If dr.RowState <> DataRowState.Unchanged Then
                Return True
            End If
        Next

        For Each dr As DataRow In dtPicture.Rows
            If dr.RowState <> DataRowState.Unchanged Then
                Return True
            End If
        Next

        For Each dr As DataRow In dtVideo.Rows
            If dr.RowState <> DataRowState.Unchanged Then
                Return True
            End If
        Next

        For Each dr As DataRow In dtMusic.Rows
            If dr.RowState <> DataRowState.Unchanged Then
                Return True
            End If
        Next

        For Each dr As DataRow In dtPlayList.Rows
            If dr.RowState <> DataRowState.Unchanged Then
                Return True
            End If
        Next


        For Each dr As DataRow In dtAutoImport.Rows
            If dr.RowState <> DataRowState.Unchanged Then
                Return True
            End If
        Next

        For Each dr As DataRow In dtSettings.Rows
            If dr.RowState <> DataRowState.Unchanged Then
                Return True
            End If
        Next

        For Each dr As DataRow In dtCategory.Rows
            If dr.RowState <> DataRowState.Unchanged Then
                Return True
            End If
        Next

        For Each dr As DataRow In dtFreeItem.Rows
            If dr.RowState <> DataRowState.Unchanged Then
                Return True
            End If
        Next

        For Each dr As DataRow In dtOwner.Rows
            If dr.RowState <> DataRowState.Unchanged Then
                Return True
            End If
        Next

        ' Reached right after ReadData or a successful Preserve, when the checked tables hold only
        ' Unchanged rows.
        Return False
    End Function
    ''' <summary>
    ''' データベースの現在作成されている情報でXMLファイルを更新する
    ''' </summary>
    Public Function Preserve() As Short
        Dim ret As Short
        ' Inverts the result code: DataPreserve's 0 for success becomes 1 and its -1 becomes 0, so
        ' callers test for 1.
        ret = DataPreserve()
        Select Case ret
            Case 0
                Return 1
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' データベースの現在作成されている情報でXMLファイルを更新する
    ''' </summary>
    Public Function Preserve(ByVal p_strXmlPath As String) As Short
        Dim ret As Short
        ' The new path is kept before saving, so later Preserve() calls use it even if this save
        ' fails.
        strXmlPath = p_strXmlPath
        ret = DataPreserve()
        Select Case ret
            Case 0
                Return 1
            Case Else
                Return 0
        End Select

    End Function

    ''' <summary>
    ''' データベースの現在作成されている情報でXMLファイルを更新する
    ''' </summary>
    Private Function DataPreserve() As Short

        ' The whole document is built in memory first, so a failure while building leaves the file
        ' on disk untouched.
        Dim doc As XDocument = New XDocument()
        ' Version 1.0, UTF-8, and Nothing for standalone, which leaves that attribute out.
        doc.Declaration = New XDeclaration("1.0", "utf-8", Nothing)
        Try
            'Groupsテーブルの格納
            Dim doc_root As XElement = New XElement("ROOT")
            ' Each of the twelve sections is added under ROOT even when its table is empty, so a
            ' saved file always contains every section ReadData looks for.
            doc.Add(doc_root)

            Dim doc_elem As XElement = New XElement("GROUP")
            doc_root.Add(doc_elem)
            For i As Integer = 0 To dtGroup.Rows.Count - 1
                ' Deleted rows are skipped because reading their current values throws; they leave
                ' the table only at AcceptChanges after a successful write.
                If dtGroup.Rows(i).RowState <> DataRowState.Deleted Then
                    Dim item_elem As XElement = New XElement("ITEM")
                    ' Key columns go out as attributes and the rest as child elements, the same
                    ' split ReadData reads back with @ and <> access.
                    item_elem.Add(New XAttribute("GROUP_ID", dtGroup.Rows(i)("GROUP_ID")))
                    Dim GROUP_NAME As XElement = New XElement("GROUP_NAME")
                    GROUP_NAME.Add(RepNullStr(dtGroup.Rows(i)("GROUP_NAME"), ""))
                    item_elem.Add(GROUP_NAME)
                    Dim GROUP_DATE As XElement = New XElement("GROUP_DATE")
                    ' A null GROUP_DATE goes out as Date's default value rather than an empty
                    ' element.
                    GROUP_DATE.Add(RtnDateYYYYMMDD(dtGroup.Rows(i)("GROUP_DATE")))
                    item_elem.Add(GROUP_DATE)
                    Dim GROUP_CATEGORY_ID1 As XElement = New XElement("GROUP_CATEGORY_ID1")
                    ' 0 replaces a null category ID so the Int32 column can reload it.
                    GROUP_CATEGORY_ID1.Add(RepNullStr(dtGroup.Rows(i)("GROUP_CATEGORY_ID1"), "0"))
                    item_elem.Add(GROUP_CATEGORY_ID1)
                    Dim GROUP_CATEGORY_ID2 As XElement = New XElement("GROUP_CATEGORY_ID2")
                    GROUP_CATEGORY_ID2.Add(RepNullStr(dtGroup.Rows(i)("GROUP_CATEGORY_ID2"), "0"))
                    item_elem.Add(GROUP_CATEGORY_ID2)
                    Dim GROUP_MEMO As XElement = New XElement("GROUP_MEMO")
                    ' GROUP_MEMO, OWNER_ID, PARENT_GROUP_ID and UPDATE_DATE_TIME are written as
                    ' stored, with no replacement value.
                    GROUP_MEMO.Add(dtGroup.Rows(i)("GROUP_MEMO"))
                    item_elem.Add(GROUP_MEMO)
                    Dim HIDDEN_FLAG As XElement = New XElement("HIDDEN_FLAG")
                    HIDDEN_FLAG.Add(RepNullStr(dtGroup.Rows(i)("HIDDEN_FLAG"), "0"))
                    item_elem.Add(HIDDEN_FLAG)
                    Dim OWNER_ID As XElement = New XElement("OWNER_ID")
                    OWNER_ID.Add(dtGroup.Rows(i)("OWNER_ID"))
                    item_elem.Add(OWNER_ID)
                    Dim PARENT_GROUP_ID As XElement = New XElement("PARENT_GROUP_ID")
                    PARENT_GROUP_ID.Add(dtGroup.Rows(i)("PARENT_GROUP_ID"))
                    item_elem.Add(PARENT_GROUP_ID)
                    Dim UPDATE_DATE_TIME As XElement = New XElement("UPDATE_DATE_TIME")
                    UPDATE_DATE_TIME.Add(dtGroup.Rows(i)("UPDATE_DATE_TIME"))
                    item_elem.Add(UPDATE_DATE_TIME)
                    doc_elem.Add(item_elem)
                End If
            Next

            'Objectテーブルの格納
            doc_elem = New XElement("OBJECT")
            doc_root.Add(doc_elem)
            For i As Integer = 0 To dtObject.Rows.Count - 1
                If dtObject.Rows(i).RowState <> DataRowState.Deleted Then
                    Dim item_elem As XElement = New XElement("ITEM")
                    ' The Int64 key is written as its number text.
                    item_elem.Add(New XAttribute("OBJECT_ID", dtObject.Rows(i)("OBJECT_ID")))
                    Dim OBJECT_TYPE As XElement = New XElement("OBJECT_TYPE")
                    ' RepNullInt returns Integer, so every value saved through it must fit in Int32.
                    OBJECT_TYPE.Add(RepNullInt(dtObject.Rows(i)("OBJECT_TYPE"), 0))
                    item_elem.Add(OBJECT_TYPE)
                    Dim OBJECT_NAME As XElement = New XElement("OBJECT_NAME")
                    OBJECT_NAME.Add(RepNullStr(dtObject.Rows(i)("OBJECT_NAME"), ""))
                    item_elem.Add(OBJECT_NAME)
                    Dim OBJECT_FILE_PATH As XElement = New XElement("OBJECT_FILE_PATH")
                    OBJECT_FILE_PATH.Add(RepNullStr(dtObject.Rows(i)("OBJECT_FILE_PATH"), ""))
                    item_elem.Add(OBJECT_FILE_PATH)
                    Dim THUMBNAIL_ANGLE As XElement = New XElement("THUMBNAIL_ANGLE")
                    THUMBNAIL_ANGLE.Add(RepNullInt(dtObject.Rows(i)("THUMBNAIL_ANGLE"), 0))
                    item_elem.Add(THUMBNAIL_ANGLE)
                    Dim THUMBNAIL_DISP_METHOD As XElement = New XElement("THUMBNAIL_DISP_METHOD")
                    ' With "0" as the replacement a null becomes "0" but an empty string stays
                    ' empty, as RepNullStr keeps empty values when the replacement is numeric.
                    THUMBNAIL_DISP_METHOD.Add(RepNullStr(dtObject.Rows(i)("THUMBNAIL_DISP_METHOD"), "0"))
                    item_elem.Add(THUMBNAIL_DISP_METHOD)
                    Dim FREE_ITEM_ID As XElement = New XElement("FREE_ITEM_ID")
                    FREE_ITEM_ID.Add(RepNullInt(dtObject.Rows(i)("FREE_ITEM_ID"), 0))
                    item_elem.Add(FREE_ITEM_ID)
                    Dim OBJECT_MEMO As XElement = New XElement("OBJECT_MEMO")
                    OBJECT_MEMO.Add(RepNullStr(dtObject.Rows(i)("OBJECT_MEMO"), ""))
                    item_elem.Add(OBJECT_MEMO)
                    Dim HIDDEN_FLAG As XElement = New XElement("HIDDEN_FLAG")
                    HIDDEN_FLAG.Add(RepNullStr(dtObject.Rows(i)("HIDDEN_FLAG"), "0"))
                    item_elem.Add(HIDDEN_FLAG)
                    Dim EVAL As XElement = New XElement("EVAL")
                    EVAL.Add(RepNullInt(dtObject.Rows(i)("EVAL"), 0))
                    item_elem.Add(EVAL)
                    Dim GROUP_ID As XElement = New XElement("GROUP_ID")
                    GROUP_ID.Add(dtObject.Rows(i)("GROUP_ID"))
                    item_elem.Add(GROUP_ID)
                    doc_elem.Add(item_elem)
                End If
            Next

            'Pictureテーブルの格納
            doc_elem = New XElement("PICTURE")
            doc_root.Add(doc_elem)
            For i As Integer = 0 To dtPicture.Rows.Count - 1
                If dtPicture.Rows(i).RowState <> DataRowState.Deleted Then
                    Dim item_elem As XElement = New XElement("ITEM")
                    item_elem.Add(New XAttribute("OBJECT_ID", dtPicture.Rows(i)("OBJECT_ID")))
                    Dim PRINT_COUNT As XElement = New XElement("PRINT_COUNT")
                    PRINT_COUNT.Add(RepNullInt(dtPicture.Rows(i)("PRINT_COUNT"), 0))
                    item_elem.Add(PRINT_COUNT)
                    doc_elem.Add(item_elem)
                End If
            Next

            'Videoテーブルの格納
            doc_elem = New XElement("VIDEO")
            doc_root.Add(doc_elem)
            For i As Integer = 0 To dtVideo.Rows.Count - 1
                If dtVideo.Rows(i).RowState <> DataRowState.Deleted Then
                    Dim item_elem As XElement = New XElement("ITEM")
                    item_elem.Add(New XAttribute("OBJECT_ID", dtVideo.Rows(i)("OBJECT_ID")))
                    Dim THUMBNAIL_INFO As XElement = New XElement("THUMBNAIL_INFO")
                    ' Same rule as THUMBNAIL_DISP_METHOD: a null becomes "0", an empty string
                    ' stays empty.
                    THUMBNAIL_INFO.Add(RepNullStr(dtVideo.Rows(i)("THUMBNAIL_INFO"), "0"))
                    item_elem.Add(THUMBNAIL_INFO)
                    doc_elem.Add(item_elem)
                End If
            Next

            'Musicテーブルの格納
            doc_elem = New XElement("MUSIC")
            doc_root.Add(doc_elem)
            For i As Integer = 0 To dtMusic.Rows.Count - 1
                If dtMusic.Rows(i).RowState <> DataRowState.Deleted Then
                    Dim item_elem As XElement = New XElement("ITEM")
                    item_elem.Add(New XAttribute("OBJECT_ID", dtMusic.Rows(i)("OBJECT_ID")))
                    Dim PRE_PLAY_POS As XElement = New XElement("PRE_PLAY_POS")
                    ' PRE_PLAY_POS is a String column but is saved as Integer.
                    PRE_PLAY_POS.Add(RepNullInt(dtMusic.Rows(i)("PRE_PLAY_POS"), 0))
                    item_elem.Add(PRE_PLAY_POS)
                    doc_elem.Add(item_elem)
                End If
            Next

            'Playlistテーブルの格納
            doc_elem = New XElement("PLAY_LIST")
            doc_root.Add(doc_elem)
            For i As Integer = 0 To dtPlayList.Rows.Count - 1
                If dtPlayList.Rows(i).RowState <> DataRowState.Deleted Then
                    Dim item_elem As XElement = New XElement("ITEM")
                    ' Both parts of the composite key are written as attributes so the row reloads
                    ' under the same key pair.
                    item_elem.Add(New XAttribute("PLAY_LIST_ID", dtPlayList.Rows(i)("PLAY_LIST_ID")))
                    item_elem.Add(New XAttribute("OBJECT_ID", dtPlayList.Rows(i)("OBJECT_ID")))
                    Dim SORT_NO As XElement = New XElement("SORT_NO")
                    SORT_NO.Add(RepNullInt(dtPlayList.Rows(i)("SORT_NO"), 0))
                    item_elem.Add(SORT_NO)
                    doc_elem.Add(item_elem)
                End If
            Next

            'AutoImportテーブルの格納
            doc_elem = New XElement("AUTO_IMPORT")
            doc_root.Add(doc_elem)
            For i As Integer = 0 To dtAutoImport.Rows.Count - 1
                If dtAutoImport.Rows(i).RowState <> DataRowState.Deleted Then
                    Dim item_elem As XElement = New XElement("ITEM")
                    item_elem.Add(New XAttribute("IMPORT_PATH", dtAutoImport.Rows(i)("IMPORT_PATH")))
                    Dim IMPORT_FILE As XElement = New XElement("IMPORT_FILE")
                    ' Int16 values pass through RepNullInt unchanged in value; a null becomes 0.
                    IMPORT_FILE.Add(RepNullInt(dtAutoImport.Rows(i)("IMPORT_FILE"), 0))
                    item_elem.Add(IMPORT_FILE)
                    Dim IMPORT_METHOD As XElement = New XElement("IMPORT_METHOD")
                    IMPORT_METHOD.Add(RepNullInt(dtAutoImport.Rows(i)("IMPORT_METHOD"), 0))
                    item_elem.Add(IMPORT_METHOD)
                    doc_elem.Add(item_elem)
                End If
            Next

            'Categoryテーブルの格納
            doc_elem = New XElement("CATEGORY")
            doc_root.Add(doc_elem)
            For i As Integer = 0 To dtCategory.Rows.Count - 1
                If dtCategory.Rows(i).RowState <> DataRowState.Deleted Then
                    Dim item_elem As XElement = New XElement("ITEM")
                    ' Both category key parts become attributes, matching ReadData.
                    item_elem.Add(New XAttribute("GROUP_CATEGORY_KIND", dtCategory.Rows(i)("GROUP_CATEGORY_KIND")))
                    item_elem.Add(New XAttribute("GROUP_CATEGORY_ID", dtCategory.Rows(i)("GROUP_CATEGORY_ID")))

                    Dim GROUP_CATEGORY_NAME As XElement = New XElement("GROUP_CATEGORY_NAME")
                    GROUP_CATEGORY_NAME.Add(RepNullStr(dtCategory.Rows(i)("GROUP_CATEGORY_NAME"), ""))
                    item_elem.Add(GROUP_CATEGORY_NAME)

                    Dim SORT_NO As XElement = New XElement("SORT_NO")
                    SORT_NO.Add(RepNullInt(dtCategory.Rows(i)("SORT_NO"), 0))
                    item_elem.Add(SORT_NO)

                    doc_elem.Add(item_elem)
                End If
            Next

            'FreeItemテーブルの格納
            doc_elem = New XElement("FREE_ITEM")
            doc_root.Add(doc_elem)
            For i As Integer = 0 To dtFreeItem.Rows.Count - 1
                If dtFreeItem.Rows(i).RowState <> DataRowState.Deleted Then
                    Dim item_elem As XElement = New XElement("ITEM")
                    item_elem.Add(New XAttribute("FREE_ITEM_ID", dtFreeItem.Rows(i)("FREE_ITEM_ID")))
                    Dim FREE_ITEM_NAME As XElement = New XElement("FREE_ITEM_NAME")
                    FREE_ITEM_NAME.Add(RepNullStr(dtFreeItem.Rows(i)("FREE_ITEM_NAME"), ""))
                    item_elem.Add(FREE_ITEM_NAME)
                    Dim SORT_NO As XElement = New XElement("SORT_NO")
                    SORT_NO.Add(RepNullInt(dtFreeItem.Rows(i)("SORT_NO"), 0))
                    item_elem.Add(SORT_NO)
                    doc_elem.Add(item_elem)
                End If
            Next

            'Ownerテーブルの格納
            doc_elem = New XElement("OWNER")
            doc_root.Add(doc_elem)
            For i As Integer = 0 To dtOwner.Rows.Count - 1
                If dtOwner.Rows(i).RowState <> DataRowState.Deleted Then
                    Dim item_elem As XElement = New XElement("ITEM")
                    item_elem.Add(New XAttribute("OWNER_ID", dtOwner.Rows(i)("OWNER_ID")))

                    Dim OWNER_NAME As XElement = New XElement("OWNER_NAME")
                    OWNER_NAME.Add(RepNullStr(dtOwner.Rows(i)("OWNER_NAME"), ""))
                    item_elem.Add(OWNER_NAME)

                    Dim SORT_NO As XElement = New XElement("SORT_NO")
                    SORT_NO.Add(RepNullInt(dtOwner.Rows(i)("SORT_NO"), 0))
                    item_elem.Add(SORT_NO)

                    doc_elem.Add(item_elem)
                End If
            Next

            'PlayListMastテーブルの格納
            doc_elem = New XElement("PLAY_LIST_MASTER")
            doc_root.Add(doc_elem)
            For i As Integer = 0 To dtPlayListMst.Rows.Count - 1
                If dtPlayListMst.Rows(i).RowState <> DataRowState.Deleted Then
                    Dim item_elem As XElement = New XElement("ITEM")
                    ' The playlist master section is named PLAY_LIST_MASTER, the element ReadData
                    ' reads it from.
                    item_elem.Add(New XAttribute("PLAY_LIST_ID", dtPlayListMst.Rows(i)("PLAY_LIST_ID")))

                    Dim PLAY_LIST_NAME As XElement = New XElement("PLAY_LIST_NAME")
                    PLAY_LIST_NAME.Add(RepNullStr(dtPlayListMst.Rows(i)("PLAY_LIST_NAME"), ""))
                    item_elem.Add(PLAY_LIST_NAME)

                    Dim SORT_NO As XElement = New XElement("SORT_NO")
                    SORT_NO.Add(RepNullInt(dtPlayListMst.Rows(i)("SORT_NO"), 0))
                    item_elem.Add(SORT_NO)

                    doc_elem.Add(item_elem)
                End If
            Next

            'Settingsテーブルの格納
            doc_elem = New XElement("SETTINGS")
            doc_root.Add(doc_elem)
            For i As Integer = 0 To dtSettings.Rows.Count - 1
                If dtSettings.Rows(i).RowState <> DataRowState.Deleted Then
                    Dim item_elem As XElement = New XElement("ITEM")
                    ' The setting key becomes an attribute and the value a child element, with an
                    ' empty string for a null value.
                    item_elem.Add(New XAttribute("SET_KEY", dtSettings.Rows(i)("SET_KEY")))
                    Dim SET_VALUE As XElement = New XElement("SET_VALUE")
                    SET_VALUE.Add(RepNullStr(dtSettings.Rows(i)("SET_VALUE"), ""))
                    item_elem.Add(SET_VALUE)

                    doc_elem.Add(item_elem)
                End If
            Next

        Catch ex As Exception
            ' Build errors are shown in a message box, not stored in ErrMessage; -1 tells Preserve
            ' the save failed, and no row state changes.
            MsgBox(ex.Message, MsgBoxStyle.Information, "XML作成中エラー")
            Return -1
        End Try

        Try
            ' This overwrites any existing file and writes UTF-8, which matches the declared
            ' encoding.
            ' 書き込みでエラーが発生してもファイルを閉じる
            Using sw As New System.IO.StreamWriter(strXmlPath)
                ' XDocument.ToString leaves out the declaration, so it is written first on its
                ' own, with no line break before the root element.
                sw.Write(doc.Declaration)
                sw.Write(doc.ToString())
            End Using
        Catch ex2 As Exception
            ' On a write error the tables keep their pending row states, so ModCheckData still
            ' reports unsaved changes.
            MsgBox(ex2.Message, MsgBoxStyle.Information, "XMLファイル作成中エラー")
            Return -1
        End Try

        ' ファイルに書き込めた後で変更を確定する（削除行を除き、残りを未変更にする）
        dtGroup.AcceptChanges()
        dtObject.AcceptChanges()
        dtPicture.AcceptChanges()
        dtVideo.AcceptChanges()
        dtMusic.AcceptChanges()
        dtPlayList.AcceptChanges()
        dtAutoImport.AcceptChanges()
        dtCategory.AcceptChanges()
        dtFreeItem.AcceptChanges()
        dtOwner.AcceptChanges()
        dtPlayListMst.AcceptChanges()
        dtSettings.AcceptChanges()
        ' 0 means the file was written and the row states were accepted.
        Return 0
    End Function
    ''' <summary>
    ''' 変換データがなしの場合繕う（文字列Type）
    ''' </summary>
    ''' <param name="p_Value">対象文字列</param>
    ''' <param name="p_RepStr">繕う文字列</param>
    ''' <returns>繕われた文字列</returns>
    Private Function RepNullStr(ByVal p_Value As Object, ByVal p_RepStr As String) As String
        ' Nothing and DBNull both take the replacement; for example (DBNull, "0") gives "0".
        If p_Value Is Nothing Then
            Return p_RepStr
        End If
        If IsDBNull(p_Value) Then
            Return p_RepStr
        End If
        ' An empty string is replaced only when the replacement is not numeric: ("", "") gives "",
        ' and ("", "0") also gives "" because the value is kept. Callers in this file pass "" only
        ' for String columns, so this comparison sees text.
        If Not IsNumeric(p_RepStr) Then
            If p_Value = "" Then
                Return p_RepStr
            End If
        End If
        ' Any other value is converted to its string form; an Int32 5 with replacement "0" gives
        ' "5".
        Return CType(p_Value, String)
    End Function

    ''' <summary>
    ''' 変換データがなしの場合繕う（数値型）
    ''' </summary>
    ''' <param name="p_Value">対象文字列</param>
    ''' <param name="p_RepInt">繕う数値</param>
    ''' <returns>繕われた文字列</returns>
    Private Function RepNullInt(ByVal p_Value As Object, ByVal p_RepInt As Integer) As Integer
        ' Returns the replacement for Nothing or DBNull, and otherwise converts the value to
        ' Integer. Examples: ("12", 0) gives 12; (DBNull, 0) gives 0; 40000 gives 40000.
        If p_Value Is Nothing Then
            Return p_RepInt
        End If
        If IsDBNull(p_Value) Then
            Return p_RepInt
        End If
        ' Numbers and numeric strings end here. Values outside the Integer range throw instead of
        ' being clipped.
        If IsNumeric(p_Value) Then
            Return CType(p_Value, Integer)
        End If

        ' Only non-numeric values get this far: an empty string gives the replacement, so ("", 5)
        ' gives 5.
        If p_Value = "" Then
            Return p_RepInt
        End If
        ' Any other text cannot convert; for example "abc" throws an invalid cast, which
        ' DataPreserve's Catch turns into -1.
        Return CType(p_Value, Integer)
    End Function
    ''' <summary>
    ''' Cuts a value down to a day. For a Date return type, Nothing is Date's default (minimum)
    ''' value, not a null, so Nothing, DBNull and non-date input all give that value.
    ''' </summary>
    Private Function RtnDateYYYYMMDD(ByVal p_objValue As Object) As Date
        If p_objValue Is Nothing Then
            Return Nothing
        End If
        If IsDBNull(p_objValue) Then
            Return Nothing
        End If
        ' IsDate accepts Date values and strings that parse as dates under the current culture.
        If IsDate(p_objValue) Then
            ' Format gives text without the time, and returning it as Date converts the text back,
            ' so a value with an afternoon time comes back at midnight of the same day.
            Return Format(CType(p_objValue, Date), "yyyy/MM/dd")
        Else
            Return Nothing
        End If
    End Function
End Class
