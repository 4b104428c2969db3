' Stand-in for Atalasoft DotImage, a commercial imaging SDK that no registry serves, with only the
' members that PrintHelperEx calls: poppler's pdfinfo and pdftoppm read the PDF, and
' BitMiracle.LibTiff.NET writes the TIFF.
Namespace Global.Atalasoft.Imaging
    Public Class AtalaImage
        Private myBitmap As Bitmap

        Public Sub New(ByVal bitmap As Bitmap)
            myBitmap = bitmap
        End Sub

        Public Function ToBitmap() As Bitmap
            Return myBitmap
        End Function
    End Class

    Public Class AtalaFileStream
        Inherits System.IO.FileStream

        Public Sub New(ByVal path As String, ByVal mode As System.IO.FileMode, ByVal access As System.IO.FileAccess)
            MyBase.New(path, mode, access)
        End Sub
    End Class
End Namespace

Namespace Global.Atalasoft.Imaging.Codec
    Public Enum TiffCompression
        [Default]
    End Enum

    Public Class ImageInfo
        Public ImageType As System.Drawing.Imaging.PixelFormat
        Public Resolution As Single
        Public Size As Size
    End Class

    ' Each Save writes the whole TIFF to the stream; with Append, the image follows the pages saved before.
    Public Class TiffEncoder
        Public Append As Boolean
        Private myTiffData As Byte()

        ''' <summary>
        ''' The compression argument is ignored in this stub, which writes every page as
        ''' LZW-compressed 8-bit RGB; DotImage's TiffEncoder applies the compression it is given.
        ''' </summary>
        Public Sub New(ByVal compression As TiffCompression)
        End Sub

        Public Sub Save(ByVal stream As System.IO.Stream, ByVal image As AtalaImage, ByVal progress As Object)
            Dim myMemoryStream As New System.IO.MemoryStream
            If Append Then myMemoryStream.Write(myTiffData, 0, myTiffData.Length)
            myMemoryStream.Position = 0
            Dim myTiff = Tiff.ClientOpen("", IIf(Append, "a", "w"), myMemoryStream, New TiffStream)
            Dim myBitmap As Bitmap = image.ToBitmap
            myTiff.SetField(TiffTag.IMAGEWIDTH, myBitmap.Width)
            myTiff.SetField(TiffTag.IMAGELENGTH, myBitmap.Height)
            myTiff.SetField(TiffTag.SAMPLESPERPIXEL, 3)
            myTiff.SetField(TiffTag.BITSPERSAMPLE, 8)
            myTiff.SetField(TiffTag.PHOTOMETRIC, Photometric.RGB)
            myTiff.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
            myTiff.SetField(TiffTag.COMPRESSION, Compression.LZW)
            myTiff.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH)
            myTiff.SetField(TiffTag.XRESOLUTION, myBitmap.HorizontalResolution)
            myTiff.SetField(TiffTag.YRESOLUTION, myBitmap.VerticalResolution)
            ' A 24 bpp bitmap holds its rows as BGR; the TIFF takes RGB.
            Dim myBits = myBitmap.LockBits(New Rectangle(Point.Empty, myBitmap.Size), System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Dim myRow(myBitmap.Width * 3 - 1) As Byte
            For y As Integer = 0 To myBitmap.Height - 1
                System.Runtime.InteropServices.Marshal.Copy(myBits.Scan0 + y * myBits.Stride, myRow, 0, myRow.Length)
                For x As Integer = 0 To myRow.Length - 1 Step 3
                    Dim bBlue As Byte = myRow(x)
                    myRow(x) = myRow(x + 2)
                    myRow(x + 2) = bBlue
                Next
                myTiff.WriteScanline(myRow, y)
            Next
            myBitmap.UnlockBits(myBits)
            myTiff.Close()
            myTiffData = myMemoryStream.ToArray
            stream.Write(myTiffData, 0, myTiffData.Length)
        End Sub
    End Class
End Namespace

Namespace Global.Atalasoft.Imaging.Codec.Pdf
    Public Class PdfDecoder
        Implements IDisposable

        Public Resolution As Integer = 96

        Public Function GetFrameCount(ByVal stream As System.IO.Stream) As Integer
            Dim sInfo As String = New System.IO.StreamReader(Poppler(stream, "pdfinfo", "-")).ReadToEnd
            Return CInt(Text.RegularExpressions.Regex.Match(sInfo, "Pages:\s*(\d+)").Groups(1).Value)
        End Function

        ' Describes the page as rendered at Resolution.
        Public Function GetImageInfo(ByVal stream As System.IO.Stream, ByVal frame As Integer) As ImageInfo
            Dim myBitmap As Bitmap = Read(stream, frame, Nothing).ToBitmap
            GetImageInfo = New ImageInfo With {.ImageType = myBitmap.PixelFormat, .Resolution = myBitmap.HorizontalResolution, .Size = myBitmap.Size}
            myBitmap.Dispose()
        End Function

        Public Function Read(ByVal stream As System.IO.Stream, ByVal frame As Integer, ByVal progress As Object) As AtalaImage
            Return New AtalaImage(New Bitmap(Poppler(stream, "pdftoppm", "-r " & Resolution & " -f " & frame + 1 & " -l " & frame + 1 & " -png -")))
        End Function

        ' Runs a poppler tool with the PDF on its standard input and returns what it writes.
        Private Function Poppler(ByVal stream As System.IO.Stream, ByVal sTool As String, ByVal sArguments As String) As System.IO.MemoryStream
            Dim myProcess As Process = Process.Start(New ProcessStartInfo(sTool, sArguments) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
            stream.Seek(0, System.IO.SeekOrigin.Begin)
            stream.CopyTo(myProcess.StandardInput.BaseStream)
            myProcess.StandardInput.Close()
            Poppler = New System.IO.MemoryStream
            myProcess.StandardOutput.BaseStream.CopyTo(Poppler)
            myProcess.WaitForExit()
            If myProcess.ExitCode <> 0 Then Throw New System.IO.InvalidDataException(sTool + " could not read the PDF")
            Poppler.Position = 0
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
