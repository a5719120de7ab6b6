''' <summary>
''' A music object: the object's values plus its last play position from the MUSIC table.
''' </summary>
Public Class clsMusic
    Inherits clsObject

    '****************************************
    ' Member  変数
    '****************************************
    Private intPrePlayPos As Integer                    '前回再生位置

    '****************************************
    ' Public  変数
    '****************************************
    Public Property PrePlayPos As Integer
        Get
            Return intPrePlayPos
        End Get
        Set(ByVal value As Integer)
            intPrePlayPos = value
        End Set
    End Property

End Class
