' WPF value converter that ignores its bound value and reports whether exactly one PCDLRN process
' is running with a readable handle, so each conversion checks the live process state.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class Converter_PCDAccesibleToBoolean
    Implements IValueConverter


    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Starts as False, so an exception still yields False after its message box.
        Dim tmp As Object = False
        Try
            If PCDConnect.IsPCDProcessAccessibleFromAutomation() Then
                tmp = True
            End If
        Catch ex As Exception
            ' Catch all exceptions and display error message
            System.Windows.MessageBox.Show(ex.Message, "Converter_PCDAccesibleToBoolean - Convert()", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
        Return tmp
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim tmp As Object = False
        ' Ignores value and queries the process again, giving the same result as Convert.
        If PCDConnect.IsPCDProcessAccessibleFromAutomation() Then
            tmp = True
        End If
        Return tmp
    End Function


End Class
