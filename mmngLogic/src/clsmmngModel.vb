' Keeps an in-memory working model over a clsDataAccess store. OpenXml reads a file into the store
' and copies its settings, first-level categories and free items into local tables with Japanese
' column names, which the views expose. SetGroupList and SetObjectList query the store and rebuild
' the group list and the object lists. The Up, Add and Del methods write edits made on those lists
' and views back into the store rows. Because the lists are shared state, OpenXml must run first,
' and SetObjectList must run before anything that reads ObjectList or the typed lists.
Option Strict Off
Imports System.IO
Imports mmngDataAccess

Public Class clsmmngModel

#Region "メンバ変数"

    ''' <summary>
    ''' The single data-access object that owns every source table. The Set methods read from it,
    ''' the Up, Add and Del methods write to it, and ModCheckData and SaveXml delegate to it.
    ''' OpenXml reloads into this same instance rather than replacing it.
    ''' </summary>
    Private myobjXmlData As New clsDataAccess

    ''' <summary>
    ''' Local copy of only the GROUP_CATEGORY1 rows of the category table, filled by SetCategoryMst.
    ''' UpCategory, DelCategory and UpDownCategory edit this table and the store's category rows
    ''' side by side, so the two must be kept in step.
    ''' </summary>
    Private dtCategory1Table As DataTable
    Private dtFreeItem As DataTable
    ''' <summary>
    ''' Stays at its initial value until OpenXml reads a file or SaveXml is given a path.
    ''' ComplementDefaultSettings derives the default TITLE setting from it.
    ''' </summary>
    Private strOpenXmlDataFilePath As String = ""
    ''' <summary>
    ''' SetCategoryMst and SetFreeItemMst replace these views with new sorted views. A reference
    ''' taken earlier through the properties still points at the old view object, which is over the
    ''' same table but has no sort.
    ''' </summary>
    Private dvCategory1 As DataView
    Private dvFreeItem As DataView
    Private dtSettingsDataTable As DataTable
    Private myobjGroupList As List(Of clsGroup)
    ''' <summary>
    ''' Set by SetSelectGroup or the SelectGroup property, and reset to Nothing by DelGroup.
    ''' AddFileToGroup refuses to run while it is Nothing, and UpSelectGroupData copies its fields
    ''' into the matching GroupList entry and store row.
    ''' </summary>
    Private myobjSelectGroup As clsGroup
    ''' <summary>
    ''' SetObjectList and AddFileToGroup fill these four lists together through
    ''' AddAllObjectListFromObjectId. An object of type 1, 2 or 3 appears in ObjectList and also, as
    ''' a separate instance with the same ObjectId, in exactly one typed list. An edit made on one
    ''' instance is therefore not seen through the other.
    ''' </summary>
    Private myobjObjectList As List(Of clsObject)
    Private myobjPictureList As List(Of clsPicture)
    Private myobjVideoList As List(Of clsVideo)
    Private myobjMusicList As List(Of clsMusic)
    ''' <summary>
    ''' Mirrors the store's AutoImport rows. It is built by SetAutoImport, and AddAutoImport,
    ''' UpdateAutoImportDataAc and DelAutoImport keep the list and the rows matched by ImportPath.
    ''' </summary>
    Private myobjAutoImportList As List(Of clsImport)
    ''' <summary>
    ''' Extension table consulted by GetDispMethodByExt; the constructor fills it with its fixed
    ''' entries.
    ''' </summary>
    Private objListExtPtn As List(Of clsExtPtn)
    ''' <summary>
    ''' Set to a user-facing message when CheckObject or AddFileToGroup fails. AddFileToGroup clears
    ''' it on entry; CheckObject does not, so an older message can remain after a successful check.
    ''' </summary>
    Private strErrorMessage As String

    ''' <summary>
    ''' This class only initialises the flag to False. It is exposed both as this public field and
    ''' through AutoImportProcessing, which read and write the same storage.
    ''' </summary>
    Public blnAutoImportProcessing As Boolean

#End Region

#Region "プロパティ"
    Public ReadOnly Property OpenXmlDataFilePath As String
        Get
            Return strOpenXmlDataFilePath
        End Get
    End Property

    ''' <summary>
    ''' The setter lets a caller swap in another view. GetCategory1Index, UpCategory and DelCategory
    ''' all work through whatever view is stored here, so a replacement view should be over
    ''' dtCategory1Table for those methods to find their rows.
    ''' </summary>
    Public Property Category1DataView As DataView
        Get
            Return dvCategory1
        End Get
        Set(value As DataView)
            dvCategory1 = value
        End Set
    End Property

    Public ReadOnly Property FreeItemDataView As DataView
        Get
            Return dvFreeItem
        End Get
    End Property

    Public ReadOnly Property SettingsTable As DataTable
        Get
            Return dtSettingsDataTable
        End Get
    End Property

    Public Property GroupList As List(Of clsGroup)
        Get
            Return myobjGroupList
        End Get
        Set(value As List(Of clsGroup))
            myobjGroupList = value
        End Set
    End Property

    Public Property SelectGroup As clsGroup
        Get
            Return myobjSelectGroup
        End Get
        Set(value As clsGroup)
            myobjSelectGroup = value
        End Set
    End Property

    Public Property ObjectList As List(Of clsObject)
        Get
            Return myobjObjectList
        End Get
        Set(value As List(Of clsObject))
            myobjObjectList = value
        End Set
    End Property

    Public Property PictureList As List(Of clsPicture)
        Get
            Return myobjPictureList
        End Get
        Set(value As List(Of clsPicture))
            myobjPictureList = value
        End Set
    End Property

    Public Property VideoList As List(Of clsVideo)
        Get
            Return myobjVideoList
        End Get
        Set(value As List(Of clsVideo))
            myobjVideoList = value
        End Set
    End Property

    Public Property MusicList As List(Of clsMusic)
        Get
            Return myobjMusicList
        End Get
        Set(value As List(Of clsMusic))
            myobjMusicList = value
        End Set
    End Property

    Public Property AutoImportList As List(Of clsImport)
        Get
            Return myobjAutoImportList
        End Get
        Set(value As List(Of clsImport))
            myobjAutoImportList = value
        End Set
    End Property

    Public Property ListExtPtn As List(Of clsExtPtn)
        Get
            Return objListExtPtn
        End Get
        Set(value As List(Of clsExtPtn))
            objListExtPtn = value
        End Set
    End Property

    Public Property ErrorMessage As String
        Get
            Return strErrorMessage
        End Get
        Set(value As String)
            strErrorMessage = value
        End Set
    End Property

    Public Property AutoImportProcessing As Boolean
        Get
            Return blnAutoImportProcessing
        End Get
        Set(value As Boolean)
            blnAutoImportProcessing = value
        End Set
    End Property

#End Region

#Region "コンストラクタ"
    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        '■ カテゴリ一次 DataTable(dtCategory1Table)の設定
        dtCategory1Table = New DataTable
        dtCategory1Table.Clear()
        ' ソート is Int32, so a view sort on it is numeric and puts 2 before 10. The other columns
        ' are created without a DataType and hold strings.
        Dim dcCol1 As DataColumn = New DataColumn("カテゴリ種別")
        Dim dcCol2 As DataColumn = New DataColumn("カテゴリID")
        Dim dcCol3 As DataColumn = New DataColumn("カテゴリ名")
        Dim dcCol4 As DataColumn = New DataColumn("ソート", Type.GetType("System.Int32"))
        dtCategory1Table.Columns.Add(dcCol1)
        dtCategory1Table.Columns.Add(dcCol2)
        dtCategory1Table.Columns.Add(dcCol3)
        dtCategory1Table.Columns.Add(dcCol4)
        ' This first view has no sort order; it is used only until OpenXml runs SetCategoryMst.
        dvCategory1 = New DataView(dtCategory1Table)

        ' 自由項目マスタ DataTable(dtFreeItem)の設定
        dtFreeItem = New DataTable
        dtFreeItem.Clear()
        Dim dcCol11 As DataColumn = New DataColumn("自由項目ID")
        Dim dcCol12 As DataColumn = New DataColumn("自由項目名称")
        Dim dcCol13 As DataColumn = New DataColumn("ソート", Type.GetType("System.Int32"))
        dtFreeItem.Columns.Add(dcCol11)
        dtFreeItem.Columns.Add(dcCol12)
        dtFreeItem.Columns.Add(dcCol13)
        dvFreeItem = New DataView(dtFreeItem)

        ' プロパティ SettingsTable(dtSettingsDataTable)の設定　
        dtSettingsDataTable = New DataTable
        dtSettingsDataTable.Clear()
        Dim dcCol21 As DataColumn = New DataColumn("設定キー")
        Dim dcCol22 As DataColumn = New DataColumn("設定値")
        dtSettingsDataTable.Columns.Add(dcCol21)
        dtSettingsDataTable.Columns.Add(dcCol22)

        ' List(Of clsGroup)型 のプロパティ GroupList(List(Of clsGroup))の設定
        myobjGroupList = New List(Of clsGroup)
        myobjGroupList.Clear()

        ' グループ選択時にSetObjectListプロシージャ実行時、objectテーブルSelect後にList(Of clsObject) Listの設定
        myobjObjectList = New List(Of clsObject)
        myobjObjectList.Clear()

        ' グループ選択時にSetObjectListプロシージャ実行時、pictureテーブルSelect後にPicture型 のPictureList(List(Of clsPicture))の設定
        myobjPictureList = New List(Of clsPicture)
        myobjPictureList.Clear()

        ' グループ選択時にSetObjectListプロシージャ実行時、videoテーブルSelect後にnew List(Of clsVideo) VideoListの設定
        myobjVideoList = New List(Of clsVideo)
        myobjVideoList.Clear()

        ' グループ選択時にSetObjectListプロシージャ実行時、musicテーブルSelect後にnew List(Of clsMusic) MusicListの設定
        myobjMusicList = New List(Of clsMusic)
        myobjMusicList.Clear()

        ' リモートフォルダからのファイルインポート controlでList(Of clsImport)型のプロパティ AutoImportList に Clear()してインスタンス保持させている
        myobjAutoImportList = New List(Of clsImport)
        myobjAutoImportList.Clear()

        '拡張子リスト
        objListExtPtn = New List(Of clsExtPtn)
        objListExtPtn.Clear()

        ' Extensions are stored lower-case with their leading dot, and GetDispMethodByExt
        ' lower-cases its input to match. The third value is the one returned. AddFileToGroup
        ' turns "uri" into type 1, "opencv" into type 2 and "music" into type 3. An entry with any
        ' other third value would make its files type 0.
        objListExtPtn.Add(New clsExtPtn(".jpg", "picture", "uri"))
        objListExtPtn.Add(New clsExtPtn(".jpeg", "picture", "uri"))
        objListExtPtn.Add(New clsExtPtn(".bmp", "picture", "uri"))
        objListExtPtn.Add(New clsExtPtn(".tif", "picture", "uri"))
        objListExtPtn.Add(New clsExtPtn(".tiff", "picture", "uri"))
        objListExtPtn.Add(New clsExtPtn(".avi", "video", "opencv"))
        objListExtPtn.Add(New clsExtPtn(".mpg", "video", "opencv"))
        objListExtPtn.Add(New clsExtPtn(".flv", "video", "opencv"))
        objListExtPtn.Add(New clsExtPtn(".mp4", "video", "opencv"))
        objListExtPtn.Add(New clsExtPtn(".3gp", "video", "opencv"))
        objListExtPtn.Add(New clsExtPtn(".wmv", "video", "opencv"))
        objListExtPtn.Add(New clsExtPtn(".wav", "music", "music"))
        objListExtPtn.Add(New clsExtPtn(".mp3", "music", "music"))


        strErrorMessage = ""

        blnAutoImportProcessing = False
    End Sub
#End Region


#Region "拡張子から表示方法を返す"
    ''' <summary>
    ''' 拡張子から表示方法を返す
    ''' </summary>
    ''' <param name="p_strExt">拡張子</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDispMethodByExt(ByVal p_strExt As String) As String
        ' Returns "" when no entry matches. If several entries share an extension, the loop keeps
        ' overwriting, so the last one wins. For example, ".MP4" becomes ".mp4" and matches the
        ' ".mp4" entry, giving "opencv".
        Dim strRetValue As String = ""

        Dim lstClsExtPtnResult As IEnumerable(Of clsExtPtn)
        lstClsExtPtnResult = From EP As clsExtPtn In Me.objListExtPtn Where EP.Ext = p_strExt.ToLower
        For Each ClsExtPtn As clsExtPtn In lstClsExtPtnResult
            strRetValue = ClsExtPtn.ProcPtn
        Next
        Return strRetValue
    End Function
#End Region

#Region "XMLファイルを開く"
    ''' <summary>
    ''' XMLファイルを開く
    ''' </summary>
    ''' <param name="p_strXmlPath">XMLファイルパス</param>
    ''' <returns>0:正常 -1:異常</returns>
    ''' <remarks></remarks>
    Public Function OpenXml(ByVal p_strXmlPath As String) As Short
        ' On a read failure the message box is shown here, and the path and local tables keep
        ' whatever they held before. The path is recorded only after a successful read. The group,
        ' object and auto-import lists are not rebuilt here; callers must still run SetGroupList,
        ' SetObjectList and SetAutoImport.
        If Not myobjXmlData.ReadData(p_strXmlPath) Then
            MsgBox(myobjXmlData.ErrMessage, MsgBoxStyle.OkOnly)
            Return -1
        End If
        strOpenXmlDataFilePath = p_strXmlPath
        If SetSettingsDataTable() <> 0 Then
            Return -1
        End If
        SetCategoryMst()
        SetFreeItemMst()
        Return 0
    End Function
#End Region

#Region "XMLファイルを保存する"
    ''' <summary>
    ''' XMLファイルを上書き保存する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveXml() As Short
        ' The defaults are added before the store writes, so a saved file always carries every key
        ' that ComplementDefaultSettings knows. The store's Preserve result is returned unchanged.
        ComplementDefaultSettings()
        Return myobjXmlData.Preserve()
    End Function

    ''' <summary>
    ''' XMLファイルを指定パスに保存する
    ''' </summary>
    ''' <param name="p_strXmlPath">XMLファイルパス</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveXml(ByVal p_strXmlPath As String) As Short
        ' The path is recorded before the defaults are filled in, so a missing TITLE is derived
        ' from the new file name. The path is also recorded when Preserve then fails.
        strOpenXmlDataFilePath = p_strXmlPath
        ComplementDefaultSettings()
        Return myobjXmlData.Preserve(p_strXmlPath)
    End Function
#End Region

#Region "データ変更チェック"
    ''' <summary>
    ''' データが変更されているかを返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModCheckData() As Boolean
        Return myobjXmlData.ModCheckData()
    End Function
#End Region

#Region "設定テーブルの設定"
    ''' <summary>
    ''' 設定テーブルの設定
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetSettingsDataTable() As Short
        ' Rebuilds the local settings table from scratch from the store's SET_KEY and SET_VALUE
        ' rows. With an empty store table, Count - 1 is -1 and the loop does not run.
        ' ElementAtOrDefault enumerates from the start for each index, so every row is reached by
        ' position.
        dtSettingsDataTable.Rows.Clear()
        For intIdx As Short = 0 To CShort(myobjXmlData.SettingsDataTable.Rows.Count - 1)
            Dim drNew As DataRow = dtSettingsDataTable.NewRow()
            drNew("設定キー") = myobjXmlData.SettingsDataTable.AsEnumerable.ElementAtOrDefault(intIdx)("SET_KEY")
            drNew("設定値") = myobjXmlData.SettingsDataTable.AsEnumerable.ElementAtOrDefault(intIdx)("SET_VALUE")
            dtSettingsDataTable.Rows.Add(drNew)
        Next
        Return 0
    End Function
#End Region

#Region "グループリストの設定"
    ''' <summary>
    ''' 検索条件に一致するグループをグループリストに設定する
    ''' </summary>
    ''' <returns>0:正常 1:条件エラー</returns>
    ''' <remarks></remarks>
    Public Function SetGroupList(ByVal p_strWhereGroupDateYear As String, ByVal p_strWhereGroupDateMonth As String, ByVal p_strWhereGroupCat1 As String, ByVal p_strWhereGroupCat2 As String, ByVal p_strWhereGroupOwner As String, ByVal p_strWhereGroupKeyword As String) As Short
        ' Returns 1 when the year or month is non-numeric, or when a month is given without a
        ' year. An empty string means no filter for that field. Category IDs use "0" as a
        ' wildcard, and any other category value goes through CInt, so it must be numeric.
        Dim dtFrom As Date
        Dim dtTo As Date
        Dim intCat1 As Integer
        Dim intCat2 As Integer
        Dim strKeyword As String
        Dim strOwner As String

        If p_strWhereGroupDateYear <> "" AndAlso Not IsNumeric(p_strWhereGroupDateYear) Then
            Return 1
        End If
        If p_strWhereGroupDateMonth <> "" AndAlso Not IsNumeric(p_strWhereGroupDateMonth) Then
            Return 1
        End If

        ' Neither year nor month gives the full Date range. A year alone gives January 1 through
        ' December 31 of that year. A year and month give the first of that month through the day
        ' before the first of the next month. For example, year Y with month 2 ends on the last
        ' day of February, whether that is the 28th or the 29th.
        If p_strWhereGroupDateYear = "" And p_strWhereGroupDateMonth = "" Then
            dtFrom = CDate("0001/1/1")
            dtTo = CDate("9999/12/31")
        ElseIf Not p_strWhereGroupDateYear = "" And p_strWhereGroupDateMonth = "" Then
            dtFrom = CDate(p_strWhereGroupDateYear & "/1/1")
            dtTo = CDate(p_strWhereGroupDateYear & "/12/31")
        Else
            If p_strWhereGroupDateYear = "" Or p_strWhereGroupDateMonth = "" Then
                Return 1
            End If
            dtFrom = Date.Parse(p_strWhereGroupDateYear & "/" & p_strWhereGroupDateMonth & "/01")
            dtTo = Date.Parse(p_strWhereGroupDateYear & "/" & p_strWhereGroupDateMonth & "/01")
            dtTo = DateAdd(DateInterval.Month, 1, dtTo)
            dtTo = DateAdd(DateInterval.Day, -1, dtTo)
        End If

        If p_strWhereGroupCat1 = "0" Then
            intCat1 = 0
        Else
            intCat1 = CInt(p_strWhereGroupCat1)
        End If
        If p_strWhereGroupCat2 = "0" Then
            intCat2 = 0
        Else
            intCat2 = CInt(p_strWhereGroupCat2)
        End If
        ' A Nothing keyword becomes "", and "" turns the keyword condition off. The owner is
        ' passed through as is. VB string equality treats Nothing as equal to "", so a Nothing
        ' owner also disables the owner filter.
        If p_strWhereGroupKeyword Is Nothing Then
            strKeyword = ""
        Else
            strKeyword = p_strWhereGroupKeyword
        End If
        strOwner = p_strWhereGroupOwner

        ' DataView.ToTable copies only current rows, so rows marked deleted by DelGroup or
        ' DelObjectFromGroup are left out. Field can then be read on every row without hitting a
        ' deleted one.
        Dim dtGroup As DataTable = New DataView(myobjXmlData.GroupDataTable).ToTable()
        Dim dtObject As DataTable = New DataView(myobjXmlData.ObjectDataTable).ToTable()

        ' A group passes when its date lies inclusively inside the range, each category matches or
        ' its filter is 0, and the owner matches or is "". It must also pass the keyword test: the
        ' group name contains the keyword, any object of that group has a memo containing it, or
        ' the keyword is "". String.Contains is case-sensitive. Groups created by AddNewGroup
        ' carry the minimum date, so they pass only when neither year nor month is given.
        Dim queryGroup = From G In dtGroup.AsEnumerable
                         Where dtFrom <= G.Field(Of Date)("GROUP_DATE") And dtTo >= G.Field(Of Date)("GROUP_DATE") And
                               (intCat1 = G.Field(Of Integer)("GROUP_CATEGORY_ID1") Or intCat1 = 0) And
                               (intCat2 = G.Field(Of Integer)("GROUP_CATEGORY_ID2") Or intCat2 = 0) And
                               ((From O In dtObject.AsEnumerable
                                 Where O.Field(Of String)("OBJECT_MEMO").Contains(strKeyword)
                                 Select O.Field(Of Integer)("GROUP_ID")).Contains(G.Field(Of Integer)("GROUP_ID")) Or
                                G.Field(Of String)("GROUP_NAME").Contains(strKeyword) Or strKeyword = "") And
                               (strOwner = G.Field(Of String)("OWNER_ID") Or strOwner = "")

        ' The query is deferred, so it runs during this loop against the copies made above;
        ' clearing the list first means the result holds only this search.
        myobjGroupList.Clear()
        Dim strDate As String
        Dim objGroup As clsGroup
        For Each drGroup As DataRow In queryGroup
            objGroup = New clsGroup
            objGroup.GroupId = CInt(drGroup("GROUP_ID"))
            objGroup.GroupName = CStr(drGroup("GROUP_NAME"))
            ' A minimum date, which AddNewGroup writes for a group without a date, and a null or
            ' unparsable date all become "". UpSelectGroupData turns "" back into the minimum
            ' date, so an unset date survives a round trip through the list.
            If Not IsDBNull(drGroup("GROUP_DATE")) Then
                strDate = CStr(drGroup("GROUP_DATE"))
                If IsDate(strDate) Then
                    If CDate(strDate) = Date.MinValue Then
                        objGroup.GroupDate = ""
                    Else
                        objGroup.GroupDate = Date.Parse(strDate).ToString("yyyy/MM/dd")
                    End If
                Else
                    objGroup.GroupDate = ""
                End If
            Else
                objGroup.GroupDate = ""
            End If
            ' Category IDs are narrowed to Short, so they must fit that range. Flags and IDs that
            ' clsGroup keeps as strings go through CStr.
            objGroup.GroupCategory1 = CShort(drGroup("GROUP_CATEGORY_ID1"))
            objGroup.GroupCategory2 = CShort(drGroup("GROUP_CATEGORY_ID2"))
            objGroup.GroupMemo = CStr(drGroup("GROUP_MEMO"))
            objGroup.HiddenFlag = CStr(drGroup("HIDDEN_FLAG"))
            objGroup.OwnerId = CStr(drGroup("OWNER_ID"))
            objGroup.ParentGroupId = CStr(drGroup("PARENT_GROUP_ID"))
            myobjGroupList.Add(objGroup)
        Next
        Return 0
    End Function
#End Region

#Region "自動インポートリストの設定"
    ''' <summary>
    ''' 自動インポートリストの設定
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetAutoImport() As Short
        ' Rebuilds the import list from the store's AutoImport rows. drImport is typed Object, so
        ' .item is resolved at run time, which works because Option Strict is Off in this file.
        myobjAutoImportList.Clear()
        Dim objImport As clsImport
        For Each drImport As Object In myobjXmlData.AutoImport.Rows
            objImport = New clsImport
            objImport.ImportPath = CStr(drImport.item("IMPORT_PATH"))
            objImport.ImportFile = CStr(drImport.item("IMPORT_FILE"))
            objImport.ImportMethod = CStr(drImport.item("IMPORT_METHOD"))
            myobjAutoImportList.Add(objImport)
        Next
        Return 0
    End Function
#End Region

#Region "自由項目マスタの設定"
    ''' <summary>
    ''' 自由項目マスタの設定
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetFreeItemMst() As Short
        ' Rows are copied in SORT_NO order, and the new view is also sorted on ソート. Readers of the
        ' table and readers of the view therefore both see the same order.
        Dim dvFreeItemMst As DataView = New DataView(myobjXmlData.FreeItemDataTable)
        Dim drNew As DataRow
        Dim queryFreeItem = From FI In dvFreeItemMst.ToTable.AsEnumerable
                            Order By FI.Field(Of Integer)("SORT_NO")
        dtFreeItem.Rows.Clear()
        For Each drFreeItem As DataRow In queryFreeItem
            drNew = dtFreeItem.NewRow()
            drNew("自由項目ID") = drFreeItem("FREE_ITEM_ID")
            drNew("自由項目名称") = drFreeItem("FREE_ITEM_NAME")
            drNew("ソート") = drFreeItem("SORT_NO")
            dtFreeItem.Rows.Add(drNew)
        Next
        dvFreeItem = New DataView(dtFreeItem)
        dvFreeItem.Sort = "ソート"
        Return 0
    End Function
#End Region

#Region "カテゴリマスタの設定"
    ''' <summary>
    ''' カテゴリマスタの設定
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetCategoryMst() As Object
        ' Only rows of kind GROUP_CATEGORY1 are copied. Other category kinds stay in the store and
        ' never appear in dvCategory1, which is why UpDownCategory handles only that kind.
        Dim dvCategoryMst As DataView = New DataView(myobjXmlData.CategoryDataTable)
        Dim drNew As DataRow
        Dim queryCategory = From C In dvCategoryMst.ToTable.AsEnumerable
                            Where C.Field(Of String)("GROUP_CATEGORY_KIND") = "GROUP_CATEGORY1"
        dtCategory1Table.Rows.Clear()
        For Each drCategory As DataRow In queryCategory
            drNew = dtCategory1Table.NewRow()
            drNew("カテゴリ種別") = drCategory("GROUP_CATEGORY_KIND")
            drNew("カテゴリID") = drCategory("GROUP_CATEGORY_ID")
            drNew("カテゴリ名") = drCategory("GROUP_CATEGORY_NAME")
            drNew("ソート") = drCategory("SORT_NO")
            dtCategory1Table.Rows.Add(drNew)
        Next
        dvCategory1 = New DataView(dtCategory1Table)
        dvCategory1.Sort = "ソート"
        Return 0
    End Function
#End Region

#Region "オブジェクトリストの設定"
    ''' <summary>
    ''' 検索条件に一致するオブジェクトをオブジェクトリストに設定する
    ''' </summary>
    ''' <param name="p_strWhereGroupId">グループID</param>
    ''' <param name="p_strWhereMemo">メモ</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetObjectList(ByVal p_strWhereGroupId As String, ByVal p_strWhereMemo As String) As Object
        ' A group ID of "0" selects objects of every group, and a memo of "" selects any memo.
        ' Unlike SetGroupList, the memo must match exactly rather than be contained. All four
        ' lists are cleared, then each matching object is rebuilt from the store by ID, so list
        ' order follows the store's row order.
        Dim intGroupId As Integer = CInt(p_strWhereGroupId)
        Dim strMemo As String = p_strWhereMemo
        Dim queryObject = From O In New DataView(myobjXmlData.ObjectDataTable).ToTable.AsEnumerable
                          Where (O.Field(Of Integer)("GROUP_ID") = intGroupId Or intGroupId = 0) And
                                (O.Field(Of String)("OBJECT_MEMO") = strMemo Or strMemo = "")
        myobjObjectList.Clear()
        myobjPictureList.Clear()
        myobjVideoList.Clear()
        myobjMusicList.Clear()
        For Each drObject As DataRow In queryObject
            AddAllObjectListFromObjectId(CLng(drObject("OBJECT_ID")))
        Next
        Return 0
    End Function
#End Region

#Region "選択グループの設定"
    ''' <summary>
    ''' 選択グループの設定
    ''' </summary>
    ''' <param name="p_intGroupId">グループID</param>
    ''' <remarks></remarks>
    Public Sub SetSelectGroup(ByVal p_intGroupId As Integer)
        ' If no current row has that ID, the previous selection is left in place. A null or
        ' unparsable date leaves GroupDate at the clsGroup default. Unlike SetGroupList, a minimum
        ' date is formatted here rather than turned into "".
        Dim queryGroup = From G In New DataView(myobjXmlData.GroupDataTable).ToTable.AsEnumerable
                         Where G.Field(Of Integer)("GROUP_ID") = p_intGroupId
        Dim strDate As String
        For Each drGroup As DataRow In queryGroup
            myobjSelectGroup = New clsGroup
            myobjSelectGroup.GroupId = CInt(drGroup("GROUP_ID"))
            myobjSelectGroup.GroupName = CStr(drGroup("GROUP_NAME"))
            If Not IsDBNull(drGroup("GROUP_DATE")) Then
                strDate = CStr(drGroup("GROUP_DATE"))
                If IsDate(strDate) Then
                    myobjSelectGroup.GroupDate = Date.Parse(strDate).ToString("yyyy/MM/dd")
                End If
            End If
            myobjSelectGroup.GroupCategory1 = CShort(drGroup("GROUP_CATEGORY_ID1"))
            myobjSelectGroup.GroupCategory2 = CShort(drGroup("GROUP_CATEGORY_ID2"))
            myobjSelectGroup.GroupMemo = CStr(drGroup("GROUP_MEMO"))
            myobjSelectGroup.HiddenFlag = CStr(drGroup("HIDDEN_FLAG"))
            myobjSelectGroup.OwnerId = CStr(drGroup("OWNER_ID"))
            myobjSelectGroup.ParentGroupId = CStr(drGroup("PARENT_GROUP_ID"))
        Next
    End Sub
#End Region

#Region "新規グループの追加"
    ''' <summary>
    ''' 新規グループの追加
    ''' </summary>
    ''' <returns>追加したグループID</returns>
    ''' <remarks></remarks>
    Public Function AddNewGroup() As Integer
        ' The new ID is the highest current GROUP_ID plus 1, or 1 when there are no groups. For
        ' example, IDs 3 and 7 give 8. A deleted row is not counted, so deleting the highest ID
        ' makes it available again. GroupList receives a clsGroup with only the ID and name set,
        ' while the store row gets every column's default.
        Dim dvGroup As DataView = New DataView(myobjXmlData.GroupDataTable)
        Dim intNewGroupId As Integer
        Dim drNew As DataRow
        Dim objGroup As clsGroup
        Dim queryGroup = From G In dvGroup.ToTable.AsEnumerable
                         Order By G.Field(Of Integer)("GROUP_ID") Descending
        intNewGroupId = 1
        For Each drGroup As DataRow In queryGroup
            ' Adding 1 to the Object returned by the indexer is resolved at run time, which Option
            ' Strict Off permits.
            intNewGroupId = CInt(drGroup("GROUP_ID") + 1)
            Exit For
        Next

        objGroup = New clsGroup
        objGroup.GroupId = intNewGroupId
        objGroup.GroupName = "新規グループ"
        myobjGroupList.Add(objGroup)

        drNew = myobjXmlData.GroupDataTable.NewRow()
        drNew("GROUP_ID") = intNewGroupId
        drNew("GROUP_NAME") = "新規グループ"
        drNew("GROUP_DATE") = Date.MinValue.ToString("yyyy/MM/dd")
        drNew("GROUP_CATEGORY_ID1") = 0
        drNew("GROUP_CATEGORY_ID2") = 0
        drNew("GROUP_MEMO") = ""
        drNew("HIDDEN_FLAG") = 0
        drNew("OWNER_ID") = ""
        drNew("PARENT_GROUP_ID") = 0
        myobjXmlData.GroupDataTable.Rows.Add(drNew)
        Return intNewGroupId
    End Function
#End Region

#Region "グループの削除"
    ''' <summary>
    ''' グループと所属オブジェクトの削除
    ''' </summary>
    ''' <param name="p_intDelGroupId">削除するグループID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DelGroup(ByVal p_intDelGroupId As Integer) As Short
        ' The IDs are collected from a copy first, so the deletes on the store tables happen
        ' outside that enumeration. Rows.Find works on each table's primary key. Each object's row
        ' is removed from whichever of the picture, video or music tables holds it, and absent
        ' rows are skipped.
        Dim drDel As DataRow
        Dim lstObjectId As New List(Of Long)
        lstObjectId.Clear()
        Dim queryObject = From O In New DataView(myobjXmlData.ObjectDataTable).ToTable.AsEnumerable
                          Where O.Field(Of Integer)("GROUP_ID") = p_intDelGroupId
        For Each drObject As DataRow In queryObject
            lstObjectId.Add(CLng(drObject("OBJECT_ID")))
        Next

        For Each lngObjectId As Long In lstObjectId
            drDel = myobjXmlData.ObjectDataTable.Rows.Find(lngObjectId)
            If drDel IsNot Nothing Then
                drDel.Delete()
            End If
            drDel = myobjXmlData.PictureDataTable.Rows.Find(lngObjectId)
            If drDel IsNot Nothing Then
                drDel.Delete()
            End If
            drDel = myobjXmlData.VideoDataTable.Rows.Find(lngObjectId)
            If drDel IsNot Nothing Then
                drDel.Delete()
            End If
            drDel = myobjXmlData.MusicDataTable.Rows.Find(lngObjectId)
            If drDel IsNot Nothing Then
                drDel.Delete()
            End If
        Next

        ' GroupList still holds the deleted group until SetGroupList runs again. The selection and
        ' every object list are emptied because they may describe this group's objects.
        drDel = myobjXmlData.GroupDataTable.Rows.Find(p_intDelGroupId)
        If drDel IsNot Nothing Then
            drDel.Delete()
        End If
        myobjSelectGroup = Nothing
        myobjObjectList.Clear()
        myobjPictureList.Clear()
        myobjVideoList.Clear()
        myobjMusicList.Clear()
        Return 0
    End Function
#End Region

#Region "選択グループデータの更新"
    ''' <summary>
    ''' 選択グループの内容をグループリストとデータに反映する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpSelectGroupData() As Short
        ' Only the GroupList entry whose ID equals the selected group's ID is updated, and each
        ' field goes to that entry and to the store row in the same step. If the selected group is
        ' not in GroupList, nothing is written. An empty date is stored as the minimum date, which
        ' SetGroupList later shows as "".
        Dim drGroup As DataRow
        If myobjSelectGroup IsNot Nothing Then
            For Each objGroup As clsGroup In myobjGroupList
                If objGroup.GroupId = myobjSelectGroup.GroupId Then
                    drGroup = myobjXmlData.GroupDataTable.Rows.Find(objGroup.GroupId)
                    objGroup.GroupName = myobjSelectGroup.GroupName
                    drGroup("GROUP_NAME") = objGroup.GroupName
                    objGroup.GroupDate = myobjSelectGroup.GroupDate
                    If objGroup.GroupDate = "" Then
                        drGroup("GROUP_DATE") = Date.MinValue
                    Else
                        drGroup("GROUP_DATE") = objGroup.GroupDate
                    End If
                    objGroup.GroupCategory1 = myobjSelectGroup.GroupCategory1
                    drGroup("GROUP_CATEGORY_ID1") = objGroup.GroupCategory1
                    objGroup.GroupCategory2 = myobjSelectGroup.GroupCategory2
                    drGroup("GROUP_CATEGORY_ID2") = objGroup.GroupCategory2
                    objGroup.GroupMemo = myobjSelectGroup.GroupMemo
                    drGroup("GROUP_MEMO") = objGroup.GroupMemo
                    objGroup.HiddenFlag = myobjSelectGroup.HiddenFlag
                    drGroup("HIDDEN_FLAG") = objGroup.HiddenFlag
                    objGroup.OwnerId = myobjSelectGroup.OwnerId
                    drGroup("OWNER_ID") = objGroup.OwnerId
                    objGroup.ParentGroupId = myobjSelectGroup.ParentGroupId
                    drGroup("PARENT_GROUP_ID") = objGroup.ParentGroupId
                    objGroup.UpdateDateTime = myobjSelectGroup.UpdateDateTime
                    drGroup("UPDATE_DATE_TIME") = objGroup.UpdateDateTime
                End If
            Next
        End If
        Return 0
    End Function
#End Region

#Region "オブジェクトの入力チェック"
    ''' <summary>
    ''' オブジェクトの入力チェック
    ''' </summary>
    ''' <param name="p_intObjectId">オブジェクトID(0:全て)</param>
    ''' <returns>0:正常 -1:エラー</returns>
    ''' <remarks></remarks>
    Public Function CheckObject(ByVal p_intObjectId As Long) As Short
        ' An ID of 0 checks every object in ObjectList. The first memo longer than 255 UTF-16
        ' characters sets the message and returns -1. For example, a 256-character memo fails and
        ' a 255-character one passes.
        For Each objObject As clsObject In ObjectList
            If (objObject.ObjectId = p_intObjectId Or p_intObjectId = 0) AndAlso objObject.ObjectMemo.Length > 255 Then
                strErrorMessage = "メモは２５５文字までです。"
                Return -1
            End If
        Next
        Return 0
    End Function
#End Region

#Region "オブジェクトデータの更新"
    ''' <summary>
    ''' オブジェクトリストの内容をデータに反映する
    ''' </summary>
    ''' <param name="p_intGroupId">グループID(0:全て)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpObjectData(ByVal p_intGroupId As Integer) As Short
        Dim drObject As DataRow
        Dim drPicture As DataRow
        Dim drSub As DataRow
        Dim objVideo As clsVideo
        For Each objObject As clsObject In ObjectList
            ' Objects of the given group are written. 0 writes every object, and objects whose
            ' row no longer exists are skipped.
            If (CDbl(objObject.GroupId) = p_intGroupId Or p_intGroupId = 0) AndAlso myobjXmlData.ObjectDataTable.Rows.Find(objObject.ObjectId) IsNot Nothing Then
                drObject = myobjXmlData.ObjectDataTable.Rows.Find(objObject.ObjectId)
                drObject("OBJECT_TYPE") = objObject.ObjectType
                drObject("OBJECT_NAME") = objObject.ObjectName
                drObject("OBJECT_FILE_PATH") = objObject.ObjectFilePath
                drObject("THUMBNAIL_ANGLE") = objObject.ThumbnailAngle
                drObject("THUMBNAIL_DISP_METHOD") = objObject.ThumbnailDispMethod
                drObject("FREE_ITEM_ID") = objObject.FreeItemId
                drObject("OBJECT_MEMO") = objObject.ObjectMemo
                drObject("HIDDEN_FLAG") = objObject.HiddenFlag
                drObject("EVAL") = objObject.Eval
                drObject("GROUP_ID") = objObject.GroupId
                ' The type-specific columns come from the typed lists, not from ObjectList. A
                ' print count, thumbnail list or play position must therefore be changed on the
                ' PictureList, VideoList or MusicList instance to reach the store.
                If drObject("OBJECT_TYPE") = 1 Then
                    drPicture = myobjXmlData.PictureDataTable.Rows.Find(objObject.ObjectId)
                    drPicture("PRINT_COUNT") = GetObjectToPicture(objObject).Count
                End If
                If drObject("OBJECT_TYPE") = 2 Then
                    drSub = myobjXmlData.VideoDataTable.Rows.Find(objObject.ObjectId)
                    objVideo = GetObjectToVideo(objObject)
                    ' The video's thumbnail positions are stored as comma-joined integers. For
                    ' example, a list of 10, 250 and 900 becomes "10,250,900", and an empty list
                    ' leaves "".
                    drSub("THUMBNAIL_INFO") = ""
                    For Each intInfo As Integer In objVideo.ThumbNailInfo
                        If drSub("THUMBNAIL_INFO") = "" Then
                            drSub("THUMBNAIL_INFO") = intInfo.ToString
                        Else
                            drSub("THUMBNAIL_INFO") = drSub("THUMBNAIL_INFO") & "," & intInfo.ToString
                        End If
                    Next
                End If
                If drObject("OBJECT_TYPE") = 3 Then
                    drSub = myobjXmlData.MusicDataTable.Rows.Find(objObject.ObjectId)
                    drSub("PRE_PLAY_POS") = GetObjectToMusic(objObject).PrePlayPos
                End If
            End If
        Next
        Return 0
    End Function
#End Region

#Region "カテゴリ一次のインデックス取得"
    ''' <summary>
    ''' カテゴリIDからカテゴリ一次のインデックスを返す
    ''' </summary>
    ''' <param name="p_intCategoryId">カテゴリID</param>
    ''' <returns>インデックス(0:該当なし)</returns>
    ''' <remarks></remarks>
    Public Function GetCategory1Index(ByVal p_intCategoryId As Integer) As Integer
        ' Returns the object's 1-based position in the view, so 0 can mean not found. For example,
        ' an ID at view position 2 returns 3. The result depends on the view's current sort and on
        ' any RowFilter in force.
        For intIdx As Integer = 0 To dvCategory1.Count - 1
            If dvCategory1(intIdx)("カテゴリID") = p_intCategoryId Then
                Return intIdx + 1
            End If
        Next
        Return 0
    End Function
#End Region

#Region "オブジェクトから各種別のデータを取得"
    ''' <summary>
    ''' オブジェクトに対応する画像データを返す
    ''' </summary>
    ''' <param name="p_objObject">オブジェクト</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetObjectToPicture(ByVal p_objObject As clsObject) As clsPicture
        ' Each of these lookups returns the first typed instance with the same ObjectId, or
        ' Nothing when the object has no entry in that list, as happens for a different type or
        ' before SetObjectList has run.
        Dim queryPicture As IEnumerable(Of clsPicture) = From P In PictureList Where P.ObjectId = p_objObject.ObjectId
        For Each objPicture As clsPicture In queryPicture
            Return objPicture
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' オブジェクトに対応する動画データを返す
    ''' </summary>
    ''' <param name="p_objObject">オブジェクト</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetObjectToVideo(ByVal p_objObject As clsObject) As clsVideo
        Dim queryVideo As IEnumerable(Of clsVideo) = From V In VideoList Where V.ObjectId = p_objObject.ObjectId
        For Each objVideo As clsVideo In queryVideo
            Return objVideo
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' オブジェクトに対応する音楽データを返す
    ''' </summary>
    ''' <param name="p_objObject">オブジェクト</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetObjectToMusic(ByVal p_objObject As clsObject) As clsMusic
        Dim queryMusic As IEnumerable(Of clsMusic) = From M In MusicList Where M.ObjectId = p_objObject.ObjectId
        For Each objMusic As clsMusic In queryMusic
            Return objMusic
        Next
        Return Nothing
    End Function
#End Region

#Region "ファイルをグループに追加"
    ''' <summary>
    ''' ファイルを選択グループに追加する
    ''' </summary>
    ''' <param name="p_strPath">ファイルパス</param>
    ''' <returns>追加したオブジェクトID(0:エラー)</returns>
    ''' <remarks></remarks>
    Public Function AddFileToGroup(ByVal p_strPath As String) As Long
        ' The ID is computed before the row is added, so it is one more than the current highest
        ' ID. The object row goes in before its type row. AddAllObjectListFromObjectId then reads
        ' the new rows back, so the file appears in ObjectList and its typed list. The new ID is
        ' returned, or 0 with a message when no group is selected.
        strErrorMessage = ""
        If myobjSelectGroup Is Nothing Then
            strErrorMessage = "グループが選択されていません。"
            Return 0
        End If
        Dim drMusic As DataRow
        Dim drObject As DataRow = myobjXmlData.ObjectDataTable.NewRow()
        drObject("OBJECT_ID") = GetNewObjectNo()
        Dim drPicture As DataRow
        Dim drVideo As DataRow
        ' The display pattern decides the type: "uri" is a picture (1), "opencv" a video (2) and
        ' "music" music (3). Anything else, including "", gives 0 and no type row.
        Dim strDispMethod As String = GetDispMethodByExt(New FileInfo(p_strPath).Extension)
        If strDispMethod = "uri" Then
            drObject("OBJECT_TYPE") = 1
        ElseIf strDispMethod = "opencv" Then
            drObject("OBJECT_TYPE") = 2
        ElseIf strDispMethod = "music" Then
            drObject("OBJECT_TYPE") = 3
        Else
            drObject("OBJECT_TYPE") = 0
        End If
        ' FileInfo.Name keeps the extension, and FullName resolves a relative path against the
        ' current directory.
        drObject("OBJECT_NAME") = New FileInfo(p_strPath).Name
        drObject("OBJECT_FILE_PATH") = New FileInfo(p_strPath).FullName
        drObject("THUMBNAIL_ANGLE") = 0
        drObject("THUMBNAIL_DISP_METHOD") = 0
        drObject("FREE_ITEM_ID") = 0
        drObject("OBJECT_MEMO") = ""
        drObject("HIDDEN_FLAG") = 0
        drObject("EVAL") = 0
        drObject("GROUP_ID") = myobjSelectGroup.GroupId
        myobjXmlData.ObjectDataTable.Rows.Add(drObject)

        If strDispMethod = "uri" Then
            drPicture = myobjXmlData.PictureDataTable.NewRow()
            drPicture("OBJECT_ID") = drObject("OBJECT_ID")
            drPicture("PRINT_COUNT") = 0
            myobjXmlData.PictureDataTable.Rows.Add(drPicture)
        ElseIf strDispMethod = "opencv" Then
            drVideo = myobjXmlData.VideoDataTable.NewRow()
            drVideo("OBJECT_ID") = drObject("OBJECT_ID")
            ' A video starts with the single thumbnail position 0, which
            ' AddAllObjectListFromObjectId reads back as a one-element list. Music likewise starts
            ' at play position "0", which reads back as 0.
            drVideo("THUMBNAIL_INFO") = 0
            myobjXmlData.VideoDataTable.Rows.Add(drVideo)
        ElseIf strDispMethod = "music" Then
            drMusic = myobjXmlData.MusicDataTable.NewRow()
            drMusic("OBJECT_ID") = drObject("OBJECT_ID")
            drMusic("PRE_PLAY_POS") = "0"
            myobjXmlData.MusicDataTable.Rows.Add(drMusic)
        End If
        AddAllObjectListFromObjectId(CLng(drObject("OBJECT_ID")))
        Return CLng(drObject("OBJECT_ID"))
    End Function
#End Region

#Region "オブジェクトをグループから削除"
    ''' <summary>
    ''' オブジェクトをグループから削除する
    ''' </summary>
    ''' <param name="p_intObjectId">オブジェクトID</param>
    ''' <remarks></remarks>
    Public Sub DelObjectFromGroup(ByVal p_intObjectId As Long)
        ' The object is looked up in ObjectList, and its type row and object row are marked
        ' deleted in the store inside the loop. The list removals wait until after the loop
        ' because changing a List while a query over it is being enumerated throws. If the ID is
        ' not in ObjectList, the type stays 0, no rows are touched, and Remove is handed
        ' placeholder instances that are in no list, so nothing changes.
        Dim intObjectType As Short
        Dim objMusic As clsMusic
        Dim objObject As clsObject = New clsObject
        Dim objPicture As clsPicture = New clsPicture
        Dim objVideo As clsVideo = New clsVideo
        objMusic = New clsMusic
        intObjectType = 0

        Dim queryObject As IEnumerable(Of clsObject) = From O In myobjObjectList Where O.ObjectId = p_intObjectId
        For Each objItem As clsObject In queryObject
            intObjectType = objItem.ObjectType
            If intObjectType = 1 Then
                myobjXmlData.PictureDataTable.Rows.Find(p_intObjectId).Delete()
                Dim queryPicture As IEnumerable(Of clsPicture) = From P In myobjPictureList Where P.ObjectId = p_intObjectId
                For Each objPictureItem As clsPicture In queryPicture
                    objPicture = objPictureItem
                Next
            ElseIf intObjectType = 2 Then
                myobjXmlData.VideoDataTable.Rows.Find(p_intObjectId).Delete()
                Dim queryVideo As IEnumerable(Of clsVideo) = From V In myobjVideoList Where V.ObjectId = p_intObjectId
                For Each objVideoItem As clsVideo In queryVideo
                    objVideo = objVideoItem
                Next
            ElseIf intObjectType = 3 Then
                myobjXmlData.MusicDataTable.Rows.Find(p_intObjectId).Delete()
                Dim queryMusic As IEnumerable(Of clsMusic) = From M In myobjMusicList Where M.ObjectId = p_intObjectId
                For Each objMusicItem As clsMusic In queryMusic
                    objMusic = objMusicItem
                Next
            End If
            myobjXmlData.ObjectDataTable.Rows.Find(p_intObjectId).Delete()
            objObject = objItem
        Next

        If intObjectType = 1 Then
            myobjPictureList.Remove(objPicture)
        ElseIf intObjectType = 2 Then
            myobjVideoList.Remove(objVideo)
        ElseIf intObjectType = 3 Then
            myobjMusicList.Remove(objMusic)
        End If
        myobjObjectList.Remove(objObject)
    End Sub
#End Region

#Region "サムネイルの回転"
    ''' <summary>
    ''' オブジェクトのサムネイル角度を回転させる
    ''' </summary>
    ''' <param name="p_intObjectId">オブジェクトID</param>
    ''' <param name="p_strMethod">回転方向(right/left)</param>
    ''' <returns>回転後の角度</returns>
    ''' <remarks></remarks>
    Public Function RotateAngle(ByVal p_intObjectId As Short, ByVal p_strMethod As String) As Short
        ' Only current store rows are searched, because Field throws on a deleted row. The new
        ' angle goes to the ObjectList entry and to the row, but the typed-list instance keeps its
        ' old angle. If no row matches, 0 is returned.
        Dim intAngle As Short
        Dim queryRow = From O In myobjXmlData.ObjectDataTable.AsEnumerable
                       Where O.RowState <> DataRowState.Deleted
                       Where O.Field(Of Long)("OBJECT_ID") = p_intObjectId
        Dim queryObject As IEnumerable(Of clsObject)
        For Each drObject As DataRow In queryRow
            queryObject = From O In ObjectList Where O.ObjectId = p_intObjectId
            For Each objObject As clsObject In queryObject
                intAngle = GetRotateAngle(CShort(objObject.ThumbnailAngle), p_strMethod)
                objObject.ThumbnailAngle = intAngle
            Next
            drObject("THUMBNAIL_ANGLE") = intAngle
        Next
        Return intAngle
    End Function

    ''' <summary>
    ''' 回転後の角度を返す
    ''' </summary>
    ''' <param name="p_intAngle">現在の角度</param>
    ''' <param name="p_strMethod">回転方向(right/left)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRotateAngle(ByVal p_intAngle As Short, ByVal p_strMethod As String) As Short
        ' Turns the angle a quarter turn clockwise for "right" and anticlockwise for "left". For
        ' example, 270 right gives 0, and 0 left gives 270. Any other angle, such as 45, or any
        ' other method string, including "Right", returns 0.
        If p_strMethod = "right" Then
            Select Case p_intAngle
                Case 90
                    Return 180
                Case 180
                    Return 270
                Case 270
                    Return 0
                Case 0
                    Return 90
            End Select
        ElseIf p_strMethod = "left" Then
            Select Case p_intAngle
                Case 90
                    Return 0
                Case 180
                    Return 90
                Case 270
                    Return 180
                Case 0
                    Return 270
            End Select
        End If
        Return 0
    End Function
#End Region

#Region "カテゴリの更新"
    ''' <summary>
    ''' カテゴリ一次の内容をカテゴリデータに反映する
    ''' </summary>
    ''' <param name="p_strGroupCategoryKind">カテゴリ種別</param>
    ''' <param name="p_intGroupCategoryId">カテゴリID</param>
    ''' <remarks></remarks>
    Public Sub UpCategory(ByVal p_strGroupCategoryKind As String, ByVal p_intGroupCategoryId As Long)
        Dim blnExist As Boolean
        Dim drvCategory As DataRowView
        Dim drNew As DataRow
        ' カテゴリID is an untyped, string column, so the ID is quoted in the filter. The row must
        ' already be in the local table, or dvCategory1(0) throws. The filter is cleared straight
        ' away so that later users of the view see every row, and the DataRowView taken here stays
        ' usable.
        dvCategory1.RowFilter = "カテゴリ種別='" & p_strGroupCategoryKind & "' AND カテゴリID='" & p_intGroupCategoryId & "'"
        drvCategory = dvCategory1(0)
        dvCategory1.RowFilter = ""
        blnExist = False
        ' Deleted rows are excluded before Field reads them. An existing current row gets the
        ' local name and sort; otherwise a new store row is added from the local row, so this
        ' method covers both editing and adding.
        Dim queryCategory = From C In myobjXmlData.CategoryDataTable.AsEnumerable
                            Where C.RowState <> DataRowState.Deleted
                            Where C.Field(Of String)("GROUP_CATEGORY_KIND") = p_strGroupCategoryKind And C.Field(Of Integer)("GROUP_CATEGORY_ID") = p_intGroupCategoryId
        For Each drCategory As DataRow In queryCategory
            drCategory("GROUP_CATEGORY_NAME") = drvCategory("カテゴリ名")
            drCategory("SORT_NO") = drvCategory("ソート")
            blnExist = True
            Exit For
        Next
        If Not blnExist Then
            drNew = myobjXmlData.CategoryDataTable.NewRow()
            drNew("GROUP_CATEGORY_KIND") = drvCategory("カテゴリ種別")
            drNew("GROUP_CATEGORY_ID") = drvCategory("カテゴリID")
            drNew("GROUP_CATEGORY_NAME") = drvCategory("カテゴリ名")
            drNew("SORT_NO") = drvCategory("ソート")
            myobjXmlData.CategoryDataTable.Rows.Add(drNew)
        End If
    End Sub
#End Region

#Region "新規カテゴリIDの取得"
    ''' <summary>
    ''' 新規カテゴリIDの取得
    ''' </summary>
    ''' <param name="p_strCategoryKind">カテゴリ種別</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNewCategoryId(ByVal p_strCategoryKind As String) As Integer
        ' The ID is the highest ID of that kind plus 1, or 1 when the kind has none. For example,
        ' IDs 1, 2 and 5 give 6. The ID is not reserved, so two calls return the same value until
        ' UpCategory adds a row.
        Dim intNewId As Integer
        Dim queryCategory = From C In New DataView(myobjXmlData.CategoryDataTable).ToTable.AsEnumerable
                            Where C.Field(Of String)("GROUP_CATEGORY_KIND") = p_strCategoryKind
                            Order By C.Field(Of Integer)("GROUP_CATEGORY_ID") Descending
        intNewId = 1
        For Each drCategory As DataRow In queryCategory
            intNewId = CInt(drCategory("GROUP_CATEGORY_ID")) + 1
            Exit For
        Next
        Return intNewId
    End Function
#End Region

#Region "カテゴリの削除"
    ''' <summary>
    ''' カテゴリを削除し、後続のソート順を詰める
    ''' </summary>
    ''' <param name="p_strGroupCategoryKind">カテゴリ種別</param>
    ''' <param name="p_intGroupCategoryId">カテゴリID</param>
    ''' <remarks></remarks>
    Public Sub DelCategory(ByVal p_strGroupCategoryKind As String, ByVal p_intGroupCategoryId As Integer)
        ' The deleted row's sort number is taken first. Every later row of the same kind is then
        ' renumbered one lower, in order, so the sort numbers stay contiguous from 1. For example,
        ' sorts 1, 2, 3 and 4 with 2 deleted leave 3 and 4 as 2 and 3. UpDownCategory depends on
        ' that contiguity.
        Dim intSortNo As Integer
        Dim dicSort As New Dictionary(Of Integer, Integer)
        Dim querySort As OrderedEnumerableRowCollection(Of DataRow)
        Dim queryTarget = From C In New DataView(myobjXmlData.CategoryDataTable).ToTable.AsEnumerable
                          Where C.Field(Of String)("GROUP_CATEGORY_KIND") = p_strGroupCategoryKind And C.Field(Of Integer)("GROUP_CATEGORY_ID") = p_intGroupCategoryId
        For Each drTarget As DataRow In queryTarget
            intSortNo = CInt(drTarget("SORT_NO"))
        Next

        querySort = From C In New DataView(myobjXmlData.CategoryDataTable).ToTable.AsEnumerable
                    Where C.Field(Of String)("GROUP_CATEGORY_KIND") = p_strGroupCategoryKind And C.Field(Of Integer)("SORT_NO") > intSortNo
                    Order By C.Field(Of Integer)("SORT_NO")
        For Each drSort As DataRow In querySort
            dicSort.Add(CInt(drSort("GROUP_CATEGORY_ID")), intSortNo)
            intSortNo += 1
        Next

        ' The local lookup filters on ID only, because the local table holds one kind. The store
        ' lookup also needs the kind, because IDs repeat across kinds. DataTable.Select returns
        ' only current rows, so deleted rows are not renumbered.
        For Each intKey As Integer In dicSort.Keys
            dtCategory1Table.Select("カテゴリID=" & intKey)(0)("ソート") = dicSort(intKey)
            myobjXmlData.CategoryDataTable.Select("GROUP_CATEGORY_KIND='" & p_strGroupCategoryKind & "' AND GROUP_CATEGORY_ID=" & intKey)(0)("SORT_NO") = dicSort(intKey)
        Next

        ' Deleting through the view deletes the underlying row in dtCategory1Table, and the store
        ' row of the same kind and ID is deleted after it.
        dvCategory1.RowFilter = "カテゴリ種別='" & p_strGroupCategoryKind & "' AND カテゴリID='" & p_intGroupCategoryId & "'"
        dvCategory1(0).Delete()
        dvCategory1.RowFilter = ""
        myobjXmlData.CategoryDataTable.Select("GROUP_CATEGORY_KIND='" & p_strGroupCategoryKind & "' AND GROUP_CATEGORY_ID=" & p_intGroupCategoryId)(0).Delete()
    End Sub
#End Region

#Region "カテゴリの並べ替え"
    ''' <summary>
    ''' カテゴリのソート順を入れ替える
    ''' </summary>
    ''' <param name="p_strMethod">Up/Down</param>
    ''' <param name="p_strCategoryKind">カテゴリ種別</param>
    ''' <param name="p_intCategoryId">カテゴリID</param>
    ''' <returns>入れ替えたカテゴリID(0:入れ替えなし)</returns>
    ''' <remarks></remarks>
    Public Function UpDownCategory(ByVal p_strMethod As String, ByVal p_strCategoryKind As String, ByVal p_intCategoryId As Integer) As Integer
        ' Only GROUP_CATEGORY1 is handled; any other kind returns 0. "Up" raises the sort number
        ' by one, and any other method string lowers it. The last and first positions are found by
        ' comparing with the row count and with 1, which assumes contiguous sorts from 1.
        Dim drTarget As DataRow
        If p_strCategoryKind = "GROUP_CATEGORY1" Then
            drTarget = dtCategory1Table.Select("カテゴリID='" & p_intCategoryId & "'")(0)
        Else
            Return 0
        End If
        Dim drOther As DataRow
        If p_strMethod = "Up" Then
            If drTarget("ソート") = dtCategory1Table.Rows.Count Then
                Return 0
            End If
            ' ソート is Int32, so the quoted value in the filter is read as a number.
            drOther = dtCategory1Table.Select("ソート='" & (CInt(drTarget("ソート")) + 1) & "'")(0)
            ' The target and the neighbour exchange sort numbers, and both store rows are updated
            ' to match. For example, a target at 2 moving Up swaps with the row at 3, so the
            ' target becomes 3 and the neighbour 2; the neighbour's ID is returned.
            drTarget("ソート") = drTarget("ソート") + 1
            drOther("ソート") = drTarget("ソート") - 1
            myobjXmlData.CategoryDataTable.Select("GROUP_CATEGORY_KIND='" & p_strCategoryKind & "' AND GROUP_CATEGORY_ID=" & p_intCategoryId)(0)("SORT_NO") = drTarget("ソート")
            myobjXmlData.CategoryDataTable.Select("GROUP_CATEGORY_KIND='" & p_strCategoryKind & "' AND GROUP_CATEGORY_ID=" & drOther("カテゴリID"))(0)("SORT_NO") = drOther("ソート")
            Return CInt(drOther("カテゴリID"))
        End If
        If drTarget("ソート") = 1 Then
            Return 0
        End If
        drOther = dtCategory1Table.Select("ソート='" & (CInt(drTarget("ソート")) - 1) & "'")(0)
        drTarget("ソート") = drTarget("ソート") - 1
        drOther("ソート") = drTarget("ソート") + 1
        myobjXmlData.CategoryDataTable.Select("GROUP_CATEGORY_KIND='" & p_strCategoryKind & "' AND GROUP_CATEGORY_ID=" & p_intCategoryId)(0)("SORT_NO") = drTarget("ソート")
        myobjXmlData.CategoryDataTable.Select("GROUP_CATEGORY_KIND='" & p_strCategoryKind & "' AND GROUP_CATEGORY_ID=" & drOther("カテゴリID"))(0)("SORT_NO") = drOther("ソート")
        Return CInt(drOther("カテゴリID"))
    End Function
#End Region

#Region "自由項目の更新"
    ''' <summary>
    ''' 自由項目マスタの内容を自由項目データに反映する
    ''' </summary>
    ''' <param name="p_intFreeItemId">自由項目ID</param>
    ''' <remarks></remarks>
    Public Sub UpFreeItem(ByVal p_intFreeItemId As Long)
        ' Works like UpCategory for free items: the local row is picked through a short-lived
        ' RowFilter with the ID quoted for the string column, and is then written over a current
        ' store row or added as a new one.
        dvFreeItem.RowFilter = "自由項目ID='" & p_intFreeItemId & "'"
        Dim blnExist As Boolean
        Dim drvFreeItem As DataRowView = dvFreeItem(0)
        dvFreeItem.RowFilter = ""
        blnExist = False
        Dim drNew As DataRow
        Dim queryFreeItem = From C In myobjXmlData.FreeItemDataTable.AsEnumerable
                            Where C.RowState <> DataRowState.Deleted
                            Where C.Field(Of Integer)("FREE_ITEM_ID") = p_intFreeItemId
        For Each drFreeItem As DataRow In queryFreeItem
            drFreeItem("FREE_ITEM_NAME") = drvFreeItem("自由項目名称")
            drFreeItem("SORT_NO") = drvFreeItem("ソート")
            blnExist = True
            Exit For
        Next
        If Not blnExist Then
            drNew = myobjXmlData.FreeItemDataTable.NewRow()
            drNew("FREE_ITEM_ID") = drvFreeItem("自由項目ID")
            drNew("FREE_ITEM_NAME") = drvFreeItem("自由項目名称")
            drNew("SORT_NO") = drvFreeItem("ソート")
            myobjXmlData.FreeItemDataTable.Rows.Add(drNew)
        End If
    End Sub
#End Region

#Region "新規自由項目IDの取得"
    ''' <summary>
    ''' 新規自由項目IDの取得
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNewFreeItemId() As Long
        ' The ID is the highest FREE_ITEM_ID plus 1 over current rows, or 1 when there are none.
        ' It is not reserved until UpFreeItem adds a row.
        Dim intNewId As Integer
        Dim queryFreeItem = From C In New DataView(myobjXmlData.FreeItemDataTable).ToTable.AsEnumerable
                            Order By C.Field(Of Integer)("FREE_ITEM_ID") Descending
        intNewId = 1
        For Each drFreeItem As DataRow In queryFreeItem
            intNewId = CInt(drFreeItem("FREE_ITEM_ID")) + 1
            Exit For
        Next
        Return intNewId
    End Function
#End Region

#Region "自由項目の削除"
    ''' <summary>
    ''' 自由項目を削除し、後続のソート順を詰める
    ''' </summary>
    ''' <param name="p_intFreeItemId">自由項目ID</param>
    ''' <remarks></remarks>
    Public Sub DelFreeItem(ByVal p_intFreeItemId As Long)
        ' Works like DelCategory without a kind. Items after the deleted one are each renumbered
        ' one lower in both tables, and then the local and store rows are deleted. For example,
        ' sorts 1, 2 and 3 with 1 deleted leave 2 and 3 as 1 and 2.
        Dim intSortNo As Integer
        Dim dicSort As New Dictionary(Of Integer, Integer)
        Dim queryTarget = From C In New DataView(myobjXmlData.FreeItemDataTable).ToTable.AsEnumerable
                          Where C.Field(Of Integer)("FREE_ITEM_ID") = p_intFreeItemId
        Dim querySort As OrderedEnumerableRowCollection(Of DataRow)
        For Each drTarget As DataRow In queryTarget
            intSortNo = CInt(drTarget("SORT_NO"))
        Next

        querySort = From C In New DataView(myobjXmlData.FreeItemDataTable).ToTable.AsEnumerable
                    Where C.Field(Of Integer)("SORT_NO") > intSortNo
                    Order By C.Field(Of Integer)("SORT_NO")
        For Each drSort As DataRow In querySort
            dicSort.Add(CInt(drSort("FREE_ITEM_ID")), intSortNo)
            intSortNo += 1
        Next

        For Each intKey As Integer In dicSort.Keys
            dtFreeItem.Select("自由項目ID=" & intKey)(0)("ソート") = dicSort(intKey)
            myobjXmlData.FreeItemDataTable.Select("FREE_ITEM_ID=" & intKey)(0)("SORT_NO") = dicSort(intKey)
        Next

        dvFreeItem.RowFilter = "自由項目ID='" & p_intFreeItemId & "'"
        dvFreeItem(0).Delete()
        dvFreeItem.RowFilter = ""
        myobjXmlData.FreeItemDataTable.Select("FREE_ITEM_ID=" & p_intFreeItemId)(0).Delete()
    End Sub
#End Region

#Region "自由項目の並べ替え"
    ''' <summary>
    ''' 自由項目のソート順を入れ替える
    ''' </summary>
    ''' <param name="p_strMethod">Up/Down</param>
    ''' <param name="p_intFreeItemId">自由項目ID</param>
    ''' <returns>入れ替えた自由項目ID(0:入れ替えなし)</returns>
    ''' <remarks></remarks>
    Public Function UpDownFreeItem(ByVal p_strMethod As String, ByVal p_intFreeItemId As Long) As Integer
        ' Works like UpDownCategory. "Up" moves the item one sort number higher and stops at the
        ' row count, any other method moves it lower and stops at 1, and the swapped neighbour's
        ' ID is returned or 0 when nothing moved.
        Dim drTarget As DataRow = dtFreeItem.Select("自由項目ID='" & p_intFreeItemId & "'")(0)
        Dim drOther As DataRow
        If p_strMethod = "Up" Then
            If drTarget("ソート") = dtFreeItem.Rows.Count Then
                Return 0
            End If
            drOther = dtFreeItem.Select("ソート='" & (CInt(drTarget("ソート")) + 1) & "'")(0)
            drTarget("ソート") = drTarget("ソート") + 1
            drOther("ソート") = drTarget("ソート") - 1
            myobjXmlData.FreeItemDataTable.Select("FREE_ITEM_ID=" & p_intFreeItemId)(0)("SORT_NO") = drTarget("ソート")
            myobjXmlData.FreeItemDataTable.Select("FREE_ITEM_ID=" & drOther("自由項目ID"))(0)("SORT_NO") = drOther("ソート")
            Return CInt(drOther("自由項目ID"))
        End If
        If drTarget("ソート") = 1 Then
            Return 0
        End If
        drOther = dtFreeItem.Select("ソート='" & (CInt(drTarget("ソート")) - 1) & "'")(0)
        drTarget("ソート") = drTarget("ソート") - 1
        drOther("ソート") = drTarget("ソート") + 1
        myobjXmlData.FreeItemDataTable.Select("FREE_ITEM_ID=" & p_intFreeItemId)(0)("SORT_NO") = drTarget("ソート")
        myobjXmlData.FreeItemDataTable.Select("FREE_ITEM_ID=" & drOther("自由項目ID"))(0)("SORT_NO") = drOther("ソート")
        Return CInt(drOther("自由項目ID"))
    End Function
#End Region

#Region "設定値の取得と更新"
    ''' <summary>
    ''' 設定キーに対応する設定値を返す
    ''' </summary>
    ''' <param name="p_strSetKey">設定キー</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReturnSetValue(ByVal p_strSetKey As String) As String
        ' Reads the local copy, not the store, so a default added by ComplementDefaultSettings is
        ' visible only after SetSettingsDataTable runs again. An absent key returns "", the same
        ' as a key stored with an empty value. Keys are compared case-sensitively.
        Dim querySettings = From ST In dtSettingsDataTable.AsEnumerable
                            Where ST.Field(Of String)("設定キー") = p_strSetKey
        For Each drSettings As DataRow In querySettings
            If drSettings("設定キー") = p_strSetKey Then
                Return CStr(drSettings("設定値"))
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' 設定値を更新する(存在しない場合は追加する)
    ''' </summary>
    ''' <param name="p_strSetKey">設定キー</param>
    ''' <param name="p_strSetValue">設定値</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpSettings(ByVal p_strSetKey As String, ByVal p_strSetValue As String) As Short
        ' Inserts or updates in both the local table and the data store, so ReturnSetValue and the
        ' saved file agree without a reload.
        Dim blnNew As Boolean
        Dim drNew As DataRow
        Dim queryXmlSettings As EnumerableRowCollection(Of DataRow)
        Dim querySettings = From ST In dtSettingsDataTable.AsEnumerable
                            Where ST.Field(Of String)("設定キー") = p_strSetKey
        blnNew = True
        ' Every row with the key is overwritten, so any duplicates end up with the same value. A
        ' new row is added only when none matched. The same rule is applied again to the store
        ' table below.
        For Each drSettings As DataRow In querySettings
            blnNew = False
            drSettings("設定キー") = p_strSetKey
            drSettings("設定値") = p_strSetValue
        Next
        If blnNew Then
            drNew = dtSettingsDataTable.NewRow()
            drNew("設定キー") = p_strSetKey
            drNew("設定値") = p_strSetValue
            dtSettingsDataTable.Rows.Add(drNew)
        End If

        queryXmlSettings = From ST In myobjXmlData.SettingsDataTable.AsEnumerable
                           Where ST.Field(Of String)("SET_KEY") = p_strSetKey
        blnNew = True
        For Each drXmlSettings As DataRow In queryXmlSettings
            blnNew = False
            drXmlSettings("SET_KEY") = p_strSetKey
            drXmlSettings("SET_VALUE") = p_strSetValue
        Next
        If blnNew Then
            drNew = myobjXmlData.SettingsDataTable.NewRow()
            drNew("SET_KEY") = p_strSetKey
            drNew("SET_VALUE") = p_strSetValue
            myobjXmlData.SettingsDataTable.Rows.Add(drNew)
        End If
        Return 0
    End Function
#End Region

#Region "自動インポート"
    ''' <summary>
    ''' 自動インポート対象フォルダの追加
    ''' </summary>
    ''' <param name="p_strPath">フォルダパス</param>
    ''' <returns>0:正常 1:登録済み</returns>
    ''' <remarks></remarks>
    Public Function AddAutoImport(ByVal p_strPath As String) As Short
        ' A path already in the list returns 1 and changes nothing, with an exact, case-sensitive
        ' comparison. The new entry has only its path set, so the file and method columns get
        ' whatever clsImport holds by default.
        Dim drNew As DataRow
        Dim objImport As clsImport
        Dim queryImport As IEnumerable(Of clsImport) = From AI In myobjAutoImportList Where AI.ImportPath = p_strPath
        For Each objExist As clsImport In queryImport
            Return 1
        Next
        objImport = New clsImport
        objImport.ImportPath = p_strPath
        myobjAutoImportList.Add(objImport)
        drNew = myobjXmlData.AutoImport.NewRow()
        drNew("IMPORT_PATH") = objImport.ImportPath
        drNew("IMPORT_FILE") = objImport.ImportFile
        drNew("IMPORT_METHOD") = objImport.ImportMethod
        myobjXmlData.AutoImport.Rows.Add(drNew)
        Return 0
    End Function

    ''' <summary>
    ''' 自動インポート対象フォルダの内容をデータに反映する
    ''' </summary>
    ''' <param name="p_strPath">フォルダパス</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateAutoImportDataAc(ByVal p_strPath As String) As Short
        ' Copies the file and method of each list entry with this path onto every store row with
        ' the same path. The path itself is never changed, and an unknown path does nothing.
        Dim queryImport As IEnumerable(Of clsImport) = From AI In myobjAutoImportList Where AI.ImportPath = p_strPath
        Dim queryRow As EnumerableRowCollection(Of DataRow)
        For Each objImport As clsImport In queryImport
            queryRow = From D_AI In myobjXmlData.AutoImport.AsEnumerable
                       Where D_AI.Field(Of String)("IMPORT_PATH") = objImport.ImportPath
            For Each drImport As DataRow In queryRow
                drImport("IMPORT_FILE") = objImport.ImportFile
                drImport("IMPORT_METHOD") = objImport.ImportMethod
            Next
        Next
        Return 0
    End Function

    ''' <summary>
    ''' 自動インポート対象フォルダの削除
    ''' </summary>
    ''' <param name="p_strPath">フォルダパス</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DelAutoImport(ByVal p_strPath As String) As Short
        ' Only the first matching row and the first matching list entry are removed. Exit For is
        ' needed because removing from the collection being enumerated would make the next
        ' iteration throw. Rows.Remove takes the row out at once instead of marking it deleted.
        Dim queryImport As IEnumerable(Of clsImport) = From AI In myobjAutoImportList Where AI.ImportPath = p_strPath
        For Each objImport As clsImport In queryImport
            Dim queryRow = From D_AI In myobjXmlData.AutoImport.AsEnumerable
                           Where D_AI.Field(Of String)("IMPORT_PATH") = objImport.ImportPath
            For Each drImport As DataRow In queryRow
                myobjXmlData.AutoImport.Rows.Remove(drImport)
                Exit For
            Next
            myobjAutoImportList.Remove(objImport)
            Exit For
        Next
        Return 0
    End Function

    ''' <summary>
    ''' 全ての自動インポートを実行する
    ''' </summary>
    ''' <remarks></remarks>
    Public Async Sub ExecAllImport()
        ' As an Async Sub, this returns to the caller at the Await and offers nothing to await or
        ' to catch errors from. The imports run one after another on a thread-pool thread. Each
        ' import is handed the model's own lists and data object, so whatever ExecImport changes
        ' is visible through this model. The list reference is captured first, so replacing
        ' AutoImportList during the run does not affect it.
        Dim lstImport As List(Of clsImport) = myobjAutoImportList
        Await Task.Run(Sub()
                           For Each objImport As clsImport In lstImport
                               objImport.ExtPtnList = objListExtPtn
                               objImport.GroupList = myobjGroupList
                               objImport.ObjectList = myobjObjectList
                               objImport.PictureList = myobjPictureList
                               objImport.VideoList = myobjVideoList
                               objImport.MusicList = myobjMusicList
                               objImport.DataAccess = myobjXmlData
                               objImport.ExecImport()
                           Next
                       End Sub)
    End Sub
#End Region

#Region "ファイルを開く"
    ''' <summary>
    ''' 関連付けられたアプリケーションでファイルを開く
    ''' </summary>
    ''' <param name="p_strOpenFilePath">ファイルパス</param>
    ''' <returns>エラーメッセージ(正常時は空文字)</returns>
    ''' <remarks></remarks>
    Public Function OpenFile(ByVal p_strOpenFilePath As String) As String
        ' Returns the exception message when the start fails and "" otherwise, so callers should
        ' test for an empty string instead of catching.
        Try
            Process.Start(p_strOpenFilePath)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function
#End Region

#Region "プライベートメソッド"
    ''' <summary>
    ''' グループIDからグループをグループリストに追加する
    ''' </summary>
    ''' <param name="p_intGroupId">グループID</param>
    ''' <remarks></remarks>
    Private Sub AddGroupListFromGroupId(ByVal p_intGroupId As Integer)
        ' Appends every current group row with the ID to GroupList, with no check for an entry
        ' that is already there. A null or unparsable date leaves the clsGroup default.
        Dim objGroup As clsGroup
        Dim queryGroup = From G In New DataView(myobjXmlData.GroupDataTable).ToTable.AsEnumerable
                         Where G.Field(Of Integer)("GROUP_ID") = p_intGroupId
        Dim strDate As String
        For Each drGroup As DataRow In queryGroup
            objGroup = New clsGroup
            objGroup.GroupId = CInt(drGroup("GROUP_ID"))
            objGroup.GroupName = CStr(drGroup("GROUP_NAME"))
            If Not IsDBNull(drGroup("GROUP_DATE")) Then
                strDate = CStr(drGroup("GROUP_DATE"))
                If IsDate(strDate) Then
                    objGroup.GroupDate = Date.Parse(strDate).ToString("yyyy/MM/dd")
                End If
            End If
            objGroup.GroupCategory1 = CShort(drGroup("GROUP_CATEGORY_ID1"))
            objGroup.GroupCategory2 = CShort(drGroup("GROUP_CATEGORY_ID2"))
            objGroup.GroupMemo = CStr(drGroup("GROUP_MEMO"))
            objGroup.HiddenFlag = CStr(drGroup("HIDDEN_FLAG"))
            objGroup.OwnerId = CStr(drGroup("OWNER_ID"))
            objGroup.ParentGroupId = CStr(drGroup("PARENT_GROUP_ID"))
            myobjGroupList.Add(objGroup)
        Next
    End Sub

    ''' <summary>
    ''' オブジェクトIDからオブジェクトを各リストに追加する
    ''' </summary>
    ''' <param name="p_intObjectId">オブジェクトID</param>
    ''' <remarks></remarks>
    Private Sub AddAllObjectListFromObjectId(ByVal p_intObjectId As Long)
        ' Reads from current-row copies, so a deleted object yields nothing. Each object always
        ' goes into ObjectList. Types 1, 2 and 3 also get a separately built typed instance with
        ' the same common fields plus that type's own row data. Type 0, which AddFileToGroup gives
        ' to unknown extensions, appears only in ObjectList.
        Dim objMusic As clsMusic
        Dim objObject As clsObject
        Dim objPicture As clsPicture
        Dim objVideo As clsVideo
        Dim queryObject = From O In New DataView(myobjXmlData.ObjectDataTable).ToTable.AsEnumerable
                          Where O.Field(Of Long)("OBJECT_ID") = p_intObjectId
        Dim arrThumbNailInfo As String()
        Dim queryPicture As EnumerableRowCollection(Of DataRow)
        Dim queryVideo As EnumerableRowCollection(Of DataRow)
        Dim queryMusic As EnumerableRowCollection(Of DataRow)
        For Each drObject As DataRow In queryObject
            objObject = New clsObject
            objObject.ObjectId = CLng(drObject("OBJECT_ID"))
            objObject.ObjectType = CShort(drObject("OBJECT_TYPE"))
            objObject.ObjectName = CStr(drObject("OBJECT_NAME"))
            objObject.ObjectFilePath = CStr(drObject("OBJECT_FILE_PATH"))
            objObject.ThumbnailAngle = CInt(drObject("THUMBNAIL_ANGLE"))
            objObject.ThumbnailDispMethod = CStr(drObject("THUMBNAIL_DISP_METHOD"))
            objObject.FreeItemId = CShort(drObject("FREE_ITEM_ID"))
            objObject.ObjectMemo = CStr(drObject("OBJECT_MEMO"))
            objObject.HiddenFlag = CStr(drObject("HIDDEN_FLAG"))
            objObject.Eval = CShort(drObject("EVAL"))
            objObject.GroupId = CStr(drObject("GROUP_ID"))
            myobjObjectList.Add(objObject)

            If objObject.ObjectType = 1 Then
                objPicture = New clsPicture
                objPicture.ObjectId = CLng(drObject("OBJECT_ID"))
                objPicture.ObjectType = CShort(drObject("OBJECT_TYPE"))
                objPicture.ObjectName = CStr(drObject("OBJECT_NAME"))
                objPicture.ObjectFilePath = CStr(drObject("OBJECT_FILE_PATH"))
                objPicture.ThumbnailAngle = CInt(drObject("THUMBNAIL_ANGLE"))
                objPicture.ThumbnailDispMethod = CStr(drObject("THUMBNAIL_DISP_METHOD"))
                objPicture.FreeItemId = CShort(drObject("FREE_ITEM_ID"))
                objPicture.ObjectMemo = CStr(drObject("OBJECT_MEMO"))
                objPicture.HiddenFlag = CStr(drObject("HIDDEN_FLAG"))
                objPicture.Eval = CShort(drObject("EVAL"))
                objPicture.GroupId = CStr(drObject("GROUP_ID"))
                queryPicture = From O In New DataView(myobjXmlData.PictureDataTable).ToTable.AsEnumerable
                               Where O.Field(Of Long)("OBJECT_ID") = p_intObjectId
                For Each drPicture As DataRow In queryPicture
                    objPicture.Count = CInt(drPicture("PRINT_COUNT"))
                Next
                myobjPictureList.Add(objPicture)
            ElseIf objObject.ObjectType = 2 Then
                objVideo = New clsVideo
                objVideo.ObjectId = CLng(drObject("OBJECT_ID"))
                objVideo.ObjectType = CShort(drObject("OBJECT_TYPE"))
                objVideo.ObjectName = CStr(drObject("OBJECT_NAME"))
                objVideo.ObjectFilePath = CStr(drObject("OBJECT_FILE_PATH"))
                objVideo.ThumbnailAngle = CInt(drObject("THUMBNAIL_ANGLE"))
                objVideo.ThumbnailDispMethod = CStr(drObject("THUMBNAIL_DISP_METHOD"))
                objVideo.FreeItemId = CShort(drObject("FREE_ITEM_ID"))
                objVideo.ObjectMemo = CStr(drObject("OBJECT_MEMO"))
                objVideo.HiddenFlag = CStr(drObject("HIDDEN_FLAG"))
                objVideo.Eval = CShort(drObject("EVAL"))
                objVideo.GroupId = CStr(drObject("GROUP_ID"))
                queryVideo = From O In New DataView(myobjXmlData.VideoDataTable).ToTable.AsEnumerable
                             Where O.Field(Of Long)("OBJECT_ID") = p_intObjectId
                For Each drVideo As DataRow In queryVideo
                    Dim strThumbNailInfo As String = CStr(drVideo("THUMBNAIL_INFO"))
                    ' The stored text is split on commas and each part is converted with CInt. For
                    ' example, "10,250" gives 10 and 250, and the initial "0" from AddFileToGroup
                    ' gives a single 0.
                    arrThumbNailInfo = strThumbNailInfo.Split(","c)
                    For intIdx As Integer = 0 To arrThumbNailInfo.Count - 1
                        objVideo.ThumbNailInfo.Add(CInt(arrThumbNailInfo(intIdx)))
                    Next
                Next
                myobjVideoList.Add(objVideo)
            ElseIf objObject.ObjectType = 3 Then
                objMusic = New clsMusic
                objMusic.ObjectId = CLng(drObject("OBJECT_ID"))
                objMusic.ObjectType = CShort(drObject("OBJECT_TYPE"))
                objMusic.ObjectName = CStr(drObject("OBJECT_NAME"))
                objMusic.ObjectFilePath = CStr(drObject("OBJECT_FILE_PATH"))
                objMusic.ThumbnailAngle = CInt(drObject("THUMBNAIL_ANGLE"))
                objMusic.ThumbnailDispMethod = CStr(drObject("THUMBNAIL_DISP_METHOD"))
                objMusic.FreeItemId = CShort(drObject("FREE_ITEM_ID"))
                objMusic.ObjectMemo = CStr(drObject("OBJECT_MEMO"))
                objMusic.HiddenFlag = CStr(drObject("HIDDEN_FLAG"))
                objMusic.Eval = CShort(drObject("EVAL"))
                objMusic.GroupId = CStr(drObject("GROUP_ID"))
                queryMusic = From O In New DataView(myobjXmlData.MusicDataTable).ToTable.AsEnumerable
                             Where O.Field(Of Long)("OBJECT_ID") = p_intObjectId
                For Each drMusic As DataRow In queryMusic
                    objMusic.PrePlayPos = CInt(drMusic("PRE_PLAY_POS"))
                Next
                myobjMusicList.Add(objMusic)
            End If
        Next
    End Sub

    ''' <summary>
    ''' 新規オブジェクトIDの取得
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetNewObjectNo() As Long
        ' The ID is the highest current OBJECT_ID plus 1, or 1 when the table is empty. For
        ' example, IDs 4 and 9 give 10. AddFileToGroup calls this before adding its row, so the
        ' new row is not yet counted.
        Dim dvObject As DataView = New DataView(myobjXmlData.ObjectDataTable)
        Dim dtObject As DataTable = dvObject.ToTable()
        Dim queryObject = From O In dtObject.AsEnumerable
                          Order By O.Field(Of Long)("OBJECT_ID") Descending
        For Each drObject As DataRow In queryObject
            Return CLng(drObject("OBJECT_ID")) + 1
        Next
        Return 1
    End Function

    ''' <summary>
    ''' 設定データに未登録の既定値を補完する
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ComplementDefaultSettings()
        ' Only missing keys are added, and existing values are never overwritten. The rows go into
        ' the data store's table, not dtSettingsDataTable, so ReturnSetValue sees these defaults
        ' only after SetSettingsDataTable runs again.
        Dim blnExist As Boolean = False
        Dim drNew As DataRow

        ' Each block below follows the same pattern: it checks the store for the key and adds one
        ' row with the default value only when no row exists.
        Dim queryTitle = From ST In myobjXmlData.SettingsDataTable.AsEnumerable
                         Where ST.Field(Of String)("SET_KEY") = "TITLE"
        For Each drSettings As DataRow In queryTitle
            blnExist = True
        Next
        If Not blnExist Then
            drNew = myobjXmlData.SettingsDataTable.NewRow()
            drNew("SET_KEY") = "TITLE"
            ' The default title is the open file's name without folder or extension, from
            ' GetFilenameFromFullPath. For example, a path ending in \photos.xml gives photos.
            drNew("SET_VALUE") = GetFilenameFromFullPath(strOpenXmlDataFilePath)
            myobjXmlData.SettingsDataTable.Rows.Add(drNew)
        End If

        blnExist = False
        Dim queryRingReadEnd = From ST In myobjXmlData.SettingsDataTable.AsEnumerable
                               Where ST.Field(Of String)("SET_KEY") = "RING_READ_END"
        For Each drSettings As DataRow In queryRingReadEnd
            blnExist = True
        Next
        If Not blnExist Then
            drNew = myobjXmlData.SettingsDataTable.NewRow()
            drNew("SET_KEY") = "RING_READ_END"
            drNew("SET_VALUE") = "0"
            myobjXmlData.SettingsDataTable.Rows.Add(drNew)
        End If

        blnExist = False
        Dim queryGroupSort = From ST In myobjXmlData.SettingsDataTable.AsEnumerable
                             Where ST.Field(Of String)("SET_KEY") = "GROUP_SORT"
        For Each drSettings As DataRow In queryGroupSort
            blnExist = True
        Next
        If Not blnExist Then
            drNew = myobjXmlData.SettingsDataTable.NewRow()
            drNew("SET_KEY") = "GROUP_SORT"
            drNew("SET_VALUE") = "0"
            myobjXmlData.SettingsDataTable.Rows.Add(drNew)
        End If

        blnExist = False
        Dim queryDispSize = From ST In myobjXmlData.SettingsDataTable.AsEnumerable
                            Where ST.Field(Of String)("SET_KEY") = "DISP_SIZE"
        For Each drSettings As DataRow In queryDispSize
            blnExist = True
        Next
        If Not blnExist Then
            drNew = myobjXmlData.SettingsDataTable.NewRow()
            drNew("SET_KEY") = "DISP_SIZE"
            drNew("SET_VALUE") = "1"
            myobjXmlData.SettingsDataTable.Rows.Add(drNew)
        End If

        blnExist = False
        Dim queryGroupDateNullPos = From ST In myobjXmlData.SettingsDataTable.AsEnumerable
                                    Where ST.Field(Of String)("SET_KEY") = "GROUP_DATE_NULL_POS"
        For Each drSettings As DataRow In queryGroupDateNullPos
            blnExist = True
        Next
        If Not blnExist Then
            drNew = myobjXmlData.SettingsDataTable.NewRow()
            drNew("SET_KEY") = "GROUP_DATE_NULL_POS"
            drNew("SET_VALUE") = "0"
            myobjXmlData.SettingsDataTable.Rows.Add(drNew)
        End If

        blnExist = False
        Dim queryEnableFreeItem1 = From ST In myobjXmlData.SettingsDataTable.AsEnumerable
                                   Where ST.Field(Of String)("SET_KEY") = "ENABLE_FREEITEM1"
        For Each drSettings As DataRow In queryEnableFreeItem1
            blnExist = True
        Next
        If Not blnExist Then
            drNew = myobjXmlData.SettingsDataTable.NewRow()
            drNew("SET_KEY") = "ENABLE_FREEITEM1"
            drNew("SET_VALUE") = "0"
            myobjXmlData.SettingsDataTable.Rows.Add(drNew)
        End If
    End Sub

    ''' <summary>
    ''' フルパスから拡張子を除いたファイル名を返す
    ''' </summary>
    ''' <param name="p_strValue">フルパス</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFilenameFromFullPath(ByVal p_strValue As String) As String
        Dim intEnd As Short
        ' The name starts after the last backslash and ends just before the last dot. For example,
        ' a path ending in \trip.v1.xml gives trip.v1, since only the final dot is dropped.
        ' Forward slashes are not treated as separators.
        Dim intStart As Short = CShort(p_strValue.LastIndexOf("\") + 1)
        intEnd = CShort(p_strValue.LastIndexOf(".") - 1)
        Return p_strValue.Substring(intStart, intEnd - intStart + 1)
    End Function
#End Region

End Class
