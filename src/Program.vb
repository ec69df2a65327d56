''' <summary>
''' The start: TiffReader.exe &lt;tiff file&gt; &lt;RenderTo folder&gt; [page]. With a one-based page
''' it renders that page alone, else every page; then it writes NumberOfPages on one line.
''' </summary>
Public Module Program
    Sub Main(ByVal args() As String)
        Dim reader As New TiffReader
        reader.FileName = args(0)
        reader.RenderTo = args(1)
        If args.Length > 2 Then
            reader.RenderPage(args(2))
        Else
            reader.Render()
        End If
        Console.WriteLine(reader.NumberOfPages)
    End Sub
End Module
