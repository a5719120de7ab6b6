''' <summary>
''' Acts as the view model for a window that steps through a list of files one at a time. Each file
''' is shown as a rotated image, a frame from the middle of a video, or the file's associated icon,
''' depending on the display method the model returns for its extension. Callers add nodes with
''' AddFileNode, set CurrentDispIndex and call DispImage; MoveNext and MovePre shift the index and
''' call DispImage again. DispImage refreshes the preview, the previous and next button flags, the
''' position text and, through SetDispPlayTab, which tab is selected. The view writes the media
''' total and position, then calls SetTotalPlayTime and Play_Tick to get display strings, because
''' most setters here raise no change notification.
''' </summary>
Public Class clsVMUpWindow
    Inherits clsViewModelBase


    '='''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '　　　　変数定義
    '='''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Dim blnDispPlayTab As Boolean
    Dim blnPreviewTabIsSelected As Boolean
    Dim blnPlayerTabIsSelected As Boolean
    ''' <summary>
    ''' Zero-based index into objFileNodeList. It is converted with CInt and used without bounds
    ''' checks, so it must lie between 0 and Count-1 whenever DispImage, SetDispPlayTab or FileUri
    ''' run.
    ''' </summary>
    Dim intCurrentDispIndex As Long = 0


    ''' <summary>
    ''' Only its Source is used; it holds the preview currently exposed through FileImg.
    ''' </summary>
    Dim imgFileImg As New System.Windows.Controls.Image()
    Dim blnEnableNextButton As Boolean
    Dim blnEnablePreButton As Boolean

    ''' <summary>
    ''' Written by the view from the media element and formatted by Play_Tick.
    ''' </summary>
    Dim tsMediaElementPlayPosition As TimeSpan
    Dim dblMediaElementTotalSecond As Double
    Dim dblMediaElementNowSecond As Double
    Dim strDispPlayPosTime As String
    Dim strDispTotalPlayTime As String

    ''' <summary>
    ''' List order defines the navigation order, and AddFileNode appends to the end.
    ''' </summary>
    Dim objFileNodeList As New List(Of FileNode)
    ''' <summary>
    ''' Replaced on every DispImage call. The uri branch loads it straight from the file, while the
    ''' other branches fill it with a JPEG re-encoding of the shown preview.
    ''' </summary>
    Private bmimgDisp As System.Windows.Media.Imaging.BitmapImage

    '------------------------------------------------
    '　　　　プロパティの定義（public Set/Get）
    '------------------------------------------------
    Public Property DispPlayTab() As Boolean
        Set(value As Boolean)
            blnDispPlayTab = value
        End Set
        Get
            Return blnDispPlayTab
        End Get
    End Property

    Public Property PreviewTabIsSelected() As Boolean
        Set(value As Boolean)
            blnPreviewTabIsSelected = value
        End Set
        Get
            Return blnPreviewTabIsSelected
        End Get
    End Property
    Public Property PlayerTabIsSelected() As Boolean
        Set(value As Boolean)
            blnPlayerTabIsSelected = value
        End Set
        Get
            Return blnPlayerTabIsSelected
        End Get
    End Property
    Public Property CurrentDispIndex() As Long
        Set(value As Long)
            intCurrentDispIndex = value
        End Set
        Get
            Return intCurrentDispIndex
        End Get
    End Property
    ''' <summary>
    ''' Shows a one-based position, e.g. index 2 with 5 nodes gives "3/5"; an empty list gives
    ''' "1/0".
    ''' </summary>
    Public ReadOnly Property DispIndexAndNodeCount() As String
        Get
            Return (intCurrentDispIndex + 1).ToString + "/" + objFileNodeList.Count.ToString
        End Get
    End Property

    Public ReadOnly Property FileImg() As System.Windows.Media.ImageSource
        Get
            Return imgFileImg.Source
        End Get
    End Property
    ''' <summary>
    ''' Builds a new Uri from the current node's path on each read, so it follows CurrentDispIndex
    ''' without being stored.
    ''' </summary>
    Public ReadOnly Property FileUri() As System.Uri
        Get
            Return New System.Uri(objFileNodeList.Item(CInt(intCurrentDispIndex)).FullPath)
        End Get
    End Property
    Public Property EnableNextButton As Boolean
        Set(value As Boolean)
            blnEnableNextButton = value
        End Set
        Get
            Return blnEnableNextButton
        End Get
    End Property
    Public Property EnablePreButton As Boolean
        Set(value As Boolean)
            blnEnablePreButton = value
        End Set
        Get
            Return blnEnablePreButton
        End Get
    End Property

    Public Property MediaElementPlayPosition() As TimeSpan
        Set(value As TimeSpan)
            tsMediaElementPlayPosition = value
        End Set
        Get
            Return tsMediaElementPlayPosition
        End Get
    End Property
    Public Property MediaElementNowSecond() As Double
        Set(value As Double)
            dblMediaElementNowSecond = value
            ' Of all the setters here, only this one notifies the view, so a value set through the
            ' others appears only once a method raises its notification.
            OnPropertyChanged("MediaElementNowSecond")
        End Set
        Get
            Return dblMediaElementNowSecond
        End Get
    End Property
    Public Property MediaElementTotalSecond() As Double
        Set(value As Double)

            dblMediaElementTotalSecond = value

        End Set
        Get

            Return dblMediaElementTotalSecond

        End Get
    End Property
    Public Property DispPlayPosTime() As String
        Set(value As String)
            strDispPlayPosTime = value
        End Set
        Get
            Return strDispPlayPosTime
        End Get
    End Property
    Public Property DispTotalPlayTime() As String
        Set(value As String)
            strDispTotalPlayTime = value
        End Set
        Get
            Return strDispTotalPlayTime
        End Get
    End Property

    '------------------------------------------------
    '　　　　コンストラクタ
    '------------------------------------------------
    Public Sub New()
        objFileNodeList.Clear()
    End Sub

    '-------------------------
    '　　　　指定ファイルノードの追加
    '-------------------------
    Public Sub AddFileNode(ByVal p_strFilePath As String, ByVal p_intAngle As Short)

        ' The node shares the same model reference; the angle is stored so DispImage can choose
        ' the bitmap rotation.
        Dim fn As New FileNode(p_strFilePath, objMmngModel)
        fn.ImageAngle = p_intAngle
        objFileNodeList.Add(fn)
    End Sub

    '-------------------------
    '　　　　ディスプレイ表示処理
    '-------------------------
    Public Sub DispImage()
        ' The extension includes its leading dot, e.g. ".mp4". Only "uri" and "opencv" have their
        ' own branches, and any other result falls through to the icon branch.
        Dim strDispMethod As String = objMmngModel.GetDispMethodByExt(New System.IO.FileInfo(objFileNodeList.Item(CInt(intCurrentDispIndex)).FullPath).Extension)
        ' A new BitmapImage is needed each time because a BitmapImage cannot be initialised again
        ' after EndInit.
        bmimgDisp = New System.Windows.Media.Imaging.BitmapImage

        If strDispMethod = "uri" Then 'BitmapImageに直接URLをぶち込む
            bmimgDisp.BeginInit()

            bmimgDisp.UriSource = New Uri(objFileNodeList.Item(CInt(intCurrentDispIndex)).FullPath)
            ' Only exactly 90, 180 or 270 rotate the image; any other value, such as 45 or -90,
            ' shows it unrotated.
            Select Case objFileNodeList.Item(CInt(intCurrentDispIndex)).ImageAngle
                Case 90
                    bmimgDisp.Rotation = System.Windows.Media.Imaging.Rotation.Rotate90

                Case 180
                    bmimgDisp.Rotation = System.Windows.Media.Imaging.Rotation.Rotate180
                Case 270
                    bmimgDisp.Rotation = System.Windows.Media.Imaging.Rotation.Rotate270
                Case Else
                    bmimgDisp.Rotation = System.Windows.Media.Imaging.Rotation.Rotate0
            End Select

            ' Rotation must be set between BeginInit and EndInit, because the image is decoded
            ' with these settings at EndInit.
            bmimgDisp.EndInit()
            imgFileImg.Source = bmimgDisp
            OnPropertyChanged("FileImg")
            ' FileUri is raised so bindings to the current path, such as a player source, pick up
            ' the new file.
            OnPropertyChanged("FileUri")

        ElseIf strDispMethod = "opencv" Then 'opencvで動画を表示する
            Try
                Dim intCaptureFrame As Integer


                Using capture As New OpenCvSharp.CvCapture(objFileNodeList.Item(CInt(intCurrentDispIndex)).FullPath)

                    ' Seeks to the middle frame, e.g. 300 frames gives frame 150. CInt rounds
                    ' halves to even, so 151 frames gives 75.5, which becomes 76. With no reported
                    ' frames the index stays 0, the first frame.
                    If capture.GetCaptureProperty(OpenCvSharp.CaptureProperty.FrameCount) >= 1 Then
                        intCaptureFrame = CInt(capture.GetCaptureProperty(OpenCvSharp.CaptureProperty.FrameCount) / 2)
                    End If
                    capture.SetCaptureProperty(OpenCvSharp.CaptureProperty.PosFrames, intCaptureFrame)
                    ' If no frame is returned, the preview keeps the previous file's image, but
                    ' the buttons, counter and tab are still updated below.
                    Dim image As OpenCvSharp.IplImage = capture.QueryFrame()
                    If image IsNot Nothing Then
                        Using bmpStream As New System.IO.MemoryStream(), bmpFrame As System.Drawing.Bitmap = image.ToBitmap
                            ' The frame is written as BMP into memory and the stream is rewound,
                            ' so BitmapFrame reads it from the start. BitmapCacheOption.OnLoad
                            ' decodes the pixels immediately, so the image stays valid after the
                            ' Using block disposes the stream.
                            bmpFrame.Save(bmpStream, System.Drawing.Imaging.ImageFormat.Bmp)
                            bmpStream.Seek(0, System.IO.SeekOrigin.Begin)
                            imgFileImg.Source = System.Windows.Media.Imaging.BitmapFrame.Create(bmpStream, System.Windows.Media.Imaging.BitmapCreateOptions.None, System.Windows.Media.Imaging.BitmapCacheOption.OnLoad)
                            OnPropertyChanged("FileImg")
                            '表示中のViewに対し、今画像からBitmapImageを作成し、Templeteに渡す
                            Dim encoder As New System.Windows.Media.Imaging.JpegBitmapEncoder()
                            Dim strm As New System.IO.MemoryStream()

                            ' A clone of the displayed frame is encoded to JPEG, and bmimgDisp is
                            ' loaded from a separate copy of those bytes, so it does not depend on
                            ' strm.
                            encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(CType(imgFileImg.Source.Clone, System.Windows.Media.Imaging.BitmapSource)))
                            encoder.Save(strm)
                            bmimgDisp.BeginInit()
                            bmimgDisp.StreamSource = New System.IO.MemoryStream(strm.ToArray())
                            bmimgDisp.EndInit()
                        End Using

                    End If
                    OnPropertyChanged("FileUri")
                End Using

            Catch ex As Exception
                ' Any failure while opening, seeking or converting only shows this message; the
                ' button flags and tab selection below still run for the current index.
                MsgBox("画像（プレビュー）の読込に失敗しました。")
            End Try

        Else 'アイコンで代用
            Dim icn As System.Drawing.Icon = System.Drawing.Icon.ExtractAssociatedIcon(objFileNodeList.Item(CInt(intCurrentDispIndex)).FullPath)
            Dim bmSource As System.Windows.Media.Imaging.BitmapSource = System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(
                icn.Handle,
                System.Windows.Int32Rect.Empty,
                System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions()
              )
            ' BitmapSource は画像を複写して持つので、アイコンはここで解放する
            icn.Dispose()


            ' The BitmapSource from the icon handle becomes the preview and is also re-encoded to
            ' JPEG for bmimgDisp, the same as in the video branch.
            imgFileImg.Source = bmSource
            OnPropertyChanged("FileImg")
            '表示中のViewに対し、今画像からBitmapImageを作成し、Templeteに渡す
            Dim encoder As New System.Windows.Media.Imaging.JpegBitmapEncoder()
            Dim strm As New System.IO.MemoryStream()

            encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bmSource))
            encoder.Save(strm)
            bmimgDisp.BeginInit()
            bmimgDisp.StreamSource = New System.IO.MemoryStream(strm.ToArray())
            bmimgDisp.EndInit()

        End If

        ' Next is disabled on the last item, e.g. with 5 nodes index 4 gives 4 >= 4. Previous is
        ' disabled at index 0, so a single node disables both.
        If intCurrentDispIndex >= objFileNodeList.Count - 1 Then
            blnEnableNextButton = False
        Else
            blnEnableNextButton = True
        End If
        OnPropertyChanged("EnableNextButton")

        If intCurrentDispIndex <= 0 Then
            blnEnablePreButton = False
        Else
            blnEnablePreButton = True
        End If
        OnPropertyChanged("EnablePreButton")
        ' The counter text depends on the index, so it is refreshed after every display.
        OnPropertyChanged("DispIndexAndNodeCount")

        '表示対象のファイルが「プレビュー」か「動画プレイヤー」か、拡張子より判断して設定する
        SetDispPlayTab()

    End Sub

    '-------------------------
    '　　　　ディスプレイ切替タイミングでプレビュータブか動画プレイヤータブのどちらを表示させるかを設定する処理
    '-------------------------
    Public Sub SetDispPlayTab()
        ' Repeats DispImage's extension lookup. Only "opencv" shows and selects the player tab;
        ' every other method selects the preview tab and hides the player.
        Dim strDispMethod As String = objMmngModel.GetDispMethodByExt(New System.IO.FileInfo(objFileNodeList.Item(CInt(intCurrentDispIndex)).FullPath).Extension)

        If strDispMethod = "opencv" Then
            blnDispPlayTab = True
            blnPlayerTabIsSelected = True
            blnPreviewTabIsSelected = False
        Else
            blnDispPlayTab = False
            blnPlayerTabIsSelected = False
            blnPreviewTabIsSelected = True
        End If

        ' All three values are raised together so the tab visibility and both selection flags
        ' reach the view as one consistent state.
        OnPropertyChanged("DispPlayTab")
        OnPropertyChanged("PreviewTabIsSelected")
        OnPropertyChanged("PlayerTabIsSelected")

    End Sub
    '-------------------------
    '　　　　次ページへ遷移する処理
    '-------------------------
    Public Sub MoveNext()
        ' There is no bounds check here, and stepping past the last item makes DispImage fail on
        ' the list lookup, so callers rely on EnableNextButton being false at the end.
        intCurrentDispIndex = intCurrentDispIndex + 1
        DispImage()

    End Sub

    '-------------------------
    '　　　　前ページへ遷移する処理
    '-------------------------
    Public Sub MovePre()
        ' Like MoveNext, this relies on EnablePreButton being false at index 0, so the index never
        ' goes negative.
        intCurrentDispIndex = intCurrentDispIndex - 1
        DispImage()
    End Sub


    '-------------------------
    '　　　　時間(秒）を時分秒形式に変換し、strDispTotalPlayTimeに代入する処理
    '-------------------------
    Public Sub SetTotalPlayTime()
        ' Worked example: 3725.9 seconds gives hour 1, minute floor(125.9 / 60) = 2 and second
        ' floor(5.9) = 5, so the text is "1:02:05". Minutes and seconds are zero-padded to two
        ' digits, but hours are not.
        Dim intCalcHour As Short = CShort(Math.Floor(dblMediaElementTotalSecond / 3600))
        Dim intCalcMin As Short = CShort(Math.Floor((dblMediaElementTotalSecond - (intCalcHour * 3600)) / 60))
        Dim intCalcSec As Short = CShort(Math.Floor(dblMediaElementTotalSecond - (intCalcHour * 3600) - (intCalcMin * 60)))
        strDispTotalPlayTime = intCalcHour & ":" & Right("0" & intCalcMin.ToString, 2) & ":" & Right("0" & intCalcSec.ToString, 2)

        OnPropertyChanged("DispTotalPlayTime")

    End Sub
    '-------------------------
    '　　　表示中の動画再生時間を表示するための処理
    '-------------------------
    Public Sub Play_Tick()
        ' The custom TimeSpan format writes hours without padding and minutes and seconds with two
        ' digits, e.g. "0:03:07". The days part is not included, so positions of a day or more
        ' lose it.
        strDispPlayPosTime = tsMediaElementPlayPosition.ToString("h\:mm\:ss")

        OnPropertyChanged("DispPlayPosTime")

    End Sub


    ''' <summary>
    ''' Represents one file entry, holding its path, rotation angle and a placeholder preview image.
    ''' </summary>
    Public Class FileNode
        Inherits clsViewModelBase


        Dim dblFrameImageWidth As Double
        Dim dblFrameImageHeight As Double
        Dim objFileInfo As System.IO.FileInfo

        ''' <summary>
        ''' Each node has its own Image, which starts with the loading placeholder set in the
        ''' constructor.
        ''' </summary>
        Dim imgFileImg As System.Windows.Controls.Image
        Private bmimg As System.Windows.Media.Imaging.BitmapImage
        Private bmimgDisp As System.Windows.Media.Imaging.BitmapImage
        Dim dblImageDispWidth As Double
        Dim dblImageDispHeight As Double
        ''' <summary>
        ''' The rotation in degrees; DispImage only recognises 90, 180 and 270.
        ''' </summary>
        Dim intImageAngle As Short
        Dim blnImageDispEndFlag As Boolean


        '------------------------------------------------
        '　　　　パブリックプロパティの定義
        '------------------------------------------------
        Public ReadOnly Property FullPath() As String
            Get
                ' FileInfo.FullName is the absolute path resolved when the node was created, so
                ' relative inputs become full paths here.
                Return objFileInfo.FullName
            End Get
        End Property
        Public ReadOnly Property FileImg() As System.Windows.Media.ImageSource
            Get
                Return imgFileImg.Source
            End Get
        End Property

        Public Property FrameImageWidth() As Double
            Set(value As Double)
                dblFrameImageWidth = value
            End Set
            Get
                Return dblFrameImageWidth
            End Get
        End Property
        Public Property FrameImageHeight() As Double
            Set(value As Double)
                dblFrameImageHeight = value
            End Set
            Get
                Return dblFrameImageHeight
            End Get
        End Property

        Public Property ImageDispWidth() As Double
            Set(value As Double)
                dblImageDispWidth = value
            End Set
            Get
                Return dblImageDispWidth
            End Get
        End Property
        Public Property ImageDispHeight() As Double
            Set(value As Double)
                dblImageDispHeight = value
            End Set
            Get
                Return dblImageDispHeight
            End Get
        End Property

        Public Property ImageAngle() As Short
            Set(value As Short)
                intImageAngle = value
            End Set
            Get
                Return intImageAngle
            End Get
        End Property

        '------------------------------------------------
        '　　　　コンストラクタの定義
        '------------------------------------------------
        Public Sub New(ByVal p_strFilePath As String, ByVal p_objMmngModel As mmngLogic.clsmmngModel)
            objFileInfo = New System.IO.FileInfo(p_strFilePath)
            objMmngModel = p_objMmngModel
            imgFileImg = New System.Windows.Controls.Image()
            ' A relative Uri pointing to a loading image is used as the placeholder until the
            ' node's real image is loaded.
            imgFileImg.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("./Resources/img_loading.jpg", UriKind.Relative))
            imgFileImg.Width = dblFrameImageWidth
            imgFileImg.Height = dblFrameImageHeight
            OnPropertyChanged("FileListViewContent")
            OnPropertyChanged("FileImg")
            blnImageDispEndFlag = False

            ' Both bitmaps start uninitialised.
            bmimg = New System.Windows.Media.Imaging.BitmapImage()
            bmimgDisp = New System.Windows.Media.Imaging.BitmapImage()

        End Sub

    End Class
End Class
