' Stand-in for RLECOMPRESSLib.Compress, the outside library that EFASTPrint2005 uses to send
' compressed page images to the printer. Only the members EFASTPrint2005 calls are here.
' StartPrintDocument opens a print document; RLECompressAndPrint takes each page image from the
' GDI+ bitmap handle it is given, turns it into an 8-bit grey raster and run-length compresses every
' row (the PostScript RunLengthDecode format: a length byte 0-127 before 1-128 literal bytes, or
' 129-255 before one byte repeated 257 - length times; 128 ends the data); EndDocumentPrinting
' sends the document, a PostScript page per compressed raster, to the default printer through CUPS
' (libcups cupsPrintFile), whose PostScript interpreter decodes the runs.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace RLECOMPRESSLib

    Public Class Compress

        Private myPrintJobName As String = ""
        Private myDocument As StreamWriter
        Private myDocumentFile As String
        Private myPageCount As Integer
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

        ' Opens a new print document; no page has been taken from a handle yet.
        Public Sub StartPrintDocument()
            If myDocument IsNot Nothing Then myDocument.Close() : File.Delete(myDocumentFile)
            myDocumentFile = Path.GetTempFileName()
            myDocument = New StreamWriter(myDocumentFile, False, Encoding.ASCII)
            myDocument.NewLine = vbLf
            myDocument.WriteLine("%!PS-Adobe-3.0")
            myDocument.WriteLine("%%Title: " & myPrintJobName)
            myDocument.WriteLine("%%Pages: (atend)")
            myDocument.WriteLine("%%EndComments")
            myPageCount = 0
            myFromHandleSucceeded = False
        End Sub

        ' Takes the page image from hBitmap, compresses its raster and adds it to the document as a
        ' page of the image's size (its resolution gives the inches).
        Public Sub RLECompressAndPrint(ByVal hBitmap As IntPtr)
            myFromHandleSucceeded = False
            If myDocument Is Nothing Then Throw New InvalidOperationException("No print document is open.")
            Using page As Bitmap = Image.FromHbitmap(hBitmap)
                myFromHandleSucceeded = True
                Dim w As Integer = page.Width, h As Integer = page.Height
                Dim dpiX As Single = If(page.HorizontalResolution > 0, page.HorizontalResolution, 300)
                Dim dpiY As Single = If(page.VerticalResolution > 0, page.VerticalResolution, 300)
                Dim data As BitmapData = page.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
                Dim pixels(data.Stride * h - 1) As Byte
                Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)
                Dim stride As Integer = data.Stride
                page.UnlockBits(data)

                myPageCount += 1
                myDocument.WriteLine("%%Page: " & myPageCount & " " & myPageCount)
                myDocument.WriteLine("gsave")
                myDocument.WriteLine(Points(w, dpiX) & " " & Points(h, dpiY) & " scale")
                myDocument.WriteLine("/DeviceGray setcolorspace")
                myDocument.WriteLine("<< /ImageType 1 /Width " & w & " /Height " & h & " /BitsPerComponent 8 /Decode [0 1]" & _
                        " /ImageMatrix [" & w & " 0 0 -" & h & " 0 " & h & "]" & _
                        " /DataSource currentfile /ASCIIHexDecode filter /RunLengthDecode filter >> image")
                Dim hex As New HexLines(myDocument)
                Dim row(w - 1) As Byte
                For y As Integer = 0 To h - 1
                    For x As Integer = 0 To w - 1
                        Dim i As Integer = y * stride + 3 * x
                        row(x) = CByte((114 * pixels(i) + 587 * pixels(i + 1) + 299 * pixels(i + 2)) \ 1000)
                    Next
                    RunLengthEncode(row, hex)
                Next
                hex.Add(128)
                hex.Finish()
                myDocument.WriteLine("grestore")
                myDocument.WriteLine("showpage")
            End Using
        End Sub

        ' Closes the print document opened by StartPrintDocument and sends its pages to the printer.
        Public Sub EndDocumentPrinting()
            If myDocument Is Nothing Then Return
            Try
                myDocument.WriteLine("%%Trailer")
                myDocument.WriteLine("%%Pages: " & myPageCount)
                myDocument.WriteLine("%%EOF")
                myDocument.Close()
                myDocument = Nothing
                If myPageCount > 0 Then
                    Dim printer As String = New Printing.PrinterSettings().PrinterName
                    If String.IsNullOrEmpty(printer) Then Throw New InvalidOperationException("There is no default printer.")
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

        ' True once a page image has been taken from the bitmap handle it was given.
        Public ReadOnly Property FromHandleSucceeded() As Boolean
            Get
                Return myFromHandleSucceeded
            End Get
        End Property

    End Class

End Namespace
