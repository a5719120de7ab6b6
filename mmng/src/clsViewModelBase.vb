Imports System
Imports System.ComponentModel

''' <summary>
''' Base for screen models: raises change notifications and keeps a list of error messages per
''' property, which WPF reads through INotifyDataErrorInfo.
''' </summary>
Public Class clsViewModelBase
    Implements INotifyPropertyChanged
    Implements INotifyDataErrorInfo

    'プロパティ変更通知
    Public Event PropertyChanged As PropertyChangedEventHandler _
    Implements INotifyPropertyChanged.PropertyChanged

    '/// <summary>
    '/// Raises the PropertyChanged event.
    '/// </summary>
    '/// <param name="propertyName">The name of the property that changed.</param>
    Protected Sub OnPropertyChanged(propertyName As String)
        Dim evt = New PropertyChangedEventArgs(propertyName)
        RaiseEvent PropertyChanged(Me, evt)
    End Sub

    '    ' Holds a list of errors for all proeprties in the class.
    Private errors As New Dictionary(Of String, List(Of String))()
    'エラー変更通知（WPF が購読する）
    Private Event evtErrorsChanged As EventHandler(Of DataErrorsChangedEventArgs) Implements INotifyDataErrorInfo.ErrorsChanged
    '/// <summary>
    '/// Being implemented just like in the post.
    '/// This gives you the errors that are currently in the 
    '/// dictionary for a particular assigned property.
    '/// </summary>
    '/// <param name="propertyName">The name of the property.</param>
    '/// <returns></returns>
    Public Function GetErrors(p_strPropertyName As String) As IEnumerable Implements INotifyDataErrorInfo.GetErrors
        ' A null, empty or unknown property name gets Nothing rather than an empty list.
        If (String.IsNullOrEmpty(p_strPropertyName) OrElse Not Me.errors.ContainsKey(p_strPropertyName)) Then Return Nothing

        Return Me.errors(p_strPropertyName)
    End Function

    '    /// <summary>
    '    /// Boolean expression that checks if this class has any errors.
    '    /// </summary>
    Public ReadOnly Property HasErrors() As Boolean Implements INotifyDataErrorInfo.HasErrors
        Get
            ' True while any property has at least one error, because RemoveError drops keys whose
            ' lists become empty.
            Return errors.Count > 0
        End Get
    End Property

    ' /// <summary>
    ' /// Adds an error message indicating that there is an error on a particular property.
    ' /// </summary>
    Protected Sub AddError(ByVal p_strPropertyName As String, ByVal p_strError As String)
        If Not Me.errors.ContainsKey(p_strPropertyName) Then
            ' create a list of errors.
            Me.errors(p_strPropertyName) = New List(Of String)()
        End If

        ' The same message is never stored twice for a property, so repeating a check raises no
        ' extra events. New messages go to the front of the list.
        If Not Me.errors(p_strPropertyName).Contains(p_strError) Then
            ' add the error.
            Me.errors(p_strPropertyName).Insert(0, p_strError)

            ' Notify WPF about the changes .

            OnErrorsChanged(p_strPropertyName)
            ' Message is rebuilt before its change is announced, so bindings read the new joined
            ' text.
            MakeMessage() '2013-12-08 add
            OnPropertyChanged("Message") '2013-12-08 add
        End If
    End Sub

    '/// <summary>
    '/// removes error from propertyName
    '/// This one is a new function since the last post.
    '/// </summary>
    Protected Sub RemoveError(ByVal p_strPropertyName As String, ByVal p_strError As String)
        If errors.ContainsKey(p_strPropertyName) AndAlso errors(p_strPropertyName).Contains(p_strError) Then
            errors(p_strPropertyName).Remove(p_strError)
            ' Dropping the emptied list lets HasErrors turn false once the last error is gone.
            If errors(p_strPropertyName).Count = 0 Then
                errors.Remove(p_strPropertyName)
            End If
            OnErrorsChanged(p_strPropertyName)
            MakeMessage() '2013-12-08 add
            OnPropertyChanged("Message") '2013-12-08 add
        End If
    End Sub

    Protected Sub ClearError()
        ' エラーのあった項目を控えてから消し、項目毎に通知してメッセージを作り直す
        Dim lstPropertyNames As New List(Of String)(errors.Keys)

        errors.Clear()

        For Each strPropertyName As String In lstPropertyNames
            OnErrorsChanged(strPropertyName)
        Next
        MakeMessage()
        OnPropertyChanged("Message")
    End Sub

    Private strMessage As String
    Public Property Message() As String
        Get
            Return strMessage
        End Get
        Set(ByVal value As String)
            strMessage = value
            OnPropertyChanged("Message") '2013-12-08 add
        End Set
    End Property
    Public Property objMmngModel As New mmngLogic.clsmmngModel

    ''' <summary>
    ''' Joins every stored error with CRLF, for example "A" and "B" give "A" &amp; vbCrLf &amp; "B",
    ''' and no errors give "". This writes the field directly, so callers raise the "Message"
    ''' notification themselves.
    ''' </summary>
    Private Sub MakeMessage()
        strMessage = ""
        For Each liststrError In errors.Values
            For Each strError In liststrError
                If strMessage = "" Then
                    strMessage = strError
                Else
                    strMessage = strMessage & vbCrLf & strError
                End If
            Next
        Next
    End Sub

    ' /// <summary>
    ' /// Raises the event when there is a change in the dictionary.
    ' /// </summary>
    ' /// <param name="propertyName">The name of the property.</param>
    Private Sub OnErrorsChanged(ByVal propertyName As String)
        Dim eventArgs As New DataErrorsChangedEventArgs(propertyName)
        RaiseEvent evtErrorsChanged(Me, eventArgs)
    End Sub

End Class
