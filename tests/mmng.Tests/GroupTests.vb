Imports Xunit

''' <summary>
''' グループの検索と編集（SetGroupList / AddNewGroup / CheckValue / UpSelectGroupData / DelGroup）
''' </summary>
Public Class GroupTests

    ''' <summary>
    ''' Exercises the group side of the model against a fresh copy of the sample file. SetGroupList
    ''' filters by year, month, category, owner and keyword into GroupList, while AddNewGroup,
    ''' SetSelectGroup, CheckValue and UpSelectGroupData create and edit a group, and DelGroup
    ''' removes one with its objects. Edits are checked after SaveAndReopen, so the values must
    ''' survive a write and a reload. Search always passes "0" as the fourth filter, asserts that
    ''' the call returned 0, and returns the names in GroupList order, which later lines index into.
    ''' </summary>
    Private Function Search(ByVal p_objModel As mmngLogic.clsmmngModel, ByVal p_strYear As String, ByVal p_strMonth As String,
                            ByVal p_strCat1 As String, ByVal p_strOwner As String, ByVal p_strKeyword As String) As String()
        Assert.Equal(0, CInt(p_objModel.SetGroupList(p_strYear, p_strMonth, p_strCat1, "0", p_strOwner, p_strKeyword)))
        Return p_objModel.GroupList.Select(Function(G) G.GroupName).ToArray()
    End Function

    <Fact>
    Public Sub SetGroupList_FiltersByEachCondition()
        Dim objModel = OpenModel(CopySample())
        Assert.Equal({"京都旅行"}, Search(objModel, "2024", "", "0", "", ""))
        Assert.Equal({"運動会"}, Search(objModel, "2023", "10", "0", "", ""))
        Assert.Empty(Search(objModel, "2023", "11", "0", "", ""))
        Assert.Equal({"運動会"}, Search(objModel, "", "", "2", "", ""))
        Assert.Equal({"京都旅行"}, Search(objModel, "", "", "0", "A", ""))
        Assert.Equal({"運動会"}, Search(objModel, "", "", "0", "", "運動"))
        ' グループ名になくても、所属オブジェクトのメモに含まれていれば一致する
        Assert.Equal({"京都旅行"}, Search(objModel, "", "", "0", "", "池"))
        ' 日付なしのグループは日付が空で返る
        Search(objModel, "", "", "0", "", "未整理")
        ' The preceding Search result is discarded; the call only refills GroupList with the
        ' undated group, so index 0 is that group.
        Assert.Equal("", objModel.GroupList(0).GroupDate)
    End Sub

    <Fact>
    Public Sub SetGroupList_BadYearOrMonthWithoutYear_Returns1AndKeepsTheList()
        Dim objModel = OpenModel(CopySample())
        Search(objModel, "2024", "", "0", "", "")
        ' A non-numeric year fails with 1, and so does a month given without a year.
        Assert.Equal(1, CInt(objModel.SetGroupList("abc", "", "0", "0", "", "")))
        Assert.Equal(1, CInt(objModel.SetGroupList("", "5", "0", "0", "", "")))
        ' After both failures GroupList still holds the result of the earlier 2024 search.
        Assert.Equal({"京都旅行"}, objModel.GroupList.Select(Function(G) G.GroupName))
    End Sub

    <Fact>
    Public Sub AddNewGroup_SelectCheckAndUpdate_IsSaved()
        Dim objModel = OpenModel(CopySample())
        Dim intGroupId As Integer = objModel.AddNewGroup()
        ' The test expects the first group added to the sample to get id 4 and the default name.
        Assert.Equal(4, intGroupId)
        Assert.Contains(objModel.GroupList, Function(G) G.GroupId = 4 AndAlso G.GroupName = "新規グループ")

        objModel.SetSelectGroup(intGroupId)
        Assert.Equal("新規グループ", objModel.SelectGroup.GroupName)
        objModel.SelectGroup.GroupName = "花見"
        objModel.SelectGroup.GroupDate = "20240405"
        objModel.SelectGroup.CheckValue()
        Assert.Empty(objModel.SelectGroup.DicErrors)
        ' When CheckValue finds no error, it rewrites the eight-digit date 20240405 as 2024/04/05.
        Assert.Equal("2024/04/05", objModel.SelectGroup.GroupDate)
        ' Writes the edited SelectGroup back before saving; the reopened model is then checked for
        ' these values.
        objModel.UpSelectGroupData()

        Dim objReopened = SaveAndReopen(objModel)
        ' Month "4", with no leading zero, still matches the stored 2024/04/05.
        Assert.Equal({"花見"}, Search(objReopened, "2024", "4", "0", "", ""))
        Assert.Equal("2024/04/05", objReopened.GroupList(0).GroupDate)
    End Sub

    <Fact>
    Public Sub CheckValue_ReportsABadDateALongNameAndALongMemo()
        Dim objGroup As New mmngLogic.clsGroup
        ' 51 and 256 characters are one over the name and memo limits, and 20241399 has month 13
        ' and day 99.
        objGroup.GroupName = New String("あ"c, 51)
        objGroup.GroupDate = "20241399"
        objGroup.GroupMemo = New String("メ"c, 256)
        objGroup.CheckValue()
        Assert.True(objGroup.DicErrors.ContainsKey("GroupName"))
        Assert.True(objGroup.DicErrors.ContainsKey("GroupDate"))
        Assert.Equal("メモ２５５文字以内で入力してください。", objGroup.DicErrors("GroupMemo"))
        ' A date that fails the check is left as typed, not reformatted.
        Assert.Equal("20241399", objGroup.GroupDate)

        ' 50 and 255 characters are exactly at the limits and pass, as does a date already in
        ' slash form.
        objGroup.GroupName = New String("あ"c, 50)
        objGroup.GroupDate = "2024/12/01"
        objGroup.GroupMemo = New String("メ"c, 255)
        objGroup.CheckValue()
        Assert.Empty(objGroup.DicErrors)
    End Sub

    <Fact>
    Public Sub DelGroup_RemovesTheGroupAndItsObjects()
        Dim objModel = OpenModel(CopySample())
        objModel.DelGroup(1)
        ' Deleting the group also clears the selection.
        Assert.Null(objModel.SelectGroup)

        Dim objReopened = SaveAndReopen(objModel)
        Assert.Equal({"運動会", "未整理"}, GroupNames(objReopened))
        objReopened.SetObjectList("0", "")
        ' Only object 2 is left with the "0" filter, and the picture list is empty, so the deleted
        ' group's objects went together with their picture rows.
        Assert.Equal({2L}, objReopened.ObjectList.Select(Function(O) O.ObjectId))
        Assert.Empty(objReopened.PictureList)
    End Sub

    <Fact>
    Public Sub DelGroup_ThenRotateAnObjectThatIsLeft_IsSaved()
        Dim objModel = OpenModel(CopySample())
        objModel.DelGroup(1)
        objModel.SetObjectList("2", "")
        ' Object 2 starts at 0 degrees, so one right turn gives 90; the rotation must still be
        ' saved after the earlier deletion.
        Assert.Equal(90, CInt(objModel.RotateAngle(2, "right")))

        Dim objReopened = SaveAndReopen(objModel)
        objReopened.SetObjectList("2", "")
        Assert.Equal(90, objReopened.ObjectList.Single().ThumbnailAngle)
    End Sub

End Class
