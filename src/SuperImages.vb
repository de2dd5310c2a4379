' Provides GDI+ helpers that check image files by extension, crop, stretch, cover or fit images to
' a size, load images without holding the file, test for transparency, flatten onto a backdrop,
' save icons and write resized JPEG copies. Cover and Fit ask ImageScaleCalculator for a
' destination rectangle and draw into a canvas of exactly the requested size, and Rescale chooses
' among them by mode. Most functions return a new Bitmap that the caller must dispose, and they
' leave the input image undisposed. ImageScaleCalculator reads its public fields again on each
' AdjustedTargetRect access, so it holds no cached result.
Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.IO
Imports System.Linq

Public Module SuperImages
	''' <summary>
	''' Only existence and the lowercased extension are checked, and the file contents are never
	''' read.
	''' </summary>
	Public Function IsImage(ByVal aFile As IO.FileInfo) As Boolean
		If aFile.Exists Then
			With LCase(aFile.Extension)
				Select Case .ToString
					Case ".jpg", ".jpeg", ".png", ".bmp", ".gif"
						'Continue
					Case Else
						Return False
				End Select
			End With

			Return True
		Else
			Return False
		End If
	End Function

	Public Function IsImage(ByVal aFilename As String) As Boolean
		Return IsImage(New IO.FileInfo(aFilename))
	End Function

	Public Function Crop(ByVal anImage As Image, DesiredRect As Rectangle) As Image
		' Only the size is clamped, not the offset. For a 100x80 image and the rect (50,0,100,80),
		' columns 50 to 149 are read, so half of the result has no source pixels and keeps the new
		' bitmap's initial pixels.
		DesiredRect.Width = Math.Min(DesiredRect.Width, anImage.Width)
		DesiredRect.Height = Math.Min(DesiredRect.Height, anImage.Height)
		Dim NewImage As Bitmap = New Bitmap(DesiredRect.Width, DesiredRect.Height) 'Use a 32 BIT trueColor pixelformat! (for systems with 16 bit color)
		Using grp As Graphics = Graphics.FromImage(NewImage)
			grp.DrawImage(anImage, New Rectangle(0, 0, DesiredRect.Width, DesiredRect.Height), DesiredRect, GraphicsUnit.Pixel)
		End Using
		Return NewImage
	End Function

	''' <summary>
	''' The arguments come as height then width, but Rectangle takes width then height, so they are
	''' swapped here on purpose.
	''' </summary>
	Public Function Crop(ByVal anImage As Image, ByVal DesiredHeight As Short, ByVal DesiredWidth As Short) As Image
		Dim DesiredRect As New Rectangle(0, 0, DesiredWidth, DesiredHeight)
		Return Crop(anImage, DesiredRect)
	End Function

	Public Function Crop(ByVal anImage As Image, ByVal FromX As Short, ByVal FromY As Short, ByVal DesiredHeight As Short, ByVal DesiredWidth As Short) As Image
		Dim DesiredRect As New Rectangle(FromX, FromY, DesiredWidth, DesiredHeight)
		Return Crop(anImage, DesiredRect)
	End Function

	Public Function Stretch(ByVal anImage As Image, ByVal DesiredHeight As Short, ByVal DesiredWidth As Short) As Image
		Dim DesiredSize As New Size(DesiredWidth, DesiredHeight)
		Return Stretch(anImage, DesiredSize)
	End Function

	Public Function Stretch(ByVal anImage As Image, ByVal DesiredSize As Size) As Image
		' The Bitmap constructor scales to the exact size and ignores the aspect ratio.
		Return New Bitmap(anImage, DesiredSize.Width, DesiredSize.Height)
	End Function

	Public Function Cover(ByVal anImage As Image, ByVal DesiredHeight As Short, ByVal DesiredWidth As Short) As Image
		Dim DesiredSize As New Size(DesiredWidth, DesiredHeight)
		Return Cover(anImage, DesiredSize)
	End Function

	Public Function Cover(ByVal anImage As Image, ByVal DesiredSize As Size) As Image
		'Required because GDI+ jpg encoder would otherwise complain
		Dim Calculator As ImageScaleCalculator = New ImageScaleCalculator(anImage.Size, DesiredSize, ImageScaleCalculator.Modes.Cover)
		Dim NewImage As Bitmap = New Bitmap(DesiredSize.Width, DesiredSize.Height)
		Using G As Graphics = Graphics.FromImage(NewImage)
			G.DrawImage(anImage, Calculator.AdjustedTargetRect.Left, Calculator.AdjustedTargetRect.Top, Calculator.AdjustedTargetRect.Width, Calculator.AdjustedTargetRect.Height)
		End Using
		Return NewImage
	End Function

	Public Function Fit(ByVal anImage As Image, ByVal DesiredHeight As Short, ByVal DesiredWidth As Short) As Image
		Dim DesiredSize As New Size(DesiredWidth, DesiredHeight)
		Return Fit(anImage, DesiredSize)
	End Function

	Public Function Fit(ByVal anImage As Image, ByVal DesiredSize As Size) As Image
		'Required because GDI+ jpg encoder would otherwise complain
		Dim Calculator As ImageScaleCalculator = New ImageScaleCalculator(anImage.Size, DesiredSize, ImageScaleCalculator.Modes.Fit)
		Dim NewImage As Bitmap = New Bitmap(DesiredSize.Width, DesiredSize.Height)
		Using G As Graphics = Graphics.FromImage(NewImage)
			G.DrawImage(anImage, Calculator.AdjustedTargetRect.Left, Calculator.AdjustedTargetRect.Top, Calculator.AdjustedTargetRect.Width, Calculator.AdjustedTargetRect.Height)
		End Using
		Return NewImage
	End Function

	Public Function ReadImage(ByVal Pathname As String) As Image
		Using FileStream As New FileStream(Pathname, FileMode.Open, FileAccess.Read)
			'Important: Loading an image using the constructor keeps the file manipulator blocked
			'Therefore we need to read the image and then create a NEW bitmap
			Using OriginalImage As Image = Image.FromStream(FileStream)
				' Drawing into a rectangle in pixels keeps the copy at the source's pixel size,
				' whatever resolution the file stores.
				Dim DesiredRect As New Rectangle(0, 0, OriginalImage.Width, OriginalImage.Height)

				' The copy is always 32bpp ARGB, so indexed or 16-bit sources come back in that
				' format.
				Dim TargetImage As New Bitmap(DesiredRect.Width, DesiredRect.Height, PixelFormat.Format32bppArgb)
				Using Graphics As Graphics = Graphics.FromImage(TargetImage)
					Graphics.Clear(Color.Transparent)
					Graphics.DrawImage(OriginalImage, DesiredRect)
				End Using

				Return TargetImage
			End Using
		End Using
	End Function

	Public Function Rescale(ByVal anImage As Image, ByVal DesiredSize As Size, ByVal Mode As ImageScaleCalculator.Modes) As Image
		' Any value other than Cover or Fit, including undefined ones, falls through to Stretch.
		Select Case Mode
			Case ImageScaleCalculator.Modes.Cover
				Return Cover(anImage, DesiredSize)
			Case ImageScaleCalculator.Modes.Fit
				Return Fit(anImage, DesiredSize)
			Case Else
				Return Stretch(anImage, DesiredSize)
		End Select
	End Function

	Public Function HasTransparency(ByVal anImage As Image) As Boolean
		If anImage Is Nothing Then Return False

		'Indexed formats generally have no alpha channel, but may define a palette with Alpha information
		If (anImage.PixelFormat And PixelFormat.Indexed) = PixelFormat.Indexed Then
			' A palette with a translucent entry proves nothing by itself, because that entry may
			' be unused, so the pixels are still scanned below.
			If Not anImage.Palette.Entries.Any(Function(Entry) Entry.A < Byte.MaxValue) Then Return False
		ElseIf Not Image.IsAlphaPixelFormat(anImage.PixelFormat) Then
			Return False
		End If

		' Redrawing into 32bpp ARGB turns every source format into one layout, which lets
		' AnyPixelTransparent read four bytes per pixel.
		Using ImageCopy As Bitmap = New Bitmap(anImage.Width, anImage.Height, PixelFormat.Format32bppArgb)
			Using G As Graphics = Graphics.FromImage(ImageCopy)
				'Clearing the canvas is required to have the correct alpha
				G.Clear(Color.Transparent)
				G.DrawImage(anImage, New Rectangle(0, 0, anImage.Width, anImage.Height))
			End Using

			Return AnyPixelTransparent(ImageCopy)
		End Using
	End Function

	''' <summary>
	''' Copies one row at a time into a buffer of |Stride| bytes. A row at offset Row * Stride
	''' handles bottom-up bitmaps with a negative stride, and Finally unlocks even on an early
	''' return.
	''' </summary>
	Private Function AnyPixelTransparent(ByVal aBitmap As Bitmap) As Boolean
		Dim DesiredRect As New Rectangle(0, 0, aBitmap.Width, aBitmap.Height)
		Dim BitmapData As System.Drawing.Imaging.BitmapData = aBitmap.LockBits(DesiredRect, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)

		Try
			Dim Bytes As Byte() = New Byte(Math.Abs(BitmapData.Stride) - 1) {}
			For Row As Integer = 0 To BitmapData.Height - 1
				Runtime.InteropServices.Marshal.Copy(IntPtr.Add(BitmapData.Scan0, Row * BitmapData.Stride), Bytes, 0, Bytes.Length)
				' In memory each pixel is stored B,G,R,A, so alpha sits at offsets 3, 7, 11 and so
				' on. The limit Width*4 skips the padding bytes at the end of a row. Example:
				' width 3 checks offsets 3, 7 and 11.
				For ByteOffset As Integer = 3 To aBitmap.Width * 4 - 1 Step 4
					'Alpha channel
					If Bytes(ByteOffset) < 255 Then Return True
				Next
			Next
		Finally
			aBitmap.UnlockBits(BitmapData)
		End Try

		Return False
	End Function

	Public Function Flatten(ByVal anImage As Image, ByVal Backdrop As Color) As Image
		Dim NewImage As New Bitmap(anImage.Width, anImage.Height, PixelFormat.Format32bppArgb) 'Use a 32 BIT trueColor pixelformat! (for systems with 16 bit color)
		Using G As Graphics = Graphics.FromImage(NewImage)
			' The clear fills the canvas first, so translucent pixels blend with Backdrop, and an
			' opaque Backdrop gives an opaque result.
			G.Clear(Backdrop)
			G.DrawImage(anImage, New Rectangle(0, 0, anImage.Width, anImage.Height))
		End Using
		Return NewImage
	End Function

	Public Function Flatten(ByVal anImage As Image, ByVal Backdrop As Image, Optional ByVal Mode As ImageScaleCalculator.Modes = ImageScaleCalculator.Modes.Cover) As Image
		Dim DesiredRect As New Rectangle(0, 0, anImage.Width, anImage.Height)
		Dim NewImage As New Bitmap(DesiredRect.Width, DesiredRect.Height, PixelFormat.Format32bppArgb) 'Use a 32 BIT trueColor pixelformat! (for systems with 16 bit color)
		Using G As Graphics = Graphics.FromImage(NewImage)
			' The backdrop is rescaled to the foreground's size, by Cover unless another mode is
			' passed. The temporary copy is disposed before the foreground is alpha-blended on
			' top.
			Using ScaledBackdrop As Image = SuperImages.Rescale(Backdrop, DesiredRect.Size, Mode)
				G.DrawImage(ScaledBackdrop, DesiredRect)
			End Using

			G.DrawImage(anImage, DesiredRect)
		End Using
		Return NewImage
	End Function

	Public Sub SaveAsIcon(ByVal anImage As Image, ByVal TargetPathname As String)
		' GDI+ has no icon encoder (it writes PNG bytes), so the icon is written by IconStreamWriter.
		Using Writer As New IconStreamWriter(TargetPathname), Copy As New Bitmap(anImage)
			' Add must come before Write, and the Bitmap copy gives the writer a Bitmap whatever
			' Image subtype was passed.
			Writer.Add(Copy) : Writer.Write()
		End Using
	End Sub

	''' <summary>
	''' Scales to fit within NewWidth by NewHeight, or stretches to it, and optionally copies the
	''' image properties before saving. The output is always JPEG-encoded, whatever the target's
	''' extension.
	''' </summary>
	Public Sub CopyResized(ByVal aFile As IO.FileInfo, ByVal TargetPath As String, ByVal NewHeight As Short, ByVal NewWidth As Short, Optional ByVal RetainProperties As Boolean = True, Optional ByVal Stretch As Boolean = False)
		Dim FullPath = aFile.FullName
		' Image.FromFile keeps the source file locked until the End Using below, so TargetPath must
		' differ from the source.
		Using ThumbImage = Image.FromFile(FullPath), ScaledImage As Image = ScaleImage(ThumbImage, NewHeight, NewWidth, Stretch)
			If RetainProperties Then
				Dim SourceProperties As New ImageProperties(ThumbImage)
				Dim TargetProperties As New ImageProperties(ScaledImage)
				' This must run before Save, or the copied properties would not reach the written
				' file.
				SourceProperties.CloneTo(TargetProperties)
			End If
			' Replace acts on every ".jpeg" in the path, not only on the extension.
			ScaledImage.Save(TargetPath.Replace(".jpeg", ".jpg"), ImageFormat.Jpeg)
		End Using
	End Sub

	Public Function ScaleImage(ByVal OldImage As Image, ByVal TargetHeight As Integer, ByVal TargetWidth As Integer, Optional ByVal Stretch As Boolean = False) As Image
		' Stretch takes the target size as it is; otherwise the ratio is kept.
		If Stretch Then Return New Bitmap(OldImage, TargetWidth, TargetHeight)
		Dim NewHeight As Integer = TargetHeight
		' Width is first derived from the target height, and the width limit is applied only if
		' that result is too wide. Example: 400x200 into 100x100 gives 200 wide, which is too
		' wide, so the size becomes 100x50. Smaller images are enlarged as well.
		Dim NewWidth As Integer = CInt(NewHeight / OldImage.Height * OldImage.Width)

		If NewWidth > TargetWidth Then
			NewWidth = TargetWidth
			NewHeight = CInt(NewWidth / OldImage.Width * OldImage.Height)
		End If

		Return New Bitmap(OldImage, NewWidth, NewHeight)
	End Function
End Module

'"The size of an image is specified generally by length (in the horizontal or width dimension) x breadth, all in pixels."

Public Class ImageScaleCalculator
	Public SourceSize As Size
	Public TargetSize As Size
	''' <summary>
	''' The constructor always assigns Mode, so an instance made with the default arguments ends up
	''' with Stretch, not this initial value.
	''' </summary>
	Public Mode As Modes = Modes.Fit

	Public Sub New(Optional ByVal aSourceSize As Size = Nothing, Optional ByVal aTargetSize As Size = Nothing, Optional ByVal aMode As Modes = Modes.Stretch)
		Me.SourceSize = aSourceSize 'LazyCode for Optional Arguments...
		Me.TargetSize = aTargetSize
		Me.Mode = aMode
	End Sub

	''' <summary>
	''' Fit takes the smaller ratio so that both sides fit, and any other mode takes the larger so
	''' that both sides are covered. A zero source dimension makes the Double division give Infinity
	''' or NaN.
	''' </summary>
	Private ReadOnly Property Ratio() As Double
		Get
			Dim RatioX As Double = TargetSize.Width / SourceSize.Width
			Dim RatioY As Double = TargetSize.Height / SourceSize.Height

			'Using MIN Function SourceSize will be fit in Target
			'Using Max Function SourceSize will Cover complete Target
			If Mode = Modes.Fit Then
				Return Math.Min(RatioX, RatioY)
			Else
				Return Math.Max(RatioX, RatioY)
			End If
		End Get
	End Property

	Public ReadOnly Property AdjustedTargetRect() As Rectangle
		Get
			Select Case Mode
				Case Modes.Stretch
					Return New Rectangle(0, 0, TargetSize.Width, TargetSize.Height)
				Case Modes.Cover, Modes.Fit
					Dim Height As Integer = CInt(SourceSize.Height * Ratio)
					Dim Width As Integer = CInt(SourceSize.Width * Ratio)
					' Centring uses the unrounded scaled size, so Left and Top are negative in
					' Cover mode when the image overflows the target.
					Dim Left As Integer = CInt((TargetSize.Width - SourceSize.Width * Ratio) / 2)
					Dim Top As Integer = CInt((TargetSize.Height - SourceSize.Height * Ratio) / 2)
					Return New Rectangle(Left, Top, Width, Height)
			End Select
			' Reached only for Mode values outside the enum, and it returns an empty Rectangle.
			Return Nothing
		End Get
	End Property

	Public Enum Modes As Integer
		Stretch = 0
		Cover = 1
		Fit = 2
	End Enum
End Class
