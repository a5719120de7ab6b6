Imports Xunit

''' <summary>
''' 分類1と自由項目のマスタ編集（データメンテ画面のビューモデルと同じ呼び方）
''' </summary>
Public Class MasterDataTests

    Private Const CATEGORY1 As String = "GROUP_CATEGORY1"

    Private Function CategoryNames(ByVal p_objModel As mmngLogic.clsmmngModel) As String()
        Return p_objModel.Category1DataView.Cast(Of DataRowView).Select(Function(R) CStr(R("カテゴリ名")) & CStr(R("ソート"))).ToArray()
    End Function

    Private Function FreeItemNames(ByVal p_objModel As mmngLogic.clsmmngModel) As String()
        Return p_objModel.FreeItemDataView.Cast(Of DataRowView).Select(Function(R) CStr(R("自由項目名称")) & CStr(R("ソート"))).ToArray()
    End Function

    <Fact>
    Public Sub Category1_AddRenameMoveDelete_SurvivesSaveAndReopen()
        Dim objModel = OpenModel(CopySample())

        ' 追加
        Dim drvNew As DataRowView = objModel.Category1DataView.AddNew
        drvNew("カテゴリ種別") = CATEGORY1
        drvNew("カテゴリID") = objModel.GetNewCategoryId(CATEGORY1)
        drvNew("カテゴリ名") = "記念日"
        drvNew("ソート") = 3
        drvNew.EndEdit()
        objModel.UpCategory(CATEGORY1, 3)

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
        Assert.Equal({"記念日1", "行事2"}, CategoryNames(objModel))

        Dim objReopened = SaveAndReopen(objModel)
        Assert.Equal({"記念日1", "行事2"}, CategoryNames(objReopened))
    End Sub

    <Fact>
    Public Sub FreeItem_AddRenameMoveDelete_SurvivesSaveAndReopen()
        Dim objModel = OpenModel(CopySample())

        Dim drvNew As DataRowView = objModel.FreeItemDataView.AddNew
        drvNew("自由項目ID") = objModel.GetNewFreeItemId()
        drvNew("自由項目名称") = "あとで見る"
        drvNew("ソート") = 2
        drvNew.EndEdit()
        objModel.UpFreeItem(2)

        objModel.FreeItemDataView.RowFilter = "自由項目ID=1"
        objModel.FreeItemDataView(0)("自由項目名称") = "大好き"
        objModel.FreeItemDataView.RowFilter = ""
        objModel.UpFreeItem(1)

        Assert.Equal(0, objModel.UpDownFreeItem("Up", 2))
        Assert.Equal(1, objModel.UpDownFreeItem("Down", 2))
        Assert.Equal(0, objModel.UpDownFreeItem("Down", 2))
        Assert.Equal({"あとで見る1", "大好き2"}, FreeItemNames(objModel))
        Assert.Equal(1, objModel.UpDownFreeItem("Up", 2))

        objModel.DelFreeItem(1)
        Assert.Equal({"あとで見る1"}, FreeItemNames(objModel))

        Dim objReopened = SaveAndReopen(objModel)
        Assert.Equal({"あとで見る1"}, FreeItemNames(objReopened))
    End Sub

    <Fact>
    Public Sub Category1AndFreeItem_TenOrMore_AreOrderedBySortNumber()
        Dim objModel = OpenModel(CopySample())
        For intSort As Integer = 2 To 10
            Dim drvNew As DataRowView = objModel.Category1DataView.AddNew
            drvNew("カテゴリ種別") = CATEGORY1
            drvNew("カテゴリID") = objModel.GetNewCategoryId(CATEGORY1)
            drvNew("カテゴリ名") = "分類"
            drvNew("ソート") = intSort + 1
            drvNew.EndEdit()
            objModel.UpCategory(CATEGORY1, CLng(drvNew("カテゴリID")))

            drvNew = objModel.FreeItemDataView.AddNew
            drvNew("自由項目ID") = objModel.GetNewFreeItemId()
            drvNew("自由項目名称") = "項目"
            drvNew("ソート") = intSort
            drvNew.EndEdit()
            objModel.UpFreeItem(CLng(drvNew("自由項目ID")))
        Next

        Dim objReopened = SaveAndReopen(objModel)
        Assert.Equal("分類10", CategoryNames(objReopened)(9))
        Assert.Equal(11, objReopened.GetCategory1Index(11))
        Assert.Equal("項目10", FreeItemNames(objReopened).Last())
    End Sub

    <Fact>
    Public Sub Category1_DeleteFromFileThenRenameAndAdd_SurvivesSaveAndReopen()
        Dim objModel = OpenModel(CopySample())
        ' ファイルから読んだ分類を削除した後で、別の分類の変更と新規追加をする
        objModel.DelCategory(CATEGORY1, 1)

        objModel.Category1DataView.RowFilter = "カテゴリ種別='" & CATEGORY1 & "' AND カテゴリID=2"
        objModel.Category1DataView(0)("カテゴリ名") = "学校行事"
        objModel.Category1DataView.RowFilter = ""
        objModel.UpCategory(CATEGORY1, 2)

        Dim drvNew As DataRowView = objModel.Category1DataView.AddNew
        drvNew("カテゴリ種別") = CATEGORY1
        drvNew("カテゴリID") = objModel.GetNewCategoryId(CATEGORY1)
        drvNew("カテゴリ名") = "記念日"
        drvNew("ソート") = 2
        drvNew.EndEdit()
        objModel.UpCategory(CATEGORY1, CLng(drvNew("カテゴリID")))

        Dim objReopened = SaveAndReopen(objModel)
        Assert.Equal({"学校行事1", "記念日2"}, CategoryNames(objReopened))
    End Sub

    <Fact>
    Public Sub FreeItem_DeleteFromFileThenAddAndRename_SurvivesSaveAndReopen()
        Dim objModel = OpenModel(CopySample())
        objModel.DelFreeItem(1)

        ' 削除したIDは再び払い出される
        Dim drvNew As DataRowView = objModel.FreeItemDataView.AddNew
        drvNew("自由項目ID") = objModel.GetNewFreeItemId()
        drvNew("自由項目名称") = "あとで見る"
        drvNew("ソート") = 1
        drvNew.EndEdit()
        objModel.UpFreeItem(CLng(drvNew("自由項目ID")))

        objModel.FreeItemDataView(0)("自由項目名称") = "大好き"
        objModel.UpFreeItem(CLng(drvNew("自由項目ID")))

        Dim objReopened = SaveAndReopen(objModel)
        Assert.Equal({"大好き1"}, FreeItemNames(objReopened))
    End Sub

End Class
