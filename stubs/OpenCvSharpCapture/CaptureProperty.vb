' Stand-in for the old OpenCvSharp capture API: the capture properties that clsVMUpWindow uses.

''' <summary>
''' キャプチャプロパティ
''' </summary>
Public Enum CaptureProperty
    PosFrames
    FrameCount
End Enum
