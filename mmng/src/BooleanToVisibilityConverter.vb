' Turns a bound Boolean into a WPF Visibility for one-way bindings, showing the element when the
' value is True and hiding it otherwise.
Imports System
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class BooleanToVisibilityConverter
    Implements IValueConverter

#Region "IValueConverter Members"

    Public Function Convert(value As Object,
                            targetType As Type,
                            parameter As Object,
                            culture As CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert


        If value = True Then
            Return Visibility.Visible
        Else
            ' Any value that is not True gives Hidden rather than Collapsed, so the hidden element
            ' still keeps its space in the layout.
            Return Visibility.Hidden
        End If
    End Function

    Public Function ConvertBack(value As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Converting back is not supported, so only one-way bindings can use this converter.
        Throw New NotImplementedException
    End Function

#End Region 'IValueConverter Members
End Class
