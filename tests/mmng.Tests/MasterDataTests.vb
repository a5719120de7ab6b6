Imports Xunit

''' <summary>
''' 分類1と自由項目のマスタ編集（データメンテ画面のビューモデルと同じ呼び方）
''' </summary>
Public Class MasterDataTests

    ''' <summary>
    ''' Drives the category and free-item masters the way the maintenance screen does. A row is
    ''' added through its DataView with AddNew and EndEdit, given an id from GetNewCategoryId or
    ''' GetNewFreeItemId, and committed by UpCategory or UpFreeItem. A rename finds its row with
    ''' RowFilter and clears the filter before committing. UpDownCategory and UpDownFreeItem swap
    ''' sort numbers with a neighbour, DelCategory and DelFreeItem close up the numbering, and every
    ''' test ends with SaveAndReopen. CategoryNames and FreeItemNames append the sort number to each
    ''' name, so one array checks names, order and numbering together.
    ''' </summary>
    Private Const CATEGORY1 As String = "GROUP_CATEGORY1"

    Private Function CategoryNames(ByVal p_objModel As mmngLogic.clsmmngModel) As String()
        ' Rows come out in the view's order, which the tests expect to follow the sort column.
        Return p_objModel.Category1DataView.Cast(Of DataRowView).Select(Function(R) CStr(R("カテゴリ名")) & CStr(R("ソート"))).ToArray()
    End Function

    Private Function FreeItemNames(ByVal p_objModel As mmngLogic.clsmmngModel) As String()
        Return p_objModel.FreeItemDataView.Cast(Of DataRowView).Select(Function(R) CStr(R("自由項目名称")) & CStr(R("ソート"))).ToArray()
    End Function

    ''' <summary>
    ''' 分類1を画面と同じ手順で追加し、払い出されたIDを返す
    ''' </summary>
    Private Function AddCategory1(ByVal p_objModel As mmngLogic.clsmmngModel, ByVal p_strName As String, ByVal p_intSort As Integer) As Long
        ' The row stays pending until EndEdit, so UpCategory runs after it, with the id read back
        ' from the row.
        Dim drvNew As DataRowView = p_objModel.Category1DataView.AddNew
        drvNew("カテゴリ種別") = CATEGORY1
        ' With the sample's two categories, the first category added here gets id 3, as the tests
        ' expect.
        drvNew("カテゴリID") = p_objModel.GetNewCategoryId(CATEGORY1)
        drvNew("カテゴリ名") = p_strName
        drvNew("ソート") = p_intSort
        drvNew.EndEdit()
        p_objModel.UpCategory(CATEGORY1, CLng(drvNew("カテゴリID")))
        Return CLng(drvNew("カテゴリID"))
    End Function

    ''' <summary>
    ''' 自由項目を画面と同じ手順で追加し、払い出されたIDを返す
    ''' </summary>
    Private Function AddFreeItem(ByVal p_objModel As mmngLogic.clsmmngModel, ByVal p_strName As String, ByVal p_intSort As Integer) As Long
        Dim drvNew As DataRowView = p_objModel.FreeItemDataView.AddNew
        drvNew("自由項目ID") = p_objModel.GetNewFreeItemId()
        drvNew("自由項目名称") = p_strName
        drvNew("ソート") = p_intSort
        drvNew.EndEdit()
        p_objModel.UpFreeItem(CLng(drvNew("自由項目ID")))
        Return CLng(drvNew("自由項目ID"))
    End Function

    <Fact>
    Public Sub Category1_AddRenameMoveDelete_SurvivesSaveAndReopen()
        Dim objModel = OpenModel(CopySample())

        ' 追加
        Assert.Equal(3L, AddCategory1(objModel, "記念日", 3))

        ' 名称変更
        objModel.Category1DataView.RowFilter = "カテゴリ種別='" & CATEGORY1 & "' AND カテゴリID=1"
        objModel.Category1DataView(0)("カテゴリ名") = "国内旅行"
        objModel.Category1DataView.RowFilter = ""
        objModel.UpCategory(CATEGORY1, 1)

        ' 並び替え（両端では入れ替えなし）
        Assert.Equal(0, objModel.UpDownCategory("Up", CATEGORY1, 3))
        Assert.Equal(2, objModel.UpDownCategory("Down", CATEGORY1, 3))
        Assert.Equal(0, objModel.UpDownCategory("Down", CATEGORY1, 1))
        Assert.Equal(3, objModel.UpDownCategory("Up", CATEGORY1, 1))
        Assert.Equal({"記念日1", "国内旅行2", "行事3"}, CategoryNames(objModel))

        ' 削除（後ろの行は詰められる）
        objModel.DelCategory(CATEGORY1, 1)
        ' Deleting id 1, which was at sort 2, moves 行事 from sort 3 to sort 2.
        Assert.Equal({"記念日1", "行事2"}, CategoryNames(objModel))

        Dim objReopened = SaveAndReopen(objModel)
        Assert.Equal({"記念日1", "行事2"}, CategoryNames(objReopened))
    End Sub

    <Fact>
    Public Sub FreeItem_AddRenameMoveDelete_SurvivesSaveAndReopen()
        Dim objModel = OpenModel(CopySample())

        Assert.Equal(2L, AddFreeItem(objModel, "あとで見る", 2))

        objModel.FreeItemDataView.RowFilter = "自由項目ID=1"
        objModel.FreeItemDataView(0)("自由項目名称") = "大好き"
        objModel.FreeItemDataView.RowFilter = ""
        objModel.UpFreeItem(1)

        ' Items 1 and 2 start at sorts 1 and 2. Up on 2 gives 0, Down on 2 swaps with 1, a second
        ' Down gives 0, and the final Up swaps back to the order 1, 2.
        Assert.Equal(0, objModel.UpDownFreeItem("Up", 2))
        Assert.Equal(1, objModel.UpDownFreeItem("Down", 2))
        Assert.Equal(0, objModel.UpDownFreeItem("Down", 2))
        Assert.Equal({"あとで見る1", "大好き2"}, FreeItemNames(objModel))
        Assert.Equal(1, objModel.UpDownFreeItem("Up", 2))

        objModel.DelFreeItem(1)
        ' With id 1 at sort 1 removed, あとで見る moves from sort 2 to sort 1.
        Assert.Equal({"あとで見る1"}, FreeItemNames(objModel))

        Dim objReopened = SaveAndReopen(objModel)
        Assert.Equal({"あとで見る1"}, FreeItemNames(objReopened))
    End Sub

    <Fact>
    Public Sub Category1AndFreeItem_TenOrMore_AreOrderedBySortNumber()
        Dim objModel = OpenModel(CopySample())
        ' Sorts start at 3 for categories and at 2 for free items, following the sample's two
        ' categories and one free item; nine of each are added.
        For intSort As Integer = 2 To 10
            AddCategory1(objModel, "分類", intSort + 1)
            AddFreeItem(objModel, "項目", intSort)
        Next

        Dim objReopened = SaveAndReopen(objModel)
        ' Index 9 of the eleven rows is sort 10, which needs numeric ordering: as text, 10 and 11
        ' would sort before 2.
        Assert.Equal("分類10", CategoryNames(objReopened)(9))
        ' The last category added in the loop has id 11 and sort 11.
        Assert.Equal(11, objReopened.GetCategory1Index(11))
        Assert.Equal("項目10", FreeItemNames(objReopened).Last())
    End Sub

    <Fact>
    Public Sub Category1_DeleteFromFileThenRenameAndAdd_SurvivesSaveAndReopen()
        Dim objModel = OpenModel(CopySample())
        ' ファイルから読んだ分類を削除した後で、別の分類の変更と新規追加をする
        objModel.DelCategory(CATEGORY1, 1)

        ' After id 1 is deleted, 行事 (id 2) is alone at sort 1, and it is renamed here.
        objModel.Category1DataView.RowFilter = "カテゴリ種別='" & CATEGORY1 & "' AND カテゴリID=2"
        objModel.Category1DataView(0)("カテゴリ名") = "学校行事"
        objModel.Category1DataView.RowFilter = ""
        objModel.UpCategory(CATEGORY1, 2)

        ' Sort 2 places the new row after 学校行事.
        AddCategory1(objModel, "記念日", 2)

        Dim objReopened = SaveAndReopen(objModel)
        Assert.Equal({"学校行事1", "記念日2"}, CategoryNames(objReopened))
    End Sub

    <Fact>
    Public Sub FreeItem_DeleteFromFileThenAddAndRename_SurvivesSaveAndReopen()
        Dim objModel = OpenModel(CopySample())
        objModel.DelFreeItem(1)

        ' 削除したIDは再び払い出される
        Dim lngFreeItemId As Long = AddFreeItem(objModel, "あとで見る", 1)

        ' After the sample's only item is deleted and one is added, the view holds a single row,
        ' so index 0 is the new item carrying the reused id.
        objModel.FreeItemDataView(0)("自由項目名称") = "大好き"
        objModel.UpFreeItem(lngFreeItemId)

        Dim objReopened = SaveAndReopen(objModel)
        Assert.Equal({"大好き1"}, FreeItemNames(objReopened))
    End Sub

End Class
