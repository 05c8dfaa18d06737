' Keeps a list of scheduled actions, each a power action or a program launch with a schedule type
' and a time, and runs each one on this machine through Windows API calls or on another machine
' through WMI. TTime holds a date and time as separate fields and supplies ordering operators,
' tests that say whether a moment matches a daily, weekly or monthly schedule, and the seconds
' left until the next run. Go marks a one-time scenario done and queues goAsync on the thread
' pool. goAsync either builds a shutdown or rundll32 command line and starts it remotely with
' Win32_Process.Create, or enables the shutdown privilege and calls the local API; any failure
' turns the scenario off. Scenarios guards Add and Remove with one Mutex shared by every instance,
' exposed as SemProtectScenarios, and saves and loads the whole list as XML.
Option Explicit On 

Imports System.IO
Imports System.Threading
Imports System.Management
Imports System.Security
Imports System.ComponentModel
Imports Native.Api

<Serializable()> Partial Public Class Scenario

#Region "Structures"

    ''' <summary>
    ''' Picks the branch in goAsync. Locally, StartProgram, Lock and LogOff run without first
    ''' enabling the shutdown privilege.
    ''' </summary>
    Public Enum EAction
        StartProgram = 0
        Shutdown
        Restart
        PowerOff
        [Lock]
        LogOff
        Hibernate
        [Sleep]
    End Enum

    ''' <summary>
    ''' Go marks a scenario done after one run only for OneTime; Daily, Weekly and Monthly pair with
    ''' the ReadyFor and Diff helpers of TTime.
    ''' </summary>
    Public Enum EDate
        [Now] = 0
        [Daily]
        [Weekly]
        [Monthly]
        [OneTime]
    End Enum

    ''' <summary>
    ''' Password holds the string that Misc.Encrypt returns, and goAsync turns it back with
    ''' Misc.Decrypt before passing it to WMI. As public fields, all three values are written out by
    ''' SaveData.
    ''' </summary>
    Public Structure TRemote
        Public MachineName As String
        Public UserName As String
        Public Password As String

        Public Sub New(ByVal machine As String, ByVal user As String, ByVal pwd As SecureString)
            MachineName = machine
            UserName = user
            Password = Misc.Encrypt(pwd)
        End Sub
        Public Overrides Function ToString() As String
            ' Joins the three fields with ">" between them.
            Return MachineName + _
                    ">" + _
                    UserName + _
                    ">" + _
                    Password.ToString()
        End Function

    End Structure

    Public Structure TDate
        Public Type As EDate
        Public Time As TTime

        Public Sub New(ByVal typ As EDate, ByVal tim As TTime)
            Me.Type = typ
            Me.Time = tim
        End Sub

        Public Overrides Function ToString() As String
            Return Type.ToString + ", " + Time.ToString()
        End Function
    End Structure

    ''' <summary>
    ''' No constructor checks the fields, so a combination such as 30 February only fails once it is
    ''' turned into a DateTime in ToString, the minus operator, ReadyForWeekly or the Diff
    ''' functions.
    ''' </summary>
    Public Structure TTime
        Public Hour As Byte
        Public Minute As Byte
        Public Second As Byte
        Public Day As Byte
        Public Month As Byte
        Public Year As Int32

        Public Sub New(ByVal h As Byte, ByVal m As Byte, ByVal s As Byte, ByVal d As Byte, ByVal mo As Byte, ByVal y As Int32)
            Hour = h
            Minute = m
            Second = s
            Year = y
            Month = mo
            Day = d
        End Sub

        ''' <summary>
        ''' CByte throws OverflowException for any value outside 0 to 255, so an out-of-range hour
        ''' or day fails here rather than later.
        ''' </summary>
        Public Sub New(ByVal h As Integer, ByVal m As Integer, ByVal s As Integer, ByVal d As Integer, ByVal mo As Integer, ByVal y As Integer)
            Hour = CByte(h)
            Minute = CByte(m)
            Second = CByte(s)
            Year = y
            Month = CByte(mo)
            Day = CByte(d)
        End Sub

        ''' <summary>
        ''' Each DateTime part fits in a Byte, so these conversions cannot overflow.
        ''' </summary>
        Public Sub New(ByRef d As DateTime)
            Hour = CByte(d.Hour)
            Minute = CByte(d.Minute)
            Second = CByte(d.Second)
            Year = d.Year
            Month = CByte(d.Month)
            Day = CByte(d.Day)
        End Sub

        Public Overrides Function ToString() As String
            ' Throws when the fields are not a valid date; a default TTime has Year 0 and fails
            ' here.
            Dim d As New DateTime(Year, Month, Day, Hour, Minute, Second)
            Return d.ToString(My.Settings.DateTimeFormat)
        End Function

        ''' <summary>
        ''' Compares field by field from Year down to Second, and the first field that is larger
        ''' decides. For example, 1 March 2024 against 28 February 2024 has equal years and month 3
        ''' greater than 2, so it returns True.
        ''' </summary>
        Public Shared Operator >(ByVal t1 As TTime, ByVal t2 As TTime) As Boolean
            If t1.Year > t2.Year Then Return True
            If t1.Year = t2.Year And t1.Month > t2.Month Then Return True
            If t1.Year = t2.Year And t1.Month = t2.Month And t1.Day > t2.Day Then Return True
            If t1.Year = t2.Year And t1.Month = t2.Month And t1.Day = t2.Day And t1.Hour > t2.Hour Then Return True
            If t1.Year = t2.Year And t1.Month = t2.Month And t1.Day = t2.Day And t1.Hour = t2.Hour And t1.Minute > t2.Minute Then Return True
            If t1.Year = t2.Year And t1.Month = t2.Month And t1.Day = t2.Day And t1.Hour = t2.Hour And t1.Minute = t2.Minute And t1.Second > t2.Second Then Return True
            Return False
        End Operator

        Public Shared Operator =(ByVal t1 As TTime, ByVal t2 As TTime) As Boolean
            If t1.Hour = t2.Hour AndAlso _
                        t1.Minute = t2.Minute AndAlso _
                        t1.Second = t2.Second AndAlso _
                        t1.Year = t2.Year AndAlso _
                        t1.Month = t2.Month AndAlso _
                        t1.Day = t2.Day Then
                Return True
            Else
                Return False
            End If
        End Operator

        ''' <summary>
        ''' Defined as neither greater nor equal, so &lt;, &lt;=, &gt;= and &lt;&gt; stay consistent
        ''' with the two base operators.
        ''' </summary>
        Public Shared Operator <(ByVal t1 As TTime, ByVal t2 As TTime) As Boolean
            Return Not (t1 > t2 Or t1 = t2)
        End Operator

        Public Shared Operator <>(ByVal t1 As TTime, ByVal t2 As TTime) As Boolean
            Return Not (t1 = t2)
        End Operator

        Public Shared Operator <=(ByVal t1 As TTime, ByVal t2 As TTime) As Boolean
            If t1 < t2 OrElse t1 = t2 Then Return True
            Return False
        End Operator

        Public Shared Operator >=(ByVal t1 As TTime, ByVal t2 As TTime) As Boolean
            If t1 > t2 OrElse t1 = t2 Then Return True
            Return False
        End Operator

        ''' <summary>
        ''' Whole seconds between the two times, truncated toward zero. The result is negative when
        ''' t2 is later, and this throws if either side is not a valid date.
        ''' </summary>
        Public Shared Operator -(ByVal t1 As TTime, ByVal t2 As TTime) As Int64
            Dim d1 As New DateTime(t1.Year, t1.Month, t1.Day, t1.Hour, t1.Minute, t1.Second)
            Dim d2 As New DateTime(t2.Year, t2.Month, t2.Day, t2.Hour, t2.Minute, t2.Second)
            Return d1.Subtract(d2).Ticks \ TimeSpan.TicksPerSecond
        End Operator

        ''' <summary>
        ''' Compares only the time of day, to the exact second, so a check that never runs during
        ''' the matching second never reports a match.
        ''' </summary>
        Public Function ReadyForDaily(ByVal t1 As TTime) As Boolean
            If t1.Hour = Me.Hour AndAlso _
                        t1.Minute = Me.Minute AndAlso _
                        t1.Second = Me.Second Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Also requires the same day of the month, so Day 31 never matches in a 30-day month or in
        ''' February.
        ''' </summary>
        Public Function ReadyForMothly(ByVal t1 As TTime) As Boolean
            If t1.Hour = Me.Hour AndAlso _
                        t1.Minute = Me.Minute AndAlso _
                        t1.Second = Me.Second AndAlso _
                        t1.Day = Me.Day Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' The weekday comes from each full date, so Me's date only picks the weekday, and an
        ''' invalid date on either side throws.
        ''' </summary>
        Public Function ReadyForWeekly(ByVal t1 As TTime) As Boolean
            Dim dt1 As New DateTime(t1.Year, t1.Month, t1.Day, t1.Hour, t1.Minute, t1.Second)
            Dim dt2 As New DateTime(Me.Year, Me.Month, Me.Day, Me.Hour, Me.Minute, Me.Second)

            If t1.Hour = Me.Hour AndAlso _
                        t1.Minute = Me.Minute AndAlso _
                        t1.Second = Me.Second AndAlso _
                        dt1.DayOfWeek = dt2.DayOfWeek Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Both DateTimes are built on Me's date, so only the time of day counts, and Me is the
        ''' target while t1 is the current time. Equal times give 0 seconds, which rolls over to
        ''' 86400.
        ''' </summary>
        Public Function DailyDiff(ByVal t1 As TTime) As Long
            Dim dt1 As New DateTime(Me.Year, Me.Month, Me.Day, t1.Hour, t1.Minute, t1.Second)
            Dim dt2 As New DateTime(Me.Year, Me.Month, Me.Day, Me.Hour, Me.Minute, Me.Second)
            Dim seconds As Long = dt2.Subtract(dt1).Ticks \ TimeSpan.TicksPerSecond
            If seconds > 0 Then
                Return seconds
            End If
            ' One day is 86400 seconds. For example, Me at 08:00 and t1 at 09:00 give -3600, and
            ' 86400 - 3600 = 82800 seconds to wait.
            Return TimeSpan.FromDays(1).Ticks \ TimeSpan.TicksPerSecond + seconds
        End Function

        ''' <summary>
        ''' Returns the seconds from t1 to the next run on this day of the week at this time of day,
        ''' so both values must form valid dates. The gap is taken modulo one week, and a zero or
        ''' negative one rolls over by 604800 seconds (7 days), so equal times give 604800, not 0.
        ''' </summary>
        Public Function WeeklyDiff(ByVal t1 As TTime) As Long
            Dim dt1 As New DateTime(t1.Year, t1.Month, t1.Day, t1.Hour, t1.Minute, t1.Second)
            Dim dt2 As New DateTime(Me.Year, Me.Month, Me.Day, Me.Hour, Me.Minute, Me.Second)
            ' VB Mod keeps the sign of the left side. For example, if Me's weekday is one day
            ' before t1's, the gap can be -86400, which stays -86400 after Mod and becomes 604800
            ' - 86400 = 518400 seconds, six days.
            Dim seconds As Long = (dt2.Subtract(dt1).Ticks \ TimeSpan.TicksPerSecond) Mod 604800L
            If seconds > 0 Then
                Return seconds
            End If
            Return TimeSpan.FromDays(7).Ticks \ TimeSpan.TicksPerSecond + seconds
        End Function

        ''' <summary>
        ''' Returns the seconds from t1 to the next run on this day of the month at this time of day,
        ''' in t1's month or a later one, skipping months that lack the day, as ReadyForMothly
        ''' does. A zero gap rolls over to the next run.
        ''' </summary>
        Public Function MonthlyDiff(ByVal t1 As TTime) As Long
            ' Starts on the first of t1's month and walks forward month by month. For example,
            ' Me.Day 31 with t1 on 10 April skips April, which has 30 days, and returns the gap to
            ' 31 May at Me's time. For a Day from 1 to 31 some later month always has that day, so
            ' the loop ends.
            Dim dt1 As New DateTime(t1.Year, t1.Month, t1.Day, t1.Hour, t1.Minute, t1.Second)
            Dim month As New DateTime(t1.Year, t1.Month, 1)
            Do
                If Me.Day <= DateTime.DaysInMonth(month.Year, month.Month) Then
                    Dim dt2 As New DateTime(month.Year, month.Month, Me.Day, Me.Hour, Me.Minute, Me.Second)
                    Dim seconds As Long = dt2.Subtract(dt1).Ticks \ TimeSpan.TicksPerSecond
                    If seconds > 0 Then Return seconds
                End If
                month = month.AddMonths(1)
            Loop
        End Function

    End Structure

#End Region

#Region "Variables"
    ''' <summary>
    ''' Decides whether goAsync runs the action through WMI on Remote.MachineName or runs it
    ''' locally.
    ''' </summary>
    Private _isRemote As Boolean
    Private _remote As TRemote
    Private _action As EAction
    Private _date As TDate
    Private _enabled As Boolean
    Private _force As Boolean
    Private _progPath As String
    Private _autoRemove As Boolean
    Private _machine As String
    ''' <summary>
    ''' Set to True by Go for OneTime scenarios and by either failure path.
    ''' </summary>
    Private _done As Boolean
#End Region

#Region "Properties"
    Public Property Done() As Boolean
        Get
            Return _done
        End Get
        Set(ByVal value As Boolean)
            _done = value
        End Set
    End Property

    Public Property AutoRemove() As Boolean
        Get
            Return _autoRemove
        End Get
        Set(ByVal value As Boolean)
            _autoRemove = value
        End Set
    End Property

    Public Property IsRemote() As Boolean
        Get
            Return _isRemote
        End Get
        Set(ByVal value As Boolean)
            _isRemote = value
        End Set
    End Property

    Public Property Enabled() As Boolean
        Get
            Return _enabled
        End Get
        Set(ByVal value As Boolean)
            _enabled = value
        End Set
    End Property

    Public Property Action() As EAction
        Get
            Return _action
        End Get
        Set(ByVal value As EAction)
            _action = value
        End Set
    End Property

    Public Property TheDate() As TDate
        Get
            Return _date
        End Get
        Set(ByVal value As TDate)
            _date = value
        End Set
    End Property

    Public Property Remote() As TRemote
        Get
            Return _remote
        End Get
        Set(ByVal value As TRemote)
            _remote = value
        End Set
    End Property

    Public Property Force() As Boolean
        Get
            Return _force
        End Get
        Set(ByVal value As Boolean)
            _force = value
        End Set
    End Property

    Public Property ProgramPath() As String
        Get
            Return _progPath
        End Get
        Set(ByVal value As String)
            _progPath = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only, so XmlSerializer does not save it; it is worked out again from IsRemote and
    ''' Remote after loading.
    ''' </summary>
    Public ReadOnly Property MachineName() As String
        Get
            If _isRemote Then
                Return _remote.MachineName
            Else
                Return "Local"
            End If
        End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Enabled is left False, so Go does nothing until a caller sets it.
    ''' </summary>
    Public Sub New(ByVal dat As TDate, ByVal force As Boolean, ByVal action As EAction, Optional ByVal path As String = Nothing)
        _date = dat
        _force = force
        _action = action
        _isRemote = False
        _progPath = path
    End Sub

    ''' <summary>
    ''' Same as the local constructor except that it stores the remote target and sets IsRemote,
    ''' which sends goAsync down the WMI path.
    ''' </summary>
    Public Sub New(ByVal dat As TDate, ByVal force As Boolean, ByVal action As EAction, ByVal remoteParam As TRemote, Optional ByVal path As String = Nothing)
        _date = dat
        _force = force
        _remote = remoteParam
        _progPath = path
        _action = action
        _isRemote = True
    End Sub

    ''' <summary>
    ''' XmlSerializer needs this parameterless constructor to rebuild scenarios in LoadData.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns at once after queueing the work. Done is set from the schedule type before the
    ''' action runs, so a one-time scenario counts as done even while its work is still pending.
    ''' This Catch only covers a failure to queue; goAsync handles errors that happen while the
    ''' action runs.
    ''' </summary>
    Public Sub Go()
        If Enabled Then
            Done = (Me.TheDate.Type = EDate.OneTime)
            Try
                System.Threading.ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf goAsync), Nothing)
            Catch ex As Exception
                Enabled = False
                Done = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The scenario's own run, on a pool thread. A failure switches the scenario off as in Go,
    ''' since an exception here would end the process.
    ''' </summary>
    Private Sub goAsync(ByVal state As Object)
        Try
            If IsRemote Then
                ' Defaults to the shutdown program, so only StartProgram, Lock and Sleep change
                ' it; StartProgram passes ProgramPath with no arguments.
                Dim program As String = "shutdown", parameters As String = ""
                Select Case Action
                    Case EAction.StartProgram : program = ProgramPath
                    Case EAction.Shutdown : parameters = "/s /t 0"
                    Case EAction.Restart : parameters = "/r /t 0"
                    Case EAction.PowerOff : parameters = "/p"
                    Case EAction.LogOff : parameters = "/l"
                    Case EAction.Hibernate : parameters = "/h"
                    Case EAction.Lock : program = "rundll32.exe" : parameters = "user32.dll,LockWorkStation"
                    Case EAction.Sleep : program = "rundll32.exe" : parameters = "powrprof.dll,SetSuspendState 0,1,0"
                End Select
                ' /f is added only when the program is still shutdown, so Force has no effect on
                ' remote Lock, Sleep or StartProgram. A forced remote Shutdown runs "shutdown /s
                ' /t 0 /f".
                If Force AndAlso program = "shutdown" Then parameters &= " /f"
                ' MachineName gives the remote name here because IsRemote is True.
                ExecuteProcessRemote_ThrowsException(MachineName, program, parameters, Remote.UserName, Misc.Decrypt(Remote.Password))
                ' Keeps the local branch below from also running on this machine.
                Return
            End If
            ' Lock, LogOff and StartProgram do not need SeShutdownPrivilege, so the privilege step
            ' runs only for the other actions.
            If Action <> EAction.StartProgram AndAlso Action <> EAction.Lock AndAlso Action <> EAction.LogOff Then
                enableShutdownPrivilege()
            End If
            ' Only an exception turns the scenario off; the Boolean result of each native helper
            ' is thrown away here.
            Select Case Action
                Case EAction.StartProgram : Process.Start(ProgramPath)
                Case EAction.Shutdown : Shutdown(Force)
                Case EAction.Restart : Restart(Force)
                Case EAction.PowerOff : Poweroff(Force)
                Case EAction.Lock : [Lock]()
                Case EAction.LogOff : Logoff(Force)
                Case EAction.Hibernate : Hibernate(Force)
                Case EAction.Sleep : [Sleep](Force)
            End Select
        Catch ex As Exception
            Enabled = False
            Done = True
        End Try
    End Sub

    ''' <summary>
    ''' Windows shuts down, restarts, powers off, hibernates or sleeps only for a process that has
    ''' enabled its SeShutdownPrivilege.
    ''' </summary>
    Private Shared Function enableShutdownPrivilege() As Boolean
        Dim token As IntPtr
        ' Holds one privilege entry. LookupPrivilegeValue fills its Luid, and
        ' AdjustTokenPrivileges then enables it. The AndAlso chain stops and returns False at the
        ' first step that fails.
        Dim privileges As New NativeFunctions.TOKEN_PRIVILEGES With {.PrivilegeCount = 1, .Attributes = NativeFunctions.SE_PRIVILEGE_ENABLED}
        Return NativeFunctions.OpenProcessToken(Process.GetCurrentProcess().Handle, NativeFunctions.TOKEN_ADJUST_PRIVILEGES Or NativeFunctions.TOKEN_QUERY, token) AndAlso _
            NativeFunctions.LookupPrivilegeValue(Nothing, NativeFunctions.SE_SHUTDOWN_NAME, privileges.Luid) AndAlso _
            NativeFunctions.AdjustTokenPrivileges(token, False, privileges, 0, IntPtr.Zero, IntPtr.Zero)
    End Function

    Private Function Hibernate(Optional ByVal force As Boolean = False) As Boolean
        ' With True as the first argument SetSuspendState hibernates; Sleep below passes False to
        ' suspend instead. The second argument is the force flag.
        Return NativeFunctions.SetSuspendState(True, force, False)
    End Function

    Private Function [Sleep](Optional ByVal force As Boolean = False) As Boolean
        Return NativeFunctions.SetSuspendState(False, force, False)
    End Function

    Private Function Logoff(Optional ByVal force As Boolean = False) As Boolean
        If force Then
            Return NativeFunctions.ExitWindowsEx(NativeEnums.ExitWindowsFlags.Force, 0)
        Else
            Return NativeFunctions.ExitWindowsEx(NativeEnums.ExitWindowsFlags.Logoff, 0)
        End If
    End Function

    Private Function [Lock]() As Boolean
        ' LockWorkStation only starts the lock and returns before the screen is locked.
        Return NativeFunctions.LockWorkStation
    End Function

    Private Function Shutdown(Optional ByVal force As Boolean = False) As Boolean
        If force Then
            ' Adding the Force flag closes applications without asking them first; Restart and
            ' Poweroff follow the same pattern with their own flags.
            Return NativeFunctions.ExitWindowsEx(NativeEnums.ExitWindowsFlags.Shutdown Or NativeEnums.ExitWindowsFlags.Force, 0)
        Else
            Return NativeFunctions.ExitWindowsEx(NativeEnums.ExitWindowsFlags.Shutdown, 0)
        End If
    End Function

    Private Function Restart(Optional ByVal force As Boolean = False) As Boolean
        If force Then
            Return NativeFunctions.ExitWindowsEx(NativeEnums.ExitWindowsFlags.Reboot Or NativeEnums.ExitWindowsFlags.Force, 0)
        Else
            Return NativeFunctions.ExitWindowsEx(NativeEnums.ExitWindowsFlags.Reboot, 0)
        End If
    End Function

    Private Function Poweroff(Optional ByVal force As Boolean = False) As Boolean
        If force Then
            Return NativeFunctions.ExitWindowsEx(NativeEnums.ExitWindowsFlags.Poweroff Or NativeEnums.ExitWindowsFlags.Force, 0)
        Else
            Return NativeFunctions.ExitWindowsEx(NativeEnums.ExitWindowsFlags.Poweroff, 0)
        End If
    End Function

    Private Shared Function ExecuteProcessRemote_ThrowsException(ByVal TargetMachine As String, ByVal ProcessName As String, ByVal Parameters As String, ByVal UserName As String, ByVal Password As SecureString) As Integer
        Try
            ' Credentials and impersonation apply to the remote connection, and EnablePrivileges
            ' lets privileged operations run through it.
            Dim ConnOptions As New ConnectionOptions With { _
                .EnablePrivileges = True, _
                .Impersonation = ImpersonationLevel.Impersonate, _
                .Username = UserName, _
                .SecurePassword = Password _
                                                                 }
            ' For example, the machine name PC1 gives the path \\PC1\ROOT\CIMV2.
            Dim mgmtScope As New ManagementScope(String.Format("\\{0}\ROOT\CIMV2", TargetMachine), ConnOptions)

            ' Throws if the machine cannot be reached or the credentials are refused; the
            ' exception goes up to goAsync.
            mgmtScope.Connect()

            Dim objGetOp As New ObjectGetOptions()
            Dim mgmtPath As New ManagementPath("Win32_Process")
            Dim ProcClass As New ManagementClass(mgmtScope, mgmtPath, objGetOp)

            Dim ProcInParams As ManagementBaseObject = ProcClass.GetMethodParameters("Create")

            ' The program and its arguments form one command line with a space between them; for
            ' StartProgram the line ends in that space.
            ProcInParams("CommandLine") = ProcessName & " " & Parameters
            Dim ProcOutParams As ManagementBaseObject = ProcClass.InvokeMethod("Create", ProcInParams, Nothing)

            ' A return value of 0 means success and gives the new process id. Each other listed
            ' code becomes a Win32Exception with its own error number, and any code not listed
            ' gets the same number as 8.
            Select Case Convert.ToInt32(ProcOutParams.Item("returnValue").ToString())
                Case 0
                    Return Convert.ToInt32(ProcOutParams("ProcessId"))
                Case 2
                    Throw New Win32Exception(5)
                Case 3
                    Throw New Win32Exception(8344)
                Case 8
                    Throw New Win32Exception(13816)
                Case 9
                    Throw New Win32Exception(3)
                Case 21
                    Throw New Win32Exception(87)
                Case Else
                    Throw New Win32Exception(13816)
            End Select
        Catch ex As Exception
            ' Passes every failure on, so goAsync's Catch turns the scenario off.
            Throw ex
        End Try
    End Function

#End Region

End Class

Public Class Scenarios
    Private _col As List(Of Scenario)
    ''' <summary>
    ''' Shared, so Add and Remove on any Scenarios instance take the same lock. A Mutex belongs to
    ''' the thread that took it, so ReleaseMutex must run on that same thread.
    ''' </summary>
    Private Shared _semCollection As New Mutex

    Public Sub New()
        _col = New List(Of Scenario)
    End Sub

    ''' <summary>
    ''' Returns the live list, not a copy, so changes made through it bypass the Mutex unless the
    ''' caller takes SemProtectScenarios itself.
    ''' </summary>
    Public ReadOnly Property GetScenarios() As List(Of Scenario)
        Get
            Return _col
        End Get
    End Property

    Public Shared ReadOnly Property SemProtectScenarios() As Mutex
        Get
            Return _semCollection
        End Get
    End Property

    ''' <summary>
    ''' An item that Contains already finds is not added a second time.
    ''' </summary>
    Public Sub Add(ByRef item As Scenario)
        _semCollection.WaitOne()
        If Not _col.Contains(item) Then
            _col.Add(item)
        End If
        _semCollection.ReleaseMutex()
    End Sub

    Public Sub Remove(ByRef item As Scenario)
        _semCollection.WaitOne()
        ' List.Remove drops only the first matching entry.
        If _col.Contains(item) Then
            _col.Remove(item)
        End If
        _semCollection.ReleaseMutex()
    End Sub

    Public Sub SaveData(ByVal file As String)
        Dim xws As System.Xml.Serialization.XmlSerializer = Nothing
        Dim sr As StreamWriter = Nothing
        Try
            xws = New System.Xml.Serialization.XmlSerializer(GetType(List(Of Scenario)))
            ' StreamWriter creates the file or overwrites an existing one, so the saved XML always
            ' replaces the earlier content.
            sr = New StreamWriter(file)
            xws.Serialize(sr, _col)
        Catch ex As Exception
            Throw ex
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try
    End Sub

    Public Sub LoadData(ByVal file As String)
        Dim sr As StreamReader = Nothing
        Dim xws As System.Xml.Serialization.XmlSerializer = Nothing

        Try
            ' If the file does not exist, the current list is left as it is.
            If System.IO.File.Exists(file) Then
                xws = New System.Xml.Serialization.XmlSerializer(GetType(List(Of Scenario)))
                sr = New StreamReader(file)
                ' Replaces the list with a new object, so a list obtained earlier through
                ' GetScenarios no longer shows the loaded scenarios.
                _col = CType(xws.Deserialize(sr), List(Of Scenario))
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try
    End Sub
End Class
