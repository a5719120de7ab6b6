' Backs a data-maintenance window. LoadData copies category rows (kind GROUP_CATEGORY1) and
' free-item rows from the model's DataViews into two observable collections of editable row
' objects, reads several settings strings into fields, and sorts both grids by SortNo. The Add
' methods only append an unsaved row. The Mod methods insert or update the matching DataView row
' and persist it through the model. The Del methods delete through the model and reread the sort
' numbers, the UpDown methods let the model reorder and copy the new numbers back, and ModSettings
' writes single settings back by key.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Public Class clsVMDataMenteWindows
    Inherits clsViewModelBase


    '#Region "変数定義",       
    Private strTitle As String = ""
    ''' <summary>
    ''' Rows shown in the category grid; rebuilt by LoadData and edited in place by the Add, Mod,
    ''' Del and UpDown category methods.
    ''' </summary>
    Private ocCategory1 As New ObservableCollection(Of clsCategory1Row)

    ''' <summary>
    ''' Current category row; the Mod, Del and UpDown category methods all act on it, and
    ''' AddCategory1Row points it at the row it appends.
    ''' </summary>
    Private objCat1SelectItem As clsCategory1Row
    Private blnEnableFreeitem1 As Boolean

    Private ocFreeItem As New ObservableCollection(Of clsFreeItemRow)
    Private objFreeItemSelectItem As clsFreeItemRow

    ''' <summary>
    ''' Settings mirrors: filled from the settings store in LoadData and written back one key at a
    ''' time by ModSettings.
    ''' </summary>
    Private blnRingReadEnd As Boolean = False
    Private intGroupDispSortIndex As Short = 0
    Private intDispSizeIndex As Short = 0
    Private intGroupDateNullPos As Short = 0

    ''' <summary>
    ''' Default collection views of the two grids' ItemsSource, captured in LoadData; they stay
    ''' Nothing until then, in which case the UpDown methods skip re-sorting.
    ''' </summary>
    Private cvDgCategory1 As CollectionView
    Private cvDgFreeItem As CollectionView


    ''' <summary>
    ''' True until LoadData reaches its end; while it is set, ModSettings ignores every call.
    ''' </summary>
    Private blnLoading As Boolean = True

    ''' <summary>タイトル</summary>
    Public Property Title() As String
        Get
            Return strTitle
        End Get
        Set(ByVal value As String)
            strTitle = value
        End Set
    End Property

    Public Property MmngModel() As mmngLogic.clsmmngModel
        Get
            Return objMmngModel
        End Get
        Set(ByVal value As mmngLogic.clsmmngModel)
            objMmngModel = value
        End Set
    End Property

    ''' <summary>F11区分一覧格納コレクション</summary>
    Public Property Category1() As ObservableCollection(Of clsCategory1Row)
        Get
            Return ocCategory1
        End Get
        Set(ByVal value As ObservableCollection(Of clsCategory1Row))
            ocCategory1 = value
        End Set
    End Property

    ''' <summary>F11区分選択行オブジェクト</summary>
    Public Property Cat1SelectItem() As clsCategory1Row
        Get
            Return objCat1SelectItem
        End Get
        Set(ByVal value As clsCategory1Row)
            objCat1SelectItem = value
        End Set
    End Property

    ''' <summary>自由項目1使用チェック</summary>
    Public Property EnableFreeitem1() As Boolean
        Get
            Return blnEnableFreeitem1
        End Get
        Set(ByVal value As Boolean)
            blnEnableFreeitem1 = value
            ' Of the outer class's property setters, only this one raises PropertyChanged; the
            ' others reach bound controls only through the explicit OnPropertyChanged calls in the
            ' methods below.
            OnPropertyChanged("EnableFreeitem1")
        End Set
    End Property

    ''' <summary>自由項目一覧格納コレクション</summary>
    Public Property FreeItem() As ObservableCollection(Of clsFreeItemRow)
        Get
            Return ocFreeItem
        End Get
        Set(ByVal value As ObservableCollection(Of clsFreeItemRow))
            ocFreeItem = value
        End Set
    End Property

    ''' <summary>自由項目選択行オブジェクト</summary>
    Public Property FreeItemSelectItem() As clsFreeItemRow
        Get
            Return objFreeItemSelectItem
        End Get
        Set(ByVal value As clsFreeItemRow)
            objFreeItemSelectItem = value
        End Set
    End Property

    Public Property RingReadEnd() As Boolean
        Get
            Return blnRingReadEnd
        End Get
        Set(ByVal value As Boolean)
            blnRingReadEnd = value
        End Set
    End Property

    ''' <summary>グループ区分表示時固定項目名ボックスを並び順実行</summary>
    Public Property GroupDispSortIndex() As Short
        Get
            Return intGroupDispSortIndex
        End Get
        Set(ByVal value As Short)
            intGroupDispSortIndex = value
        End Set
    End Property

    Public Property DispSizeIndex() As Short
        Get
            Return intDispSizeIndex
        End Get
        Set(ByVal value As Short)
            intDispSizeIndex = value
        End Set
    End Property

    ''' <summary>グループコンボボックス検索時日付NULL条件</summary>
    Public Property GroupDateNullPos() As Short
        Get
            Return intGroupDateNullPos
        End Get
        Set(ByVal value As Short)
            intGroupDateNullPos = value
        End Set
    End Property
    '#End Region

    Public Sub LoadData(ByVal p_dgCat1 As DataGrid, ByVal p_dgFreeItem As DataGrid)

        Dim intFor As Integer
        Dim intLoop As Integer

        ' ReturnSetValue is read as a string per settings key; the title is pushed to the view
        ' straight away.
        strTitle = objMmngModel.ReturnSetValue("TITLE")
        OnPropertyChanged("Title")

        'F11区分一覧作成
        ocCategory1.Clear()
        ' Copies each DataView row, in the view's current order and filter, into a new row object.
        ' Setting CategoryName also runs that row's name validation, so a blank stored name shows
        ' as an error at once.
        For intFor = 0 To objMmngModel.Category1DataView.Count - 1
            Dim rCategory1 As New clsCategory1Row
            rCategory1.GroupCategoryKind = objMmngModel.Category1DataView(intFor)("カテゴリ種別")
            rCategory1.GroupCategoryId = objMmngModel.Category1DataView(intFor)("カテゴリID")
            rCategory1.SortNo = objMmngModel.Category1DataView(intFor)("ソート")
            rCategory1.CategoryName = objMmngModel.Category1DataView(intFor)("カテゴリ名")
            ocCategory1.Add(rCategory1)
        Next intFor

        '自由項目一覧作成
        ocFreeItem.Clear()
        ' Same copy for free items; ModFreeItemRow later treats a row as unsaved only when its
        ' FreeItemId is 0.
        For intLoop = 0 To objMmngModel.FreeItemDataView.Count - 1
            Dim rFreeItem As New clsFreeItemRow
            rFreeItem.FreeItemId = objMmngModel.FreeItemDataView(intLoop)("自由項目ID")
            rFreeItem.SortNo = objMmngModel.FreeItemDataView(intLoop)("ソート")
            rFreeItem.FreeItemName = objMmngModel.FreeItemDataView(intLoop)("自由項目名称")
            ocFreeItem.Add(rFreeItem)
        Next intLoop

        OnPropertyChanged("Category1")
        OnPropertyChanged("FreeItem")

        ' Invoke with an empty body at Render priority returns only after the dispatcher has
        ' processed queued work of Render priority or higher. This gives the bindings notified
        ' just above a chance to reach the grids before their ItemsSource is read below. It is
        ' skipped when there is no running WPF application.
        If Application.Current IsNot Nothing Then Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Render, Sub()

                                                                                                                                     End Sub)

        ' GetDefaultView returns the shared view for the collection the grid is bound to, so
        ' sorting it on SortNo orders the grid without reordering ocCategory1 itself. If
        ' ItemsSource is Nothing the view is Nothing and no sort is set.
        cvDgCategory1 = System.Windows.Data.CollectionViewSource.GetDefaultView(p_dgCat1.ItemsSource)
        If cvDgCategory1 IsNot Nothing Then
            cvDgCategory1.SortDescriptions.Clear()
            cvDgCategory1.SortDescriptions.Add(New System.ComponentModel.SortDescription("SortNo", ListSortDirection.Ascending))
        End If

        cvDgFreeItem = System.Windows.Data.CollectionViewSource.GetDefaultView(p_dgFreeItem.ItemsSource)
        If cvDgFreeItem IsNot Nothing Then
            cvDgFreeItem.SortDescriptions.Clear()
            cvDgFreeItem.SortDescriptions.Add(New System.ComponentModel.SortDescription("SortNo", ListSortDirection.Ascending))
        End If

        'リングの読込終端を表示
        If objMmngModel.ReturnSetValue("RING_READ_END") = "1" Then
            blnRingReadEnd = True
        Else
            blnRingReadEnd = False
        End If
        OnPropertyChanged("RingReadEnd")

        'グループ区分並び順を設定
        If objMmngModel.ReturnSetValue("GROUP_SORT") = "" Then
            intGroupDispSortIndex = 0
        Else
            intGroupDispSortIndex = objMmngModel.ReturnSetValue("GROUP_SORT")
        End If
        OnPropertyChanged("GroupDispSortIndex")

        'グループ区分表示サイズを設定
        If objMmngModel.ReturnSetValue("DISP_SIZE") = "" Then
            intDispSizeIndex = 0
        Else
            intDispSizeIndex = objMmngModel.ReturnSetValue("DISP_SIZE")
        End If
        OnPropertyChanged("DispSizeIndex")

        'グループコンボボックス検索時日付NULL位置
        If objMmngModel.ReturnSetValue("GROUP_DATE_NULL_POS") = "" Then
            intGroupDateNullPos = 0
        Else
            intGroupDateNullPos = objMmngModel.ReturnSetValue("GROUP_DATE_NULL_POS")
        End If
        OnPropertyChanged("GroupDateNullPos")

        '自由項目１の使用フラグをセット
        If objMmngModel.ReturnSetValue("ENABLE_FREEITEM1") = "" Or objMmngModel.ReturnSetValue("ENABLE_FREEITEM1") = "0" Then
            blnEnableFreeitem1 = False
        Else
            blnEnableFreeitem1 = True
        End If
        OnPropertyChanged("EnableFreeitem1")

        ' Cleared last, so ModSettings starts writing only once every setting above has been
        ' loaded.
        blnLoading = False

    End Sub

#Region "F11区分追加"
    ''' <summary>
    ''' Appends a blank, unsaved row with the next sort number and selects it; nothing reaches the
    ''' model until ModCategory1Row runs.
    ''' </summary>
    Public Sub AddCategory1Row()


        Dim intSortNo As Integer

        ' The new sort number is the current maximum plus one. With SortNo values 1, 3, 2 the
        ' descending query yields 3 first and the loop stops there, giving 4; an empty list starts
        ' at 1.
        If ocCategory1.Count = 0 Then
            intSortNo = 1
        Else
            Dim queryMaxSortNo = From r In ocCategory1 Order By r.SortNo Descending
            For Each rMaxSortNo In queryMaxSortNo
                intSortNo = rMaxSortNo.SortNo + 1
                Exit For
            Next rMaxSortNo
        End If

        Dim objCategory1Row As New clsCategory1Row
        objCategory1Row.SortNo = intSortNo
        ' Setting an empty name records a validation error on the row, so ModCategory1Row refuses
        ' to save it until a name is entered. GroupCategoryKind is left Nothing, which the = ""
        ' test in ModCategory1Row treats as a new row.
        objCategory1Row.CategoryName = ""

        ocCategory1.Add(objCategory1Row)

        objCat1SelectItem = ocCategory1(ocCategory1.Count - 1)
        OnPropertyChanged("Cat1SelectItem")

        OnPropertyChanged("Category1")

    End Sub
#End Region

#Region "F11区分変更"
    ''' <summary>
    ''' Saves the selected row. A row with no kind yet is inserted into the DataView under a fresh
    ''' ID, while an existing one is found by kind and ID and updated. Either way the model then
    ''' persists it with UpCategory. A row must be selected.
    ''' </summary>
    Public Sub ModCategory1Row()

        ' Any outstanding validation error, such as an empty or over-50-character name, stops the
        ' save without a message.
        If objCat1SelectItem.HasErrors Then
            Exit Sub
        End If

        If objCat1SelectItem.GroupCategoryKind = "" Then
            Dim objCategory1Row As DataRowView

            ' AddNew plus EndEdit commits a new row to the view's table; the row object then takes
            ' the same kind and ID, so later saves follow the update branch.
            objCategory1Row = objMmngModel.Category1DataView.AddNew
            objCategory1Row("カテゴリ種別") = "GROUP_CATEGORY1"
            objCategory1Row("カテゴリID") = objMmngModel.GetNewCategoryId("GROUP_CATEGORY1")
            objCategory1Row("カテゴリ名") = objCat1SelectItem.CategoryName
            objCategory1Row("ソート") = objCat1SelectItem.SortNo
            objCategory1Row.EndEdit()

            objCat1SelectItem.GroupCategoryKind = "GROUP_CATEGORY1"
            objCat1SelectItem.GroupCategoryId = objCategory1Row("カテゴリID")

        Else

            ' Narrows the view to the one matching row so that index 0 is that row, then clears
            ' the filter so other code sees all rows again. Example: kind GROUP_CATEGORY1 and ID 5
            ' give the filter カテゴリ種別='GROUP_CATEGORY1' AND カテゴリID=5.
            objMmngModel.Category1DataView.RowFilter = "カテゴリ種別='" & objCat1SelectItem.GroupCategoryKind & "' AND カテゴリID=" & objCat1SelectItem.GroupCategoryId
            objMmngModel.Category1DataView(0)("カテゴリ名") = objCat1SelectItem.CategoryName
            objMmngModel.Category1DataView(0)("ソート") = objCat1SelectItem.SortNo
            objMmngModel.Category1DataView.RowFilter = ""

        End If

        objMmngModel.UpCategory("GROUP_CATEGORY1", objCat1SelectItem.GroupCategoryId)

        objCat1SelectItem.Message = "正常に処理されました。"

    End Sub
#End Region

#Region "F11区分削除"
    ''' <summary>
    ''' Deletes the selected row through the model and drops it from the collection. It then copies
    ''' every remaining row's sort number back from the model's view, matched by ID, so the grid
    ''' shows whatever numbering the model now holds.
    ''' </summary>
    Public Sub DelCategory1Row()

        If Not objCat1SelectItem Is Nothing Then
            'DB削除ー＞変数削除ー＞並び順セットー＞バインディング変更
            objMmngModel.DelCategory("GROUP_CATEGORY1", objCat1SelectItem.GroupCategoryId)
            ocCategory1.Remove(objCat1SelectItem)

            ' Leaves the view sorted by the sort column; each view row updates the collection
            ' entry with the same ID.
            objMmngModel.Category1DataView.Sort = "ソート"
            For intFor = 0 To objMmngModel.Category1DataView.Count - 1

                Dim emnCR = From CR In ocCategory1
                            Where (CR.GroupCategoryId = objMmngModel.Category1DataView(intFor)("カテゴリID"))

                For Each CR In emnCR
                    CR.SortNo = objMmngModel.Category1DataView(intFor)("ソート")
                Next CR
            Next intFor

            OnPropertyChanged("Cat1SelectItem")
            OnPropertyChanged("Category1")

        End If



    End Sub
#End Region

#Region "F11区分並び順変更"
    ''' <summary>
    ''' p_strMethod is passed straight to the model, which reorders the selected row and returns the
    ''' ID of the row it traded places with; both rows then reread their sort numbers from the view.
    ''' </summary>
    Public Sub UpDownCategory1(ByVal p_strMethod As String)

        Dim intChangeKey As Integer
        intChangeKey = objMmngModel.UpDownCategory(p_strMethod, "GROUP_CATEGORY1", objCat1SelectItem.GroupCategoryId)

        Dim emnCR0 = From CR In ocCategory1
                    Where CR.GroupCategoryId = objCat1SelectItem.GroupCategoryId

        For Each CR0 In emnCR0
            ' The filter reduces the view to one ID so that index 0 is that row; it is cleared
            ' only after both loops.
            objMmngModel.Category1DataView.RowFilter = "カテゴリID ='" & CR0.GroupCategoryId & "'"
            CR0.SortNo = objMmngModel.Category1DataView(0)("ソート")
        Next CR0

        Dim emnCR = From CR In ocCategory1
                    Where CR.GroupCategoryId = intChangeKey

        For Each CR In emnCR
            objMmngModel.Category1DataView.RowFilter = "カテゴリID ='" & intChangeKey & "'"
            CR.SortNo = objMmngModel.Category1DataView(0)("ソート")
        Next CR

        objMmngModel.Category1DataView.RowFilter = ""

        ' Clearing and re-adding the sort description makes the grid view re-sort with the changed
        ' SortNo values.
        If cvDgCategory1 IsNot Nothing Then
            cvDgCategory1.SortDescriptions.Clear()
            cvDgCategory1.SortDescriptions.Add(New System.ComponentModel.SortDescription("SortNo", ListSortDirection.Ascending))
        End If

        OnPropertyChanged("Category1")
        OnPropertyChanged("SortNo")

    End Sub


#End Region

#Region "自由項目追加"
    ''' <summary>
    ''' Free-item counterpart of AddCategory1Row. The next sort number is the maximum plus one (1
    ''' when empty), the name starts empty and therefore invalid, and FreeItemId stays 0 until
    ''' ModFreeItemRow saves it.
    ''' </summary>
    Public Sub AddFreeItemRow()

        Dim intSortNo As Integer

        If ocFreeItem.Count = 0 Then
            intSortNo = 1
        Else
            Dim queryMaxSortNo = From r In ocFreeItem Order By r.SortNo Descending
            For Each rMaxSortNo In queryMaxSortNo
                intSortNo = rMaxSortNo.SortNo + 1
                Exit For
            Next rMaxSortNo
        End If

        Dim objFreeItemRow As New clsFreeItemRow
        objFreeItemRow.SortNo = intSortNo
        objFreeItemRow.FreeItemName = ""

        ocFreeItem.Add(objFreeItemRow)

        objFreeItemSelectItem = ocFreeItem(ocFreeItem.Count - 1)
        OnPropertyChanged("FreeItemSelectItem")

        OnPropertyChanged("FreeItem")

    End Sub
#End Region

#Region "自由項目変更"
    ''' <summary>
    ''' Saves the selected free item. ID 0 marks an unsaved row, which is added to the DataView
    ''' under an ID from GetNewFreeItemId and takes that ID back. Any other ID is found by filter
    ''' and updated, and UpFreeItem then persists it.
    ''' </summary>
    Public Sub ModFreeItemRow()

        If objFreeItemSelectItem.HasErrors Then
            Exit Sub
        End If

        If objFreeItemSelectItem.FreeItemId = 0 Then
            Dim objFreeItemRow As DataRowView

            objFreeItemRow = objMmngModel.FreeItemDataView.AddNew
            objFreeItemRow("自由項目ID") = objMmngModel.GetNewFreeItemId()
            objFreeItemRow("自由項目名称") = objFreeItemSelectItem.FreeItemName
            objFreeItemRow("ソート") = objFreeItemSelectItem.SortNo
            objFreeItemRow.EndEdit()

            objFreeItemSelectItem.FreeItemId = objFreeItemRow("自由項目ID")

        Else

            ' The filter selects the single row with this ID, e.g. 自由項目ID=7, so row 0 can be
            ' edited; the filter is reset right after.
            objMmngModel.FreeItemDataView.RowFilter = "自由項目ID=" & objFreeItemSelectItem.FreeItemId
            objMmngModel.FreeItemDataView(0)("自由項目名称") = objFreeItemSelectItem.FreeItemName
            objMmngModel.FreeItemDataView(0)("ソート") = objFreeItemSelectItem.SortNo
            objMmngModel.FreeItemDataView.RowFilter = ""

        End If

        objMmngModel.UpFreeItem(objFreeItemSelectItem.FreeItemId)


        objFreeItemSelectItem.Message = "正常に処理されました。"

    End Sub
#End Region

#Region "自由項目削除"
    ''' <summary>
    ''' Same delete-then-renumber sequence as DelCategory1Row, applied to free items and matched by
    ''' FreeItemId.
    ''' </summary>
    Public Sub DelFreeItemRow()

        If Not objFreeItemSelectItem Is Nothing Then
            'DB削除ー＞変数削除ー＞並び順セットー＞バインディング変更
            objMmngModel.DelFreeItem(objFreeItemSelectItem.FreeItemId)
            ocFreeItem.Remove(objFreeItemSelectItem)

            objMmngModel.FreeItemDataView.Sort = "ソート"
            For intFor = 0 To objMmngModel.FreeItemDataView.Count - 1

                Dim emnCR = From CR In ocFreeItem
                            Where (CR.FreeItemId = objMmngModel.FreeItemDataView(intFor)("自由項目ID"))

                For Each CR In emnCR
                    CR.SortNo = objMmngModel.FreeItemDataView(intFor)("ソート")
                Next CR
            Next intFor

            OnPropertyChanged("FreeItemSelectItem")
            OnPropertyChanged("FreeItem")

        End If

    End Sub
#End Region

#Region "自由項目並び順変更"
    ''' <summary>
    ''' Mirror of UpDownCategory1 for free items: the model returns the ID of the swapped partner,
    ''' both rows reread SortNo from the view, and the grid view is re-sorted.
    ''' </summary>
    Public Sub UpDownFreeItem(ByVal p_strMethod As String)

        Dim intChangeKey As Integer
        intChangeKey = objMmngModel.UpDownFreeItem(p_strMethod, objFreeItemSelectItem.FreeItemId)

        Dim emnCR0 = From CR In ocFreeItem
                    Where CR.FreeItemId = objFreeItemSelectItem.FreeItemId

        For Each CR0 In emnCR0
            objMmngModel.FreeItemDataView.RowFilter = "自由項目ID ='" & CR0.FreeItemId & "'"
            CR0.SortNo = objMmngModel.FreeItemDataView(0)("ソート")
        Next CR0

        Dim emnCR = From CR In ocFreeItem
                    Where CR.FreeItemId = intChangeKey

        For Each CR In emnCR
            objMmngModel.FreeItemDataView.RowFilter = "自由項目ID ='" & intChangeKey & "'"
            CR.SortNo = objMmngModel.FreeItemDataView(0)("ソート")
        Next CR

        objMmngModel.FreeItemDataView.RowFilter = ""

        If cvDgFreeItem IsNot Nothing Then
            cvDgFreeItem.SortDescriptions.Clear()
            cvDgFreeItem.SortDescriptions.Add(New System.ComponentModel.SortDescription("SortNo", ListSortDirection.Ascending))
        End If

        OnPropertyChanged("FreeItem")
        OnPropertyChanged("SortNo")

    End Sub
#End Region

#Region "初期設定保存"
    ''' <summary>
    ''' Writes one setting back to the store, chosen by p_strSetKey; unrecognised keys do nothing.
    ''' </summary>
    Public Sub ModSettings(ByVal p_strSetKey As String)

        If blnLoading Then Exit Sub

        'Settingテーブルの更新

        Dim strRingReadEnd As String

        Select Case p_strSetKey
            Case "TITLE"
                objMmngModel.UpSettings("TITLE", strTitle)

            ' Booleans are stored as "0" or "1", matching how LoadData reads them back.
            Case "RING_READ_END"
                If blnRingReadEnd = False Then
                    strRingReadEnd = "0"
                Else
                    strRingReadEnd = "1"
                End If
                objMmngModel.UpSettings("RING_READ_END", strRingReadEnd)

            ' Short settings are passed as numbers; LoadData converts the stored string back on
            ' the next load.
            Case "GROUP_SORT"
                objMmngModel.UpSettings("GROUP_SORT", intGroupDispSortIndex)

            Case "DISP_SIZE"
                objMmngModel.UpSettings("DISP_SIZE", intDispSizeIndex)

            Case "GROUP_DATE_NULL_POS"
                objMmngModel.UpSettings("GROUP_DATE_NULL_POS", intGroupDateNullPos)

            Case "ENABLE_FREEITEM1"
                If blnEnableFreeitem1 = False Then
                    objMmngModel.UpSettings("ENABLE_FREEITEM1", "0")
                Else
                    objMmngModel.UpSettings("ENABLE_FREEITEM1", "1")
                End If
        End Select

    End Sub
#End Region

    ''' <summary>
    ''' Editable row for one category; an empty or Nothing GroupCategoryKind marks it as not yet
    ''' stored.
    ''' </summary>
    Public Class clsCategory1Row
        Inherits clsViewModelBase

        '#Region "変数定義",

        Private strGroupCategoryKind As String
        Private intGroupCategoryId As Long
        Private intSortNo As Integer = 0
        Private strCategoryName As String = ""
        Private strMessageForeground As String

        Public Property GroupCategoryKind() As String
            Get
                Return strGroupCategoryKind
            End Get
            Set(ByVal value As String)
                strGroupCategoryKind = value
            End Set
        End Property

        Public Property GroupCategoryId() As Long
            Get
                Return intGroupCategoryId
            End Get
            Set(ByVal value As Long)
                intGroupCategoryId = value
            End Set
        End Property

        ''' <summary>
        ''' Raises change notification so bound cells show the new number after renumbering or
        ''' reordering.
        ''' </summary>
        Public Property SortNo() As Integer
            Get
                Return intSortNo
            End Get
            Set(ByVal value As Integer)
                intSortNo = value
                OnPropertyChanged("SortNo")
            End Set
        End Property

        ''' <summary>
        ''' Every assignment re-runs both checks, adding or removing each message independently. It
        ''' then sets MessageForeground to Red while any error remains and Black otherwise. Example:
        ''' a 51-character name adds only the length error, and trimming it to 50 removes it.
        ''' </summary>
        Public Property CategoryName() As String
            Get
                Return strCategoryName
            End Get
            Set(ByVal value As String)

                strCategoryName = value

                If String.IsNullOrWhiteSpace(strCategoryName) Then
                    Me.AddError("CategoryName", "カテゴリ名を入力してください")
                Else
                    Me.RemoveError("CategoryName", "カテゴリ名を入力してください")
                End If

                ' Count counts characters through LINQ over the string, so 50 is allowed and 51
                ' fails.
                If strCategoryName.Count > 50 Then
                    Me.AddError("CategoryName", "カテゴリ名は５０文字以内で入力してください。")
                Else
                    Me.RemoveError("CategoryName", "カテゴリ名は５０文字以内で入力してください。")
                End If

                If Me.HasErrors = True Then
                    strMessageForeground = "Red"
                Else
                    strMessageForeground = "Black"
                End If
                OnPropertyChanged("MessageForeground")

            End Set
        End Property

        ''' <summary>
        ''' Colour name for the message text; Nothing until CategoryName is first assigned.
        ''' </summary>
        Public ReadOnly Property MessageForeground() As String
            Get
                Return strMessageForeground
            End Get
        End Property
        '#End Region

        Public Sub New()

        End Sub

    End Class

    ''' <summary>
    ''' Editable row for one free item; FreeItemId 0 marks it as not yet stored.
    ''' </summary>
    Public Class clsFreeItemRow
        Inherits clsViewModelBase

        '#Region "変数定義",
        Private intFreeItemId As Long
        Private strFreeItemName As String = ""
        Private intSortNo As Integer = 0
        Private strMessageForeground As String

        Public Property FreeItemId() As Long
            Get
                Return intFreeItemId
            End Get
            Set(ByVal value As Long)
                intFreeItemId = value
            End Set
        End Property

        ''' <summary>
        ''' Same two checks as CategoryName, non-blank and at most 50 characters, with the colour
        ''' set from HasErrors afterwards.
        ''' </summary>
        Public Property FreeItemName() As String
            Get
                Return strFreeItemName
            End Get
            Set(ByVal value As String)
                strFreeItemName = value

                If String.IsNullOrWhiteSpace(strFreeItemName) Then
                    Me.AddError("FreeItemName", "名称を入力してください")
                Else
                    Me.RemoveError("FreeItemName", "名称を入力してください")
                End If

                If strFreeItemName.Count > 50 Then
                    Me.AddError("FreeItemName", "名称は５０文字以内で入力してください。")
                Else
                    Me.RemoveError("FreeItemName", "名称は５０文字以内で入力してください。")
                End If

                If Me.HasErrors = True Then
                    strMessageForeground = "Red"
                Else
                    strMessageForeground = "Black"
                End If
                OnPropertyChanged("MessageForeground")

            End Set
        End Property

        Public Property SortNo() As Integer
            Get
                Return intSortNo
            End Get
            Set(ByVal value As Integer)
                intSortNo = value
                OnPropertyChanged("SortNo")
            End Set
        End Property

        ''' <summary>
        ''' Unlike the category row, this colour is writable, and setting it directly raises no
        ''' notification.
        ''' </summary>
        Public Property MessageForeground As String
            Get
                Return strMessageForeground
            End Get
            Set(value As String)
                strMessageForeground = value
            End Set
        End Property
        '#End Region

        Public Sub New()

        End Sub

    End Class

End Class
