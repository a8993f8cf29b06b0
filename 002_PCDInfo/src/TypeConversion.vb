''' <summary>
''' Converts text to bytes through a default indexed property, and whole numbers to binary digit
''' strings through a shared function; the two members share no state.
''' </summary>
Public Class TypeConversion
   Private _ByteArray() As Byte

   '----------------------------------------------------------------------------
   ' StringToByteArray
   ' CLASS METHOD NAME: StringToByteArray
   '----------------------------------------------------------------------------
   Public Default Overridable ReadOnly Property StringToByteArray(ByVal sToConvert As String) As Byte()
      Get
         ' The bytes depend on the platform's default encoding, and each call overwrites the array
         ' kept in _ByteArray.
         _ByteArray = System.Text.Encoding.Default.GetBytes(sToConvert)
         Return _ByteArray
      End Get
   End Property

   '----------------------------------------------------------------------------
   ' Dec2Bin
   ' DESCRIPTION: Converts a decimal number to a binary number (as a string)
   '----------------------------------------------------------------------------
   Public Shared Function Dec2Bin(ByVal n As Long) As String
      Do While n
         ' Each remainder is placed in front, so n = 6 gives "0", then 3 gives "10", then 1 gives
         ' "110"; for n = 0 the loop never runs and the result is Nothing.
         If n Mod 2 Then
            Dec2Bin = "1" & Dec2Bin
         Else
            Dec2Bin = "0" & Dec2Bin
         End If
         n = n \ 2
      Loop
   End Function

End Class
