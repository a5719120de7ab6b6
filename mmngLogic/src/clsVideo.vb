''' <summary>
''' A video object: the object's values plus its thumbnail positions from the VIDEO table.
''' </summary>
Public Class clsVideo
    Inherits clsObject

    '****************************************
    ' Member  変数
    '****************************************
    Private lstThumbNailInfo As New List(Of Integer)    'サムネール情報

    '****************************************
    ' Public  変数
    '****************************************
    Public Property ThumbNailInfo As List(Of Integer)
        Get
            Return lstThumbNailInfo
        End Get
        Set(ByVal value As List(Of Integer))
            lstThumbNailInfo = value
        End Set
    End Property

End Class
