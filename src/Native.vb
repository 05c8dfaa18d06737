Imports System.Runtime.InteropServices

Namespace Native.Api

    Public NotInheritable Class NativeEnums

        ''' <summary>
        ''' Flags combine by OR, so Shutdown (1) with Force (4) is passed as 5; Logoff is 0 and so
        ''' is the value left when no other bit is set.
        ''' </summary>
        <Flags()> Public Enum ExitWindowsFlags As UInteger
            Logoff = 0
            Shutdown = 1
            Reboot = 2
            Force = 4
            Poweroff = 8
        End Enum

    End Class

    Public NotInheritable Class NativeFunctions

        ''' <summary>
        ''' Access rights requested when opening the process token, so that the shutdown privilege
        ''' named below can be looked up and enabled in it.
        ''' </summary>
        Public Const TOKEN_ADJUST_PRIVILEGES As UInteger = &H20
        Public Const TOKEN_QUERY As UInteger = &H8
        Public Const SE_PRIVILEGE_ENABLED As UInteger = &H2
        Public Const SE_SHUTDOWN_NAME As String = "SeShutdownPrivilege"

        ''' <summary>
        ''' Holds exactly one privilege entry inline, so PrivilegeCount must be 1; Pack 4 puts the
        ''' 8-byte Luid at offset 4, as the native layout does, instead of padding it to offset 8.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=4)> Public Structure TOKEN_PRIVILEGES
            Public PrivilegeCount As UInteger
            Public Luid As Long
            Public Attributes As UInteger
        End Structure

        Public Declare Function ExitWindowsEx Lib "user32.dll" (ByVal uFlags As NativeEnums.ExitWindowsFlags, ByVal dwReason As UInteger) As Boolean

        Public Declare Function LockWorkStation Lib "user32.dll" () As Boolean

        ''' <summary>
        ''' The native BOOLEAN here is one byte, so each flag and the result are marshaled as I1
        ''' rather than the four-byte BOOL that Declare would otherwise use.
        ''' </summary>
        Public Declare Function SetSuspendState Lib "powrprof.dll" (<MarshalAs(UnmanagedType.I1)> ByVal hibernate As Boolean, <MarshalAs(UnmanagedType.I1)> ByVal forceCritical As Boolean, <MarshalAs(UnmanagedType.I1)> ByVal disableWakeEvent As Boolean) As <MarshalAs(UnmanagedType.I1)> Boolean

        Public Declare Function OpenProcessToken Lib "advapi32.dll" (ByVal processHandle As IntPtr, ByVal desiredAccess As UInteger, ByRef tokenHandle As IntPtr) As Boolean

        ' A DllImport, not a Declare, so that a systemName of Nothing goes as a null pointer.
        <DllImport("advapi32.dll", EntryPoint:="LookupPrivilegeValueW", CharSet:=CharSet.Unicode)>
        Public Shared Function LookupPrivilegeValue(ByVal systemName As String, ByVal name As String, ByRef luid As Long) As Boolean
        End Function

        ''' <summary>
        ''' The previous state and its length are IntPtr so that callers can pass IntPtr.Zero with a
        ''' zero buffer length when the old privileges are not wanted.
        ''' </summary>
        Public Declare Function AdjustTokenPrivileges Lib "advapi32.dll" (ByVal tokenHandle As IntPtr, ByVal disableAllPrivileges As Boolean, ByRef newState As TOKEN_PRIVILEGES, ByVal bufferLength As UInteger, ByVal previousState As IntPtr, ByVal returnLength As IntPtr) As Boolean

    End Class

End Namespace
