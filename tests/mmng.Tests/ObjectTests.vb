Imports System.IO
Imports Xunit

''' <summary>
''' オブジェクトの追加・一覧・回転・チェック・更新・削除
''' </summary>
Public Class ObjectTests

    ''' <summary>
    ''' Tests object handling in the model against a copy of the sample. AddFileToGroup adds a file
    ''' to the selected group, plus a row in the picture, video or music list chosen by its
    ''' extension. SetObjectList fills ObjectList and those kind lists for a group filter and a
    ''' keyword, and RotateAngle, CheckObject, UpObjectData and DelObjectFromGroup act on the loaded
    ''' objects. Saved results are checked after SaveAndReopen. The "0" group filter returns objects
    ''' 1 and 2, which lie in different groups.
    ''' </summary>
    <Fact>
    Public Sub AddFileToGroup_WithoutSelection_Returns0AndSetsErrorMessage()
        Dim objModel = OpenModel(CopySample())
        ' With no group selected, the call returns id 0 and gives the reason in ErrorMessage.
        Assert.Equal(0L, objModel.AddFileToGroup("/photos/a.jpg"))
        Assert.Equal("グループが選択されていません。", objModel.ErrorMessage)
    End Sub

    <Fact>
    Public Sub AddFileToGroup_PictureVideoAndMusic_GetTheirTypeAndKindRow()
        Dim objModel = OpenModel(CopySample())
        objModel.SetSelectGroup(3)
        ' The upper-case .JPG extension is still recognised as a picture. Because the sample holds
        ' objects 1 and 2, new ids continue from 3 in call order.
        Dim lngPicture As Long = objModel.AddFileToGroup("/photos/sakura.JPG")
        Dim lngVideo As Long = objModel.AddFileToGroup("/videos/hanabi.mp4")
        Dim lngMusic As Long = objModel.AddFileToGroup("/music/umi.mp3")
        Assert.Equal(3L, lngPicture)
        Assert.Equal(4L, lngVideo)
        Assert.Equal("", objModel.ErrorMessage)

        Dim objReopened = SaveAndReopen(objModel)
        objReopened.SetObjectList("3", "")
        ' Object types 1, 2 and 3 mark picture, video and music, in the order the files were
        ' added.
        Assert.Equal({1S, 2S, 3S}, objReopened.ObjectList.Select(Function(O) O.ObjectType))
        ' ObjectName is the file-name part of the path, with its case kept.
        Assert.Equal("sakura.JPG", objReopened.ObjectList(0).ObjectName)
        Assert.Equal(lngPicture, objReopened.PictureList.Single().ObjectId)
        Assert.Equal(lngVideo, objReopened.VideoList.Single().ObjectId)
        ' A newly added video's thumbnail info is a single 0.
        Assert.Equal({0}, objReopened.VideoList.Single().ThumbNailInfo)
        Assert.Equal(lngMusic, objReopened.MusicList.Single().ObjectId)
    End Sub

    <Fact>
    Public Sub SetObjectList_FillsObjectAndKindLists()
        Dim objModel = OpenModel(CopySample())
        objModel.SetObjectList("1", "")
        Assert.Equal("/photos/kinkaku.jpg", objModel.ObjectList.Single().ObjectFilePath)
        ' The sample's picture row for object 1 has a Count of 2.
        Assert.Equal(2, objModel.PictureList.Single().Count)
        Assert.Empty(objModel.VideoList)

        ' The keyword search runs across every group and matches only object 1.
        objModel.SetObjectList("0", "金閣寺の池")
        Assert.Equal({1L}, objModel.ObjectList.Select(Function(O) O.ObjectId))
    End Sub

    <Fact>
    Public Sub RotateAngle_TurnsRightAndLeftAndWrapsAround()
        Dim objModel = OpenModel(CopySample())
        objModel.SetObjectList("1", "")
        ' Each turn adds or subtracts 90 and wraps within 0 to 270: right 0→90, left 90→0, left
        ' 0→270, right 270→0, left 0→270.
        Assert.Equal(90, CInt(objModel.RotateAngle(1, "right")))
        Assert.Equal(0, CInt(objModel.RotateAngle(1, "left")))
        Assert.Equal(270, CInt(objModel.RotateAngle(1, "left")))
        Assert.Equal(0, CInt(objModel.RotateAngle(1, "right")))
        Assert.Equal(270, CInt(objModel.RotateAngle(1, "left")))

        Dim objReopened = SaveAndReopen(objModel)
        objReopened.SetObjectList("1", "")
        Assert.Equal(270, objReopened.ObjectList.Single().ThumbnailAngle)
    End Sub

    <Fact>
    Public Sub CheckObject_MemoOver255_GivesMinus1()
        Dim objModel = OpenModel(CopySample())
        objModel.SetObjectList("0", "")
        ' The argument is an object id, not a list index; no object has id 0, so this call gives
        ' 0.
        Assert.Equal(0, CInt(objModel.CheckObject(0)))
        objModel.ObjectList(1).ObjectMemo = New String("メ"c, 256)
        ' ObjectList(1) is object 2, so checking id 1 still passes, while checking id 2 finds the
        ' 256-character memo and gives -1 with the message.
        Assert.Equal(0, CInt(objModel.CheckObject(1)))
        Assert.Equal(-1, CInt(objModel.CheckObject(2)))
        Assert.Equal("メモは２５５文字までです。", objModel.ErrorMessage)
    End Sub

    <Fact>
    Public Sub UpObjectData_WritesTheEditedObjectsOfTheGroup()
        Dim objModel = OpenModel(CopySample())
        objModel.SetSelectGroup(1)
        ' The music file is added to selected group 1, so the music list has a row to edit.
        objModel.AddFileToGroup("/music/umi.mp3")
        objModel.SetObjectList("0", "")
        objModel.ObjectList(0).ObjectMemo = "銀閣寺"
        objModel.ObjectList(0).HiddenFlag = "1"
        ' Index 1 is not in group 1, so UpObjectData(1) does not save this memo.
        objModel.ObjectList(1).ObjectMemo = "書かれない"
        objModel.PictureList(0).Count = 5
        ' Short に収まらない再生位置
        objModel.MusicList(0).PrePlayPos = 40000
        objModel.UpObjectData(1)

        Dim objReopened = SaveAndReopen(objModel)
        objReopened.SetObjectList("0", "")
        ' The added music object keeps an empty memo and hidden flag 0.
        Assert.Equal({"銀閣寺", "", ""}, objReopened.ObjectList.Select(Function(O) O.ObjectMemo))
        Assert.Equal({"1", "0", "0"}, objReopened.ObjectList.Select(Function(O) O.HiddenFlag))
        Assert.Equal(5, objReopened.PictureList(0).Count)
        Assert.Equal(40000, objReopened.MusicList(0).PrePlayPos)
    End Sub

    <Fact>
    Public Sub DelObjectFromGroup_RemovesTheObjectAndItsKindRow()
        Dim objModel = OpenModel(CopySample())
        objModel.SetObjectList("0", "")
        ' Deleting object 2 removes its video row from the in-memory list at once, before any
        ' save.
        objModel.DelObjectFromGroup(2)
        Assert.Equal({1L}, objModel.ObjectList.Select(Function(O) O.ObjectId))
        Assert.Empty(objModel.VideoList)

        Dim objReopened = SaveAndReopen(objModel)
        objReopened.SetObjectList("0", "")
        Assert.Equal({1L}, objReopened.ObjectList.Select(Function(O) O.ObjectId))
        Assert.Empty(objReopened.VideoList)
    End Sub

    <Fact>
    Public Sub GetDispMethodByExt_IgnoresCase_AndUnknownGivesEmpty()
        Dim objModel As New mmngLogic.clsmmngModel
        ' The extension lookup ignores case; the picture extension maps to uri and MP4 video to
        ' opencv.
        Assert.Equal("uri", objModel.GetDispMethodByExt(".JpG"))
        Assert.Equal("opencv", objModel.GetDispMethodByExt(".MP4"))
        Assert.Equal("", objModel.GetDispMethodByExt(".txt"))
    End Sub

    <Fact>
    Public Sub OpenFile_MissingPath_ReturnsTheErrorText()
        Dim objModel As New mmngLogic.clsmmngModel
        ' The fresh temp folder is empty, so the path cannot exist, and the call is expected to
        ' return a non-empty error text.
        Assert.NotEqual("", objModel.OpenFile(Path.Combine(NewTempDir(), "none.jpg")))
    End Sub

End Class
