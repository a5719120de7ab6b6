' Stand-in for the old OpenCvSharp capture API (CvCapture), which no registry here serves.
' It holds only the members that clsVMUpWindow calls and hands the work on to OpenCvSharp4's VideoCapture.

''' <summary>
''' 動画ファイルのキャプチャ（OpenCvSharp4 の VideoCapture に委譲）
''' </summary>
Public Class CvCapture
    Implements IDisposable

    Private objVideoCapture As VideoCapture

    Public Sub New(ByVal p_strFilePath As String)
        objVideoCapture = New VideoCapture(p_strFilePath)
    End Sub

    Public Function GetCaptureProperty(ByVal p_Property As CaptureProperty) As Double
        Return objVideoCapture.Get(ToVideoCaptureProperty(p_Property))
    End Function

    Public Function SetCaptureProperty(ByVal p_Property As CaptureProperty, ByVal p_dblValue As Double) As Boolean
        Return objVideoCapture.Set(ToVideoCaptureProperty(p_Property), p_dblValue)
    End Function

    ''' <summary>
    ''' 次のフレームを返す（フレームがない場合は Nothing）
    ''' </summary>
    Public Function QueryFrame() As IplImage
        Dim matFrame As New Mat
        If Not objVideoCapture.Read(matFrame) OrElse matFrame.Empty() Then
            matFrame.Dispose()
            Return Nothing
        End If
        Return New IplImage(matFrame)
    End Function

    ''' <summary>
    ''' 動画ファイルとデコーダを解放する
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        objVideoCapture.Dispose()
    End Sub

    Private Function ToVideoCaptureProperty(ByVal p_Property As CaptureProperty) As VideoCaptureProperties
        Select Case p_Property
            Case CaptureProperty.FrameCount
                Return VideoCaptureProperties.FrameCount
            Case Else
                Return VideoCaptureProperties.PosFrames
        End Select
    End Function

End Class
