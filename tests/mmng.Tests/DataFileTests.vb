Imports System.IO
Imports Xunit

''' <summary>
''' データファイルを開く・保存する（OpenXml / SaveXml / ModCheckData）
''' </summary>
Public Class DataFileTests

    <Fact>
    Public Sub OpenXml_LoadsGroupsCategoriesFreeItemsAndSettings()
        Dim strPath As String = CopySample()
        Dim objModel = OpenModel(strPath)

        Assert.Equal(strPath, objModel.OpenXmlDataFilePath)
        Assert.Equal({"京都旅行", "運動会", "未整理"}, GroupNames(objModel))
        Assert.Equal(2, objModel.Category1DataView.Count)
        Assert.Equal("旅行", objModel.Category1DataView(0)("カテゴリ名"))
        Assert.Equal(1, objModel.FreeItemDataView.Count)
        Assert.Equal("お気に入り", objModel.FreeItemDataView(0)("自由項目名称"))
        Assert.Equal("家族の写真", objModel.ReturnSetValue("TITLE"))
        ' ModCheckData is False straight after an open, because nothing has changed yet.
        Assert.False(objModel.ModCheckData())
    End Sub

    <Fact>
    Public Sub OpenXml_MissingOrBrokenFile_ReturnsMinusOneAndKeepsThePath()
        Dim strPath As String = CopySample()
        Dim objModel = OpenModel(strPath)
        Dim strBroken As String = Path.Combine(NewTempDir(), "broken.xml")
        File.WriteAllText(strBroken, "<ROOT><GROUP>")

        ' OpenXml returns -1 both for a file that does not exist and for malformed XML.
        Assert.Equal(-1, CInt(objModel.OpenXml(Path.Combine(NewTempDir(), "none.xml"))))
        Assert.Equal(-1, CInt(objModel.OpenXml(strBroken)))
        ' A failed open leaves the previous path in place, so later saves still target the file
        ' that was open before.
        Assert.Equal(strPath, objModel.OpenXmlDataFilePath)
    End Sub

    <Fact>
    Public Sub SaveXml_ToPath_ThenOver_BringsChangesBackAndClearsTheModifiedFlag()
        Dim objModel = OpenModel(CopySample())
        Dim strNewPath As String = Path.Combine(NewTempDir(), "copy.xml")

        objModel.UpSettings("DISP_SIZE", "3")
        Assert.True(objModel.ModCheckData())
        ' SaveXml with a path returns 1 on success, clears the modified flag and makes that path
        ' the current file. The later SaveAndReopen then writes over copy.xml.
        Assert.Equal(1, CInt(objModel.SaveXml(strNewPath)))
        Assert.False(objModel.ModCheckData())

        objModel.AddNewGroup()
        Assert.True(objModel.ModCheckData())
        Dim objReopened = SaveAndReopen(objModel)
        Assert.False(objModel.ModCheckData())

        Assert.Equal(strNewPath, objReopened.OpenXmlDataFilePath)
        ' AddNewGroup names the new group 新規グループ, and it is appended after the existing groups.
        Assert.Equal({"京都旅行", "運動会", "未整理", "新規グループ"}, GroupNames(objReopened))
        Assert.Equal("3", objReopened.ReturnSetValue("DISP_SIZE"))
        ' 既存の設定値は既定値で上書きされない
        Assert.Equal("家族の写真", objReopened.ReturnSetValue("TITLE"))
        Assert.Equal("0", objReopened.ReturnSetValue("GROUP_SORT"))
        ' 動画のサムネール情報（カンマ区切り）はそのまま保存される
        objReopened.SetObjectList("2", "")
        ' The video's comma-separated thumbnail positions come back as the integers 10 and 250.
        Assert.Equal({10, 250}, objReopened.VideoList(0).ThumbNailInfo)
    End Sub

    <Fact>
    Public Sub SaveXml_NewFile_AddsMissingDefaultSettings()
        ' TITLE はパスの最後の「\」以降から拡張子を除いた名前（Windows のパス区切り）
        Dim strPath As String = Path.Combine(NewTempDir(), "lib\photos.xml")
        Dim objModel As New mmngLogic.clsmmngModel
        ' The model here was never opened from a file, so its settings start empty. The reopened
        ' values below are therefore the defaults that SaveXml adds.
        objModel.AddNewGroup()
        objModel.SaveXml(strPath)

        ' XElement.Load は「\」をパス区切りとして読むため、区切りのない名前に複写して開く
        Dim strCopy As String = Path.Combine(Path.GetDirectoryName(strPath), "photos.xml")
        File.Copy(strPath, strCopy)
        Dim objReopened = OpenModel(strCopy)
        Assert.Equal("photos", objReopened.ReturnSetValue("TITLE"))
        ' The defaults added on save are RING_READ_END "0", GROUP_SORT "0", DISP_SIZE "1",
        ' GROUP_DATE_NULL_POS "0" and ENABLE_FREEITEM1 "0".
        Assert.Equal("0", objReopened.ReturnSetValue("RING_READ_END"))
        Assert.Equal("0", objReopened.ReturnSetValue("GROUP_SORT"))
        Assert.Equal("1", objReopened.ReturnSetValue("DISP_SIZE"))
        Assert.Equal("0", objReopened.ReturnSetValue("GROUP_DATE_NULL_POS"))
        Assert.Equal("0", objReopened.ReturnSetValue("ENABLE_FREEITEM1"))
        Assert.Equal({"新規グループ"}, GroupNames(objReopened))
    End Sub

    <Fact>
    Public Sub UpSettings_UpdatesOrAddsAKey_AndKeepsItThroughSave()
        Dim objModel = OpenModel(CopySample())
        objModel.UpSettings("DISP_SIZE", "0")
        ' UpSettings replaces an existing key, such as DISP_SIZE, and adds one that is not there
        ' yet.
        objModel.UpSettings("RING_READ_END", "1")
        Assert.Equal("0", objModel.ReturnSetValue("DISP_SIZE"))
        Assert.Equal("1", objModel.ReturnSetValue("RING_READ_END"))
        ' ReturnSetValue returns an empty string for a key that is not present, rather than
        ' failing.
        Assert.Equal("", objModel.ReturnSetValue("NO_SUCH_KEY"))

        Dim objReopened = SaveAndReopen(objModel)
        Assert.Equal("0", objReopened.ReturnSetValue("DISP_SIZE"))
        Assert.Equal("1", objReopened.ReturnSetValue("RING_READ_END"))
    End Sub

    <Fact>
    Public Sub SaveXml_ToAMissingFolder_Returns0AfterTheMessageAndKeepsTheChanges()
        Dim objModel = OpenModel(CopySample())
        ' Deleting group 3 marks the data as modified before the save is attempted.
        objModel.DelGroup(3)
        Dim intCount As Integer = MsgBoxCount("XMLファイル作成中エラー")
        ' Saving into a folder that does not exist shows the error box and returns 0.
        Assert.Equal(0, CInt(objModel.SaveXml(Path.Combine(NewTempDir(), "none", "copy.xml"))))
        WaitForMsgBox("XMLファイル作成中エラー", intCount + 1)
        ' Because the save failed, the modified flag stays set and the deleted group is still
        ' pending.
        Assert.True(objModel.ModCheckData())
    End Sub

    <Fact>
    Public Sub Preserve_AfterDeletingASettingsRow_WritesTheOtherRows()
        Dim strPath As String = CopySample()
        Dim objData As New mmngDataAccess.clsDataAccess
        Assert.True(objData.ReadData(strPath))
        ' Delete only marks the row as deleted. Preserve then writes the file that was read,
        ' leaving that row out.
        objData.SettingsDataTable.Rows(0).Delete()
        Assert.Equal(1, CInt(objData.Preserve()))

        Dim objReopened As New mmngDataAccess.clsDataAccess
        Assert.True(objReopened.ReadData(strPath))
        ' After the first settings row is deleted, DISP_SIZE is the only settings row left in the
        ' file.
        Assert.Equal({"DISP_SIZE"}, objReopened.SettingsDataTable.AsEnumerable.Select(Function(R) CStr(R("SET_KEY"))))
    End Sub

End Class
