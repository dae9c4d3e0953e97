' Stand-in for RLECOMPRESSLib2008.Compress, the outside library that EFASTPrint2008 uses to
' send run-length compressed page images to a named printer or to a file. Written from its
' callers:
' - StartPrintDocumentNonDefault(printer, …) opens a print document for the named printer.
' - RLECompressAndPrint(bitmap, orientation, tray) takes the page image from the GDI+ bitmap
'   handle (FromHandleSucceeded) and opens the page: HDC is then its device context, on which the
'   caller draws what goes on top of the raster (the barcodes).
' - EndPage turns the page into an 8-bit grey raster (white paper where the image is
'   transparent), run-length compresses every row (the PostScript RunLengthDecode format: a
'   length byte 0-127 before 1-128 literal bytes, or 129-255 before one byte repeated
'   257 - length times; 128 ends the data) and adds it to the document as a PostScript page;
'   orientation 1 turns the page a quarter for a landscape image.
' - EndDocumentPrinting sends the document, titled PrintJobName, to the printer through CUPS
'   (libcups cupsPrintFile), whose PostScript interpreter decodes the runs.
' - RLECompressOnly(bitmap, file) writes one page, compressed the same way, to the file.
' The tray is the page's paper source kind; the document asks for no tray, so the printer's
' default paper source is used.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace RLECOMPRESSLib2008

    Public Class Compress

        Private myPrintJobName As String = ""
        Private myPrinterName As String = ""
        Private myDocument As StreamWriter
        Private myDocumentFile As String
        Private myPageCount As Integer
        Private myPage As Bitmap
        Private myPageGraphics As Graphics
        Private myPageOrientation As Integer
        Private myHDC As IntPtr = IntPtr.Zero
        Private myFromHandleSucceeded As Boolean

        ' The name the print document is spooled under.
        Public Property PrintJobName() As String
            Get
                Return myPrintJobName
            End Get
            Set(ByVal Value As String)
                myPrintJobName = Value
            End Set
        End Property

        ' The device context of the page being printed (zero when no page is open).
        Public ReadOnly Property HDC() As IntPtr
            Get
                Return myHDC
            End Get
        End Property

        ' True once a page image was taken from the bitmap handle it was given.
        Public ReadOnly Property FromHandleSucceeded() As Boolean
            Get
                Return myFromHandleSucceeded
            End Get
        End Property

        ' Opens a print document on the named printer (the printer's default when blank).
        Public Sub StartPrintDocumentNonDefault(ByVal PrinterName As String, ByVal Orientation As Integer, ByVal Tray As Integer)
            ClosePage()
            If myDocument IsNot Nothing Then myDocument.Close() : File.Delete(myDocumentFile)
            myPrinterName = PrinterName
            myDocumentFile = Path.GetTempFileName()
            myDocument = NewDocument(myDocumentFile, myPrintJobName)
            myPageCount = 0
            myFromHandleSucceeded = False
        End Sub

        ' Takes the page image from hBitmap and opens it as the current page.
        Public Sub RLECompressAndPrint(ByVal hBitmap As IntPtr, ByVal Orientation As Integer, ByVal Tray As Integer)
            myFromHandleSucceeded = False
            If myDocument Is Nothing Then Throw New InvalidOperationException("No print document is open.")
            ClosePage()
            myPage = Image.FromHbitmap(hBitmap)
            myFromHandleSucceeded = True
            myPageOrientation = Orientation
            myPageGraphics = Graphics.FromImage(myPage)
            myHDC = myPageGraphics.GetHdc()
        End Sub

        ' Compresses the current page, with what was drawn on its device context, into the document.
        Public Sub EndPage()
            If myPage Is Nothing Then Return
            Try
                ReleasePageGraphics()
                myPageCount += 1
                WritePage(myDocument, myPage, myPageOrientation, myPageCount)
            Finally
                ClosePage()
            End Try
        End Sub

        ' Closes the print document and sends its pages to the printer.
        Public Sub EndDocumentPrinting()
            ClosePage()
            If myDocument Is Nothing Then Return
            Try
                EndDocument(myDocument, myPageCount)
                myDocument.Close()
                myDocument = Nothing
                If myPageCount > 0 Then
                    Dim printer As String = myPrinterName
                    If String.IsNullOrEmpty(printer) Then printer = New Printing.PrinterSettings().PrinterName
                    If String.IsNullOrEmpty(printer) Then Throw New InvalidOperationException("There is no printer to print " & myPrintJobName & " on.")
                    If cupsPrintFile(printer, myDocumentFile, myPrintJobName, 0, IntPtr.Zero) = 0 Then
                        Throw New IOException("The printer " & printer & " did not take the document " & myPrintJobName & ".")
                    End If
                End If
            Finally
                If myDocument IsNot Nothing Then myDocument.Close()
                myDocument = Nothing
                File.Delete(myDocumentFile)
            End Try
        End Sub

        ' Compresses the page image of hBitmap into FileName, as a one-page document.
        Public Sub RLECompressOnly(ByVal hBitmap As IntPtr, ByVal FileName As String)
            myFromHandleSucceeded = False
            Using page As Bitmap = Image.FromHbitmap(hBitmap)
                myFromHandleSucceeded = True
                Using output As StreamWriter = NewDocument(FileName, myPrintJobName)
                    WritePage(output, page, 0, 1)
                    EndDocument(output, 1)
                End Using
            End Using
        End Sub

        Private Sub ReleasePageGraphics()
            If myPageGraphics Is Nothing Then Return
            If myHDC <> IntPtr.Zero Then myPageGraphics.ReleaseHdc(myHDC)
            myHDC = IntPtr.Zero
            myPageGraphics.Dispose()
            myPageGraphics = Nothing
        End Sub

        Private Sub ClosePage()
            ReleasePageGraphics()
            If myPage IsNot Nothing Then myPage.Dispose()
            myPage = Nothing
        End Sub

        Private Shared Function NewDocument(ByVal fileName As String, ByVal title As String) As StreamWriter
            Dim writer As New StreamWriter(fileName, False, Encoding.ASCII)
            writer.NewLine = vbLf
            writer.WriteLine("%!PS-Adobe-3.0")
            writer.WriteLine("%%Title: " & title)
            writer.WriteLine("%%Pages: (atend)")
            writer.WriteLine("%%EndComments")
            Return writer
        End Function

        Private Shared Sub EndDocument(ByVal writer As StreamWriter, ByVal pages As Integer)
            writer.WriteLine("%%Trailer")
            writer.WriteLine("%%Pages: " & pages)
            writer.WriteLine("%%EOF")
        End Sub

        ' One page: the image's raster in 8-bit grey on white paper, its rows run-length
        ' compressed, drawn at the image's size in inches (its resolution, 300 dpi when it has
        ' none) from the top left of the sheet, turned a quarter for orientation 1.
        Private Shared Sub WritePage(ByVal writer As StreamWriter, ByVal page As Bitmap, ByVal orientation As Integer, ByVal number As Integer)
            Dim w As Integer = page.Width, h As Integer = page.Height
            Dim dpiX As Single = If(page.HorizontalResolution > 1, page.HorizontalResolution, 300)
            Dim dpiY As Single = If(page.VerticalResolution > 1, page.VerticalResolution, 300)
            Dim data As BitmapData = page.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Dim pixels(data.Stride * h - 1) As Byte
            Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)
            Dim stride As Integer = data.Stride
            page.UnlockBits(data)

            writer.WriteLine("%%Page: " & number & " " & number)
            writer.WriteLine("gsave")
            If orientation = 1 Then
                ' The image's top goes along the sheet's left edge.
                writer.WriteLine("90 rotate 0 -" & Points(h, dpiY) & " translate")
            Else
                writer.WriteLine("0 currentpagedevice /PageSize get 1 get " & Points(h, dpiY) & " sub translate")
            End If
            writer.WriteLine(Points(w, dpiX) & " " & Points(h, dpiY) & " scale")
            writer.WriteLine("/DeviceGray setcolorspace")
            writer.WriteLine("<< /ImageType 1 /Width " & w & " /Height " & h & " /BitsPerComponent 8 /Decode [0 1]" & _
                    " /ImageMatrix [" & w & " 0 0 -" & h & " 0 " & h & "]" & _
                    " /DataSource currentfile /ASCIIHexDecode filter /RunLengthDecode filter >> image")
            Dim hex As New HexLines(writer)
            Dim row(w - 1) As Byte
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    Dim i As Integer = y * stride + 4 * x
                    ' Bytes in B, G, R, A order; what is transparent is the paper.
                    Dim grey As Integer = (114 * pixels(i) + 587 * pixels(i + 1) + 299 * pixels(i + 2)) \ 1000
                    row(x) = CByte(255 - (pixels(i + 3) * (255 - grey)) \ 255)
                Next
                RunLengthEncode(row, hex)
            Next
            hex.Add(128)
            hex.Finish()
            writer.WriteLine("grestore")
            writer.WriteLine("showpage")
        End Sub

    End Class

End Namespace
