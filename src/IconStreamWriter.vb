Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Writes <see cref="Bitmap"/> images to an ICO file, encoding each
''' image as PNG when ≥ 128 px wide and as raw 32-bpp DIB otherwise.
''' </summary>
Public Class IconStreamWriter : Inherits BinaryWriter

    Private Const PngThreshold As Integer = 128
    Private Const DirEntrySize As Integer = 16
    Private Const HeaderSize As Integer = 6

    Public Images As List(Of Bitmap)

    ''' <summary>Target .ico file.</summary>
    Public Sub New(ByVal aPathname As String)
        MyBase.New(New FileStream(aPathname, FileMode.Create, FileAccess.Write))
        Images = New List(Of Bitmap)
    End Sub

    ''' <summary>Add an image to the icon.</summary>
    Public Sub Add(ByVal anImage As Bitmap)
        Images.Add(anImage)
    End Sub

    ''' <summary>Encode every added image and write the complete ICO file.</summary>
    Public Sub Write()
        Dim Blobs As New List(Of Byte())
        For Each Image As Bitmap In Images
            ' Every image is encoded before anything is written, because each directory entry
            ' needs its blob's length and offset.
            Blobs.Add(If(Image.Width >= PngThreshold, EncodeAsPng(Image), EncodeAsDib(Image)))
        Next
        'ICO file header
        MyBase.Write(CShort(0))            'Reserved
        MyBase.Write(CShort(1))            'Type = 1 (icon)
        MyBase.Write(CShort(Images.Count)) 'Image count
        'Directory entries
        Dim Offset As Integer = HeaderSize + Images.Count * DirEntrySize
        For i As Integer = 0 To Images.Count - 1
            Dim Image As Bitmap = Images(i)
            ' Sizes are stored in one byte, so 256 wraps to 0, which the ICO format reads as
            ' 256.
            MyBase.Write(CByte(Image.Width Mod 256))   'Width
            MyBase.Write(CByte(Image.Height Mod 256))  'Height
            MyBase.Write(CByte(0))                     'Color count
            MyBase.Write(CByte(0))                     'Reserved
            MyBase.Write(CShort(1))                    'Color planes
            MyBase.Write(CShort(32))                   '32 bits per pixel
            MyBase.Write(Blobs(i).Length)              'Image data size
            MyBase.Write(Offset)                       'Image data offset
            Offset += Blobs(i).Length
        Next
        'Image data
        For Each Blob As Byte() In Blobs : MyBase.Write(Blob) : Next
        ' This only flushes, so the file stays open until the writer is disposed.
        MyBase.Flush()
    End Sub

    Private Function EncodeAsPng(ByVal Image As Bitmap) As Byte()
        Using Stream As New MemoryStream()
            Image.Save(Stream, ImageFormat.Png)
            Return Stream.ToArray()
        End Using
    End Function

    Private Function EncodeAsDib(ByVal Image As Bitmap) As Byte()
        Dim Width As Integer = Image.Width
        Dim Height As Integer = Image.Height
        Dim RowSize As Integer = Width * 4 'Bytes per row (32-bpp ARGB)
        Dim ImageSize As Integer = RowSize * Height
        ' For a 48 px wide image this is ((48+31)\32)*4 = 8 bytes per mask row.
        Dim MaskStride As Integer = ((Width + 31) \ 32) * 4 '1-bpp rows are 4-byte aligned
        Dim MaskSize As Integer = MaskStride * Height
        Using Stream As New MemoryStream()
            'BITMAPINFOHEADER — height is doubled to cover both the XOR bitmap and the AND mask
            Using Writer As New BinaryWriter(Stream, Encoding.UTF8, True)
                Writer.Write(40) 'Header size
                Writer.Write(Width) 'Width
                Writer.Write(Height * 2) 'Height (XOR + AND)
                Writer.Write(CShort(1)) 'Planes
                Writer.Write(CShort(32)) 'Bits per pixel
                Writer.Write(0) 'Compression (BI_RGB)
                Writer.Write(ImageSize + MaskSize) 'Total image size
                Writer.Write(0) 'X pixels per meter
                Writer.Write(0) 'Y pixels per meter
                Writer.Write(0) 'Colors used
                Writer.Write(0) 'Important colors
            End Using
            'XOR bitmap (bottom-up)
            Dim Pixels(ImageSize - 1) As Byte
            Dim BmpData As BitmapData = Image.LockBits(New Rectangle(0, 0, Width, Height),
                                                       ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Try
                For y As Integer = 0 To Height - 1
                    ' DIB rows run bottom-up, so output row y takes source row Height-1-y.
                    ' Source rows step by Stride, which may include padding, while output rows
                    ' are packed at RowSize.
                    Dim SourceRow As IntPtr = IntPtr.Add(BmpData.Scan0, (Height - 1 - y) * BmpData.Stride)
                    Marshal.Copy(SourceRow, Pixels, y * RowSize, RowSize)
                Next
            Finally
                ' Unlocking in Finally keeps the bitmap usable if the copy throws.
                Image.UnlockBits(BmpData)
            End Try
            Stream.Write(Pixels, 0, Pixels.Length)
            'AND mask (all zeros = all pixels opaque)
            Dim Mask(MaskSize - 1) As Byte
            Stream.Write(Mask, 0, Mask.Length)
            Return Stream.ToArray()
        End Using
    End Function

End Class
