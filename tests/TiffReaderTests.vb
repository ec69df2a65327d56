Imports System.Drawing
Imports System.IO
Imports Xunit

''' <summary>
''' Drives TiffReader directly: each test writes a TIFF into its own temporary folder, points a
''' fresh reader at it, then checks PNG sizes, colours and NumberOfPages after Render or RenderPage.
''' </summary>
Public Class TiffReaderTests
    Inherits TiffFiles

    Private Function Reader() As TiffReader
        Return New TiffReader With {.FileName = Source, .RenderTo = Target}
    End Function

    <Fact>
    Public Sub UnequalResolutionsAreStretched()
        WriteTiff(New Page(200, 110, 204, 98, Color.Red), New Page(50, 40, 100, 200, Color.Blue))
        Dim r = Reader()
        r.Render()
        ' 110 * 204 / 98 = 228.97, truncated; 50 * 200 / 100 = 100.
        AssertPng(Target, 1, 200, 228)
        AssertPng(Target, 2, 100, 40)
        ' Rendering one page into another folder must apply the same stretch as Render.
        r.RenderTo = Folder
        r.RenderPage(1)
        AssertPng(Folder, 1, 200, 228)
    End Sub

    <Fact>
    Public Sub LibraryRouteTakesOverWhenTheStretchedSizeOverflows()
        ' Page 2's height stretched by 1,000,000,000 / 1 overflows Integer in the imaging route.
        WriteTiff(New Page(5, 5, 72, 72, Color.Blue), New Page(3, 4, 1000000000, 1, Color.Red, Color.Lime))
        Dim r = Reader()
        r.Render()
        AssertPng(Target, 1, 5, 5, Color.Blue)
        ' Page 2 keeps its stored 3 by 4 size, top row Red and the rest Lime.
        AssertPng(Target, 2, 3, 4, Color.Red, Color.Lime)
        Assert.Equal(2S, r.NumberOfPages)

        r.RenderTo = Folder
        r.RenderPage(2)
        AssertPng(Folder, 2, 3, 4, Color.Red, Color.Lime)
        Assert.Equal(2S, r.NumberOfPages)
    End Sub

    <Fact>
    Public Sub MissingFileThrowsAndNewFileOrFolderClearsThePageCount()
        WriteTiff(New Page(5, 5, 72, 72, Color.Blue))
        Dim r = Reader()
        r.Render()
        Assert.Equal(1S, r.NumberOfPages)
        ' Setting RenderTo, like setting FileName, drops the count to 0 until the next render, and
        ' RenderPage sets it back to 1.
        r.RenderTo = Folder
        Assert.Equal(0S, r.NumberOfPages)
        r.RenderPage(1)
        Assert.Equal(1S, r.NumberOfPages)
        r.FileName = Path.Combine(Folder, "missing.tif")
        Assert.Equal(0S, r.NumberOfPages)
        ' A missing file surfaces as FileNotFoundException from both render methods.
        Assert.Throws(Of FileNotFoundException)(Sub() r.Render())
        Assert.Throws(Of FileNotFoundException)(Sub() r.RenderPage(1))
    End Sub
End Class
