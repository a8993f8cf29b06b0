' Converter that ignores its bound value and returns True only when PC-DMIS is reachable and has
' an active part program; the check goes through PCDConnect and may connect via COM and show error
' boxes.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class Converter_PPAccesibleToBoolean
    Implements IValueConverter

 
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Defaults to False, so a failed check returns False after the message box.
        Dim tmp As Object = False
        Try
            If PCDConnect.IsPPProcessAccessibleFromAutomation() Then
                tmp = True
            End If
        Catch ex As Exception
            ' Catch all exceptions and display error message
            System.Windows.MessageBox.Show(ex.Message, "Converter_PPAccesibleToBoolean - Convert()", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
        Return tmp
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim tmp As Object = False
        Return tmp
    End Function
End Class
