' Stand-in for the framework's System.Management: WMI is a Windows service that cannot be had here,
' and Mono's own System.Management cannot run a query. It holds only what PCDConnect calls: the
' query "Select * from Win32_Process" over this machine's processes, their Name, and GetOwner.
Imports System.IO

''' <summary>
''' Runs a query of the processes on this machine.
''' </summary>
Public Class ManagementObjectSearcher
    Private ReadOnly _Query As String

    Public Sub New(ByVal queryString As String)
        _Query = queryString
    End Sub

    Public Function [Get]() As ManagementObjectCollection
        If Not _Query.Trim().EndsWith("from Win32_Process", StringComparison.OrdinalIgnoreCase) Then
            Throw New NotSupportedException(_Query)
        End If
        Dim tmp As New ManagementObjectCollection
        For Each LocProcess As Process In Process.GetProcesses()
            ' Windows names a process after its executable less ".exe"; WMI's Name keeps it.
            tmp.Add(New ManagementObject(LocProcess.Id, LocProcess.ProcessName & ".exe"))
        Next
        Return tmp
    End Function
End Class

Public Class ManagementObjectCollection
    Inherits List(Of ManagementObject)
End Class

''' <summary>
''' One process of the query.
''' </summary>
Public Class ManagementObject
    Private ReadOnly _ProcessId As Integer
    Private ReadOnly _Name As String

    Friend Sub New(ByVal iProcessId As Integer, ByVal sName As String)
        _ProcessId = iProcessId
        _Name = sName
    End Sub

    Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
        Get
            If propertyName <> "Name" Then Throw New NotSupportedException(propertyName)
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' GetOwner writes the account that owns the process into args(0) and this machine's name into
    ''' args(1), and returns 0; it returns 8 and leaves them when the owner cannot be read.
    ''' </summary>
    Public Function InvokeMethod(ByVal methodName As String, ByVal args() As Object) As Object
        If methodName <> "GetOwner" Then Throw New NotSupportedException(methodName)
        Dim sUid As String = Nothing
        Try
            For Each sLine As String In File.ReadAllLines("/proc/" & _ProcessId & "/status")
                ' Uid: real, effective, saved and file system user ids.
                If sLine.StartsWith("Uid:") Then sUid = sLine.Split(ControlChars.Tab)(2)
            Next
        Catch ex As IOException
            Return 8
        End Try
        For Each sLine As String In File.ReadAllLines("/etc/passwd")
            Dim sFields() As String = sLine.Split(":"c)
            If sFields.Length > 2 AndAlso sFields(2) = sUid Then
                args(0) = sFields(0)
                args(1) = Environment.MachineName
                Return 0
            End If
        Next
        Return 8
    End Function
End Class
