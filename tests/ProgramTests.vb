Imports System.Drawing
Imports System.IO
Imports Xunit

''' <summary>
''' Checks the command line end to end: each test writes a three-page TIFF, runs Program.Main
''' through Start with source, target folder and optional page, then inspects the PNGs and the
''' printed count.
''' </summary>
Public Class ProgramTests
    Inherits TiffFiles

    ''' <summary>Runs Sub Main as a user starts the program and returns what it printed.</summary>
    Private Shared Function Start(ParamArray args() As String) As String
        Dim printed As New StringWriter
        Dim before = Console.Out
        ' Console.Out is swapped for a writer, and Finally puts the old one back even when Main
        ' throws.
        Console.SetOut(printed)
        Try
            Program.Main(args)
        Finally
            Console.SetOut(before)
        End Try
        ' Trim drops the newline that WriteLine adds after the count.
        Return printed.ToString().Trim()
    End Function

    Private Sub WriteThreePages()
        WriteTiff(New Page(6, 4, 72, 72, Color.Red), New Page(5, 3, 72, 72, Color.Lime), New Page(4, 2, 72, 72, Color.Blue))
    End Sub

    <Fact>
    Public Sub RendersEveryPageAndPrintsTheCount()
        WriteThreePages()
        Assert.Equal("3", Start(Source, Target))
        AssertPng(Target, 1, 6, 4, Color.Red, Color.Red)
        AssertPng(Target, 2, 5, 3, Color.Lime, Color.Lime)
        AssertPng(Target, 3, 4, 2, Color.Blue, Color.Blue)
    End Sub

    <Fact>
    Public Sub RendersTheOnePageAskedFor()
        WriteThreePages()
        Start(Source, Target, "2")
        AssertPng(Target, 2, 5, 3, Color.Lime, Color.Lime)
        Assert.False(File.Exists(PngPath(Target, 1)))
        Assert.False(File.Exists(PngPath(Target, 3)))

        File.Delete(PngPath(Target, 2))
        ' Pages 0 and 4 lie outside 1 to 3, and neither call may throw.
        Start(Source, Target, "0")
        Start(Source, Target, "4")
        Assert.Equal({Source}, Directory.GetFiles(Folder))
    End Sub
End Class
