' Processes a filing job: ProcessFiling rejects an unset ELF option, prints or saves through
' PrintFilingWithOpts, then creates or appends the ELF. It reports each outcome through
' RaiseProcessStatusEvent and traces it through TracePrintCom. SetUpForPrintingPaper builds the
' shared PrintDocument myPD, checks the printer and picks the resolution and paper source. It must
' run before PrintPaperWithCompression, which reads myPD's printer name and falls back to
' myPD.Print when RLE compression fails. The remaining helpers turn any image into a two-level
' 8bpp indexed bitmap. They pass pixel bytes through the shared fields m_PixBytes and
' m_RowSizeBytes.
Option Explicit On

Imports EFAST.EFASTPrint2008.Win32API

Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices



Partial Public NotInheritable Class EFASTPrint2008

#Region "Members"

#End Region

    ''' <summary>
    ''' Runs the print/save step first and the ELF step second, then raises FilingProcessed only if
    ''' neither path exits early or throws.
    ''' </summary>
    Friend Sub ProcessFiling(ByVal CompressImage As Boolean, _
                                ByVal theJobNumber As Integer, _
                                ByVal printJobName As String, _
                                ByVal PrintFiling As Boolean, _
                                ByVal CreateELF As eELF, _
                                ByVal SaveImage As Boolean)
        Dim CreateELFOption As Boolean
        Try

            ' Only NoELFOption is rejected here; every other value falls through to the steps
            ' below.
            Select Case CreateELF
                Case eELF.NoELFOption
                    RaiseProcessStatusEvent(theJobNumber.ToString, _
                                            printJobName, _
                                            "Unknown create elf option type.", _
                                            Now.ToString, _
                                            ePrintJobOutcome.UnableToPrintFiling)

                    If DoTrace(TraceLevel.Warning) Then Call TracePrintCom( _
                        "Unknown create elf option type.", _
                        TraceLevel.Warning, _
                        New System.Diagnostics.StackTrace(True).GetFrame(0).GetMethod.Name)

                    Exit Sub
            End Select

            ' True for both CreateELF and AppendELF; passed to the print step so it knows ELF work
            ' follows it.
            CreateELFOption = CreateELF = eELF.CreateELF Or CreateELF = eELF.AppendELF

            ' With PrintFiling and SaveImage both False, only the ELF step and the final event
            ' run.
            If PrintFiling Or SaveImage Then
                Call PrintFilingWithOpts(CreateELFOption, theJobNumber, printJobName, CompressImage, PrintFiling, SaveImage)
                If DoTrace(TraceLevel.Info) Then Call TracePrintCom( _
                    "Printing filing with options. ELF processing to follow.", _
                    TraceLevel.Info, _
                    New System.Diagnostics.StackTrace(True).GetFrame(0).GetMethod.Name)
            End If

            If CreateELF = eELF.CreateELF Then
                ' Me is needed because the CreateELF parameter hides the method name; a True
                ' result means failure, and the second argument picks create (False) or append
                ' (True).
                If Me.CreateELF(theJobNumber, False) Then
                    RaiseProcessStatusEvent(theJobNumber.ToString, _
                                            printJobName, _
                                            "Unable to create ELF", _
                                            Now.ToString, _
                                            ePrintJobOutcome.UnableToProcessFiling)
                    If DoTrace(TraceLevel.Warning) Then Call TracePrintCom( _
                        "ELF creation failure.", _
                        TraceLevel.Warning, _
                        New System.Diagnostics.StackTrace(True).GetFrame(0).GetMethod.Name)
                    Exit Sub
                End If
            ElseIf CreateELF = eELF.AppendELF Then
                If Me.CreateELF(theJobNumber, True) Then
                    RaiseProcessStatusEvent(theJobNumber.ToString, _
                                            printJobName, _
                                            "Unable to append ELF", _
                                            Now.ToString, _
                                            ePrintJobOutcome.UnableToProcessFiling)
                    If DoTrace(TraceLevel.Warning) Then Call TracePrintCom( _
                        "ELF appending failure.", _
                        TraceLevel.Warning, _
                        New System.Diagnostics.StackTrace(True).GetFrame(0).GetMethod.Name)
                    Exit Sub
                End If
            End If

            ' Reached only when the ELF step, if any, did not report failure; NoELFOption exits
            ' before this.
            RaiseProcessStatusEvent(theJobNumber.ToString, _
                                    printJobName, _
                                    "", _
                                    Now.ToString, _
                                    ePrintJobOutcome.FilingProcessed)
            If DoTrace(TraceLevel.Verbose) Then Call TracePrintCom( _
                "Competed processing filing", _
                TraceLevel.Verbose, _
                New System.Diagnostics.StackTrace(True).GetFrame(0).GetMethod.Name)


        Catch ex As Exception
            ' Any exception from either step ends up here as UnableToProcessFiling, and
            ' FilingProcessed is not raised.
            RaiseProcessStatusEvent(theJobNumber.ToString, _
                                                    printJobName, _
                                                    "Unable to ProcessFiling: " & ex.Message, _
                                                    Now.ToString, _
                                                    ePrintJobOutcome.UnableToProcessFiling)
            If DoTrace(TraceLevel.Warning) Then Call TracePrintCom( _
            "Unable to ProcessFiling: " & ex.Message & ". Print job name: " & _
            printJobName, _
            TraceLevel.Warning, _
            New System.Diagnostics.StackTrace(True).GetFrame(0).GetMethod.Name)
        End Try


    End Sub


    ''' <summary>
    ''' Set up printing before commencing printing.
    ''' </summary>
    ''' <param name="theJobNumber">Job number.</param>
    ''' <returns>Returns false if set up fails.</returns>
    ''' <remarks>Sets up the printing document and its page handlers and checks the printer settings.
    ''' A resolution of 300 is used if available, otherwise the lowest resolution above 300 that is
    ''' below the default resolution. If a printer tray is set and page by page paper source is not used,
    ''' the paper source with the tray's name is set; if none is found set up fails.</remarks>
    Private Function SetUpForPrintingPaper(ByVal theJobNumber As Integer) As Boolean
        Dim myEventTime As Date
        Dim PrinterResolution As PrinterResolution
        Dim isSourceSet As Boolean


        myEventTime = Now

        ' A new PrintDocument is built on each call; StandardPrintController prints without a
        ' progress dialog. PD_PrintImage draws each page, and SetPrintPageSettings runs before
        ' each page.
        myPD = New Printing.PrintDocument()
        myPD.PrintController = New StandardPrintController()
        AddHandler myPD.PrintPage, AddressOf PD_PrintImage
        AddHandler myPD.QueryPageSettings, AddressOf SetPrintPageSettings

        If Not PrinterName Is Nothing AndAlso PrinterName <> "" Then
            ' Mono throws on a printer name it does not know, where .NET leaves the settings
            ' invalid; IsValid below reports it either way.
            Try
                ' Only NullReferenceException is swallowed; any other exception propagates to the
                ' caller.
                myPD.PrinterSettings.PrinterName = PrinterName
            Catch ex As NullReferenceException
            End Try

            ' An unknown printer name stops setup with message 10006 and a False result.
            If Not myPD.PrinterSettings.IsValid Then
                myEventTime = System.DateTime.Now
                RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "", _
                myEventTime.ToString, ePrintJobOutcome.InvalidPrinterSettings)
                RaiseMessage(CONST_ERROR_10006)
                If DoTrace(TraceLevel.Error) Then Call TracePrintCom( _
                              "Printer settings invalid. Printer name: " & PrinterName, _
                              TraceLevel.Error, _
                       New System.Diagnostics.StackTrace(True).GetFrame(0).GetMethod.Name)
                Return False
            End If
        Else
            ' With no name given, the default printer's name is written back so later traces and
            ' myPrinter show the real printer.
            PrinterName = myPD.PrinterSettings.PrinterName
        End If

        myPrinter = PrinterName


        'set the resolution for the printer 
        'We need to do that before setting the tray

        For Each PrinterResolution In myPD.PrinterSettings.PrinterResolutions

            ' Each accepted resolution becomes the new bar for the next one, so the loop keeps
            ' lowering toward 300. Example: default 600, list 1200, 400, 360, 300. 1200 fails, 400
            ' is set, 360 < 400 is set, then 300 is set and the loop exits. Order matters: a list
            ' 360, 400 ends at 360.
            If PrinterResolution.X > 300 And PrinterResolution.X < _
             myPD.PrinterSettings.DefaultPageSettings.PrinterResolution.X Then
                myPD.PrinterSettings.DefaultPageSettings.PrinterResolution = PrinterResolution
            Else
                If PrinterResolution.X = 300 Then
                    myPD.PrinterSettings.DefaultPageSettings.PrinterResolution = _
                    PrinterResolution
                    Exit For
                End If
            End If

        Next

        ' Unlike the first check, this one only reports the event and trace; setup continues.
        If Not myPD.PrinterSettings.IsValid Then
            myEventTime = System.DateTime.Now
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "", _
            myEventTime.ToString, ePrintJobOutcome.InvalidPrinterSettings)
            If DoTrace(TraceLevel.Error) Then Call TracePrintCom( _
                    "Printer settings invalid (Second check). Printer name: " & PrinterName, _
                    TraceLevel.Error, _
           New System.Diagnostics.StackTrace(True).GetFrame(0).GetMethod.Name)
        End If


        If PrinterTray <> "" Then
            ' The value held in myUsePageByPagePaperSource switches to per-page paper sources; the
            ' flag is only ever set here, not cleared.
            If PrinterTray = myUsePageByPagePaperSource Then
                myIsUsePageByPagePaperSource = True
            End If

            'no need to check availability of paper source for page by page printing

            If Not myIsUsePageByPagePaperSource Then

                'We have to iterate through the collection.

                isSourceSet = False

                ' Paper sources are matched by name, trimmed and case-insensitively, and the first
                ' match wins. For example, " Tray 2 " matches "TRAY 2".
                For Each tempPaperSource As PaperSource In myPD.PrinterSettings.PaperSources
                    If _
                    UCase(Trim(PrinterTray)) = _
                    UCase(Trim(tempPaperSource.SourceName)) Then
                        myPD.DefaultPageSettings.PaperSource = tempPaperSource
                        isSourceSet = True
                        Exit For
                    End If
                Next


                ' Reached only when a named tray is requested; an empty PrinterTray skips this
                ' block and keeps the printer's default source.
                If Not isSourceSet Then
                    myEventTime = System.DateTime.Now
                    RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "", _
                    myEventTime.ToString, ePrintJobOutcome.PaperSourceNotFound)
                    RaiseMessage(CONST_ERROR_10008)
                    If DoTrace(TraceLevel.Error) Then Call TracePrintCom( _
                        "Printer settings invalid (Fifth check). Invalid paper source. Printer name: " & _
                        PrinterName, _
                        TraceLevel.Error, _
                        New System.Diagnostics.StackTrace(True).GetFrame(0).GetMethod.Name)
                    Return False
                End If

            End If


        End If 'If PrinterTray 

        Return True
    End Function
    ''' <summary>
    ''' Prints through myRLECompress on the printer chosen by SetUpForPrintingPaper, so myPD must
    ''' already exist. Every path that does not throw returns True, including the uncompressed
    ''' fallback.
    ''' </summary>
    Private Function PrintPaperWithCompression(ByVal theJobNumber As Integer, _
                                             ByVal ELFActivityToFollow As Boolean, _
                                             ByVal SaveImage As Boolean) As Boolean

        Dim myEventTime As Date

        myEventTime = Now
        myRLECompress.PrintJobName = ThePrintJobName

        'We need to pass the printer name for non-default settings for the firing.
        myRLECompress.StartPrintDocumentNonDefault(myPD.PrinterSettings.PrinterName, 0, 0)

        ' Both branches pick the spooled outcome the same way: SaveImage wins over
        ' ELFActivityToFollow, giving SpooledNowSaving, then SpooledNowELF, then SpooledToPrinter.
        If PrintImageCompressed() Then
            If DoTrace(TraceLevel.Info) Then Call TracePrintCom( _
                "Printed compressed image.", _
                TraceLevel.Info, _
                New System.Diagnostics.StackTrace(True).GetFrame(0).GetMethod.Name)

            If Not (SaveImage) Then
                If Not (ELFActivityToFollow) Then
                    RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "", _
                    myEventTime.ToString, ePrintJobOutcome.SpooledToPrinter)
                Else
                    RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "", _
                    myEventTime.ToString, ePrintJobOutcome.SpooledNowELF)
                End If
            Else
                RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "", _
                myEventTime.ToString, ePrintJobOutcome.SpooledNowSaving)
            End If
            'This is for compression
            myRLECompress.EndDocumentPrinting()
        Else
            'Printing an RLECompressed bmp failed

            If myRLECompress.FromHandleSucceeded Then
                ' This branch means the GDI+ handle was obtained but compression failed. The Else
                ' means the handle itself failed. Both report UnableToCompressImage before the
                ' fallback print.
                RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Unable to compress image for printing", _
                myEventTime.ToString, ePrintJobOutcome.UnableToCompressImage)
                If DoTrace(TraceLevel.Warning) Then Call TracePrintCom( _
                 "Unable to compress image for printing", _
                 TraceLevel.Warning, _
                 New System.Diagnostics.StackTrace(True).GetFrame(0).GetMethod.Name)
            Else
                RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Unable to get handle for GDI+ bitmap", _
                myEventTime.ToString, ePrintJobOutcome.UnableToCompressImage)
                If DoTrace(TraceLevel.Warning) Then Call TracePrintCom( _
                 "Unable to get handle for GDI+ bitmap", _
                 TraceLevel.Warning, _
                 New System.Diagnostics.StackTrace(True).GetFrame(0).GetMethod.Name)
            End If

            myRLECompress.EndDocumentPrinting()
            ' The compression flag is cleared before printing through myPD, whose PrintPage
            ' handler is PD_PrintImage; the compressed document is ended first.
            myCompressImage = False
            'We must call Print otherwise the starting of another document will fail.
            myPD.Print()
            If DoTrace(TraceLevel.Verbose) Then Call TracePrintCom( _
              "Printing compressed image complete.", _
              TraceLevel.Verbose, _
              New System.Diagnostics.StackTrace(True).GetFrame(0).GetMethod.Name)
            ' The time is refreshed so the spooled event carries the fallback's completion time,
            ' not the start time.
            myEventTime = Now

            If Not (SaveImage) Then
                If Not (ELFActivityToFollow) Then
                    RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "", _
                    myEventTime.ToString, ePrintJobOutcome.SpooledToPrinter)
                Else
                    RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "", _
                    myEventTime.ToString, ePrintJobOutcome.SpooledNowELF)
                End If
            Else
                RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "", _
                myEventTime.ToString, ePrintJobOutcome.SpooledNowSaving)
            End If

        End If


        Return True

    End Function
    ''' <summary>
    ''' Picks the smallest indexed format that can hold nColors: up to 2 gives 1bpp (2 entries), 3
    ''' to 16 gives 4bpp (16 entries), and more than 16 gives 8bpp (256 entries).
    ''' </summary>
    Private Function GetColorPalette(ByVal nColors As Integer) As ColorPalette
        Dim pf As PixelFormat = PixelFormat.Format1bppIndexed

        If nColors > 2 Then pf = PixelFormat.Format4bppIndexed
        If nColors > 16 Then pf = PixelFormat.Format8bppIndexed

        ' ColorPalette has no public constructor, so a 1x1 bitmap of the chosen format supplies
        ' one; only the palette is kept.
        Dim bm As New Bitmap(1, 1, pf)
        ' Get the ColorPalette from the Bitmap
        Dim cp As ColorPalette = bm.Palette
        bm.Dispose()
        Return cp

    End Function

#Region "Experimental"

    ''' <summary>
    ''' Reads the whole bitmap as 24bpp B,G,R bytes into m_PixBytes and records the padded row
    ''' length in m_RowSizeBytes. CompressImageTo8Bit depends on both fields.
    ''' </summary>
    Private Sub CopyBitmap(ByVal bm As Bitmap)
        Dim rect As New Rectangle(0, 0, bm.Width, bm.Height)
        m_BitmapData = bm.LockBits(rect, ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
        m_RowSizeBytes = m_BitmapData.Stride
        Dim numBytes As Integer = m_BitmapData.Stride * m_BitmapData.Height
        ' VB's ReDim takes an upper bound, so the array has numBytes + 1 elements.
        ReDim m_PixBytes(numBytes)
        Marshal.Copy(m_BitmapData.Scan0, m_PixBytes, 0, numBytes)
        bm.UnlockBits(m_BitmapData)
        m_BitmapData = Nothing
    End Sub

    ''' <summary>
    ''' Converts an image to an 8bpp indexed bitmap whose pixels are only index 0 (black) or 1
    ''' (white), using a luminance threshold. The caller owns the returned bitmap.
    ''' </summary>
    Private Function CompressImageTo8Bit(ByVal sourceImage As Image) As Bitmap
        Dim width As Integer = sourceImage.Width
        Dim height As Integer = sourceImage.Height

        Dim destBM As New Bitmap(width, height, PixelFormat.Format8bppIndexed)  'Destination

        ' A 2-entry palette on an 8bpp bitmap; index values above 1 are never written.
        Dim cp As ColorPalette = GetColorPalette(2)

        'populate 2 entries (black and white) for an indexed image
        For index As Integer = 0 To 1
            ' With two levels, index 0 gives gray 0 (black) and index 1 gives 255 (white).
            Dim gray As Double = index * 255 / (2 - 1)
            cp.Entries(index) = Color.FromArgb(255, CInt(gray), CInt(gray), CInt(gray))
        Next

        destBM.Palette = cp

        ' Drawing into a 32bpp ARGB bitmap of the same size normalizes any source pixel format
        ' before the bytes are read.
        Dim srcBM As New Bitmap(width, height, PixelFormat.Format32bppArgb)   'Source
        Dim gfx As Graphics = Graphics.FromImage(srcBM)
        gfx.PageUnit = GraphicsUnit.Pixel
        gfx.DrawImage(sourceImage, 0, 0, width, height)
        gfx.Dispose()

        Dim rect As New Rectangle(0, 0, width, height)
        Dim bmData As BitmapData = destBM.LockBits(rect, ImageLockMode.WriteOnly, PixelFormat.Format8bppIndexed)
        Dim ptr As IntPtr = bmData.Scan0
        Dim destPtr As IntPtr

        ' Taken together, the copy below always starts at the buffer's lowest address.
        If bmData.Stride > 0 Then
            destPtr = ptr
        Else
            'If the stride is negative, Scan0 points to the last scan line in the buffer.
            destPtr = ptr + bmData.Stride * (height - 1)
        End If

        Dim strideAbs As Integer = Math.Abs(bmData.Stride)

        ' The upper bound makes this height * strideAbs + 1 bytes. Row y starts at y * strideAbs,
        ' and bytes past width stay 0.
        Dim pixeldata(height * strideAbs) As Byte

        Dim cloneBM As New Bitmap(width, height, PixelFormat.Format32bppArgb)
        ' The clone replaces the bitmap created on the line above; CopyBitmap then reads it into
        ' m_PixBytes.
        cloneBM = CType(srcBM.Clone(), Bitmap)
        CopyBitmap(cloneBM)

        Dim pixPos As Long = 0
        Dim x, y As Integer
        For y = 0 To height - 1
            For x = 0 To width - 1
                Dim index As Integer = y * strideAbs + x

                ' A 24bppRgb pixel is stored as the bytes B, G, R.
                Dim B As Byte = m_PixBytes(CInt(pixPos))
                Dim G As Byte = m_PixBytes(CInt(pixPos + 1))
                Dim R As Byte = m_PixBytes(CInt(pixPos + 2))
                pixPos += 3

                'NTSC weighting formula: Y = 0.299 * R + 0.587 * G + 0.114 * B
                Dim PixValGray As Double = R * 0.299 + G * 0.587 + B * 0.114
                ' Dividing by 255 and rounding thresholds at 127.5. Pure red gives 76.245, then
                ' 0.299, so 0 (black). Pure green gives 149.685, then 0.587, so 1 (white).
                ' Math.Round's default to-even rounding sends exactly 0.5 to 0.
                Dim PixValGrayND As Double = Math.Round((PixValGray) * 1 / 255)

                pixeldata(index) = CType(PixValGrayND, Byte)

            Next
            ' Each source row is padded to its stride.
            pixPos += m_RowSizeBytes - width * 3
        Next

        'Copies the byte array to the locked bitmap data.
        Win32API.CopyArrayTo(destPtr, pixeldata, height * strideAbs)

        ' Unlocking commits the copied bytes to destBM.
        destBM.UnlockBits(bmData)

        ' Matches the 300 dpi that SetUpForPrintingPaper prefers on the printer.
        destBM.SetResolution(300, 300)   'assume 300 dpi

        ' Only the two working bitmaps are disposed; destBM is returned to the caller.
        CompressImageTo8Bit = destBM

        If Not srcBM Is Nothing Then srcBM.Dispose()
        If Not cloneBM Is Nothing Then cloneBM.Dispose()

    End Function


#End Region
End Class
