''' <summary>
''' A music object: the object's values plus its last play position from the MUSIC table.
''' </summary>
Public Class clsMusic
    Inherits clsObject

    '****************************************
    ' Member  変数
    '****************************************
    Private intPrePlsyPos As Integer                    '前回再生位置

    '****************************************
    ' Public  変数
    '****************************************
    Public Property PrePlsyPos As Integer
        Get
            Return intPrePlsyPos
        End Get
        Set(ByVal value As Integer)
            intPrePlsyPos = value
        End Set
    End Property

End Class
