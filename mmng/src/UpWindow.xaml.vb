' Plays video in a WPF window and keeps a progress slider in step with it through a view model.
' The load and move-next/previous handlers ask the view model for the current item and stop
' playback when DispPlayTab returns True. Before moving, they close the old media. MediaOpened
' sizes the slider in seconds and starts a one-second timer that copies the position into the view
' model. Two flags link the timer and slider events: one pauses syncing during a drag, and the
' other makes ValueChanged skip one seek.
Partial Public Class UpWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Created in the constructor and set as DataContext; the setter only replaces the field and
    ''' does not reassign DataContext.
    ''' </summary>
    Private objVMUpWindow As clsVMUpWindow
    Public Property MyobjVMUpWindow() As clsVMUpWindow
        Get
            Return objVMUpWindow
        End Get
        Set(value As clsVMUpWindow)
            objVMUpWindow = value
        End Set
    End Property

    Private dispatchertimerVideoPrg As System.Windows.Threading.DispatcherTimer
    Private blnSldDrag As Boolean
    Private blnSldVideoPrgValChangeEnable As Boolean '// ValueChange に入るかどうかの遮断フラグ

    Public Sub New()
        ' この呼び出しは、デザイナーで必要です。
        InitializeComponent()
        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        '// ViewModelのセット
        Me.objVMUpWindow = New clsVMUpWindow '// ViewModel のインスタンス生成
        Me.DataContext = Me.objVMUpWindow    '// ViewModel をウィンドウのコンテキストにセット

        Me.dispatchertimerVideoPrg = New System.Windows.Threading.DispatcherTimer
        Me.dispatchertimerVideoPrg.Interval = System.TimeSpan.FromMilliseconds(1000)  ' タイマー間隔を 1秒 に設定
        AddHandler Me.dispatchertimerVideoPrg.Tick, AddressOf Me.dispatchertimerVideoPrg_Tick ' タイマーインターバルで実行されるイベントハンドラを設定

        Me.blnSldDrag = False

        ' Starts True so the first user change to the slider seeks the video.
        Me.blnSldVideoPrgValChangeEnable = True
    End Sub

    Private Sub UpWindowPicture_Loaded()
        '// 表示
        Me.objVMUpWindow.DispImage()


        '// ビデオ停止
        If Me.objVMUpWindow.DispPlayTab() Then
            ' タブが表示されていれば、Stopをかける
            Me.meVideo.Stop()
        End If
    End Sub


    Private Sub cmdMoveNext_Click()
        '// ビデオ停止
        '// ビデオ停止、ビデオクローズ
        Me.meVideo.Stop()
        ' Closing releases the current media before MoveNext changes what is shown.
        Me.meVideo.Close()

        '// 処理
        Me.objVMUpWindow.MoveNext()  ' ここに来ると既に次の動画ファイル名が入っている

        '// ビデオ停止
        If Me.objVMUpWindow.DispPlayTab() Then
            ' タブが表示されていれば、Stopをかける
            Me.meVideo.Stop()
        End If
    End Sub

    Private Sub cmdMovePre_Click()
        '// ビデオ停止、ビデオクローズ
        Me.meVideo.Stop()
        Me.meVideo.Close()

        Me.objVMUpWindow.MovePre()  ' ここに来ると既に戻った動画ファイル名が入っている

        '// ビデオ停止
        If Me.objVMUpWindow.DispPlayTab() Then
            ' タブが表示されていれば、Stopをかける
            Me.meVideo.Stop()
        End If

    End Sub

    Private Sub meVideo_MediaOpened()
        Dim meVideoTimespan As System.TimeSpan
        ' If the duration is unknown, the timespan keeps its default of zero, so the slider
        ' maximum and total seconds become 0.
        If Me.meVideo.NaturalDuration.HasTimeSpan = True Then
            meVideoTimespan = Me.meVideo.NaturalDuration.TimeSpan  '// 動画再生時間
        End If

        '// スライダー初期化
        Me.sldVideoPrg.Maximum = meVideoTimespan.TotalSeconds  '// MediaElement ビデオ長さ(秒)をスライダーの最大値にセット
        Me.objVMUpWindow.MediaElementTotalSecond = meVideoTimespan.TotalSeconds
        Me.objVMUpWindow.SetTotalPlayTime()

        ' The slider is measured in seconds, so one small change moves one second.
        Me.sldVideoPrg.SmallChange = 1          ' スライダーを押した時刻へ移動


        '// タイマースタート
        Me.dispatchertimerVideoPrg.Start()
    End Sub

    Private Sub cmdPlay_Click()
        '// ビデオスタート
        Me.meVideo.Play()
    End Sub

    Private Sub cmdStop_Click()
        '// ビデオストップ
        Me.meVideo.Stop()
    End Sub

    Private Sub cmdPause_Click()
        '// ビデオポーズ
        Me.meVideo.Pause()
    End Sub

    Private Sub dispatchertimerVideoPrg_Tick()
        ' Skipped during a drag so the timer does not overwrite the thumb position the user is
        ' choosing.
        If Me.blnSldDrag = True Then
            Return
        End If

        '// スライダードラッグ中出ない時
        Me.blnSldVideoPrgValChangeEnable = False
        ' The flag cleared above makes the next ValueChanged skip seeking, so a slider move caused
        ' by this update does not jump the video.
        Me.objVMUpWindow.MediaElementNowSecond = Me.meVideo.Position.TotalSeconds

        Me.objVMUpWindow.MediaElementPlayPosition = Me.meVideo.Position
        Me.objVMUpWindow.Play_Tick()

        '// スライダーの値を変更(Valuechange発生) byLib

    End Sub

    '// スライダーをクリックした瞬間
    Private Sub sldVideoPrg_DragStarted()
        '// ドラック中は、スライダーValueChange にて、動画再生を止める。スライダーについて仕方なし
        Me.blnSldDrag = True

        ' ValueChanged during the drag still resets this to True, so the drag flag is what
        ' actually blocks seeking.
        Me.blnSldVideoPrgValChangeEnable = False
    End Sub

    '// クリックを離した瞬間
    Private Sub sldVideoPrg_DragCompleted()
        '// ドラック解除し、スライダーValueChangeによるプレイスタートを有効にする。
        Me.blnSldDrag = False

        '// 位置を即時反映
        Me.meVideo.Position = System.TimeSpan.FromSeconds(Me.sldVideoPrg.Value)
    End Sub

    '// Valuechange
    Private Sub sldVideoPrg_ValueChanged()
        ' For example, dragging to 30 is ignored here; DragCompleted then seeks once to 30
        ' seconds.
        If Me.blnSldDrag = False Then
            If Me.blnSldVideoPrgValChangeEnable = True Then
                Me.meVideo.Position = System.TimeSpan.FromSeconds(Me.sldVideoPrg.Value)
            End If
        End If
        '// 必ず下で戻す
        Me.blnSldVideoPrgValChangeEnable = True
    End Sub

    ''' <summary>
    ''' Stop and close so the media is not left open after the window closes, and stop the
    ''' progress timer that MediaOpened started.
    ''' </summary>
    Private Sub UpWindow_Close()
        ' Stopped first so no tick reads the position of closed media.
        Me.dispatchertimerVideoPrg.Stop()
        Me.meVideo.Stop()
        Me.meVideo.Close()
    End Sub
End Class
