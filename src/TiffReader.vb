Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports BitMiracle.LibTiff.Classic

''' <summary>
''' Set FileName and RenderTo before rendering. RenderTo is a folder, and "\Page" is appended to it
''' directly.
''' </summary>
Public Class TiffReader
    Private mstrFileName As String
    Private mstrRenderTo As String
    Private mintNumberOfPages As Int16
    Public Property FileName() As String
        Get
            Return mstrFileName
        End Get
        Set(ByVal pvalue As String)
            ' Changing the source file clears the page count until the next render reads it again.
            mintNumberOfPages = 0
            mstrFileName = pvalue
        End Set
    End Property
    Public Property RenderTo() As String
        Get
            Return mstrRenderTo
        End Get
        Set(ByVal pvalue As String)
            ' Changing the target folder also clears the page count.
            mintNumberOfPages = 0
            mstrRenderTo = pvalue
        End Set
    End Property
    ''' <summary>
    ''' This is zero until a render has opened the file. After a fallback it holds the library's
    ''' directory count.
    ''' </summary>
    Public ReadOnly Property NumberOfPages() As Int16
        Get
            Return mintNumberOfPages
        End Get
    End Property
    ''' <summary>
    ''' nPageNo is one-based. A value of zero or less, or above the page count, returns without
    ''' writing anything or raising.
    ''' </summary>
    Public Sub RenderPage(ByVal nPageNo As Int16)
        Dim sourceImage As System.Drawing.Image = Nothing
        Dim targetBitMap As Bitmap = Nothing
        Dim targetGraphic As Graphics = Nothing
        Dim blnKnockout As Boolean = True

        mintNumberOfPages = 0
        ' A missing or unreadable file throws here, outside the Try, so the library route is never
        ' reached for it.
        sourceImage = Drawing.Image.FromFile(mstrFileName)
        mintNumberOfPages = sourceImage.GetFrameCount(Imaging.FrameDimension.Page)

        'Command-line will inform us of the page it wants
        'rendered...

        If nPageNo > mintNumberOfPages Then
            'Unresolvable problem - this should not happen!
            'We have been asked to render a page that doesn't exist!
            'Don't throw an exception - just assume caller knows what
            'he's doing and we'll consider the problem overcome...
            sourceImage.Dispose()
            Exit Sub
        End If

        'Pages numbers will start from Command-line. However, internally
        'the TIFF format goes from zero to....

        'And we only want to try and do 1 page per call...
        'The old version of this method looped over the whole interval
        '1 to mintNumberOfPages. Now we will just do one page per call.
        'This allows the caller to be more flexible about timeouts and
        'to reset the watchdog timers. Note that the caller may wish to
        'implement a fiendish abort sequence that would allow the op
        'or maintenance person to kill the program in the event that
        'the render hangs.

        nPageNo = nPageNo - 1

        ' A caller page of 0 becomes -1 here and is rejected.
        If nPageNo < 0 Then
            'Unresolvable problem - this should not happen!
            'And we're just going to assume that caller knows how to handle this
            'proper exception would return something other than 0 so that no further
            'action is taken by the caller.
            sourceImage.Dispose()
            Exit Sub
        End If

        'Because there has already been one case where Windows Media doesn't like 
        'the rendered TIFF's we are going to try a non library render first. 
        'If this fails, then we will assume that the library render is the way to go
        'and will attempt the render that way.
        'Everything that follows is the Try-Catch for the first attempt, which will be the
        'standard GDI non-library attempt.

        'Now there is some housekeeping to do because we may or may not be using
        'the Library. We're going to do the best that we can to make this work, but 
        'inside some sort os structure that catches errors, allows for GDI or for Libraries
        'but only once and doesn't allow duplication of code.

        Try
            'Now - if the target device is something that the Print Server likes to provide, then
            'this may be unpleasant. One of the things that we see a considerable angst about
            'is in regards to clocks. Some times in the past when the printer gets it's knickers
            'in a shiteload of trouble, the clock on the printers would get out of whack. In order
            'to save ourselves some difficulties later down the road, adjustments will be done here... 
            '1. If the horizontal resolution is smaller than the vertical - we have an extremely tall clock.
            'This clock has to be resized and the new result should be the same size here, as we could
            'expect from the device it it had it's knickers in a twist.
            'First - lets just pick up the pages. This requires activating the page
            'and reading the resolvable image of that page from the TIFF file...


            sourceImage.SelectActiveFrame(FrameDimension.Page, nPageNo)

            'We will want to rename the file to something with 1001 pre-pended for now to act as a very adhoc sorting fix...

            'The big issue is that there is a circumstance when this doesn't work that needs to be considered... Why? 
            'I am not certain but my main suspect is the clock on the printer was apparently to far out and when it went 
            'to print, the printer handled the tiff using a modified function. It would not always modify the file, but 
            'when it did, the resulting file was an odd size and dimension. The clock was super tall and skinny as if
            'it had been squished or as if it's dimensions had been modified to accommodate some algorithm that 
            'resides with in the printer...
            If sourceImage.VerticalResolution < sourceImage.HorizontalResolution Then
                'This clock is in need of repair - The page is rotated and the page size is wrong...
                targetBitMap = New System.Drawing.Bitmap(sourceImage.Width, CInt(Int(sourceImage.Height * sourceImage.HorizontalResolution / sourceImage.VerticalResolution)))
                ' The height is stretched by the resolution ratio and truncated by Int. For
                ' example, 1100 rows at 204 x 98 dpi gives 1100 * 204 / 98 = 2289.8, which becomes
                ' 2289 rows.
                targetGraphic = System.Drawing.Graphics.FromImage(targetBitMap)
                targetGraphic.DrawImage(sourceImage, 0, 0, targetBitMap.Width, targetBitMap.Height)

                ' The number is index + 1001, keeping the last three digits, so index 0 becomes
                ' Page001.png and index 41 becomes Page042.png. Names stay three digits and sort
                ' in page order up to index 998.
                targetBitMap.Save(mstrRenderTo + "\Page" + Microsoft.VisualBasic.Right((1001 + nPageNo).ToString, 3) + ".png", System.Drawing.Imaging.ImageFormat.Png)
                targetBitMap.Dispose()
                targetGraphic.Flush()
                targetGraphic.Dispose()
            ElseIf sourceImage.HorizontalResolution < sourceImage.VerticalResolution Then
                ' The width is stretched by V / H. For example, 1000 columns at 100 x 200 dpi
                ' gives 2000 columns, with the height unchanged.
                targetBitMap = New System.Drawing.Bitmap(CInt(Int(sourceImage.Width * sourceImage.VerticalResolution / sourceImage.HorizontalResolution)), sourceImage.Height)
                targetGraphic = System.Drawing.Graphics.FromImage(targetBitMap)
                targetGraphic.DrawImage(sourceImage, 0, 0, targetBitMap.Width, targetBitMap.Height)

                targetBitMap.Save(mstrRenderTo + "\Page" + Microsoft.VisualBasic.Right((1001 + nPageNo).ToString, 3) + ".png", System.Drawing.Imaging.ImageFormat.Png)
                targetBitMap.Dispose()
                targetGraphic.Flush()
                targetGraphic.Dispose()
            Else
                ' With equal resolutions the active frame is saved as is, without resampling.
                sourceImage.Save(mstrRenderTo + "\Page" + Microsoft.VisualBasic.Right((1001 + nPageNo).ToString, 3) + ".png", System.Drawing.Imaging.ImageFormat.Png)
            End If
        Catch ex As Exception
            ' Any failure in the imaging route leaves the flag False, so the library route below
            ' renders the same page again.
            blnKnockout = False
        End Try

        ' The branches above may already have disposed these objects. Each release is wrapped so
        ' that a repeated Dispose or Flush cannot raise out of the method.
        If targetBitMap IsNot Nothing Then
            Try
                targetBitMap.Dispose()
            Catch
            End Try

            targetBitMap = Nothing
        End If

        If targetGraphic IsNot Nothing Then
            Try
                targetGraphic.Flush()
            Catch
            End Try

            Try
                targetGraphic.Dispose()
            Catch
            End Try
            targetGraphic = Nothing
        End If


        ' This releases the image opened by Image.FromFile before the file is opened again by
        ' Tiff.Open.
        If sourceImage IsNot Nothing Then
            Try
                sourceImage.Dispose()
            Catch
            End Try
            sourceImage = Nothing
        End If

        If Not blnKnockout Then
            ' We want to render the TIFF here so that a just one page is rendered from the command-line interface
            ' This is much preferred as it allows for many things that cannot be done with Imagemagick. The problem
            ' is that some industries will take it in the neck that it's unnecessary to pay for this. This imagemagick
            ' is the darling of the free software people...
            Using tiffFile As Tiff = Tiff.Open(mstrFileName, "r")
                ' Get Number of Pages
                mintNumberOfPages = tiffFile.NumberOfDirectories()

                ' The page index is already zero based here.
                If tiffFile.NumberOfDirectories() <= nPageNo Then
                    Exit Sub
                End If

                If nPageNo < 0 Then
                    Exit Sub
                End If

                ' SetDirectory takes the zero-based index computed above.
                tiffFile.SetDirectory(nPageNo)

                ' Get Width & Height from image dir. 
                Dim nWidth As Integer = tiffFile.GetField(TiffTag.IMAGEWIDTH)(0).ToInt()
                Dim nHeight As Integer = tiffFile.GetField(TiffTag.IMAGELENGTH)(0).ToInt()

                ' An invalid size shows a dialog and blocks until it is dismissed, and no file is
                ' written for this page.
                If Not IsRasterSizeValid(nWidth, nHeight) Then
                    MessageBox.Show("Could not read image")
                    Exit Sub
                End If

                Dim raster As Int32() = New Int32(nHeight * nWidth - 1) {}
                ' The raster holds one Int32 per pixel, row after row, width * height entries in
                ' all.
                If Not tiffFile.ReadRGBAImage(nWidth, nHeight, raster) Then
                    MessageBox.Show("Could not read image")
                    Exit Sub
                End If

                ' Format32bppRgb has no alpha, so the fourth byte written per pixel does not reach
                ' the PNG.
                Using bmp As New Bitmap(nWidth, nHeight, PixelFormat.Format32bppRgb)
                    Dim rect As New Rectangle(0, 0, bmp.Width, bmp.Height)
                    Dim bmpdata As BitmapData = bmp.LockBits(rect, ImageLockMode.ReadWrite, PixelFormat.Format32bppRgb)
                    ' The buffer is sized to the locked stride, not width * 4, so Marshal.Copy
                    ' fills the whole locked area and any row padding stays zero.
                    Dim bits As Byte() = New Byte(bmpdata.Stride * bmpdata.Height - 1) {}

                    ' Flip the image. We have to flip because libtiff has its origin at the
                    ' bottom left hand corner and .Net Framework has it at the top left hand corner
                    '
                    ' We already have the pointer to the start already. It is the ptr variable
                    ' incremented by 1 for every element. So we have to decrement it by the
                    ' number of bytes in each 'row' and increment it by the 'stride' so that it
                    ' moves to the next 'row'.

                    For rowIdxRead As Integer = 0 To bmp.Height - 1
                        ' Declare the pointers
                        ' and initialize with their respective starting locations
                        Dim ptrRead As Integer = rowIdxRead * bmp.Width
                        ' ReadRGBAImage returns rows with the origin at the bottom left, so raster
                        ' row 0 goes to the last bitmap row. With height 3, read row 0 starts
                        ' writing at offset 2 * Stride.
                        Dim ptrWrite As Integer = (bmp.Height - rowIdxRead - 1) * bmpdata.Stride

                        For colIdx As Integer = 0 To bmp.Width - 1
                            ' write a value and increment both pointers
                            Dim bval As Integer = raster(ptrRead)
                            ptrRead += 1

                            ' Each raster value packs red in the low byte, then green, blue and
                            ' alpha. Format32bppRgb stores each pixel in memory as blue, green,
                            ' red, then an unused byte, so the bytes are reordered here.
                            bits(ptrWrite) = CByte(((bval >> 16) And &HFF))
                            bits(ptrWrite + 1) = CByte(((bval >> 8) And &HFF))
                            bits(ptrWrite + 2) = CByte(((bval) And &HFF))
                            bits(ptrWrite + 3) = CByte(((bval >> 24) And &HFF))

                            ptrWrite += 4
                        Next
                    Next

                    ' The pixels must be copied before UnlockBits; unlocking is what commits the
                    ' buffer to the bitmap.
                    Marshal.Copy(bits, 0, bmpdata.Scan0, bits.Length)
                    bmp.UnlockBits(bmpdata)

                    bmp.Save(mstrRenderTo + "\Page" + Microsoft.VisualBasic.Right((1001 + nPageNo).ToString, 3) + ".png", ImageFormat.Png)
                    ' Leaving here still disposes bmp and tiffFile through their Using blocks.
                    Exit Sub
                End Using
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Writes every page of FileName to RenderTo, using the same naming and the same fallback rules
    ''' as RenderPage.
    ''' </summary>
    Public Sub Render()
        Dim intPageOrdinalPosition As Int16
        Dim sourceImage As System.Drawing.Image = Nothing
        Dim targetBitMap As Bitmap = Nothing
        Dim targetGraphic As Graphics = Nothing
        Dim blnKnockout As Boolean = True

        sourceImage = Drawing.Image.FromFile(mstrFileName)
        mintNumberOfPages = sourceImage.GetFrameCount(Imaging.FrameDimension.Page)

        intPageOrdinalPosition = 0

        ' One Try covers all pages. A failure on any page abandons the imaging route, and the
        ' library route then renders every page from the first, overwriting PNGs already written
        ' under the same names.
        Try
            Do While intPageOrdinalPosition < mintNumberOfPages
                'First - lets just pick up the pages. This requires activating the page
                'and reading the resolvable image of that page from the TIFF file...

                sourceImage.SelectActiveFrame(FrameDimension.Page, intPageOrdinalPosition)


                'Now - if the target device is something that the Print Server likes to provide, then
                'this may be unpleasant. One of the things that we see a considerable angst about
                'is in regards to clocks. Some times in the past when the printer gets it's knickers
                'in a shiteload of trouble, the clock on the printers would get out of whack. In order
                'to save ourselves some difficulties later down the road, adjustments will be done here... 
                '1. If the horizontal resolution is smaller than the vertical - we have an extremely tall clock.
                'This clock has to be resized and the new result should be the same size here, as we could
                'expect from the device it it had it's knickers in a twist.

                'We will want to rename the file to something with 1001 pre-pended for now to act as a very adhoc sorting fix...

                'The big issue is that there is a circumstance when this doesn't work that needs to be considered... Why? 
                'I am not certain but my main suspect is the clock on the printer was apparently to far out and when it went 
                'to print, the printer handled the tiff using a modified function. It would not always modify the file, but 
                'when it did, the resulting file was an odd size and dimension. The clock was super tall and skinny as if
                'it had been squished or as if it's dimensions had been modified to accommodate some algorithm that 
                'resides with in the printer...
                Select Case True
                    ' Select Case True takes the first case that holds, so only one of the three
                    ' outputs is written per page.
                    Case sourceImage.VerticalResolution < sourceImage.HorizontalResolution
                        'This clock is in need of repair - The page is rotated and the page size is wrong...
                        targetBitMap = New System.Drawing.Bitmap(sourceImage.Width, CInt(Int(sourceImage.Height * sourceImage.HorizontalResolution / sourceImage.VerticalResolution)))
                        targetGraphic = System.Drawing.Graphics.FromImage(targetBitMap)
                        targetGraphic.DrawImage(sourceImage, 0, 0, targetBitMap.Width, targetBitMap.Height)

                        targetBitMap.Save(mstrRenderTo + "\Page" + Microsoft.VisualBasic.Right((1001 + intPageOrdinalPosition).ToString, 3) + ".png", System.Drawing.Imaging.ImageFormat.Png)
                        targetBitMap.Dispose()
                        targetGraphic.Flush()
                        targetGraphic.Dispose()
                    Case sourceImage.HorizontalResolution < sourceImage.VerticalResolution
                        targetBitMap = New System.Drawing.Bitmap(CInt(Int(sourceImage.Width * sourceImage.VerticalResolution / sourceImage.HorizontalResolution)), sourceImage.Height)
                        targetGraphic = System.Drawing.Graphics.FromImage(targetBitMap)
                        targetGraphic.DrawImage(sourceImage, 0, 0, targetBitMap.Width, targetBitMap.Height)

                        targetBitMap.Save(mstrRenderTo + "\Page" + Microsoft.VisualBasic.Right((1001 + intPageOrdinalPosition).ToString, 3) + ".png", System.Drawing.Imaging.ImageFormat.Png)
                        targetBitMap.Dispose()
                        targetGraphic.Flush()
                        targetGraphic.Dispose()
                    Case Else
                        sourceImage.Save(mstrRenderTo + "\Page" + Microsoft.VisualBasic.Right((1001 + intPageOrdinalPosition).ToString, 3) + ".png", System.Drawing.Imaging.ImageFormat.Png)
                End Select

                intPageOrdinalPosition += 1
            Loop
        Catch 'rats -- this thing failed again.... we need to not throw and exception... instead
            'we set the flag to false so that the library render is tried below.

            'One of the problems that we see is that page x is really page x+1 here and if we label them n and then substitute n+1 
            'as the command line page nubmers then I think that this code will handle it fine.

            blnKnockout = False
        End Try

        If targetBitMap IsNot Nothing Then
            Try
                targetBitMap.Dispose()
            Catch
            End Try

            targetBitMap = Nothing
        End If

        If targetGraphic IsNot Nothing Then
            Try
                targetGraphic.Flush()
            Catch
            End Try

            Try
                targetGraphic.Dispose()
            Catch
            End Try
            targetGraphic = Nothing
        End If


        If sourceImage IsNot Nothing Then
            Try
                sourceImage.Dispose()
            Catch
            End Try
            sourceImage = Nothing
        End If

        If Not blnKnockout Then
            Using tiffFile As Tiff = Tiff.Open(mstrFileName, "r")
                ' Get Number of Pages
                mintNumberOfPages = tiffFile.NumberOfDirectories()

                ' The last directory index is inclusive in the loop below. A file with no
                ' directories gives -1, and nothing is rendered.
                Dim dir As Int16 = tiffFile.NumberOfDirectories() - 1
                intPageOrdinalPosition = 0
                Do Until intPageOrdinalPosition > dir
                    tiffFile.SetDirectory(intPageOrdinalPosition)

                    ' Get Width & Height from image dir. 
                    Dim nWidth As Integer = tiffFile.GetField(TiffTag.IMAGEWIDTH)(0).ToInt()
                    Dim nHeight As Integer = tiffFile.GetField(TiffTag.IMAGELENGTH)(0).ToInt()

                    If Not IsRasterSizeValid(nWidth, nHeight) Then
                        MessageBox.Show("Could not read image")
                        ' Exit Sub here also stops every later page. Pages already saved are kept.
                        Exit Sub
                    End If

                    Dim raster As Int32() = New Int32(nHeight * nWidth - 1) {}
                    If Not tiffFile.ReadRGBAImage(nWidth, nHeight, raster) Then
                        MessageBox.Show("Could not read image")
                        Exit Sub
                    End If

                    Dim bmp As New Bitmap(nWidth, nHeight, PixelFormat.Format32bppRgb)
                    Dim rect As New Rectangle(0, 0, bmp.Width, bmp.Height)
                    Dim bmpdata As BitmapData = bmp.LockBits(rect, ImageLockMode.ReadWrite, PixelFormat.Format32bppRgb)
                    Dim bits As Byte() = New Byte(bmpdata.Stride * bmpdata.Height - 1) {}

                    ' Flip the image. We have to flip because libtiff has its origin at the
                    ' bottom left hand corner and .Net Framework has it at the top left hand corner
                    '
                    ' We already have the pointer to the start already. It is the ptr variable
                    ' incremented by 1 for every element. So we have to decrement it by the
                    ' number of bytes in each 'row' and increment it by the 'stride' so that it
                    ' moves to the next 'row'.

                    For rowIdxRead As Integer = 0 To bmp.Height - 1
                        ' Declare the pointers
                        ' and initialize with their respective starting locations
                        Dim ptrRead As Integer = rowIdxRead * bmp.Width
                        ' The row order is flipped for the same reason as in RenderPage: raster
                        ' row 0 is the bottom row of the page.
                        Dim ptrWrite As Integer = (bmp.Height - rowIdxRead - 1) * bmpdata.Stride

                        For colIdx As Integer = 0 To bmp.Width - 1
                            ' write a value and increment both pointers
                            Dim bval As Integer = raster(ptrRead)
                            ptrRead += 1

                            ' The bytes are written in blue, green, red, unused order to match
                            ' Format32bppRgb memory layout.
                            bits(ptrWrite) = CByte(((bval >> 16) And &HFF))
                            bits(ptrWrite + 1) = CByte(((bval >> 8) And &HFF))
                            bits(ptrWrite + 2) = CByte(((bval) And &HFF))
                            bits(ptrWrite + 3) = CByte(((bval >> 24) And &HFF))

                            ptrWrite += 4
                        Next
                    Next

                    Marshal.Copy(bits, 0, bmpdata.Scan0, bits.Length)
                    bmp.UnlockBits(bmpdata)

                    bmp.Save(String.Concat(mstrRenderTo, "\Page", Microsoft.VisualBasic.Right((1001 + intPageOrdinalPosition).ToString, 3), ".png"), ImageFormat.Png)
                    ' bmp is disposed on each pass because it is created anew per page outside any
                    ' Using block.
                    bmp.Dispose()

                    bmp = Nothing

                    intPageOrdinalPosition += 1
                Loop
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Returns True only for positive sizes whose 4-byte-per-pixel buffer fits the Integer range.
    ''' This guards the raster and bitmap allocations.
    ''' </summary>
    Private Shared Function IsRasterSizeValid(ByVal nWidth As Integer, ByVal nHeight As Integer) As Boolean
        If nWidth <= 0 OrElse nHeight <= 0 Then
            Return False
        End If
        ' This is computed in Long so the product cannot overflow. 23170 x 23170 x 4 =
        ' 2,147,395,600 passes, while 23171 x 23171 x 4 = 2,147,580,964 exceeds Integer.MaxValue
        ' and fails.
        Return CLng(nWidth) * nHeight * 4L <= Integer.MaxValue
    End Function
End Class
