' Loads an image from a path with System.Drawing, changes it by resizing, thumbnailing, cropping,
' re-encoding, rotating or flipping, and writes the result to a destination path. Every public
' method follows the same path: load the source, build the new image, then save it. JPEG sources
' are saved through the JPEG encoder with a quality setting, and other formats are saved in their
' own raw format. Load and save failures are turned into a plain Exception through ThrowError.
' Each method disposes every image and Graphics it creates before it returns, so nothing is held
' between calls.
Imports System.drawing.imaging
Imports System.drawing
Imports System.IO
Imports System.drawing.drawing2d

Namespace [Lib]
	Friend Class KtImageUtil

		''' <summary>
		''' JPEG quality used by Resize, Crop, Rotate and Flip. AdjustQuality takes its quality from
		''' the caller instead.
		''' </summary>
		Private Shared JPG_IMAGE_QUALITY_FOR_SAVE As Integer = 80
		''' <summary>
		''' JPEG quality used only by Thumbnail, a little lower than the full-image setting.
		''' </summary>
		Private Shared JPG_THUMBNAIL_QUALITY_FOR_SAVE As Integer = 75

		''' <summary>
		''' Callers never see the underlying exception, only a plain Exception whose message is one
		''' of two codes, ErrorLoadingImage or ErrorSavingImage.
		''' </summary>
		Private Shared Sub ThrowError(ByVal msg As String)
			throw New Exception(msg)
		End Sub

		''' <summary>
		''' Returns a two-element array with width at index 0 and height at index 1. The image is
		''' disposed before returning, so the file handle is released.
		''' </summary>
		Public Shared Function ImageSize(ByVal source As String) As Integer()
			Dim src As System.Drawing.Image = Nothing
			Try
				src = System.Drawing.Image.FromFile(source, True)
			Catch ex As Exception
				ThrowError("ErrorLoadingImage")
			End Try
			Dim sz() As Integer = New Integer() {src.Width, src.Height}
			src.Dispose()
			Return sz
		End Function

		' newWidth or newHeight can be 0
		Public Shared Sub Resize(ByVal source As String, ByVal destination As String, ByVal newWidth As Integer, ByVal newHeight As Integer, ByVal keep As Boolean)
			Dim src As System.Drawing.Image = Nothing
			Try
				src = System.Drawing.Image.FromFile(source, True)
			Catch ex As Exception
				ThrowError("ErrorLoadingImage")
			End Try
			Dim oldWidth As Integer = src.Width
			Dim oldHeight As Integer = src.Height

			' This early-copy branch runs only when keep is set, both targets are non-zero, and
			' the image is strictly smaller in both directions. For example, 300x200 against
			' 400x400 is copied unchanged. If either target is 0 the image always goes through the
			' resize path below.
			If keep And Not newWidth = 0 And oldWidth < newWidth And Not newHeight = 0 And oldHeight < newHeight Then
				' The image is smaller than new dimensions so nothing is done (only copy if new path is different)	
				src.Dispose()
				' The paths are compared case-insensitively, so a source and destination that
				' differ only in letter case count as the same file and nothing is copied.
				If (Not (source.ToLower() = destination.ToLower())) Then
					Try
						File.Copy(source, destination, True)
					Catch ex As Exception
						ThrowError("ErrorSavingImage")
					End Try
				End If
				Return
			End If

			Dim resWidth As Integer
			Dim resHeight As Integer

			If keep Then
				If Not newWidth = 0 And Not newHeight = 0 Then
					Dim ratioX As Double
					Dim ratioY As Double
					' Use whichever multiplier is smaller
					ratioX = oldWidth / newWidth
					ratioY = oldHeight / newHeight
					' The code divides by the larger ratio so the result fits inside the box. For
					' example, 800x600 into 400x400 gives ratioX 2 and ratioY 1.5, so the result
					' is 400x300. For 600x800 into 400x400, ratioX 1.5 is below ratioY 2, so the
					' result is 300x400.
					If ratioX < ratioY Then
						' CType rounds the Double to the nearest Integer, with halves going to the
						' even number, rather than truncating.
						resWidth = CType(oldWidth / ratioY, Integer)
						resHeight = newHeight
					Else
						resWidth = newWidth
						resHeight = CType(oldHeight / ratioX, Integer)
					End If
				ElseIf Not newWidth = 0 Then
					Dim ratio As Double
					ratio = oldWidth / newWidth
					resWidth = newWidth
					resHeight = CType(oldHeight / ratio, Integer)
				ElseIf Not newHeight = 0 Then
					Dim ratio As Double
					ratio = oldHeight / newHeight
					resHeight = newHeight
					resWidth = CType(oldWidth / ratio, Integer)
				Else
					resWidth = oldWidth
					resHeight = oldHeight
				End If
			Else
				' With keep off, the requested size is used as given, so the aspect ratio may
				' change. A 0 here becomes 1 pixel in the checks just below.
				resWidth = newWidth
				resHeight = newHeight
			End If
			' These checks keep the Bitmap constructor from getting a zero size, for example when
			' a very wide image is scaled to a small height.
			If resWidth < 1 Then
				resWidth = 1
			End If
			If resHeight < 1 Then
				resHeight = 1
			End If
			Dim resized As Bitmap = New Bitmap(resWidth, resHeight, src.PixelFormat)

			Dim g As Graphics = Graphics.FromImage(resized)
			g.CompositingQuality = CompositingQuality.HighQuality
			g.PixelOffsetMode = PixelOffsetMode.HighQuality
			g.SmoothingMode = SmoothingMode.AntiAlias
			g.InterpolationMode = InterpolationMode.HighQualityBicubic
			g.DrawImage(src, New Rectangle(0, 0, resWidth, resHeight))
			g.Dispose()
			' The format must be read before src is disposed on the next line. Disposing src first
			' also releases the source file, so the destination may be the same path as the
			' source.
			Dim fmt As ImageFormat = src.RawFormat
			src.Dispose()
			Try
				If fmt.Equals(ImageFormat.Jpeg) Then
					Dim ps As New EncoderParameters(1)
					ps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, JPG_IMAGE_QUALITY_FOR_SAVE)
					Dim encoder As ImageCodecInfo = GetEncoderInfo("image/jpeg")
					resized.Save(destination, encoder, ps)
				Else
					resized.Save(destination, fmt)
				End If
			Catch ex As Exception
				ThrowError("ErrorSavingImage")
			Finally
				resized.Dispose()
			End Try
		End Sub

		' newWidth or newHeight can be 0
		Public Shared Sub Thumbnail(ByVal source As String, ByVal destination As String, ByVal newWidth As Integer, ByVal newHeight As Integer, ByVal keep As Boolean)
			Dim src As System.Drawing.Image = Nothing
			Try
				src = System.Drawing.Image.FromFile(source, True)
			Catch ex As Exception
				ThrowError("ErrorLoadingImage")
			End Try
			Dim oldWidth As Integer = src.Width
			Dim oldHeight As Integer = src.Height
			If keep And Not newWidth = 0 And oldWidth < newWidth And Not newHeight = 0 And oldHeight < newHeight Then
				' The image is smaller than new dimensions so nothing is done (only copy if new path is different)
				src.Dispose()	
				If (Not (source.ToLower() = destination.ToLower())) Then
					Try
						File.Copy(source, destination, True)
					Catch ex As Exception
						ThrowError("ErrorSavingImage")
					End Try
				End If
				Return
			End If

			Dim resWidth As Integer
			Dim resHeight As Integer

			If keep Then
				If Not newWidth = 0 And Not newHeight = 0 Then
					Dim ratioX As Double
					Dim ratioY As Double
					' Use whichever multiplier is smaller
					ratioX = oldWidth / newWidth
					ratioY = oldHeight / newHeight
					If ratioX < ratioY Then
						resWidth = CType(oldWidth / ratioY, Integer)
						resHeight = newHeight
					Else
						resWidth = newWidth
						resHeight = CType(oldHeight / ratioX, Integer)
					End If
				ElseIf Not newWidth = 0 Then
					Dim ratio As Double
					ratio = oldWidth / newWidth
					resWidth = newWidth
					resHeight = CType(oldHeight / ratio, Integer)
				ElseIf Not newHeight = 0 Then
					Dim ratio As Double
					ratio = oldHeight / newHeight
					resHeight = newHeight
					resWidth = CType(oldWidth / ratio, Integer)
				Else
					resWidth = oldWidth
					resHeight = oldHeight
				End If
			Else
				resWidth = newWidth
				resHeight = newHeight
			End If

			If resWidth < 1 Then
				resWidth = 1
			End If
			If resHeight < 1 Then
				resHeight = 1
			End If
			'	windows.forms - no way to resize jpg-s without colormap distortions						
			' GDI+ can't draw on an indexed bitmap (GIF, palette PNG), so those are drawn in 32bpp ARGB.
			Dim pixels As PixelFormat = src.PixelFormat
			' This tests only the Indexed flag bit of the pixel format, which is set for any
			' palette format whatever its bit depth.
			If (pixels And PixelFormat.Indexed) = PixelFormat.Indexed Then
				pixels = PixelFormat.Format32bppArgb
			End If
			Dim resized As Bitmap = New Bitmap(resWidth, resHeight, pixels)
			Dim g As Graphics = Graphics.FromImage(resized)
			g.CompositingQuality = CompositingQuality.HighQuality
			g.PixelOffsetMode = PixelOffsetMode.HighQuality
			g.SmoothingMode = SmoothingMode.AntiAlias
			g.InterpolationMode = InterpolationMode.HighQualityBicubic
			g.DrawImage(src, New Rectangle(0, 0, resWidth, resHeight))
			g.Dispose()
			' As in Resize, the format is read before disposal, and the source file is released
			' before the save.
			Dim fmt As ImageFormat = src.RawFormat
			src.Dispose()
			Try
				If fmt.Equals(ImageFormat.Jpeg) Then
					Dim ps As New EncoderParameters(1)
					ps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, JPG_THUMBNAIL_QUALITY_FOR_SAVE)
					Dim encoder As ImageCodecInfo = GetEncoderInfo("image/jpeg")
					resized.Save(destination, encoder, ps)
				Else
					resized.Save(destination, fmt)
				End If
			Catch ex As Exception
				ThrowError("ErrorSavingImage")
			Finally
				resized.Dispose()
			End Try
		End Sub

		Public Shared Sub Crop(ByVal source As String, ByVal destination As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
			Dim src As System.Drawing.Image = Nothing
			Try
				src = System.Drawing.Image.FromFile(source, True)
			Catch ex As Exception
				ThrowError("ErrorLoadingImage")
			End Try
			Dim fmt As ImageFormat = src.RawFormat
			' The copy into a new Bitmap lets src be disposed, which releases the file before
			' saving, while bmp still holds the pixels.
			Dim bmp As New Bitmap(src)
			src.Dispose()
			' The rectangle is used as given, with no clamping to the image bounds.
			Dim cropRect As New Rectangle(x, y, width, height)
			Dim target As New Bitmap(cropRect.Width, cropRect.Height, bmp.PixelFormat)
			Dim rec As New Rectangle(0, 0, width, height)
			Dim g As Graphics = Graphics.FromImage(target)
			g.CompositingQuality = CompositingQuality.HighQuality
			g.PixelOffsetMode = PixelOffsetMode.HighQuality
			g.SmoothingMode = SmoothingMode.AntiAlias
			g.InterpolationMode = InterpolationMode.HighQualityBicubic
			' Copies the source region starting at (x, y) onto the target at (0, 0) at the same
			' size, so no scaling takes place.
			g.DrawImage(bmp, rec, cropRect.X, cropRect.Y, cropRect.Width, cropRect.Height, GraphicsUnit.Pixel)
			g.Dispose()
			bmp.Dispose()
			Try
				If fmt.Equals(ImageFormat.Jpeg) Then
					Dim ps As New EncoderParameters(1)
					ps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, JPG_IMAGE_QUALITY_FOR_SAVE)
					Dim encoder As ImageCodecInfo = GetEncoderInfo("image/jpeg")
					target.Save(destination, encoder, ps)
				Else
					target.Save(destination, fmt)
				End If
			Catch ex As Exception
				ThrowError("ErrorSavingImage")
			Finally
				target.Dispose()
			End Try
		End Sub


		''' <summary>
		''' Re-encodes a JPEG at the caller's quality. For any other format, src is just disposed
		''' and nothing is written to the destination.
		''' </summary>
		Public Shared Sub AdjustQuality(ByVal source As String, ByVal destination As String, ByVal quality As Integer)
			Dim src As System.Drawing.Image = Nothing
			Try
				src = System.Drawing.Image.FromFile(source, True)
			Catch ex As Exception
				ThrowError("ErrorLoadingImage")
			End Try
			Dim fmt As ImageFormat = src.RawFormat
			If fmt.Equals(ImageFormat.Jpeg) Then
				' Corrupts the GIF file, so we use JPEG only
				Dim target As New Bitmap(src)
				src.Dispose()
				Try
					Dim ps As New EncoderParameters(1)
					ps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, quality)
					Dim encoder As ImageCodecInfo = GetEncoderInfo("image/jpeg")
					target.Save(destination, encoder, ps)
				Catch ex As Exception
					ThrowError("ErrorSavingImage")
				Finally
					target.Dispose()
				End Try
			Else
				src.Dispose()
			End If
		End Sub
		
		' rotate degree must be 0, 90, 180, 270
		Public Shared Sub Rotate(ByVal source As String, ByVal destination As String, ByVal degree As Integer)
			Dim src As System.Drawing.Image = Nothing
			Try
				' Read from a copy in memory, so the file is released and destination may be the
				' source path.
				src = System.Drawing.Image.FromStream(New MemoryStream(File.ReadAllBytes(source)), True)
			Catch ex As Exception
				ThrowError("ErrorLoadingImage")
			End Try
			Dim fmt As ImageFormat = src.RawFormat
			' Any degree value other than 90, 180 or 270, including 0, leaves the image unrotated,
			' but it is still saved again, so a JPEG is re-encoded at quality 80.
			Select Case degree
				Case 90
					src.RotateFlip(RotateFlipType.Rotate90FlipNone)
				Case 180
					src.RotateFlip(RotateFlipType.Rotate180FlipNone)
				Case 270
					src.RotateFlip(RotateFlipType.Rotate270FlipNone)
			End Select
			If fmt.Equals(ImageFormat.Jpeg) Then
				Try
					Dim ps As New EncoderParameters(1)
					ps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, JPG_IMAGE_QUALITY_FOR_SAVE)
					Dim encoder As ImageCodecInfo = GetEncoderInfo("image/jpeg")
					src.Save(destination, encoder, ps)
				Catch ex As Exception
					ThrowError("ErrorSavingImage")
				Finally
					src.Dispose()
				End Try
			Else
				Try
					' Non-JPEG images are saved with no encoder parameters.
					src.Save(destination)
				Catch ex As Exception
					ThrowError("ErrorSavingImage")
				Finally
					src.Dispose()
				End Try
			End If
		End Sub

		Public Shared Sub Flip(ByVal source As String, ByVal destination As String, ByVal direction As String)
			Dim src As System.Drawing.Image = Nothing
			Try
				' Read from a copy in memory, so the file is released and destination may be the
				' source path.
				src = System.Drawing.Image.FromStream(New MemoryStream(File.ReadAllBytes(source)), True)
			Catch ex As Exception
				ThrowError("ErrorLoadingImage")
			End Try
			Dim fmt As ImageFormat = src.RawFormat
			' The match is case-insensitive. Any value other than "horizontal" flips vertically.
			If LCase(direction) = "horizontal" Then
				src.RotateFlip(RotateFlipType.RotateNoneFlipX)
			Else
				src.RotateFlip(RotateFlipType.RotateNoneFlipY)
			End If
			If fmt.Equals(ImageFormat.Jpeg) Then
				Try
					Dim ps As New EncoderParameters(1)
					ps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, JPG_IMAGE_QUALITY_FOR_SAVE)
					Dim encoder As ImageCodecInfo = GetEncoderInfo("image/jpeg")
					src.Save(destination, encoder, ps)
				Catch ex As Exception
					ThrowError("ErrorSavingImage")
				Finally
					src.Dispose()
				End Try
			Else
				Try
					src.Save(destination)
				Catch ex As Exception
					ThrowError("ErrorSavingImage")
				Finally
					src.Dispose()
				End Try
			End If
		End Sub

		''' <summary>
		''' Scans the installed GDI+ encoders in order and returns the first one whose MimeType
		''' equals the argument exactly.
		''' </summary>
		Private Shared Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo
			Dim j As Integer
			Dim encoders() As ImageCodecInfo
			encoders = ImageCodecInfo.GetImageEncoders()
			For j = 0 To encoders.Length
				If encoders(j).MimeType = mimeType Then
					Return encoders(j)
				End If
			Next j
			Return Nothing
		End Function
	End Class
End Namespace
