' Stand-in for the few System.Management (WMI) classes that Scenario uses to start a process on a
' remote machine, for where the OS is not Windows and no WMI server can be reached. It starts
' nothing: Win32_Process.Create appends one line (the scope's path, the user name and the command
' line) to the file named by STANDIN_LOG, or to standard output when that is unset, and reports
' success with a new process id.

Imports System.IO
Imports System.Security
Imports System.Threading

Namespace System.Management

    Public Enum ImpersonationLevel
        Impersonate = 3
    End Enum

    Public Class ConnectionOptions
        Public Property EnablePrivileges As Boolean
        Public Property Impersonation As ImpersonationLevel
        Public Property Username As String
        Public Property SecurePassword As SecureString
    End Class

    Public Class ObjectGetOptions
    End Class

    Public Class ManagementPath
        Public ReadOnly Path As String

        Public Sub New(ByVal path As String)
            Me.Path = path
        End Sub
    End Class

    Public Class ManagementScope
        Public ReadOnly Path As String
        Public ReadOnly Options As ConnectionOptions

        Public Sub New(ByVal path As String, ByVal options As ConnectionOptions)
            Me.Path = path
            Me.Options = options
        End Sub

        Public Sub Connect()
        End Sub
    End Class

    Public Class ManagementBaseObject
        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(ByVal name As String) As Object
            Get
                Return _values(name)
            End Get
            Set(ByVal value As Object)
                _values(name) = value
            End Set
        End Property
    End Class

    Public Class ManagementClass
        Private Shared _lastProcessId As Integer = 1000
        Private ReadOnly _scope As ManagementScope
        Private ReadOnly _path As ManagementPath

        Public Sub New(ByVal scope As ManagementScope, ByVal path As ManagementPath, ByVal options As ObjectGetOptions)
            _scope = scope
            _path = path
        End Sub

        Public Function GetMethodParameters(ByVal methodName As String) As ManagementBaseObject
            Return New ManagementBaseObject()
        End Function

        Public Function InvokeMethod(ByVal methodName As String, ByVal inParameters As ManagementBaseObject, ByVal options As Object) As ManagementBaseObject
            If _path.Path <> "Win32_Process" OrElse methodName <> "Create" Then
                Throw New NotSupportedException(_path.Path & "." & methodName)
            End If
            Dim line As String = String.Join(" ", "Win32_Process.Create", _scope.Path, _scope.Options.Username, inParameters("CommandLine")) & Environment.NewLine
            Dim logFile As String = Environment.GetEnvironmentVariable("STANDIN_LOG")
            If String.IsNullOrEmpty(logFile) Then
                Console.Write(line)
            Else
                File.AppendAllText(logFile, line)
            End If
            Dim result As New ManagementBaseObject()
            result("returnValue") = 0
            result("ProcessId") = Interlocked.Increment(_lastProcessId)
            Return result
        End Function
    End Class

End Namespace
