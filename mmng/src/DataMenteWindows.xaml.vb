' Hosts a data-maintenance window whose code-behind passes each user edit on to a
' clsVMDataMenteWindows view model created in the constructor. When the window loads, the view
' model becomes the DataContext and is handed the category and free-item grids to fill. Each
' setting control calls ModSettings with a key string. The grid buttons add, delete, reorder or
' commit rows through view-model methods, and after an add the handler moves focus to the new row
' and starts editing it.
Imports System.Windows
Imports System.Windows.Controls
Imports mmngLogic
Public Class DataMenteWindows
    Inherits System.Windows.Window

    Private objVMDataMenteWindows As clsVMDataMenteWindows
    Public Property VMDataMenteWindows() As clsVMDataMenteWindows
        Get
            Return objVMDataMenteWindows
        End Get
        Set(ByVal value As clsVMDataMenteWindows)
            objVMDataMenteWindows = value
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        objVMDataMenteWindows = New clsVMDataMenteWindows
    End Sub

    Private Sub DataMenteWindows_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The DataContext is set on Loaded, once the controls exist, and before LoadData receives
        ' the grid controls themselves.
        Me.DataContext = Me.objVMDataMenteWindows

        Call objVMDataMenteWindows.LoadData(dgCategory1, dgFreeItem)
    End Sub


#Region "データファイル編集"

#Region "保存値編集処理"
    Private Sub txtTitle_TextChanged()
        ' The key string tells ModSettings which setting changed; the other setting handlers make
        ' the same call with their own keys.
        Call objVMDataMenteWindows.ModSettings("TITLE")
    End Sub

#End Region

#Region "分類1編集処理"
    Private Sub cmdNewCat1_Click()
        Call objVMDataMenteWindows.AddCategory1Row()

        dgCategory1.Focus()
        ' This selects the second column of the last row, so it relies on AddCategory1Row having
        ' appended the new row at the end; with no rows the index would be -1 and Item would
        ' throw.
        dgCategory1.CurrentCell = New DataGridCellInfo(dgCategory1.Items.Item(dgCategory1.Items.Count - 1), dgCategory1.Columns(1))
        dgCategory1.BeginEdit()

    End Sub

    Private Sub cmdDelCat1_Click()
        Call objVMDataMenteWindows.DelCategory1Row()

    End Sub

    Private Sub cmdUpCat1_Click()
        Call objVMDataMenteWindows.UpDownCategory1("Down")

        ' Refresh redraws the grid so the reordered rows appear in their new positions.
        dgCategory1.Items.Refresh()
    End Sub

    Private Sub cmdDnCat1_Click()
        Call objVMDataMenteWindows.UpDownCategory1("Up")

        dgCategory1.Items.Refresh()
    End Sub

    Private Sub dgCategory1_CellEditEnding()
        Call objVMDataMenteWindows.ModCategory1Row()

    End Sub

#End Region

#Region "FreeItem1編集処理"
    Private Sub chkEnableFreeItem1_Click()
        Call objVMDataMenteWindows.ModSettings("ENABLE_FREEITEM1")

    End Sub

    Private Sub cmdNewFreeItem_Click()
        Call objVMDataMenteWindows.AddFreeItemRow()

        dgFreeItem.Focus()
        ' This follows the category grid's steps: select the last row's second column, then
        ' BeginEdit opens that cell's editor.
        dgFreeItem.CurrentCell = New DataGridCellInfo(dgFreeItem.Items.Item(dgFreeItem.Items.Count - 1), dgFreeItem.Columns(1))
        dgFreeItem.BeginEdit()
    End Sub

    Private Sub cmdDelFreeItem_Click()
        Call objVMDataMenteWindows.DelFreeItemRow()

    End Sub

    Private Sub cmdUpFreeItem_Click()
        Call objVMDataMenteWindows.UpDownFreeItem("Down")

    End Sub

    Private Sub cmdDnFreeItem_Click()
        Call objVMDataMenteWindows.UpDownFreeItem("Up")

    End Sub

    Private Sub dgFreeItem_CellEditEnding()
        Call objVMDataMenteWindows.ModFreeItemRow()

    End Sub

#End Region

#End Region

#Region "アプリ編集画面"

#Region "ファイル表示"
    Private Sub chkRingReadEnd_Click()
        Call objVMDataMenteWindows.ModSettings("RING_READ_END")

    End Sub


#End Region

#Region " ソート順"
    Private Sub ComboBox_SelectionChanged()
        Call objVMDataMenteWindows.ModSettings("GROUP_SORT")

    End Sub

    Private Sub cmbObjectSize_SelectionChanged()
        Call objVMDataMenteWindows.ModSettings("DISP_SIZE")

    End Sub

    Private Sub cmbGroupDateNullPos_SelectionChanged()
        Call objVMDataMenteWindows.ModSettings("GROUP_DATE_NULL_POS")

    End Sub

#End Region

#End Region

End Class
