Imports System.Drawing.Imaging
Imports System.IO

Namespace Utils

    Public Module Utils
        ''' <summary>
        ''' One generator is shared by all calls. Random is not thread-safe, so GetRandomString
        ''' locks it while drawing.
        ''' </summary>
        Private ReadOnly m_random As New Random

        ''' <summary>A string of the given length of random letters and digits.</summary>
        Public Function GetRandomString(ByVal length As Integer) As String
            Const letters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
            ' Length 0 gives an empty string, and each character is drawn uniformly from the 62
            ' listed.
            Dim text(length - 1) As Char
            SyncLock m_random
                For i As Integer = 0 To length - 1
                    text(i) = letters(m_random.Next(letters.Length))
                Next
            End SyncLock
            Return New String(text)
        End Function
    End Module

End Namespace

Namespace gui.utils

    Public Class ImageUtils

        ''' <summary>The image encoded in the format given (BMP for Nothing).</summary>
        Public Shared Function GetBytesFromImage(ByVal image As Image, ByVal format As ImageFormat) As Byte()
            Using stream As New MemoryStream
                ' A format of Nothing falls back to BMP, and the bytes are the whole encoded file,
                ' headers included.
                image.Save(stream, If(format, ImageFormat.Bmp))
                Return stream.ToArray()
            End Using
        End Function

        ''' <summary>The image as 8-bit grey levels, the form fingerprint engines read.</summary>
        Public Shared Function GetImageConvert(ByVal image As Image) As Image
            ' Copying into a Bitmap gives GetPixel access whatever the input's type. The copy is
            ' disposed at the end, and the grey bitmap goes to the caller.
            Dim source As New Bitmap(image)
            Dim gray As New Bitmap(source.Width, source.Height, PixelFormat.Format8bppIndexed)
            Dim palette As ColorPalette = gray.Palette
            For i As Integer = 0 To 255
                ' An indexed format needs a palette, and mapping entry i to grey i makes each
                ' stored byte its own grey level.
                palette.Entries(i) = Color.FromArgb(i, i, i)
            Next
            gray.Palette = palette
            Dim data As BitmapData = gray.LockBits(New Rectangle(0, 0, gray.Width, gray.Height), ImageLockMode.WriteOnly, PixelFormat.Format8bppIndexed)
            Dim row(gray.Width - 1) As Byte
            For y As Integer = 0 To gray.Height - 1
                For x As Integer = 0 To gray.Width - 1
                    Dim c As Color = source.GetPixel(x, y)
                    ' The weights are in thousandths and sum to 1000, so white (255,255,255) gives
                    ' 255 and pure red gives 76245 \ 1000 = 76.
                    row(x) = CByte((c.R * 299 + c.G * 587 + c.B * 114) \ 1000)
                Next
                ' Rows are copied one at a time because Stride can be wider than Width when rows
                ' are padded.
                Runtime.InteropServices.Marshal.Copy(row, 0, data.Scan0 + y * data.Stride, gray.Width)
            Next
            gray.UnlockBits(data)
            source.Dispose()
            Return gray
        End Function
    End Class

End Namespace
