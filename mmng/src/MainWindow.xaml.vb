Imports Microsoft.Win32
Imports mmngLogic

''' <summary>
''' メイン画面。データファイルを開いてグループとそのオブジェクトを一覧し、ビューアとデータメンテ画面を開く。
''' 画面のモデル（objMmngModel）はプログラムで一つだけで、開いた画面にも渡される。
''' </summary>
Public Class MainWindow
    Inherits System.Windows.Window

    Private objVMMainWindow As clsVMMainWindow

    Public Sub New()
        InitializeComponent()
        '// ViewModelのセット
        objVMMainWindow = New clsVMMainWindow
        Me.DataContext = objVMMainWindow
    End Sub

    ''' <summary>
    ''' Element 0 of GetCommandLineArgs is the program's own path, so index 1 is the first argument
    ''' the user passed. Any further arguments are ignored.
    ''' </summary>
    Private Sub MainWindow_Loaded()
        '// 起動引数があれば、そのデータファイルを開く
        Dim strArgs As String() = Environment.GetCommandLineArgs()
        If strArgs.Length > 1 Then
            Call OpenDataFile(strArgs(1))
        End If
    End Sub

#Region "データファイル"
    ''' <summary>
    ''' A nonzero result from OpenXml means the open failed, and the grids keep showing the data
    ''' that was loaded before. After a successful open, the group list is rebuilt and the object
    ''' list is emptied, because no group is selected yet.
    ''' </summary>
    Private Sub OpenDataFile(ByVal p_strPath As String)
        ' 開けない場合はモデルがメッセージを表示する
        If objVMMainWindow.objMmngModel.OpenXml(p_strPath) <> 0 Then
            Exit Sub
        End If
        objVMMainWindow.objMmngModel.SetGroupList("", "", "0", "0", "", "")
        objVMMainWindow.objMmngModel.ObjectList.Clear()
        ' Items.Refresh makes both grids redraw from the lists that were just rebuilt.
        dgGroup.Items.Refresh()
        dgObject.Items.Refresh()
    End Sub

    Private Sub cmdOpen_Click()
        Dim dlgOpen As New OpenFileDialog
        dlgOpen.Filter = "XMLファイル|*.xml"
        ' ShowDialog returns a nullable Boolean, so comparing with True treats both False and
        ' Nothing as a cancel.
        If dlgOpen.ShowDialog(Me) = True Then
            Call OpenDataFile(dlgOpen.FileName)
        End If
    End Sub

    Private Sub cmdSave_Click()
        ' まだファイルがない場合は保存先を選ぶ
        If objVMMainWindow.objMmngModel.OpenXmlDataFilePath = "" Then
            Call cmdSaveAs_Click()
        Else
            objVMMainWindow.objMmngModel.SaveXml()
        End If
    End Sub

    Private Sub cmdSaveAs_Click()
        Dim dlgSave As New SaveFileDialog
        dlgSave.Filter = "XMLファイル|*.xml"
        ' If the dialog is cancelled, the model and its current file path stay unchanged.
        If dlgSave.ShowDialog(Me) = True Then
            objVMMainWindow.objMmngModel.SaveXml(dlgSave.FileName)
        End If
    End Sub
#End Region

#Region "グループ選択"
    Private Sub dgGroup_SelectionChanged()
        ' SelectionChanged can fire when nothing is selected. TryCast then gives Nothing, and the
        ' object list keeps its current contents.
        Dim objGroup As clsGroup = TryCast(dgGroup.SelectedItem, clsGroup)
        If objGroup Is Nothing Then
            Exit Sub
        End If
        objVMMainWindow.objMmngModel.SetSelectGroup(objGroup.GroupId)
        ' SetObjectList takes the group ID as a string.
        objVMMainWindow.objMmngModel.SetObjectList(CStr(objGroup.GroupId), "")
        dgObject.Items.Refresh()
    End Sub
#End Region

#Region "画面を開く"
    Private Sub cmdUpWindow_Click()
        ' ビューアは1件以上のファイルが必要
        If objVMMainWindow.objMmngModel.ObjectList.Count = 0 Then
            Exit Sub
        End If
        Dim wndUp As New UpWindow
        ' Each object in list order becomes one viewer node, passing its file path and thumbnail
        ' angle. The viewer is modeless.
        For Each objObject As clsObject In objVMMainWindow.objMmngModel.ObjectList
            wndUp.MyobjVMUpWindow.AddFileNode(objObject.ObjectFilePath, objObject.ThumbnailAngle)
        Next
        wndUp.Show()
    End Sub

    Private Sub cmdDataMente_Click()
        Dim wndDataMente As New DataMenteWindows
        ' The maintenance window receives the same model instance rather than a copy, and it is
        ' modal with this window as its owner.
        wndDataMente.VMDataMenteWindows.MmngModel = objVMMainWindow.objMmngModel
        wndDataMente.Owner = Me
        wndDataMente.ShowDialog()
    End Sub
#End Region

End Class
