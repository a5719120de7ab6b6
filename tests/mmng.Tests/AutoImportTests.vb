Imports System.IO
Imports Xunit

''' <summary>
''' 自動インポート（登録・更新・削除と取込実行）
''' </summary>
Public Class AutoImportTests

    <Fact>
    Public Sub AddUpdateDelAutoImport_AreKeptThroughSaveAndReopen()
        Dim objModel = OpenModel(CopySample())
        Assert.Equal(0, CInt(objModel.AddAutoImport("/import/a")))
        Assert.Equal(1, CInt(objModel.AddAutoImport("/import/a")))
        Assert.Equal(0, CInt(objModel.AddAutoImport("/import/b")))
        objModel.AutoImportList(0).ImportFile = "2"
        objModel.AutoImportList(0).ImportMethod = "0"
        ' UpdateAutoImportDataAc writes the edited list entry for that path back to the data.
        ' Without this call, the changed ImportFile and ImportMethod would not survive the save.
        objModel.UpdateAutoImportDataAc("/import/a")
        objModel.DelAutoImport("/import/b")

        Dim objReopened = SaveAndReopen(objModel)
        ' After reopening, AutoImportList is filled only once SetAutoImport is called.
        objReopened.SetAutoImport()
        Dim objImport = objReopened.AutoImportList.Single()
        Assert.Equal("/import/a", objImport.ImportPath)
        Assert.Equal("2", objImport.ImportFile)
        Assert.Equal("0", objImport.ImportMethod)
    End Sub

    ''' <summary>
    ''' 取込を実行し、件数のメッセージボックスが出る（＝取込が終わる）まで待つ
    ''' </summary>
    Private Sub ExecAndWait(ByVal p_objModel As mmngLogic.clsmmngModel)
        ' Counting the existing boxes first lets the wait target exactly one more box. Boxes left
        ' by earlier tests therefore do not satisfy the wait.
        Dim intCount As Integer = MsgBoxCount("自動取込")
        p_objModel.ExecAllImport()
        WaitForMsgBox("自動取込", intCount + 1)
    End Sub

    <Fact>
    Public Sub ExecAllImport_MakesAGroupPerFolderAndTypesFilesByExtension_Once()
        Dim strRoot As String = NewTempDir()
        Directory.CreateDirectory(Path.Combine(strRoot, "春"))
        Directory.CreateDirectory(Path.Combine(strRoot, "夏"))
        File.WriteAllText(Path.Combine(strRoot, "春", "a.jpg"), "")
        File.WriteAllText(Path.Combine(strRoot, "春", "b.MP4"), "")
        File.WriteAllText(Path.Combine(strRoot, "夏", "c.mp3"), "")
        File.WriteAllText(Path.Combine(strRoot, "夏", "d.txt"), "")
        ' Under the default method "1", files directly inside the root are not scanned, so top.jpg
        ' makes no group.
        File.WriteAllText(Path.Combine(strRoot, "top.jpg"), "")
        Dim objModel = OpenModel(CopySample())
        objModel.AddAutoImport(strRoot)

        ExecAndWait(objModel)
        ' The second run finds every path already in OBJECT, so it adds no files and, because
        ' groups are only opened per candidate file, no groups either.
        ExecAndWait(objModel)

        Dim objReopened = SaveAndReopen(objModel)
        Assert.Equal({"京都旅行", "運動会", "未整理", "夏", "春"}, GroupNames(objReopened))
        objReopened.SetObjectList("0", "")
        ' Skip(2) passes over the sample's own objects. d.txt matches no extension, but it is
        ' still imported because ImportFile is "0". b.MP4 matches because the extension is
        ' lower-cased before lookup.
        Assert.Equal({"c", "d", "a", "b"}, objReopened.ObjectList.Skip(2).Select(Function(O) O.ObjectName))
        Assert.Equal({3S, 0S, 1S, 2S}, objReopened.ObjectList.Skip(2).Select(Function(O) O.ObjectType))
        ' The candidates are sorted by full path, and the 夏 folder sorts first here. It therefore
        ' takes group ID 4, and 春 takes 5, after the sample's highest ID of 3.
        Assert.Equal({4, 4, 5, 5}, objReopened.ObjectList.Skip(2).Select(Function(O) CInt(O.GroupId)))
        Assert.Equal(2, objReopened.PictureList.Count)
        Assert.Equal(2, objReopened.VideoList.Count)
        Assert.Single(objReopened.MusicList)
    End Sub

    <Fact>
    Public Sub ExecAllImport_HonoursImportFileAndImportMethod()
        Dim strRoot As String = NewTempDir()
        Directory.CreateDirectory(Path.Combine(strRoot, "sub", "deep"))
        File.WriteAllText(Path.Combine(strRoot, "sub", "a.jpg"), "")
        File.WriteAllText(Path.Combine(strRoot, "sub", "deep", "b.jpg"), "")
        File.WriteAllText(Path.Combine(strRoot, "top.jpg"), "")
        File.WriteAllText(Path.Combine(strRoot, "top.avi"), "")
        Dim objModel = OpenModel(CopySample())
        objModel.AddAutoImport(strRoot)
        ' 画像のみ、最上位フォルダとその下のすべてのフォルダのファイル
        objModel.AutoImportList(0).ImportFile = "1"
        objModel.AutoImportList(0).ImportMethod = "0"

        ' ImportFile "1" drops top.avi. Method "0" scans the root and every folder below it, so
        ' top.jpg and deep\b.jpg are both taken.
        ExecAndWait(objModel)

        objModel.SetObjectList("0", "")
        Assert.Equal({"a", "b", "top"}, objModel.ObjectList.Skip(2).Select(Function(O) O.ObjectName))
        ' The sorted paths are root\sub\a.jpg, root\sub\deep\b.jpg and root\top.jpg. That order
        ' opens the groups sub, deep and then the root folder, after the sample's three groups.
        Assert.Equal({"sub", "deep", Path.GetFileName(strRoot)}, GroupNames(objModel).Skip(3))
    End Sub

End Class
