Imports System.Drawing
Imports System.IO
Imports BitMiracle.LibTiff.Classic
Imports Xunit

''' <summary>One page of a test TIFF: 8-bit RGB, its top row in Top and the rest in Rest.</summary>
Public Structure Page
    Public Width, Height As Integer
    Public XResolution, YResolution As Single
    Public Top, Rest As Color

    Public Sub New(width As Integer, height As Integer, xResolution As Single, yResolution As Single, top As Color, Optional rest As Color = Nothing)
        Me.Width = width : Me.Height = height
        Me.XResolution = xResolution : Me.YResolution = yResolution
        Me.Top = top : Me.Rest = If(rest.IsEmpty, top, rest)
    End Sub
End Structure

''' <summary>Each test works in a temporary folder of its own, removed afterwards.</summary>
Public MustInherit Class TiffFiles
    Implements IDisposable

    Protected ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Protected ReadOnly Source As String = Path.Combine(Folder, "in.tif")
    Protected ReadOnly Target As String = Path.Combine(Folder, "out")

    ''' <summary>Writes the pages to Source with LibTiff.Net, one directory a page.</summary>
    Protected Sub WriteTiff(ParamArray pages() As Page)
        Using tif As Tiff = Tiff.Open(Source, "w")
            For Each p In pages
                tif.SetField(TiffTag.IMAGEWIDTH, p.Width)
                tif.SetField(TiffTag.IMAGELENGTH, p.Height)
                tif.SetField(TiffTag.SAMPLESPERPIXEL, 3)
                tif.SetField(TiffTag.BITSPERSAMPLE, 8)
                tif.SetField(TiffTag.PHOTOMETRIC, Photometric.RGB)
                tif.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
                tif.SetField(TiffTag.ROWSPERSTRIP, p.Height)
                tif.SetField(TiffTag.XRESOLUTION, p.XResolution)
                tif.SetField(TiffTag.YRESOLUTION, p.YResolution)
                tif.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH)
                For row = 0 To p.Height - 1
                    Dim c = If(row = 0, p.Top, p.Rest)
                    Dim line(p.Width * 3 - 1) As Byte
                    For x = 0 To p.Width - 1
                        line(3 * x) = c.R : line(3 * x + 1) = c.G : line(3 * x + 2) = c.B
                    Next
                    tif.WriteScanline(line, row)
                Next
                tif.WriteDirectory()
            Next
        End Using
    End Sub

    ''' <summary>The PNG of a one-based page: the folder with "\PageNNN.png" appended, as TiffReader names it.</summary>
    Protected Shared Function PngPath(renderTo As String, page As Integer) As String
        Return renderTo & "\Page" & page.ToString("000") & ".png"
    End Function

    ''' <summary>Checks a PNG's size and, where given, the colours of its top and bottom rows.</summary>
    Protected Shared Sub AssertPng(renderTo As String, page As Integer, width As Integer, height As Integer, ParamArray topAndBottom() As Color)
        Using png As New Bitmap(PngPath(renderTo, page))
            Assert.Equal(New Size(width, height), png.Size)
            If topAndBottom.Length > 0 Then Assert.Equal(topAndBottom(0).ToArgb, png.GetPixel(0, 0).ToArgb)
            If topAndBottom.Length > 1 Then Assert.Equal(topAndBottom(1).ToArgb, png.GetPixel(0, height - 1).ToArgb)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
