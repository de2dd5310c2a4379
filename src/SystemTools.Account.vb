Imports System.Runtime.InteropServices

Partial Public Module SystemTools
	''' <summary>
	''' Turns on the shutdown privilege in this process's token, which ExitWindowsEx needs to
	''' restart or power off. Where the token can't be had (no advapi32, as on Linux) it does
	''' nothing, and ExitWindowsEx then reports the failure.
	''' </summary>
	Private Sub EnableShutdownPrivilege()
		Dim Token As IntPtr = IntPtr.Zero
		Try
			If Not OpenProcessToken(Process.GetCurrentProcess().Handle, TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY, Token) Then Return
			Dim Wanted As New TOKEN_PRIVILEGES With {.PrivilegeCount = 1}
			If Not LookupPrivilegeValue(Nothing, SE_SHUTDOWN_NAME, Wanted.Privileges.Luid) Then Return
			Wanted.Privileges.Attributes = SE_PRIVILEGE_ENABLED
			AdjustTokenPrivileges(Token, False, Wanted, 0, IntPtr.Zero, IntPtr.Zero)
		Catch ex As Exception
		Finally
			If Token <> IntPtr.Zero Then CloseHandle(Token)
		End Try
	End Sub

	''' <summary>
	''' The full name of the local account, from NetUserGetInfo level 2; "" when the account has
	''' none or the call fails (no netapi32, as on Linux).
	''' </summary>
	Private Function FromAccount() As String
		Dim Buffer As IntPtr = IntPtr.Zero
		Try
			If NetUserGetInfo(Nothing, Environment.UserName, 2, Buffer) <> 0 OrElse Buffer = IntPtr.Zero Then Return ""
			Dim Info As USER_INFO_2 = CType(Marshal.PtrToStructure(Buffer, GetType(USER_INFO_2)), USER_INFO_2)
			Return If(Info.FullName, "").Trim()
		Catch ex As Exception
			Return ""
		Finally
			If Buffer <> IntPtr.Zero Then NetApiBufferFree(Buffer)
		End Try
	End Function
End Module
