Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Public NotInheritable Class Thumbnails
	''' <summary>
	''' Private constructor: the class exposes only shared members and is never instantiated.
	''' </summary>
	Private Sub New()
	End Sub

	''' <summary>
	''' Returns an HRESULT; Wanted is marshalled as a pointer to the interface GUID, and Item
	''' receives that interface on success.
	''' </summary>
	<DllImport("shell32.dll", EntryPoint:="SHCreateItemFromParsingName", CharSet:=CharSet.Unicode)>
	Private Shared Function SHCreateItemFromParsingName(
																		   ByVal FullPath As String,
																		   ByVal Bind As IntPtr,
																		   <MarshalAs(UnmanagedType.LPStruct)> ByVal Wanted As Guid,
																		   <MarshalAs(UnmanagedType.Interface)> <Out> ByRef Item As Object) As Integer
	End Function

	<DllImport("gdi32.dll", EntryPoint:="DeleteObject")>
	Private Shared Function DeleteObject(ByVal Handle As IntPtr) As Boolean
	End Function

	<DllImport("gdi32.dll", EntryPoint:="GetObjectW")>
	Private Shared Function Describe(ByVal Handle As IntPtr, ByVal Size As Integer, ByRef Into As Slab) As Integer
	End Function

	<DllImport("gdi32.dll", EntryPoint:="GetDIBits")>
	Private Shared Function GetDIBits(ByVal Screen_ As IntPtr, ByVal Picture As IntPtr, ByVal FirstRow As UInteger, ByVal Rows As UInteger, ByVal Into As IntPtr, ByRef Shape As BITMAPINFOHEADER, ByVal Colors As UInteger) As Integer
	End Function

	<DllImport("user32.dll", EntryPoint:="GetDC")>
	Private Shared Function GetDC(ByVal Window As IntPtr) As IntPtr
	End Function

	<DllImport("user32.dll", EntryPoint:="ReleaseDC")>
	Private Shared Function ReleaseDC(ByVal Window As IntPtr, ByVal Screen_ As IntPtr) As Integer
	End Function

	''' <summary>
	''' Same GUID as the IShellItemImageFactory declaration below, used as the interface id
	''' requested from the shell item.
	''' </summary>
	Private Shared ReadOnly FactoryId As Guid = New Guid("bcc18b79-ba16-442f-80c4-8a59c30c463b")

	''' <summary>
	''' Image.FromHbitmap copies the bitmap without taking ownership and drops the alpha channel, so
	''' the result is opaque and the caller must still free Handle with DeleteObject.
	''' </summary>
	Private Shared Function Opaque(ByVal Handle As IntPtr) As Image
		Using source As Bitmap = Image.FromHbitmap(Handle)
			Return New Bitmap(source)
		End Using
	End Function

	''' <summary>
	''' Samples a grid with a step of one sixteenth of the width, minimum 1, and reports True only
	''' if every sampled pixel has alpha 0. Example: a 256-wide image uses step 16; anything under
	''' 16 wide checks every pixel.
	''' </summary>
	Private Shared Function Blank(ByVal Made As Bitmap) As Boolean
		Dim gap As Integer = Math.Max(1, Made.Width \ 16)
		For y As Integer = 0 To Made.Height - 1 Step gap
			For x As Integer = 0 To Made.Width - 1 Step gap
				If Made.GetPixel(x, y).A <> 0 Then
					Return False
				End If
			Next
		Next
		Return True
	End Function

	''' <summary>
	''' ThumbnailOnly prevents an icon fallback; AlreadyKnown adds InCacheOnly, so only an existing
	''' cached thumbnail is returned and none is extracted.
	''' </summary>
	Public Shared Function Of_(ByVal FullPath As String, ByVal Side As Integer, Optional AlreadyKnown As Boolean = False) As Image
		Dim flags As Wanted = Wanted.ThumbnailOnly
		If AlreadyKnown Then
			flags = flags Or Wanted.InCacheOnly
		End If
		Return Asked(FullPath, Side, flags)
	End Function

	''' <summary>
	''' Falls back to the file's icon when no thumbnail can be produced.
	''' </summary>
	Public Shared Function OrIcon(ByVal FullPath As String, ByVal Side As Integer) As Image
		Dim found As Image = Of_(FullPath, Side, False)
		If found IsNot Nothing Then
			Return found
		Else
			Return Asked(FullPath, Side, Wanted.IconOnly)
		End If
	End Function

	''' <summary>
	''' The Size field is expected to hold the structure's byte size before GetDIBits reads this
	''' header.
	''' </summary>
	<StructLayout(LayoutKind.Sequential)>
	Private Structure BITMAPINFOHEADER
		Dim Size As UInteger
		Dim Width As Integer
		Dim Height As Integer
		Dim Planes As Short
		Dim Depth As Short
		Dim Packing As UInteger
		Dim Bytes As UInteger
		Dim AcrossPerMetre As Integer
		Dim DownPerMetre As Integer
		Dim Colors As UInteger
		Dim Important As UInteger
	End Structure

	<ComImport>
	<Guid("bcc18b79-ba16-442f-80c4-8a59c30c463b")>
	<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
	Private Interface IShellItemImageFactory
		<PreserveSig>
		Function GetImage(ByVal Extent As SIZE, ByVal Flags As Wanted, <Out> ByRef Picture As IntPtr) As Integer
	End Interface

	<StructLayout(LayoutKind.Sequential)>
	Private Structure SIZE
		Dim Width As Integer
		Dim Height As Integer
	End Structure

	''' <summary>
	''' Mirrors the GDI bitmap description filled by GetObjectW; Bits is non-zero only for bitmaps
	''' whose pixels are directly addressable.
	''' </summary>
	<StructLayout(LayoutKind.Sequential)>
	Private Structure Slab
		Dim Kind As Integer
		Dim Width As Integer
		Dim Height As Integer
		Dim Stride As Integer
		Dim Planes As Short
		Dim Depth As Short
		Dim Bits As IntPtr
	End Structure

	''' <summary>
	''' Values are the shell image-factory flags and are combined with Or.
	''' </summary>
	<Flags>
	Private Enum Wanted As Integer
		ResizeToFit = 0
		BiggerSizeOk = 1
		MemoryOnly = 2
		IconOnly = 4
		ThumbnailOnly = 8
		InCacheOnly = 16
		ScaleUp = 256
	End Enum
End Class
