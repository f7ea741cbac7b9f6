''' <summary>
''' Shows whether the QM server is running and lets the user start or stop it, using the Service
''' Control Manager on NT-family Windows and a process-list search on Windows 9x/ME. The constructor
''' finds the install directory from the EXE's location and reads port settings from its qmconfig
''' file. It sets NT once to pick the platform path, and on NT it opens the handles kept in hSCM and
''' hSVC until the form closes. QueryStatus reads the current state and sets the status label and
''' the Start/Stop enables, and the timer and both button handlers call it. If setup fails,
''' CloseOnLoad makes the form close as soon as it loads.
''' </summary>
Public Class Form1
	'Starts or stops QM Network Service or QMSrvr as appropriate.
	'Runs on NT or Windows 9x/ME.
	Const STANDARD_RIGHTS_REQUIRED As Long = &HF0000
	''' <summary>
	''' Passed to CreateToolhelp32Snapshot so the snapshot lists processes.
	''' </summary>
	Const TH32CS_SNAPPROCESS As Long = &H2

	' Services specific access rights
	' SC_MANAGER object specific access rights.
	Const SC_MANAGER_CONNECT = &H1
	Const SC_MANAGER_CREATE_SERVICE = &H2
	Const SC_MANAGER_ENUMERATE_SERVICE = &H4
	Const SC_MANAGER_LOCK = &H8
	Const SC_MANAGER_QUERY_LOCK_STATUS = &H10
	Const SC_MANAGER_MODIFY_BOOT_CONFIG = &H20
	''' <summary>
	''' Full access to the service database is requested when OpenSCManager is called on NT.
	''' </summary>
	Const SC_MANAGER_ALL_ACCESS As Integer = _
	(STANDARD_RIGHTS_REQUIRED Or SC_MANAGER_CONNECT Or _
	SC_MANAGER_CREATE_SERVICE Or SC_MANAGER_ENUMERATE_SERVICE Or _
	SC_MANAGER_LOCK Or SC_MANAGER_QUERY_LOCK_STATUS Or _
	SC_MANAGER_MODIFY_BOOT_CONFIG)

	' The following flags may be ORed together, and specify which
	' service control messages are accepted from the control device.
	Const SERVICE_QUERY_CONFIG = &H1
	Const SERVICE_CHANGE_CONFIG = &H2
	Const SERVICE_QUERY_STATUS = &H4
	Const SERVICE_ENUMERATE_DEPENDENTS = &H8
	Const SERVICE_START = &H10
	Const SERVICE_STOP = &H20
	Const SERVICE_PAUSE_CONTINUE = &H40
	Const SERVICE_INTERROGATE = &H80
	Const SERVICE_USER_DEFINED_CONTROL = &H100

	''' <summary>
	''' Full access to the QMSvc service, which covers the query, start and stop calls made below.
	''' </summary>
	Const SERVICE_ALL_ACCESS As Integer = _
	(STANDARD_RIGHTS_REQUIRED Or SERVICE_QUERY_CONFIG Or _
	SERVICE_CHANGE_CONFIG Or SERVICE_QUERY_STATUS Or _
	SERVICE_ENUMERATE_DEPENDENTS Or SERVICE_START Or _
	SERVICE_STOP Or SERVICE_PAUSE_CONTINUE Or _
	SERVICE_INTERROGATE Or SERVICE_USER_DEFINED_CONTROL)

	''' <summary>
	''' Control code sent through ControlService by the Stop button on NT.
	''' </summary>
	Const SERVICE_CONTROL_STOP = &H1
	' Service States (for CurrentState and Win32ExitCode)
	Const SERVICE_STOPPED = &H1
	Const SERVICE_START_PENDING = &H2
	Const SERVICE_STOP_PENDING = &H3
	Const SERVICE_RUNNING = &H4
	Const SERVICE_CONTINUE_PENDING = &H5
	Const SERVICE_PAUSE_PENDING = &H6
	Const SERVICE_PAUSED = &H7
	Const PROCESS_TERMINATE As Int32 = &H1

	''' <summary>
	''' Sysdir is the parent of the EXE's directory; ConfigPath and the 9x server path are both
	''' built from it.
	''' </summary>
	Dim Sysdir As String, ConfigPath As String
	Dim NT As Boolean
	''' <summary>
	''' These defaults stay in force unless qmconfig sets PORT or QMCLIENT under [QMSRVR].
	''' </summary>
	Dim TelnetPort As Integer = 4242, QMClientPort As Integer = 4243
	''' <summary>
	''' Cached by QueryStatus on 9x/ME when qmsrvr.exe is found, so that cmdStop_Click knows which
	''' process to terminate.
	''' </summary>
	Dim QMSrvrProcessId As Integer
	''' <summary>
	''' PortmapLoPort stays 0 unless a valid PORTMAP entry is read, and 0 hides the mapped-port
	''' line.
	''' </summary>
	Dim PortmapLoPort As Integer = 0, PortmapHiPort As Integer
	''' <summary>
	''' Zero means not opened; FormClosed closes only the nonzero handles.
	''' </summary>
	Dim hSCM As Integer = 0, hSVC As Integer = 0
	''' <summary>
	''' Set when the constructor cannot go on. Closing a form that has no handle yet disposes it,
	''' so the form closes as soon as it loads instead.
	''' </summary>
	Dim CloseOnLoad As Boolean = False

	Declare Function CloseHandle Lib "kernel32.dll" (ByVal hObject As Integer) _
	As Integer
	Declare Function CloseServiceHandle Lib "advapi32.dll" _
	(ByVal hSCObject As Integer) As Integer
	Declare Function ControlService Lib "advapi32.dll" (ByVal hService _
	 As Integer, ByVal dwControl As Integer, ByRef lpServiceStatus As _
	SERVICE_STATUS) As Integer
	Declare Function CreateToolhelp32Snapshot Lib "kernel32.dll" _
	(ByVal dwFlags As Integer, ByVal th32ProcessID As Integer) As Integer
	Declare Function GetLastError Lib "kernel32.dll" () As Integer
	Declare Function GetVersionEx Lib "kernel32" Alias _
	"GetVersionExA" (ByRef lpVersionInformation As OSVERSIONINFO) As Integer
	Declare Function OpenProcess Lib "kernel32.dll" _
	(ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, _
	ByVal dwProcessId As Integer) As Integer
	' The names are wide strings, as OpenSCManagerW takes them; Nothing passes as a null pointer.
	Declare Function OpenSCManager Lib "advapi32.dll" Alias "OpenSCManagerW" _
	(<System.Runtime.InteropServices.MarshalAs( _
	System.Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal lpMachineName As String, _
	<System.Runtime.InteropServices.MarshalAs( _
	System.Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal lpDatabaseName As String, _
	ByVal dwDesiredAccess As Integer) As Integer
	''' <summary>
	''' ANSI entry point, so the service name is marshalled as an ANSI string.
	''' </summary>
	Declare Function OpenService Lib "advapi32.dll" Alias "OpenServiceA" _
	(ByVal hSCManager As Integer, ByVal lpServiceName As String, _
	ByVal dwDesiredAccess As Integer) As Integer
	Declare Function Process32First Lib "kernel32.dll" _
	(ByVal hSnapshot As Integer, ByRef lppe As PROCESSENTRY32) As Integer
	Declare Function Process32Next Lib "kernel32.dll" _
	(ByVal hSnapshot As Integer, ByRef lppe As PROCESSENTRY32) As Integer
	Declare Function QueryServiceStatus Lib "advapi32.dll" _
	(ByVal hService As Integer, ByRef lpServiceStatus As _
	SERVICE_STATUS) As Integer
	''' <summary>
	''' Called with no arguments: zero count and a null argument vector.
	''' </summary>
	Declare Function StartService Lib "advapi32.dll" Alias "StartServiceA" _
	(ByVal hService As Integer, ByVal dwNumServiceArgs _
	As Integer, ByVal lpServiceArgVectors As Integer) As Integer
	Declare Function TerminateProcess Lib "kernel32.dll" _
	(ByVal hProcess As Integer, ByVal uExitCode As Integer) As Integer

	''' <summary>
	''' Layout passed to GetVersionExA. dwOSVersionInfoSize must hold the structure's own size,
	''' which is_NT sets with Len.
	''' </summary>
	Public Structure OSVERSIONINFO
		Dim dwOSVersionInfoSize As Integer
		Dim dwMajorVersion As Integer
		Dim dwMinorVersion As Integer
		Dim dwBuildNumber As Integer
		Dim dwPlatformId As Integer
		''' <summary>
		''' A fixed 128-character buffer, as the ANSI structure embeds it inline.
		''' </summary>
		<VBFixedString(128), System.Runtime.InteropServices.MarshalAs( _
		System.Runtime.InteropServices.UnmanagedType.ByValTStr, _
		SizeConst:=128)> Public szCSDVersion As String
		Dim wServicePackMajor As Short
		Dim wServicePackMinor As Short
		Dim wSuiteMask As Short
		Dim wProductType As Byte
		Dim wReserved As Byte
	End Structure

	''' <summary>
	''' dwSize must be set before Process32First, which QueryStatus does with Len.
	''' </summary>
	Public Structure PROCESSENTRY32
		Dim dwSize As Integer
		Dim cntUsage As Integer
		Dim th32ProcessID As Integer
		Dim th32DefaultHeapID As Integer
		Dim th32ModuleID As Integer
		Dim cntThreads As Integer
		Dim th32ParentProcessID As Integer
		Dim pcPriClassBase As Integer
		Dim dwFlags As Integer
		''' <summary>
		''' The executable name, possibly with a path, which is why QueryStatus keeps only the text
		''' after the last backslash.
		''' </summary>
		<VBFixedString(260), System.Runtime.InteropServices.MarshalAs( _
		System.Runtime.InteropServices.UnmanagedType.ByValTStr, _
		SizeConst:=260)> Public szExeFile As String
	End Structure

	''' <summary>
	''' Filled by QueryServiceStatus and ControlService; only dwCurrentState is read.
	''' </summary>
	Public Structure SERVICE_STATUS
		Dim dwServiceType As Integer
		Dim dwCurrentState As Integer
		Dim dwControlsAccepted As Integer
		Dim dwWin32ExitCode As Integer
		Dim dwServiceSpecificExitCode As Integer
		Dim dwCheckPoint As Integer
		Dim dwWaitHint As Integer
	End Structure

	Public Sub New()

		' This call is required by the Windows Form Designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		Dim I As Integer
		'Sysdir is one level up from the location of this EXE
		Sysdir = My.Application.Info.DirectoryPath
		' DCount gives the number of backslash-separated parts, so Field with a count of I - 1
		' drops the last directory. For example, C:\QM\BIN has 3 parts, Field returns C:\QM, and
		' ConfigPath becomes C:\QM\qmconfig.
		I = DCount(Sysdir, "\")
		Sysdir = Field(Sysdir, "\", 1, I - 1)
		ConfigPath = Sysdir & "\qmconfig"

		'Read the QM config file. Should contain the ports used.
		If Not ReadConfig() Then
			CloseOnLoad = True
			Exit Sub
		End If
		NT = is_NT()
		lblPorts.Text = "Ports:  Telnet = " & _
		CStr(TelnetPort) & ", QMClient = " & CStr(QMClientPort)
		' The mapped range is shown only on NT, as "Mapped = lo" or "lo-hi" when the two differ.
		If NT And PortmapLoPort <> 0 Then
			lblPorts.Text = lblPorts.Text & vbCrLf & "Mapped = " & _
			CStr(PortmapLoPort)
			If PortmapHiPort <> PortmapLoPort Then
				lblPorts.Text = lblPorts.Text & "-" & _
				CStr(PortmapHiPort)
			End If
		End If
		If NT Then
			' Nothing for both names means the local machine's default service database.
			hSCM = OpenSCManager(Nothing, Nothing, SC_MANAGER_ALL_ACCESS)
			If hSCM = 0 Then
				MsgBox("Cannot open Service Control Manager. Error = " _
				& CStr(Err.LastDllError))
				CloseOnLoad = True
				Exit Sub
			End If
			hSVC = OpenService(hSCM, "QMSvc", SERVICE_ALL_ACCESS)
			If hSVC = 0 Then
				MsgBox("OpenService failed. Error = " & _
				CStr(Err.LastDllError))
				CloseOnLoad = True
				Exit Sub
			End If
		Else
			' The Stop button is made visible only on the 9x/ME path.
			cmdStop.Visible = True
		End If
		' Sets the initial label and button state before the form is shown.
		QueryStatus()
	End Sub

	Private Function is_NT() As Boolean
		Dim Info As OSVERSIONINFO
		Info.dwOSVersionInfoSize = Len(Info)
		Dim ret As Integer
		ret = GetVersionEx(Info)
		' Platform id 2 marks the NT family; a failed call counts as not NT.
		is_NT = (ret <> 0) AndAlso Info.dwPlatformId = 2
	End Function

	''' <summary>
	''' Counts delimiter-separated fields: one more than the number of delimiters, or 0 for an empty
	''' string. For example, "C:\QM\BIN" with "\" finds delimiters at 3 and then 3 characters
	''' further on, then none, giving 3.
	''' </summary>
	Private Function DCount(ByVal Str As String, ByVal Delim As String) _
	As Integer
		Dim Pos1 As Integer
		Dim Pos As Integer
		Dim N As Integer = 0

		If Str <> "" Then
			Pos = 1
			Do
				N = N + 1
				Pos1 = InStr(Mid(Str, Pos), Delim) : Pos = Pos + Pos1
			Loop While Pos1
		End If
		Return N
	End Function


	''' <summary>
	''' Returns Count fields starting at field Occurrence, without the trailing delimiter. If fewer
	''' than Count delimiters follow, the rest of the string is returned. If field Occurrence
	''' doesn't exist, it returns "".
	''' </summary>
	Private Function Field(ByVal Str As String, ByVal Delim As String, _
	ByVal Occurrence As Integer, ByVal Count As Integer) As String
		Dim EndIndex As Integer
		Dim StartPos As Integer
		Dim Pos As Integer
		Dim EndPos As Integer
		Dim StartPos1 As Integer

		StartPos1 = 1

		While Occurrence > 1
			Pos = InStr(StartPos1, Str, Delim)
			If Pos = 0 Then
				Return ""
			End If
			StartPos1 = Pos + 1 : Occurrence -= 1
		End While
		StartPos = StartPos1

		While Count > 0
			EndPos = InStr(StartPos, Str, Delim)
			If EndPos = 0 Then Exit While
			StartPos = EndPos + 1 : Count -= 1
		End While

		If (EndPos = 0) Then
			Return (Mid(Str, StartPos1))
		Else
			EndIndex = StartPos - 1
			' For example, Field("C:\QM\BIN","\",1,2) ends with StartPos 7, so it returns
			' Mid(Str,1,5), which is "C:\QM".
			Return (Mid(Str, StartPos1, EndIndex - StartPos1))
		End If
	End Function

	Private Function ReadConfig() As Boolean
		' System configuration data
		Dim F As Integer
		Dim Str As String
		Dim LHS As String
		Dim RHS As String
		Dim Group As String = ""
		Dim LoPort As String
		Dim HiPort As String

		' An error before the file is open just returns False. After FileOpen the handler switches
		' to one that also closes the file.
		On Error GoTo ErrRtn

		F = FreeFile()
		FileOpen(F, ConfigPath, OpenMode.Input)
		On Error GoTo ErrClose

		While Not EOF(F)
			Str = LineInput(F)
			' Blank lines
			If Trim(Str) <> "" Then
				If Strings.Left(Str, 1) = "[" Then
					' The group is the uppercased text between "[" and the first "]", so "[qm]"
					' selects QM. Lines before any group fall under "" and are ignored.
					Group = UCase(Field(Mid(Str, 2), "]", 1, 1))
				Else
					' LHS is everything before the first "=", and RHS runs only to a second "=",
					' if there is one. Keys are compared as written, so case matters.
					LHS = Field(Str, "=", 1, 1)
					RHS = Field(Str, "=", 2, 1)
					Select Case Group
						Case "QM"
							Select Case LHS
								Case "PORTMAP"
									' PORTMAP is read as comma-separated fields, using the first
									' and third. The third is a count, so "4000,x,10" gives ports
									' 4000 to 4009.
									LoPort = Field(RHS, ",", 1, 1)
									HiPort = Field(RHS, ",", 3, 1)
									If IsNumeric(LoPort) And _
									IsNumeric(HiPort) Then
										PortmapLoPort = LoPort
										PortmapHiPort = Val(LoPort) + _
										Val(HiPort) - 1
									End If
							End Select
						Case "QMSRVR"
							Select Case LHS
								Case "PORT"
									' A non-numeric value makes CInt raise, which goes to
									' ErrClose. ReadConfig then returns False and the form closes
									' on load.
									If RHS <> "" Then _
									TelnetPort = CInt(RHS)
								Case "QMCLIENT"
									If RHS <> "" Then _
									QMClientPort = CInt(RHS)
							End Select
					End Select
				End If
			End If
		End While
		FileClose(F)
		On Error GoTo 0
		Return (True)

		'===============
ErrRtn:
		' Failed to open the file
		Return (False)

ErrClose:
		' Failed while reading the file
		FileClose(F)
		On Error GoTo 0
		Return (False)
	End Function

	Private Sub cmdClose_Click(ByVal sender As System.Object, _
	ByVal e As System.EventArgs) Handles cmdClose.Click
		Me.Close()
	End Sub

	Private Sub Form1_Load(ByVal sender As System.Object, _
	ByVal e As System.EventArgs) Handles MyBase.Load
		' Calling Close here, once the form has loaded, disposes it, and it does so for any setup
		' failure the constructor flagged.
		If CloseOnLoad Then Close()
	End Sub

	Private Sub Form1_FormClosed(ByVal sender As System.Object, _
	ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
		If hSVC <> 0 Then CloseServiceHandle(hSVC)
		If hSCM <> 0 Then CloseServiceHandle(hSCM)
	End Sub

	Private Sub QueryStatus()
		Dim hSnapshot As Integer
		Dim procEntry32 As PROCESSENTRY32 ' Win32 process entry
		Dim Name As String
		Dim St As SERVICE_STATUS
		Dim Status As Integer
		Dim Found As Boolean

		' Status refers to the running state of QM<x>, and does not
		' imply that the QM<x> system has logged in and is answering
		' requests.

		If NT Then
			' This function returns zero on failure
			' The current state of the specified service based on the
			' SERVICE_STATUS structure
			' Value		State
			' 1			Stopped
			' 2			Starting
			' 3			Stopping
			' 4			Running
			' 5			Continuing
			' 6			Pausing
			' 7			Paused
			Status = QueryServiceStatus(hSVC, St)
			' Zero means the query failed, and the label and buttons then keep their last values.
			If Status Then
				Select Case St.dwCurrentState
					' Only the stopped and running states change the buttons. Pending and paused
					' states leave the enables as they were.
					Case SERVICE_STOPPED
						lblState.Text = "QMSvc is stopped"
						cmdStop.Enabled = False
						cmdStart.Enabled = True
					Case SERVICE_START_PENDING
						lblState.Text = "QMSvc is starting"
					Case SERVICE_STOP_PENDING
						lblState.Text = "QMSvc is stopping"
					Case SERVICE_RUNNING
						lblState.Text = "QMSvc is running"
						cmdStart.Enabled = False
						cmdStop.Enabled = True
					Case SERVICE_CONTINUE_PENDING
						lblState.Text = "QMSvc is continuing"
					Case SERVICE_PAUSE_PENDING
						lblState.Text = "QMSvc is pausing"
					Case SERVICE_PAUSED
						lblState.Text = "QMSvc is paused"
					Case Else
						lblState.Text = "QMSvc status is " &
						CStr(St.dwCurrentState)
				End Select
			End If
		Else
			' Windows 9x/ME
			' Search process list for qmsrvr.exe
			lblState.Text = "QMSrvr is stopped"
			Found = False
			procEntry32.dwSize = Len(procEntry32)
			hSnapshot = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS, 0)
			Status = Process32First(hSnapshot, procEntry32)
			If Status Then
				Do
					Name = procEntry32.szExeFile
					' Keeps only the last backslash-separated field, the file name, which is
					' compared without regard to case.
					Name = Field(Name, "\", DCount(Name, "\"), 1)
					If UCase(Name) = "QMSRVR.EXE" Then
						' Found it
						QMSrvrProcessId = procEntry32.th32ProcessID
						Found = True
						lblState.Text = "QMSrvr is running"
						cmdStart.Enabled = False
						cmdStop.Enabled = True
						Exit Do
					End If
					' The loop ends when Process32Next returns zero at the end of the list.
					Status = Process32Next(hSnapshot, procEntry32)
				Loop While Status
			End If
			' Runs whether or not the search found the process.
			CloseHandle(hSnapshot)
			If Not Found Then
				lblState.Text = "QMSrvr is stopped"
				cmdStart.Enabled = True
				cmdStop.Enabled = False
			End If
		End If
	End Sub

	Private Sub cmdStart_Click(ByVal sender As System.Object, _
	ByVal e As System.EventArgs) Handles cmdStart.Click
		If NT Then
			' On success the service is usually still starting, and QueryStatus leaves the buttons
			' alone then, so Start is disabled here explicitly.
			If StartService(hSVC, 0, 0) Then
				QueryStatus()
				cmdStart.Enabled = False
			End If
		Else
			' Starts the server from Sysdir\BIN, minimized. The buttons update on the next
			' QueryStatus, from the timer.
			Shell(Sysdir & "\BIN\QMSrvr.exe", AppWinStyle.MinimizedFocus)
		End If
	End Sub

	Private Sub cmdStop_Click(ByVal sender As System.Object, _
	ByVal e As System.EventArgs) Handles cmdStop.Click
		Dim hProcess As Integer
		Dim LastError As Integer, St As SERVICE_STATUS

		If NT Then
			' Attempt to stop the service
			' Return value is nonzero if ok
			If ControlService(hSVC, SERVICE_CONTROL_STOP, St) Then
				QueryStatus()
				cmdStop.Enabled = False
			Else
				LastError = GetLastError()
				MsgBox("ControlService failed. Error = " & CStr(LastError))
			End If
		Else
			'Windows 9x/ME. Stop the process explicitly
			hProcess = OpenProcess(PROCESS_TERMINATE, 0, QMSrvrProcessId)
			' Zero means the process couldn't be opened, and then nothing else happens.
			If hProcess Then
				' uExitCode is the code that the task returns
				If TerminateProcess(hProcess, 0) Then
					QueryStatus()
					cmdStop.Enabled = False
				End If
				' The process handle is closed whether or not the termination succeeded.
				CloseHandle(hProcess)
			End If
		End If

	End Sub

	Private Sub Timer1_Tick(ByVal sender As System.Object, _
	ByVal e As System.EventArgs) Handles Timer1.Tick
		' Polls the service or process state so that changes made outside this form show up.
		QueryStatus()
	End Sub

End Class
