' Stand-in for the outside barcode library that 001 (EFASTPrint2008) and 002 (EFASTPrint2005)
' reach as TalBar.clsTalBarClass. Written from its callers: it draws a PDF417 symbol
' (Print_2DBarcode, message in MessageBuffer2D) or a Code 39 symbol (Print_Barcode,
' Print_Barcode_Ex, message in MessageBuffer), encoded by ZXing.Net, either into the file named
' in OutputFilename (OutputOption 1, a bitmap image at HorizontalDPI/VerticalDPI, 300 when unset,
' that Image.FromFile reads whatever the file's extension) or onto the device context in
' OutputHDC at XPosInInches/YPosInInches on the page (OutputOption 3). A message ends at its first
' Chr(0).
' Lengths (NarrowBarWidth, PDFModuleWidth, BarCodeHeight) are in thousandths of a centimetre,
' NarrowToWideRatio in tenths, BGColor an OLE colour. Preferences bit 2 prints the message in
' Fontname/FontSize under a Code 39 symbol. Return codes are the library's error numbers
' (0 = done), Print_Barcode_Ex gives the same number as text.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports ZXing
Imports ZXing.Common
Imports ZXing.OneD
Imports ZXing.PDF417
Imports ZXing.PDF417.Internal

Namespace TalBar

    Public Class clsTalBarClass

        Private Const ErrInvalidMessage As Integer = 1
        Private Const ErrInvalidMsgLen As Integer = 2
        Private Const ErrInvalidBarWidth As Integer = 6
        Private Const ErrInvalidHeight As Integer = 8
        Private Const ErrInvalidNarrowToWideRatio As Integer = 12
        Private Const ErrBarCodeTooLarge As Integer = 14
        Private Const ErrInvalidPrinterResolution As Integer = 15
        Private Const ErrMissingFileName As Integer = 16
        Private Const ErrUnableToCreateMetafile As Integer = 17
        Private Const ErrInvalidDeviceContext As Integer = 18
        Private Const ErrInvalidOutputOption As Integer = 19

        ' libgdiplus: a Graphics' device context is locked and unlocked through these.
        Private Declare Function GdipReleaseDC Lib "gdiplus" (ByVal graphics As IntPtr, ByVal hdc As IntPtr) As Integer
        Private Declare Function GdipGetDC Lib "gdiplus" (ByVal graphics As IntPtr, ByRef hdc As IntPtr) As Integer

        Private Const PrefPrintText As Integer = 2
        Private Const DefaultDPI As Integer = 300

        Public Property MessageBuffer As String = ""
        Public Property MessageBuffer2D As String = ""
        Public Property OutputOption As Integer = 3
        Public Property OutputFilename As String = ""
        Public Property OutputHDC As IntPtr = IntPtr.Zero
        Public Property XPosInInches As Single
        Public Property YPosInInches As Single
        Public Property HorizontalDPI As Integer
        Public Property VerticalDPI As Integer
        Public Property Preferences As Integer
        Public Property BarWidthReduction As Integer
        Public Property PDFMaxRows As Integer = 90
        Public Property PDFMaxCols As Integer = 30
        Public Property PDFPctOverhead As Integer
        Public Property PDFSecurityLevel As Integer = 9
        Public Property PDFModuleWidth As Integer = 38
        Public Property BGColor As Integer = &HFFFFFF
        Public Property BarCodeHeight As Integer = 1270
        Public Property Fontname As String = "Arial"
        Public Property FontSize As Integer = 10
        Public Property NarrowBarWidth As Integer = 50
        Public Property NarrowToWideRatio As Integer = 25

        ''' <summary>Draws MessageBuffer2D as a PDF417 symbol.</summary>
        Public Function Print_2DBarcode() As Integer
            Dim msg As String = Clean(MessageBuffer2D)
            If msg.Length = 0 Then Return ErrInvalidMsgLen
            If PDFModuleWidth <= 0 Then Return ErrInvalidBarWidth
            Dim hints As New Dictionary(Of EncodeHintType, Object)
            hints(EncodeHintType.MARGIN) = 0
            hints(EncodeHintType.PDF417_ASPECT_RATIO) = PDF417AspectRatio.A3
            hints(EncodeHintType.PDF417_COMPACTION) = Compaction.AUTO
            hints(EncodeHintType.PDF417_DIMENSIONS) = New Dimensions(1, Math.Max(1, If(PDFMaxCols > 0, PDFMaxCols, 30)), 3, Math.Max(3, If(PDFMaxRows > 0, PDFMaxRows, 90)))
            If PDFSecurityLevel >= 0 AndAlso PDFSecurityLevel <= 8 Then
                hints(EncodeHintType.ERROR_CORRECTION) = CType(PDFSecurityLevel, PDF417ErrorCorrectionLevel)
            Else
                hints(EncodeHintType.ERROR_CORRECTION) = PDF417ErrorCorrectionLevel.AUTO
            End If
            Dim matrix As BitMatrix
            Try
                matrix = New PDF417Writer().encode(msg, BarcodeFormat.PDF_417, 0, 0, hints)
            Catch ex As ArgumentException
                Return ErrInvalidMessage
            Catch ex As Exception
                Return ErrBarCodeTooLarge
            End Try
            Dim runs As New List(Of Boolean())
            For y As Integer = 0 To matrix.Height - 1
                Dim row(matrix.Width - 1) As Boolean
                For x As Integer = 0 To matrix.Width - 1
                    row(x) = matrix(x, y)
                Next
                runs.Add(row)
            Next
            Return Output(Function(dpiX As Single, dpiY As Single) RenderMatrix(runs, dpiX, dpiY), False)
        End Function

        ''' <summary>Draws MessageBuffer as a Code 39 symbol.</summary>
        Public Function Print_Barcode() As Integer
            Dim msg As String = Clean(MessageBuffer)
            If msg.Length = 0 Then Return ErrInvalidMsgLen
            If NarrowBarWidth <= 0 Then Return ErrInvalidBarWidth
            If BarCodeHeight <= 0 Then Return ErrInvalidHeight
            If NarrowToWideRatio < 20 OrElse NarrowToWideRatio > 30 Then Return ErrInvalidNarrowToWideRatio
            Dim modules As Boolean()
            Try
                modules = New Code39Writer().encode(msg)
            Catch ex As Exception
                Return ErrInvalidMessage
            End Try
            Return Output(Function(dpiX As Single, dpiY As Single) RenderCode39(modules, msg, dpiX, dpiY), True)
        End Function

        ''' <summary>Print_Barcode with its result as text ("0" when drawn).</summary>
        Public Function Print_Barcode_Ex() As String
            Return CStr(Print_Barcode())
        End Function

        Private Shared Function Clean(ByVal s As String) As String
            If s Is Nothing Then Return ""
            Dim i As Integer = s.IndexOf(ChrW(0))
            If i >= 0 Then s = s.Substring(0, i)
            Return s
        End Function

        Private Shared Function Inches(ByVal thousandthsOfCm As Integer) As Double
            Return thousandthsOfCm / 2540.0
        End Function

        ' Sends the symbol, drawn for the target's resolution, to the file or the device context.
        Private Function Output(ByVal render As Func(Of Single, Single, Bitmap), ByVal oneD As Boolean) As Integer
            Select Case OutputOption
                Case 1
                    Dim fileName As String = Clean(OutputFilename)
                    If fileName.Length = 0 Then Return ErrMissingFileName
                    Dim dpiX As Integer = If(HorizontalDPI > 0, HorizontalDPI, DefaultDPI)
                    Dim dpiY As Integer = If(VerticalDPI > 0, VerticalDPI, dpiX)
                    If dpiX < 0 OrElse dpiY < 0 Then Return ErrInvalidPrinterResolution
                    Try
                        Using bmp As Bitmap = render(dpiX, dpiY)
                            Using fs As New FileStream(fileName, FileMode.Create, FileAccess.Write)
                                bmp.Save(fs, ImageFormat.Bmp)
                            End Using
                        End Using
                    Catch ex As Exception
                        Return ErrUnableToCreateMetafile
                    End Try
                    Return 0
                Case 3
                    If OutputHDC = IntPtr.Zero Then Return ErrInvalidDeviceContext
                    Dim g As Graphics
                    Try
                        g = Graphics.FromHdc(OutputHDC)
                    Catch ex As Exception
                        Return ErrInvalidDeviceContext
                    End Try
                    ' Under libgdiplus a device context is the Graphics that gave it out (a printer
                    ' page), or a new Graphics on the same bitmap. The first kind stays the caller's
                    ' to dispose, and is locked while the caller holds its context: it is unlocked
                    ' for the drawing and locked again for the caller to release.
                    Dim own As Boolean = True
                    Dim locked As Boolean = False
                    Try
                        Dim h As IntPtr = g.GetHdc()
                        own = (h <> OutputHDC)
                        g.ReleaseHdc(h)
                    Catch ex As MemberAccessException
                        own = False
                        locked = True
                    Catch
                    End Try
                    If locked AndAlso GdipReleaseDC(OutputHDC, OutputHDC) <> 0 Then
                        GC.SuppressFinalize(g)
                        Return ErrInvalidDeviceContext
                    End If
                    Try
                        Dim dpiX As Single = Math.Max(g.DpiX, DefaultDPI)
                        Dim dpiY As Single = Math.Max(g.DpiY, DefaultDPI)
                        Using bmp As Bitmap = render(dpiX, dpiY)
                            Dim state As GraphicsState = g.Save()
                            g.ResetTransform()
                            g.PageUnit = GraphicsUnit.Inch
                            g.InterpolationMode = InterpolationMode.NearestNeighbor
                            g.PixelOffsetMode = PixelOffsetMode.Half
                            g.DrawImage(bmp, New RectangleF(XPosInInches, YPosInInches, bmp.Width / dpiX, bmp.Height / dpiY))
                            g.Restore(state)
                        End Using
                    Catch ex As Exception
                        Return ErrInvalidDeviceContext
                    Finally
                        If locked Then
                            Dim again As IntPtr
                            GdipGetDC(OutputHDC, again)
                        End If
                        If own Then g.Dispose() Else GC.SuppressFinalize(g)
                    End Try
                    Return 0
                Case Else
                    Return ErrInvalidOutputOption
            End Select
        End Function

        Private Function NewCanvas(ByVal w As Integer, ByVal h As Integer, ByVal dpiX As Single, ByVal dpiY As Single, ByRef g As Graphics) As Bitmap
            Dim bmp As New Bitmap(Math.Max(1, w), Math.Max(1, h), PixelFormat.Format24bppRgb)
            bmp.SetResolution(dpiX, dpiY)
            g = Graphics.FromImage(bmp)
            g.Clear(ColorTranslator.FromOle(BGColor))
            Return bmp
        End Function

        ' PDF417: each module PDFModuleWidth wide, rows three modules high, two modules of quiet zone.
        Private Function RenderMatrix(ByVal rows As List(Of Boolean()), ByVal dpiX As Single, ByVal dpiY As Single) As Bitmap
            Dim mx As Integer = Math.Max(1, CInt(Math.Round(Inches(PDFModuleWidth) * dpiX)))
            Dim my As Integer = Math.Max(1, CInt(Math.Round(Inches(PDFModuleWidth) * dpiY)))
            Dim quiet As Integer = 2
            Dim cols As Integer = rows(0).Length
            Dim g As Graphics = Nothing
            Dim bmp As Bitmap = NewCanvas((cols + 2 * quiet) * mx, (rows.Count + 2 * quiet) * my, dpiX, dpiY, g)
            Using g
                For y As Integer = 0 To rows.Count - 1
                    For x As Integer = 0 To cols - 1
                        If rows(y)(x) Then g.FillRectangle(Brushes.Black, (x + quiet) * mx, (y + quiet) * my, mx, my)
                    Next
                Next
            End Using
            Return bmp
        End Function

        ' Code 39: ZXing gives narrow elements one module and wide ones two; they are drawn
        ' NarrowBarWidth and NarrowBarWidth * NarrowToWideRatio / 10 wide.
        Private Function RenderCode39(ByVal modules As Boolean(), ByVal text As String, ByVal dpiX As Single, ByVal dpiY As Single) As Bitmap
            Dim narrow As Integer = Math.Max(1, CInt(Math.Round(Inches(NarrowBarWidth) * dpiX)))
            Dim wide As Integer = Math.Max(narrow + 1, CInt(Math.Round(narrow * NarrowToWideRatio / 10.0)))
            Dim barHeight As Integer = Math.Max(1, CInt(Math.Round(Inches(BarCodeHeight) * dpiY)))
            Dim quiet As Integer = 10 * narrow
            Dim elements As New List(Of KeyValuePair(Of Boolean, Integer))
            Dim i As Integer = 0
            While i < modules.Length
                Dim j As Integer = i
                While j < modules.Length AndAlso modules(j) = modules(i)
                    j += 1
                End While
                elements.Add(New KeyValuePair(Of Boolean, Integer)(modules(i), If(j - i > 1, wide, narrow)))
                i = j
            End While
            Dim total As Integer = 2 * quiet
            For Each e As KeyValuePair(Of Boolean, Integer) In elements
                total += e.Value
            Next
            Dim printText As Boolean = (Preferences And PrefPrintText) <> 0
            Dim textFont As Font = Nothing
            Dim textHeight As Integer = 0
            If printText Then
                Try
                    textFont = New Font(If(String.IsNullOrEmpty(Fontname), "Arial", Fontname), If(FontSize > 0, FontSize, 10), GraphicsUnit.Point)
                Catch
                    textFont = New Font(FontFamily.GenericSansSerif, If(FontSize > 0, FontSize, 10), GraphicsUnit.Point)
                End Try
                textHeight = CInt(Math.Ceiling(textFont.GetHeight(dpiY)))
            End If
            Dim g As Graphics = Nothing
            Dim bmp As Bitmap = NewCanvas(total, barHeight + textHeight, dpiX, dpiY, g)
            Using g
                Dim x As Integer = quiet
                For Each e As KeyValuePair(Of Boolean, Integer) In elements
                    If e.Key Then g.FillRectangle(Brushes.Black, x, 0, e.Value, barHeight)
                    x += e.Value
                Next
                If printText Then
                    Using sf As New StringFormat With {.Alignment = StringAlignment.Center}
                        g.DrawString("*" & text & "*", textFont, Brushes.Black, New RectangleF(0, barHeight, total, textHeight), sf)
                    End Using
                    textFont.Dispose()
                End If
            End Using
            Return bmp
        End Function

    End Class

End Namespace
