Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Public NotInheritable Class Thumbnails
	''' <summary>
	''' The shell's picture of the file, Side pixels square at most, as a 32-bit ARGB bitmap; an
	''' HBITMAP without alpha comes back opaque. Nothing when the shell has none, or where there
	''' is no shell (Linux). Never throws: PreviewBox calls it from a task.
	''' </summary>
	Private Shared Function Asked(ByVal FullPath As String, ByVal Side As Integer, ByVal Flags As Wanted) As Image
		Dim Found As Object = Nothing
		Dim Handle As IntPtr = IntPtr.Zero
		Try
			If SHCreateItemFromParsingName(FullPath, IntPtr.Zero, FactoryId, Found) <> 0 OrElse Found Is Nothing Then Return Nothing
			Dim Factory As IShellItemImageFactory = DirectCast(Found, IShellItemImageFactory)
			If Factory.GetImage(New SIZE With {.Width = Side, .Height = Side}, Flags, Handle) <> 0 OrElse Handle = IntPtr.Zero Then Return Nothing
			Dim Shape As New Slab
			If Describe(Handle, Marshal.SizeOf(GetType(Slab)), Shape) = 0 Then Return Nothing
			If Shape.Depth <> 32 Then Return Opaque(Handle)
			' A negative height asks GetDIBits for top-down rows, the order LockBits gives.
			Dim Head As New BITMAPINFOHEADER With {.Size = CUInt(Marshal.SizeOf(GetType(BITMAPINFOHEADER))), .Width = Shape.Width, .Height = -Shape.Height, .Planes = 1, .Depth = 32}
			Dim Made As New Bitmap(Shape.Width, Shape.Height, PixelFormat.Format32bppArgb)
			Dim Bits As BitmapData = Made.LockBits(New Rectangle(0, 0, Shape.Width, Shape.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
			Dim Screen_ As IntPtr = GetDC(IntPtr.Zero)
			Dim Rows As Integer
			Try
				Rows = GetDIBits(Screen_, Handle, 0, CUInt(Shape.Height), Bits.Scan0, Head, 0)
			Finally
				ReleaseDC(IntPtr.Zero, Screen_)
				Made.UnlockBits(Bits)
			End Try
			' All-zero alpha means the 32 bits carry no transparency: the picture is opaque.
			If Rows = 0 OrElse Blank(Made) Then
				Made.Dispose()
				Return If(Rows = 0, Nothing, Opaque(Handle))
			End If
			Return Made
		Catch ex As Exception
			Return Nothing
		Finally
			Try
				If Handle <> IntPtr.Zero Then DeleteObject(Handle)
				If Found IsNot Nothing AndAlso Marshal.IsComObject(Found) Then Marshal.ReleaseComObject(Found)
			Catch ex As Exception
			End Try
		End Try
	End Function
End Class
