Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms

Partial Public Module SystemTools
	''' <summary>
	''' Declared with plain Integer wParam and lParam, so it suits messages whose arguments fit in
	''' 32 bits, such as the monitor power command below.
	''' </summary>
	<DllImport("user32.dll", EntryPoint:="SendMessage")>
	Private Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As IntPtr
	End Function

	<DllImport("user32.dll", EntryPoint:="SetWindowPos", SetLastError:=True)>
	Private Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean
	End Function

	''' <summary>
	''' Returns False when the request is refused; SetLastError lets Marshal.GetLastWin32Error read
	''' the reason afterwards.
	''' </summary>
	<DllImport("user32.dll", EntryPoint:="ExitWindowsEx", SetLastError:=True)>
	Private Function ExitWindowsEx(ByVal uFlags As UInteger, ByVal dwReason As UInteger) As Boolean
	End Function

	<DllImport("user32.dll", EntryPoint:="LockWorkStation", SetLastError:=True)>
	Private Function NativeLockWorkStation() As Boolean
	End Function

	''' <summary>
	''' These three token calls are the Win32 steps for enabling a privilege in this process's
	''' access token: open the token, look up the privilege's LUID by name, then switch it on.
	''' </summary>
	<DllImport("advapi32.dll", EntryPoint:="OpenProcessToken", SetLastError:=True)>
	Private Function OpenProcessToken(ByVal ProcessHandle As IntPtr, ByVal DesiredAccess As UInteger, ByRef TokenHandle As IntPtr) As Boolean
	End Function

	<DllImport("advapi32.dll", EntryPoint:="LookupPrivilegeValue", CharSet:=CharSet.Unicode, SetLastError:=True)>
	Private Function LookupPrivilegeValue(ByVal lpSystemName As String, ByVal lpName As String, ByRef lpLuid As LUID) As Boolean
	End Function

	<DllImport("advapi32.dll", EntryPoint:="AdjustTokenPrivileges", SetLastError:=True)>
	Private Function AdjustTokenPrivileges(ByVal TokenHandle As IntPtr, ByVal DisableAllPrivileges As Boolean, ByRef NewState As TOKEN_PRIVILEGES, ByVal BufferLength As UInteger, ByVal PreviousState As IntPtr, ByVal ReturnLength As IntPtr) As Boolean
	End Function

	<DllImport("kernel32.dll", EntryPoint:="CloseHandle", SetLastError:=True)>
	Private Function CloseHandle(ByVal hObject As IntPtr) As Boolean
	End Function

	''' <summary>
	''' Size is in and out: on a buffer that is too small the call fails and writes the needed
	''' length back into Size, which FromSecurity uses to retry.
	''' </summary>
	<DllImport("secur32.dll", EntryPoint:="GetUserNameEx", CharSet:=CharSet.Unicode, SetLastError:=True)>
	Private Function GetUserNameEx(ByVal NameFormat As Integer, ByVal Name As StringBuilder, ByRef Size As Integer) As Boolean
	End Function

	''' <summary>
	''' Returns a status code rather than a Boolean, with zero meaning success; a buffer it fills
	''' must be released with NetApiBufferFree.
	''' </summary>
	<DllImport("netapi32.dll", EntryPoint:="NetUserGetInfo", CharSet:=CharSet.Unicode, SetLastError:=True)>
	Private Function NetUserGetInfo(ByVal ServerName As String, ByVal UserName As String, ByVal Level As Integer, ByRef Buffer As IntPtr) As Integer
	End Function

	<DllImport("netapi32.dll", EntryPoint:="NetApiBufferFree")>
	Private Function NetApiBufferFree(ByVal Buffer As IntPtr) As Integer
	End Function

	''' <summary>
	''' Passed as the insert-after handle to SetWindowPos to put a window in the topmost band above
	''' all non-topmost windows.
	''' </summary>
	Private ReadOnly HWND_TOPMOST As IntPtr = New IntPtr(-1)

	Private Structure LUID
		Dim LowPart As UInteger
		Dim HighPart As Integer
	End Structure

	Private Structure LUID_AND_ATTRIBUTES
		Dim Luid As LUID
		Dim Attributes As UInteger
	End Structure

	''' <summary>
	''' Holds exactly one inline privilege entry, so PrivilegeCount must be 1 whenever this is
	''' passed to AdjustTokenPrivileges.
	''' </summary>
	Private Structure TOKEN_PRIVILEGES
		Dim PrivilegeCount As UInteger
		Dim Privileges As LUID_AND_ATTRIBUTES
	End Structure

	''' <summary>
	''' Fields follow the native user-info layout in order up to the full name; marshalling from a
	''' pointer reads only this leading part of the native record.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
	Private Structure USER_INFO_2
		<MarshalAs(UnmanagedType.LPWStr)> Public Name As String
		<MarshalAs(UnmanagedType.LPWStr)> Public Password As String
		Public PasswordAge As UInteger
		Public Privilege As UInteger
		<MarshalAs(UnmanagedType.LPWStr)> Public HomeDirectory As String
		<MarshalAs(UnmanagedType.LPWStr)> Public Comment As String
		Public Flags As UInteger
		<MarshalAs(UnmanagedType.LPWStr)> Public ScriptPath As String
		Public AuthFlags As UInteger
		<MarshalAs(UnmanagedType.LPWStr)> Public FullName As String
	End Structure

	Private Const WM_SYSCOMMAND As Integer = 274
	Private Const SC_MONITORPOWER As Integer = 61808
	Private Const SWP_NOMOVE As UInteger = 2
	Private Const SWP_NOSIZE As UInteger = 1
	Private Const EWX_LOGOFF As UInteger = 0
	Private Const EWX_SHUTDOWN As UInteger = 1
	Private Const EWX_REBOOT As UInteger = 2
	Private Const EWX_POWEROFF As UInteger = 8
	Private Const EWX_FORCE As UInteger = 4
	Private Const EWX_FORCEIFHUNG As UInteger = 16
	''' <summary>
	''' Only the high bit is set, which marks the shutdown reason as planned.
	''' </summary>
	Private Const SHTDN_REASON_PLANNED As UInteger = 2147483648UI
	Private Const TOKEN_QUERY As UInteger = 8
	Private Const TOKEN_ADJUST_PRIVILEGES As UInteger = 32
	Private Const SE_PRIVILEGE_ENABLED As UInteger = 2
	Private Const SE_SHUTDOWN_NAME As String = "SeShutdownPrivilege"
	Private Const NameDisplay As Integer = 3

	''' <summary>
	''' Sends the monitor power system command and ignores the result, so nothing tells the caller
	''' whether the display really went off.
	''' </summary>
	Public Sub TurnOffDisplay()
		SendMessage(New IntPtr(65535), WM_SYSCOMMAND, SC_MONITORPOWER, 2)
	End Sub

	''' <summary>
	''' A null form is ignored; reading form.Handle creates the window handle if it does not exist
	''' yet.
	''' </summary>
	Public Sub AlwaysOnTop(ByVal form As Form)
		If form IsNot Nothing Then
			' NOMOVE and NOSIZE make the zero position and size arguments ignored, so only the
			' z-order changes.
			SetWindowPos(form.Handle, HWND_TOPMOST, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE)
		End If
	End Sub

	''' <summary>
	''' True only means the lock request was accepted; the lock itself happens asynchronously.
	''' </summary>
	Public Function LockWorkstation() As Boolean
		Return NativeLockWorkStation()
	End Function

	''' <summary>
	''' Force adds EWX_FORCE, closing applications without letting them object; otherwise
	''' EWX_FORCEIFHUNG forces only hung ones. Example: Force gives 0 Or 4 = 4, the default gives 0
	''' Or 16 = 16.
	''' </summary>
	Public Function SignOutUser(Optional ByVal Force As Boolean = False) As Boolean
		Dim flags As UInteger = EWX_LOGOFF
		If Force Then
			flags = flags Or EWX_FORCE
		Else
			flags = flags Or EWX_FORCEIFHUNG
		End If
		Return ExitWindowsEx(flags, SHTDN_REASON_PLANNED)
	End Function

	Public Function RestartComputer(Optional ByVal Force As Boolean = False) As Boolean
		' Reboot requires the shutdown privilege to be enabled in the token first; if it could not
		' be enabled, ExitWindowsEx fails and this returns False.
		EnableShutdownPrivilege()
		Dim flags As UInteger = EWX_REBOOT
		If Force Then
			flags = flags Or EWX_FORCE
		Else
			flags = flags Or EWX_FORCEIFHUNG
		End If
		Return ExitWindowsEx(flags, SHTDN_REASON_PLANNED)
	End Function

	Public Function ShutDownComputer(Optional ByVal Force As Boolean = False) As Boolean
		EnableShutdownPrivilege()
		' Shutdown plus poweroff is 1 Or 8 = 9; adding force gives 13, adding force-if-hung gives
		' 25.
		Dim flags As UInteger = EWX_SHUTDOWN Or EWX_POWEROFF
		If Force Then
			flags = flags Or EWX_FORCE
		Else
			flags = flags Or EWX_FORCEIFHUNG
		End If
		Return ExitWindowsEx(flags, SHTDN_REASON_PLANNED)
	End Function

	''' <summary>
	''' True means Process.Start returned without throwing, not that a shell is running; any
	''' exception becomes False.
	''' </summary>
	Public Function StartExplorerShell() As Boolean
		Dim started As Boolean
		Try
			Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("explorer.exe") With {.UseShellExecute = True})
			started = True
		Catch ex As Exception
			started = False
		End Try
		Return started
	End Function

	''' <summary>
	''' Tries each source in turn and treats an empty string as "not available", falling back
	''' finally to Environment.UserName, so the result is never empty unless that is.
	''' </summary>
	Public Function UserDisplayName() As String
		Dim str As String = FromSecurity()
		If str <> "" Then
			Return str
		Else
			str = FromAccount()
			If str <> "" Then
				Return str
			Else
				Return Environment.UserName
			End If
		End If
	End Function

	''' <summary>
	''' Any failure or exception yields "", which UserDisplayName reads as "try the next source".
	''' </summary>
	Private Function FromSecurity() As String
		Try
			Dim Capacity As Integer = 256
			Dim Name As StringBuilder = New StringBuilder(Capacity)
			If GetUserNameEx(NameDisplay, Name, Capacity) Then
				Return Name.ToString().Trim()
			End If
			' Retries only when the first call reported a larger needed size; for example, a
			' 300-character display name fails at 256, sets Capacity to 300, and the second call
			' succeeds. Failures that leave Capacity at 256 return "".
			If Capacity > 256 Then
				Name = New StringBuilder(Capacity)
				If GetUserNameEx(NameDisplay, Name, Capacity) Then
					Return Name.ToString().Trim()
				End If
			End If
		Catch ex As Exception
		End Try
		Return ""
	End Function
End Module
