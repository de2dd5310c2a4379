Imports System.Drawing.Imaging

''' <summary>
''' The property items of a picture (EXIF and the like), to carry them over to another picture,
''' such as a resized copy.
''' </summary>
Public Class ImageProperties
	Private ReadOnly Picture As Image

	Public Sub New(ByVal anImage As Image)
		Picture = anImage
	End Sub

	''' <summary>
	''' Sets every property item of this picture on the other one. An item the other can't hold
	''' (libgdiplus takes none on an in-memory bitmap) is left out.
	''' </summary>
	Public Sub CloneTo(ByVal Other As ImageProperties)
		For Each Item As PropertyItem In Picture.PropertyItems
			Try
				Other.Picture.SetPropertyItem(Item)
			Catch ex As NotSupportedException
			Catch ex As ArgumentException
			End Try
		Next
	End Sub
End Class
