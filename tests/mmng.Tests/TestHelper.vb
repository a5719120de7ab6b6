Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

' メッセージボックスは同時に一つずつ表示させる（Mono の WinForms で同時表示は止まるため）
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' テストの補助：データファイルの用意と、コードが表示するメッセージボックスへの応答
''' </summary>
Friend Module TestHelper

    ''' <summary>
    ''' Prepares each test's data file and stops modal message boxes from blocking the tests. The
    ''' module constructor starts one background thread that closes each new form with a created
    ''' handle and records its title, which MsgBoxCount and WaitForMsgBox read. OpenModel asserts
    ''' that OpenXml returned 0, so a file that fails to open ends the test at once. objLock guards
    ''' only lstTitles, the list shared with test threads; lstSeenForms is touched by the closer
    ''' thread alone.
    ''' </summary>
    Private objLock As New Object
    Private lstSeenForms As New List(Of Form)
    Private lstTitles As New List(Of String)

    ''' <summary>
    ''' 新しい一時フォルダを作って返す
    ''' </summary>
    Public Function NewTempDir() As String
        ' A GUID name keeps each test's folder distinct, so tests never share a data file.
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "mmngtest_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strDir)
        Return strDir
    End Function

    ''' <summary>
    ''' サンプルのデータファイルを一時フォルダに複写し、そのパスを返す
    ''' </summary>
    Public Function CopySample() As String
        Dim strPath As String = Path.Combine(NewTempDir(), "sample.xml")
        ' The sample is read from a data folder beside the test binaries and copied, so edits and
        ' saves never touch the original.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "sample.xml"), strPath)
        Return strPath
    End Function

    ''' <summary>
    ''' データファイルを開いたモデルを返す
    ''' </summary>
    Public Function OpenModel(ByVal p_strPath As String) As mmngLogic.clsmmngModel
        Dim objModel As New mmngLogic.clsmmngModel
        Assert.Equal(0, CInt(objModel.OpenXml(p_strPath)))
        Return objModel
    End Function

    ''' <summary>
    ''' 保存してから別のモデルで開き直す
    ''' </summary>
    Public Function SaveAndReopen(ByVal p_objModel As mmngLogic.clsmmngModel) As mmngLogic.clsmmngModel
        p_objModel.SaveXml()
        ' Reopens from the path the model was opened with, which SaveXml has just written.
        Return OpenModel(p_objModel.OpenXmlDataFilePath)
    End Function

    ''' <summary>
    ''' 検索条件でグループリストを作り、グループ名を返す
    ''' </summary>
    Public Function GroupNames(ByVal p_objModel As mmngLogic.clsmmngModel) As List(Of String)
        Assert.Equal(0, CInt(p_objModel.SetGroupList("", "", "0", "0", "", "")))
        Return p_objModel.GroupList.Select(Function(G) G.GroupName).ToList()
    End Function

    ''' <summary>
    ''' 表示されたメッセージボックスを、ユーザーがOKを押すように閉じ続けるスレッドを起動する
    ''' （どのテストも最初にこのモジュールを使うので、その時に一度だけ動く）
    ''' </summary>
    Sub New()
        Dim thCloser As New Thread(AddressOf CloseForms)
        ' A background thread, so its endless loop does not keep the test process alive.
        thCloser.IsBackground = True
        thCloser.Start()
    End Sub

    ''' <summary>
    ''' これまでに閉じたメッセージボックスのうち、指定タイトルのものの数
    ''' </summary>
    Public Function MsgBoxCount(ByVal p_strTitle As String) As Integer
        SyncLock objLock
            ' The count is cumulative across all tests, so callers must wait for a running total,
            ' not for new boxes only.
            Return lstTitles.Where(Function(T) T = p_strTitle).Count()
        End SyncLock
    End Function

    ''' <summary>
    ''' 指定タイトルのメッセージボックスが指定数に達するまで待つ（時間制限あり）
    ''' </summary>
    Public Sub WaitForMsgBox(ByVal p_strTitle As String, ByVal p_intCount As Integer)
        ' Gives up after 60 seconds by failing the assertion, naming the missing title.
        Dim dtLimit As Date = Now.AddSeconds(60)
        Do While MsgBoxCount(p_strTitle) < p_intCount
            Assert.True(Now < dtLimit, "「" & p_strTitle & "」が表示されませんでした。")
            Thread.Sleep(50)
        Loop
    End Sub

    Private Sub CloseForms()
        Do
            Dim arrForms As Form() = {}
            Try
                ' Reading OpenForms from this non-UI thread can throw while the collection
                ' changes; that pass is then skipped and retried 50 ms later.
                arrForms = Application.OpenForms.Cast(Of Form).ToArray()
            Catch ex As InvalidOperationException
            End Try
            For Each frm As Form In arrForms
                ' Each form is handled only once. BeginInvoke needs a created handle and runs
                ' Close on the form's own thread, as if OK were pressed.
                If frm.IsHandleCreated AndAlso Not lstSeenForms.Contains(frm) Then
                    lstSeenForms.Add(frm)
                    frm.BeginInvoke(Sub() frm.Close())
                    SyncLock objLock
                        lstTitles.Add(frm.Text)
                    End SyncLock
                End If
            Next
            Thread.Sleep(50)
        Loop
    End Sub

End Module
