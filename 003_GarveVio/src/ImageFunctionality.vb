Imports System.Drawing.Imaging
Imports System.IO

Public Class ImageFunctionality

    ''' <summary>
    ''' Maps each listed color to NewColor when every RGB channel lies within Threshold of OldColor,
    ''' ignoring alpha. With Threshold 10 and OldColor (200,0,0), (205,8,0) matches but (211,0,0)
    ''' does not. Threshold 0 means an exact RGB match.
    ''' </summary>
    Public Shared Function PrepareColorReplacement(OldColor As Color, NewColor As Color, ColorList As HashSet(Of Color), Optional Threshold As Integer = 0) As ImageAttributes
        Dim IA As New ImageAttributes()

        Dim colormaps As New List(Of ColorMap)
        For Each kvp In ColorList
            If Math.Abs(CInt(kvp.R) - CInt(OldColor.R)) <= Threshold AndAlso Math.Abs(CInt(kvp.G) - CInt(OldColor.G)) <= Threshold AndAlso Math.Abs(CInt(kvp.B) - CInt(OldColor.B)) <= Threshold Then
                Dim cm As New ColorMap() With {
                    .OldColor = kvp,
                    .NewColor = Color.FromArgb(kvp.A, NewColor.R, NewColor.G, NewColor.B)
                }
                colormaps.Add(cm)
            End If
        Next
        IA.SetRemapTable(colormaps.ToArray())

        Return IA
    End Function

#Region "Color replacement"



    Public Shared Function ReplaceColors(Image As Image, IA As ImageAttributes) As Image
        Using TextureBrush As New TextureBrush(Image, New Rectangle(0, 0, Image.Width, Image.Height), IA)
            Return TextureBrush.Image
        End Using
    End Function
#End Region


    ''' <summary>
    ''' Reads out all colors used in an bitmap
    ''' </summary>
    ''' <param name="b"></param>
    ''' <returns></returns>
    Public Shared Function ListColors(b As Bitmap) As HashSet(Of Color)
        Dim colorList As New HashSet(Of Color)
        Dim bmDat As BitmapData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Dim ptr As IntPtr = bmDat.Scan0
        ' Stride is negative for bottom-up bitmaps, hence Abs. Stride 40 and height 5 give 200
        ' bytes.
        Dim bytes As Integer = (Math.Abs(bmDat.Stride)) * b.Height
        ' The bits are locked as 32 bpp ARGB, whose rows carry no padding. Width 10 gives stride
        ' 40, so 4.
        Dim pixSize As Integer = bmDat.Stride / b.Width
        Dim rgbValues(bytes - 1) As Byte
        System.Runtime.InteropServices.Marshal.Copy(ptr, rgbValues, 0, bytes)
        b.UnlockBits(bmDat)
        For cI As Integer = 0 To rgbValues.Length - 1 Step pixSize
            ' Bytes at offsets 0, 1, 2 and 3 are taken as blue, green, red and alpha.
            colorList.Add(Color.FromArgb(rgbValues(cI + 3), rgbValues(cI + 2), rgbValues(cI + 1), rgbValues(cI)))
        Next
        Return colorList
    End Function

    ''' <summary>
    ''' Reads out all colors used in an image
    ''' </summary>
    ''' <param name="Image"></param>
    ''' <returns></returns>
    Public Shared Function ListColors(Image As Image) As HashSet(Of Color)
        Using bm As New Bitmap(Image)
            Return ListColors(bm)
        End Using
    End Function


    Public Shared Function ConvertBitmapToBitmapImage(b As Bitmap) As System.Windows.Media.Imaging.BitmapImage
        Using ms As New MemoryStream()
            b.Save(ms, ImageFormat.Png)

            Dim bitm As New System.Windows.Media.Imaging.BitmapImage
            bitm.BeginInit()
            ' Save leaves the position at the end, so the decoder would read nothing without this
            ' rewind.
            ms.Seek(0, SeekOrigin.Begin)
            bitm.StreamSource = ms
            ' OnLoad decodes the whole stream during EndInit, so the image stays usable after the
            ' Using disposes ms.
            bitm.CacheOption = Windows.Media.Imaging.BitmapCacheOption.OnLoad
            bitm.EndInit()

            Return bitm
        End Using
    End Function

    ''' <summary>
    ''' Replaces one color in the bitmap and converts it to a bitmap image
    ''' </summary>
    ''' <param name="b">The Bitmap</param>
    ''' <param name="oldColor">The color to be replaced</param>
    ''' <param name="newColor">The replacement color</param>
    ''' <returns></returns>
    Public Shared Function ConvertBitmapToBitmapImage(b As Bitmap, oldColor As System.Drawing.Color, newColor As System.Drawing.Color) As System.Windows.Media.Imaging.BitmapImage
        Dim Image As Image = CType(b, Image)
        ' Threshold 10 lets near shades of oldColor, such as anti-aliased edges, be replaced too.
        Image = ImageFunctionality.ReplaceColors(Image, ImageFunctionality.PrepareColorReplacement(oldColor, newColor, ImageFunctionality.ListColors(Image), Threshold:=10))
        Return ImageFunctionality.ConvertBitmapToBitmapImage(CType(Image, Bitmap))
    End Function

    ''' <summary>
    ''' Creates a completely transparent image with the given background color
    ''' </summary>
    ''' <param name="width"></param>
    ''' <param name="height"></param>
    ''' <param name="color"></param>
    ''' <returns></returns>
    Public Shared Function GetEmptyImage(width As Integer, height As Integer, color As System.Windows.Media.Color) As System.Drawing.Image

        Dim pf = System.Windows.Media.PixelFormats.Indexed1
        Dim bytesPerPixel As Integer = 1
        ' Indexed1 stores 1 bit per pixel, so a row needs ceiling(width / 8) bytes. Width 20 gives
        ' 3.
        Dim _stride As Integer = CInt(Math.Ceiling(width / (8.0 * bytesPerPixel)))
        ' VB array bounds are inclusive, so this holds height * stride + 1 bytes. All are zero, so
        ' every pixel uses palette index 0, which is the given color.
        Dim pixelData As Byte() = New Byte(height * _stride) {}
        Dim colorList As New List(Of System.Windows.Media.Color) From {color}
        Dim palette As New System.Windows.Media.Imaging.BitmapPalette(colorList)

        Dim bs = System.Windows.Media.Imaging.BitmapSource.Create(width, height, 96, 96, pf, palette, pixelData, _stride)

        Dim returnImage As Image
        Using ms As New Global.System.IO.MemoryStream()
            Dim be As New System.Windows.Media.Imaging.BmpBitmapEncoder()
            be.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bs))
            be.Save(ms)
            ' Image.FromStream needs its stream for the image's lifetime. Copying into a new
            ' Bitmap lets the Using close ms.
            Using streamImage As Image = Drawing.Image.FromStream(ms)
                returnImage = New Bitmap(streamImage)
            End Using
        End Using

        Return returnImage
    End Function


End Class
