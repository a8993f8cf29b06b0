' Stand-in for the outside measuring program's automation classes (the host is not rebuilt).
' There is no COM here: GetObject("", "PCDLRN.Application") creates this class through its ProgId.
Imports System.Runtime.InteropServices

''' <summary>
''' The host's automation object.
''' </summary>
<ProgId("PCDLRN.Application"), Guid("A1CDD16C-13E2-4ADB-ABAB-2E37BDFFB9E0")>
Public Class Application
    Private Shared _ActivePartProgram As PartProgram

    ''' <summary>
    ''' The part program open in the host, Nothing until one is opened. Shared by every instance,
    ''' since each GetObject call makes a new one.
    ''' </summary>
    Public Property ActivePartProgram() As PartProgram
        Get
            Return _ActivePartProgram
        End Get
        Set(ByVal value As PartProgram)
            _ActivePartProgram = value
        End Set
    End Property
End Class

''' <summary>
''' A part program open in the host.
''' </summary>
Public Class PartProgram
    ''' <summary>
    ''' The folder of the part program.
    ''' </summary>
    Public Property Path() As String
End Class
