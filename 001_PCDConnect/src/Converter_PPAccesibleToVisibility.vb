' Maps the same part-program check to Visibility, so bound elements appear only while PC-DMIS has
' an active part program and collapse otherwise, including after an error.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Public Class Converter_PPAccesibleToVisibility
    Implements IValueConverter


    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Collapsed is the result both for a False check and for any caught exception.
        Dim tmp As Object = Visibility.Collapsed
        Try
            If PCDConnect.IsPPProcessAccessibleFromAutomation() Then
                tmp = Visibility.Visible
            End If
        Catch ex As Exception
            ' Catch all exceptions and display error message
            System.Windows.MessageBox.Show(ex.Message, "Converter_PPAccesibleToVisibility - Convert()", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
        Return tmp
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Hands back an exception instance as the result; value is not examined.
        Dim tmp As Object = New NotImplementedException("Converter_PPAccesibleToVisibility - ConvertBack()")
        Return tmp
    End Function
End Class
