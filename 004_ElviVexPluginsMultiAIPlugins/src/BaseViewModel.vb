' Static helpers that convert images between GDI+ Bitmaps, WPF BitmapSources, encoded bytes and
' Base64 text, plus helpers that resize and crop. The Bitmap-to-WPF converters pass through an
' in-memory PNG and load it fully with the OnLoad cache option, so the stream can be closed, then
' freeze the result. Some helpers catch and log errors and return Nothing, while others let
' exceptions reach the caller. Two of them dispose the Bitmap they are given.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Public Class BaseViewModel
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Takes ownership of its argument: the caller's Bitmap is disposed once copied and must not be
    ''' used again. Any failure is logged and the method returns Nothing.
    ''' </summary>
    Public Shared Function BitmapToImageSource(bitmap As Bitmap) As BitmapImage
        If bitmap Is Nothing Then
            Return Nothing
        End If

        Try


            Dim bi As BitmapImage = Nothing
            Using memory As New MemoryStream()
                Using bmp As New Bitmap(bitmap)
                    ' Only the copy is needed from here on. Setting the parameter to Nothing
                    ' changes this method's variable, not the caller's.
                    bitmap.Dispose()
                    bitmap = Nothing
                    bmp.Save(memory, System.Drawing.Imaging.ImageFormat.Png)
                    ' Rewinds the stream after saving so the decoder reads the PNG from its first
                    ' byte.
                    memory.Position = 0
                    bi = New BitmapImage()
                    bi.BeginInit()
                    bi.StreamSource = memory
                    ' OnLoad decodes everything during EndInit, which is why the stream can be
                    ' disposed when the Using blocks end.
                    bi.CacheOption = BitmapCacheOption.OnLoad
                    bi.EndInit()
                End Using
            End Using

            ' A frozen image is read-only and can be used from threads other than the one that
            ' created it.
            bi.Freeze()
            Return bi
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Encode returns Nothing for formats other than PNG, GIF, BMP and JPEG, and
    ''' Convert.ToBase64String then throws ArgumentNullException.
    ''' </summary>
    Public Shared Function ToBase64String(bmp As BitmapImage, imageFormat As ImageFormat) As String
        Return Convert.ToBase64String(Encode(bmp, imageFormat))
    End Function
    Public Shared Function ConvertByteDataToBase64String(ByVal data As Byte()) As String
        Return Convert.ToBase64String(data)
    End Function

    ''' <summary>
    ''' Converts image data in Base 64 to an image.
    ''' </summary>
    ''' <param name="base64">The image data in Base 64 string.</param>
    ''' <returns>The image if the image data is valid; otherwise, Nothing.</returns>
    Public Shared Function Base64ToImage(ByVal base64 As String) As System.Windows.Media.Imaging.BitmapSource
        ' Rejects empty or invalid text before decoding, so bad input returns Nothing without
        ' going through the catch. Decoding at a height of 100 pixels keeps the aspect ratio, so
        ' the width scales to match.
        If String.IsNullOrEmpty(base64) OrElse (Not Utilities.ValidBase64String(base64)) Then
            Return Nothing
        End If
        Try

            Dim data() As Byte = Convert.FromBase64String(base64)


            Dim bi As BitmapImage = Nothing
            Using dataStream As New MemoryStream(data)
                bi = New BitmapImage()
                bi.BeginInit()
                bi.StreamSource = dataStream
                bi.CacheOption = BitmapCacheOption.OnLoad
                bi.DecodePixelHeight = 100
                bi.EndInit()
            End Using

            bi.Freeze()
            Return bi
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Decodes at full size and does not freeze the result, so the image stays tied to the calling
    ''' thread. A null or undecodable array is logged and returns Nothing. The forced collections
    ''' afterwards block the caller until pending finalizers have run.
    ''' </summary>
    Public Shared Function ByteArrayToImage(bytes As Byte()) As BitmapSource
        Dim bi As BitmapImage = Nothing
        Try
            Using memorystream As New MemoryStream(bytes)
                bi = New BitmapImage()
                bi.BeginInit()
                bi.StreamSource = memorystream
                bi.CacheOption = BitmapCacheOption.OnLoad
                bi.EndInit()
            End Using
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)

            bi = Nothing
        End Try
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        Return bi
    End Function

    ''' <summary>
    ''' Works like BitmapToImageSource, but decodes at a height of 100 pixels and has no error
    ''' handling, so exceptions reach the caller. The argument is still disposed. Example: a 400×200
    ''' bitmap becomes 200×100.
    ''' </summary>
    Public Shared Function BitmapToImageSourceResize(bitmap As Bitmap) As BitmapImage
        If bitmap Is Nothing Then
            Return Nothing
        End If
        Dim bi As BitmapImage = Nothing
        Using memory As New MemoryStream()
            Using bmp As New Bitmap(bitmap)
                bitmap.Dispose()
                bitmap = Nothing
                bmp.Save(memory, System.Drawing.Imaging.ImageFormat.Png)
                memory.Position = 0
                bi = New BitmapImage()
                bi.BeginInit()
                bi.StreamSource = memory
                bi.CacheOption = BitmapCacheOption.OnLoad
                bi.DecodePixelHeight = 100
                bi.EndInit()
            End Using
        End Using

        bi.Freeze()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        Return bi
    End Function
    Friend Shared Function Encode(bitmapImage As BitmapImage, format As ImageFormat) As Byte()
        Dim thisByte As Byte() = Nothing
        Dim encoder As BitmapEncoder = Nothing
        ' The encoder is chosen by the format's Guid. Any other format leaves encoder as Nothing,
        ' and the method then returns Nothing.
        Select Case format.Guid
            Case ImageFormat.Png.Guid
                encoder = New PngBitmapEncoder()
                Exit Select
            Case ImageFormat.Gif.Guid
                encoder = New GifBitmapEncoder()
                Exit Select
            Case ImageFormat.Bmp.Guid
                encoder = New BmpBitmapEncoder()
                Exit Select
            Case ImageFormat.Jpeg.Guid
                encoder = New JpegBitmapEncoder()
                Exit Select
        End Select

        If encoder IsNot Nothing Then
            encoder.Frames.Add(BitmapFrame.Create(bitmapImage))
            Using stream As New MemoryStream()
                encoder.Save(stream)
                stream.Seek(0, SeekOrigin.Begin)
                thisByte = stream.ToArray()
            End Using
        End If

        Return thisByte
    End Function

    Public Shared Function BitmapFromSource(source As BitmapSource) As Bitmap
        Dim bmp As Bitmap

        ' Copies raw pixels straight into a 32-bit premultiplied ARGB buffer without converting
        ' them, so the source must already use a matching 32-bit layout. Int32Rect.Empty copies
        ' the whole source. The caller owns the returned Bitmap and must dispose it.
        bmp = New Bitmap(source.PixelWidth, source.PixelHeight, Imaging.PixelFormat.Format32bppPArgb)
        Dim data As BitmapData = bmp.LockBits(New Rectangle(System.Drawing.Point.Empty, bmp.Size), ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppPArgb)
        source.CopyPixels(Int32Rect.Empty, data.Scan0, data.Height * data.Stride, data.Stride)
        bmp.UnlockBits(data)

        Return bmp
    End Function
    ''' <summary>
    ''' A copy of the image drawn at the given size, e.g. to fit a preview canvas; the aspect
    ''' ratio is not kept.
    ''' </summary>
    Public Shared Function ResizeImage(image As System.Drawing.Image, size As System.Drawing.Size) As System.Drawing.Image
        Return New Bitmap(image, size)
    End Function
    Public Shared Function ConvertBitmapToBase64(bmp As Bitmap) As String
        Using outStream As New MemoryStream()
            ' Always encodes as JPEG, so any transparency is lost.
            bmp.Save(outStream, System.Drawing.Imaging.ImageFormat.Jpeg)
            Return Convert.ToBase64String(outStream.ToArray())
        End Using
    End Function
    Public Shared Function CropImage(imageSource As Bitmap, xCoordinate As Integer, yCoordinate As Integer, width As Integer, height As Integer) As String
        ' Copies the given rectangle of the source at 1:1 scale into a new bitmap of the same
        ' size. Example: (10, 20, 100, 50) yields a 100×50 image of source pixels x 10–109 and y
        ' 20–69.
        Dim sourceRectangle = New Rectangle(xCoordinate, yCoordinate, width, height) 'Create Rectangle, defining boundaries of the crop
        Using bitMapTarget As Bitmap = New Bitmap(sourceRectangle.Width, sourceRectangle.Height) 'Create new Bitmap, used as a target for the cropped image
            Using targetGraphics = Graphics.FromImage(bitMapTarget) 'Cropping image
                targetGraphics.DrawImage(imageSource, New Rectangle(0, 0, bitMapTarget.Width, bitMapTarget.Height), sourceRectangle, GraphicsUnit.Pixel)
            End Using
            Return ConvertBitmapToBase64(bitMapTarget) 'Return cropped image as Base 64 string
        End Using
    End Function
    Public Shared Function GetThumnailImageByKey(ByVal thumnail_key As String) As BitmapSource
        Return Base64ToImage(String.Empty)
    End Function
    ''' <summary>
    ''' Stride is the width times bytes per pixel, rounded up. Example: 100 pixels wide at 32
    ''' bits gives 400 bytes per row. The pixels are copied out of the unmanaged buffer, so that
    ''' memory is freed before returning. The pixel format is fixed at 32 bits.
    ''' </summary>
    Public Shared Function ConvertToBitmap(ByVal bitmapSource As BitmapSource) As Bitmap
        ' Get width and height, both needed for Bitmap constructor.
        Dim width As Integer = bitmapSource.PixelWidth
        Dim height As Integer = bitmapSource.PixelHeight

        ' Calculate bytes per row and total bytes.
        Dim stride As Double = width * ((bitmapSource.Format.BitsPerPixel + 7) \ 8)

        ' Marshal pixel bytes to unmanaged object.
        Dim pointer As IntPtr = Marshal.AllocHGlobal(CType((height * stride), Integer))
        ' The Finally block runs even when CopyPixels or the drawing throws, so the buffer is
        ' released on every path once it has been allocated.
        Try
            bitmapSource.CopyPixels(New Int32Rect(0, 0, width, height), pointer, CType((height * stride), Integer),
                CType(stride, Integer))

            ' Create and return Bitmap instance.
            Using tmp As New Bitmap(width, height, CType(stride, Integer), System.Drawing.Imaging.PixelFormat.Format32bppPArgb, pointer)
                Dim result As New Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
                Using g As Graphics = Graphics.FromImage(result)
                    ' SourceCopy writes the alpha values as they are, instead of blending them
                    ' over the blank target.
                    g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy
                    g.DrawImage(tmp, New Rectangle(0, 0, width, height))
                End Using
                Return result
            End Using
        Finally
            Marshal.FreeHGlobal(pointer)
        End Try
    End Function
    Public Shared Function Base64StringToBitmap(ByVal base64String As String) As Bitmap
        Dim bmp As Bitmap
        ' The image is copied into a new Bitmap because Image.FromStream needs its stream to stay
        ' open for the image's lifetime, and this stream is disposed here. Invalid Base64 throws
        ' FormatException to the caller.
        Using ms As New MemoryStream(Convert.FromBase64String(base64String))
            ms.Position = 0
            Using img As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                bmp = New Bitmap(img)
            End Using
        End Using
        Return bmp
    End Function

End Class
