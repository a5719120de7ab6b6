''' <summary>
''' A picture object: the object's values plus its print count from the PICTURE table.
''' </summary>
Public Class clsPicture
    Inherits clsObject

    '****************************************
    ' Member  変数
    '****************************************
    Private intCount As Integer                         'プリント回数

    '****************************************
    ' Public  変数
    '****************************************
    Public Property Count As Integer
        Get
            Return intCount
        End Get
        Set(ByVal value As Integer)
            intCount = value
        End Set
    End Property

End Class
