' Stand-in for the old OpenCvSharp capture API (IplImage): one captured frame, held as an OpenCvSharp4 Mat.

''' <summary>
''' キャプチャした1フレーム
''' </summary>
Public Class IplImage

    Private matFrame As Mat

    Public Sub New(ByVal p_matFrame As Mat)
        matFrame = p_matFrame
    End Sub

    ''' <summary>
    ''' フレームを Bitmap に変換する（BMP にエンコードして読み込む）
    ''' </summary>
    Public Function ToBitmap() As System.Drawing.Bitmap
        Return New System.Drawing.Bitmap(New System.IO.MemoryStream(matFrame.ToBytes(".bmp")))
    End Function

End Class
