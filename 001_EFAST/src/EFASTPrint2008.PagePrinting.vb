#Region " Imports "
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports RLECOMPRESSLib2008
Imports System.IO
Imports TalBar
Imports System.Windows.Forms
Imports System.Management
#End Region '  Imports 

Partial Public NotInheritable Class EFASTPrint2008

#Region " Methods "
    ''' <summary>
    ''' libgdiplus (Mono) places text on a printer page in points whatever the page unit, so
    ''' there the printed pages are drawn on a bitmap first.
    ''' </summary>
    Private Shared ReadOnly myIsTextPlacedInPoints As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

    ''' <summary>
    ''' Renders one page into a 300 DPI bitmap, hands it to the RLE compressor, then adds barcodes
    ''' on non-draft pages and ends the page. Returns False when the form ID is invalid or
    ''' compression fails, and both failures are also raised as status events.
    ''' </summary>
    Private Function PrintPageWithCompression(ByRef MyGraphics As System.Drawing.Graphics, ByVal theJobNumber As Integer, ByRef _Barcode As clsTalBarClass) As Boolean
        Dim BlankCreatedHere As Boolean = False

        ' Put correct margins
        Dim HMargin As System.Int16 = -(PRINTER_LeftMargin * 3)
        ' Both margins become negative offsets in Document units that shift the form image up and
        ' left. A margin of 25 gives -75, which is 0.25 inch at 300 units per inch.
        Dim VMargin As System.Int16 = -(PRINTER_TopMargin * 3)

        Dim lRet As Integer
        Dim barcodeMsg As String
        Dim preloadedimage As Bitmap
        Dim MyBitmap As Bitmap
        Dim MyusecGraphics As Graphics
        Dim RLEFormID As Integer, RLEFormDocID As Integer, RLEActPageNumber As Integer

        ' RLEFormID, RLEActPageNumber and RLEFormDocID are assigned nowhere else in this method.
        ' The log lines and barcode messages below use whatever values this call leaves in them.
        preloadedimage = GetPreLoadedFormImage(RLEFormID, RLEActPageNumber, RLEFormDocID)

        If myIsValidFormID = False Then
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Invalid form ID greater than 32. Print job cancelled.", System.DateTime.Now.ToString, ePrintJobOutcome.InvalidFormID)
            Return False
        End If

        ' If there is no pre-loaded form image, build it
        If preloadedimage Is Nothing Then
            ' An 8.5" x 11" blank page is 2550 x 3300 pixels
            ' the width in pixels is 8.5 X 300 DPI = 2550
            ' the height in pixels is 11 X 300 DPI = 3300
            ' 300 DPI seems to work well for us.

            ' Landscape page if this is the Safe Harbor notice
            myIsLandscapeOrientation = False
            ' Only page 2 of form 32 is landscape, with a 3300 x 2550 blank. The same test in
            ' RLECompressImageAndPerhapsPrint picks the orientation flag, so the two must change
            ' together.
            If _Pages(PRINT_PAGEINDEX).FormID = Pages.FormTypes.SystemForms And _Pages(PRINT_PAGEINDEX).PageNumber = 2 Then ' Landscape page
                myIsLandscapeOrientation = True
                Dim LScreen As New Rectangle(0, 0, 3300, 2550)  ' width 11 x height 8-1/2
                preloadedimage = New Bitmap(3300, 2550)
                MyusecGraphics = Graphics.FromImage(preloadedimage)
                MyusecGraphics.FillRectangle(Brushes.White, LScreen)
                MyusecGraphics.Dispose()
            Else ' everything else is portrait
                Dim PScreen As New Rectangle(0, 0, 2550, 3300) ' width 8-1/2 x height 11
                preloadedimage = New Bitmap(2550, 3300)
                MyusecGraphics = Graphics.FromImage(preloadedimage)
                MyusecGraphics.FillRectangle(Brushes.White, PScreen)
                MyusecGraphics.Dispose()
            End If
            ' BlankCreatedHere marks the blank as created here rather than taken from the cache, and
            ' only then is it disposed below.
            BlankCreatedHere = True
        Else
            myIsLandscapeOrientation = False
        End If
        ' End of form image retrieval from precached pre-scanned forms


        If myIsValidFormID = False Then
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Invalid form ID greater than 32. Print job cancelled.", System.DateTime.Now.ToString, ePrintJobOutcome.InvalidFormID)
            Return False
        End If

        ' create a graphics image with the form graphic, at the form's size: 2550 x 3300, or
        ' 3300 x 2550 for the landscape page (11" x 300 DPI = 3300)
        Dim MyBitmapPrintFast As New Bitmap(preloadedimage.Width, preloadedimage.Height) ' create a bitmap, then apply our code to it
        Const mybmpres As Single = 300

        ' At 300 DPI one Document unit (1/300 inch) equals one pixel, so the margins, the draft
        ' box and the form coordinates map straight to pixels. At the default bitmap resolution
        ' everything drawn here would come out scaled.
        MyBitmapPrintFast.SetResolution(mybmpres, mybmpres)
        MyBitmap = MyBitmapPrintFast

        ' Create a graphics page
        myImgGraphicPrintFast = Graphics.FromImage(MyBitmap)
        myImgGraphicPrintFast.PageUnit = GraphicsUnit.Document

        ' Render the preloaded empty form with the template data here.
        myImgGraphicPrintFast.DrawImage(preloadedimage, HMargin, VMargin)
        ' DoEvents runs queued window messages between the slow steps. Any handler it dispatches
        ' can run while this page is still half built.
        System.Windows.Forms.Application.DoEvents()

        ' Paint the page
        PaintPage(theJobNumber, PRINT_PAGEINDEX, myImgGraphicPrintFast, HMargin, VMargin, True)
        System.Windows.Forms.Application.DoEvents()

        ' Draft message support
        If Not m_strDraftMessage = "" Then
            Dim usesf As New StringFormat
            Dim drawfont As Font
            ' In Document units the box starts 0.6 inch from the left and 8.33 inches down
            ' (180/300, 2500/300) and is 7.3 by 1.67 inches. Its right edge at 2370 leaves 0.6
            ' inch to the edge of the 2550-wide page.
            Dim drawbox As New RectangleF(180, 2500, 2190, 500)

            ' The Font constructor throws for a size of zero or less, and the fallback then uses
            ' the default draft font name at 16 points.
            Try
                drawfont = New Font(m_strDraftFontName, m_intDraftFontSize)
            Catch
                drawfont = New Font(m_def_DraftFontName, 16)
            End Try
            If Me.DraftAlignment = DraftAlignmentValues.Center Then
                usesf.Alignment = StringAlignment.Center
            ElseIf Me.DraftAlignment = DraftAlignmentValues.RightJustify Then
                usesf.Alignment = StringAlignment.Far
            Else
                usesf.Alignment = StringAlignment.Near
            End If
            ' NoClip lets a long message run past the 500-unit box height instead of being cut
            ' off.
            usesf.FormatFlags = StringFormatFlags.NoClip

            myImgGraphicPrintFast.DrawString(m_strDraftMessage, drawfont, Brushes.Black, drawbox, usesf)
            'Draw page here, then compress
            If Not RLECompressImageAndPerhapsPrint(MyBitmap, theJobNumber) Then
                If BlankCreatedHere Then
                    preloadedimage.Dispose()
                End If
                Return False
            Else
                'This takes a finite amount of time, so it could be dangerous (in the loosely-coupled model) to actually free the font
                'That's why it's in with the drawing before compressing and not here.
                drawfont.Dispose()
                System.Windows.Forms.Application.DoEvents()
            End If
        Else
            ' Compress and print the page if it is not a draft page.
            System.Windows.Forms.Application.DoEvents()
            If Not RLECompressImageAndPerhapsPrint(MyBitmap, theJobNumber) Then
                If BlankCreatedHere Then
                    preloadedimage.Dispose()
                End If
                Return False
            Else
                ' The logged name joins the two-digit form ID, the two-digit page number and the
                ' four-digit page index. For example, form 5, page 3, index 12 gives "0503_0012".
                LogThis("Printed Image with Compression: " & m_strImageLocation & "\" _
                    & Format(RLEFormID, "00") & Format(RLEActPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & " " & System.DateTime.Now.ToString)
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim usecStackTrace As New StackTrace(True)
                    Dim usecFrame As StackFrame = usecStackTrace.GetFrame(0)
                    TraceWrapper.TracePrintCom("Printed Image with Compression: " & m_strImageLocation & "\" _
                        & Format(RLEFormID, "00") & Format(RLEActPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & " " & System.DateTime.Now.ToString, _
                        TraceLevel.Verbose, usecFrame.GetMethod().Name)
                End If
                System.Windows.Forms.Application.DoEvents()
            End If

            ' Forms 32, 50 and 52 get no barcodes. And evaluates all three tests, so the form ID
            ' must differ from every one of them.
            If RLEFormID <> 32 And RLEFormID <> 50 And RLEFormID <> 52 Then   ' 50 is the Batch Cover Sheet - no barcodes

                ' The 2D message is cut to 1325 characters, with a shorter string kept whole, and
                ' ends with a NUL character for the barcode library.
                _Barcode.MessageBuffer2D = Left(BuildBarcodeString(PRINT_PAGEINDEX), 1325) & vbNullChar
                ' Barcodes are drawn on the compressor's device context, not into MyBitmap, after
                ' the raster has been submitted. They therefore have to be drawn before the
                ' EndPage call below.
                _Barcode.OutputHDC = myRLECompress.HDC
                _Barcode.Preferences = 65536   ' Need to set for use of hdc
                ' The barcode placement x location should be .50 inches and the y location should be 8.20 inches
                _Barcode.XPosInInches = 0.5
                _Barcode.YPosInInches = 8.2
                lRet = _Barcode.Print_2DBarcode
                System.Windows.Forms.Application.DoEvents()
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim usecStackTrace As New StackTrace(True)
                    Dim usecFrame As StackFrame = usecStackTrace.GetFrame(0)
                    TraceWrapper.TracePrintCom("Printed 2 D Barcode", TraceLevel.Verbose, usecFrame.GetMethod().Name)
                End If

                ' The 1D message is the two-digit form ID, the third and fourth characters of
                ' VALID_YEAR, the vendor ID, the two-digit page number and a trailing "0". Form 5,
                ' page 3 gives "05" & yy & vendor & "03" & "0" before GenerateChecksum.
                barcodeMsg = Format(RLEFormID, "00") & Mid(VALID_YEAR, 3, 2) & _VendorID & Format(RLEActPageNumber, "00") & "0"
                barcodeMsg = GenerateChecksum(barcodeMsg)
                _Barcode.MessageBuffer = barcodeMsg
                _Barcode.Preferences = 2

                _Barcode.XPosInInches = 2.4
                _Barcode.YPosInInches = 9.6
                lRet = _Barcode.Print_Barcode
                ' A 1D failure raises a status event and a trace, but the page still completes and
                ' returns True.
                If lRet <> 0 Then
                    Dim erroutput As String
                    erroutput = GetTalBarErrString(lRet)
                    RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, erroutput, System.DateTime.Now.ToString, ePrintJobOutcome.UnableToRender2DBarcodeSave)
                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim usecStackTrace As New StackTrace(True)
                        Dim usecFrame As StackFrame = usecStackTrace.GetFrame(0)
                        TraceWrapper.TracePrintCom("Unable to print to file 1D bar code:" & Format(RLEFormID, "00") & Format(RLEActPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to print to file 1D barcode: " & erroutput, TraceLevel.Warning, usecFrame.GetMethod().Name)
                    End If
                End If
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim usecStackTrace As New StackTrace(True)
                    Dim usecFrame As StackFrame = usecStackTrace.GetFrame(0)
                    TraceWrapper.TracePrintCom("Printed 1 D Barcode", TraceLevel.Verbose, usecFrame.GetMethod().Name)
                End If
                System.Windows.Forms.Application.DoEvents()

            End If   ' RLEFormID <> 32 And RLEFormID <> 50 And RLEFormID <> 52   ' 50 is the Batch Cover Sheet - no barcodes
        End If

        ' EndPage runs on both the draft and non-draft paths, after any barcodes.
        myRLECompress.EndPage()
        MyBitmapPrintFast.Dispose()
        MyBitmap.Dispose()
        myImgGraphicPrintFast.Dispose()
        If BlankCreatedHere Then
            preloadedimage.Dispose()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Saves the page image when asked, then prints it by one of three paths: compressed raster,
    ''' print to file, or direct drawing on the printer Graphics.
    ''' </summary>
    Private Function DrawPage(ByVal theJobNumber As Integer, ByVal CompressImage As Boolean, ByVal PageIndex As Integer, ByVal PrintPaper As Boolean, _
                              ByVal SaveImage As Boolean, ByRef MyGraphics As System.Drawing.Graphics) As Boolean

        ' myGraphics is the bitmap that represents an existing printer page.
        ' If null, the page is a page not in the configuration, such as the batch cover sheet
        ' For performance reasons, the preloadedimage is not created each time.  It is looked for in the imagecache folder.

        Static ImgBarcode As TalBar.clsTalBarClass = New TalBar.clsTalBarClass
        ' Static locals live as long as this instance, so one barcode object is configured once,
        ' on the first call, and shared by every later page. Callers reset the message, position
        ' and Preferences for each barcode they draw.
        Static Runonce As Boolean = True

        If Runonce Then
            With ImgBarcode
                .BarWidthReduction = 20

                .PDFMaxRows = 42
                .PDFMaxCols = 29

                .PDFPctOverhead = 11

                .PDFSecurityLevel = 9
                .BGColor = 16777215

                .PDFModuleWidth = 38

                .OutputFilename = ""
                .OutputOption = &H3

                .BarCodeHeight = 1270

                .Fontname = m_def_DraftFontName
                .FontSize = m_def_DraftFontSize

                .NarrowBarWidth = 50
                .NarrowToWideRatio = 25
            End With
            Runonce = False
        End If

        ' Take the value of SaveImages and assign it to a global variable that tell other
        ' parts of this program to save the image, or not.
        gblnSaveImages = SaveImage ' variable global to the class

        Dim FirstPrint As Boolean = False

        ' Put correct margins
        Dim HMargin As System.Int16 = -(PRINTER_LeftMargin * 3)
        Dim VMargin As System.Int16 = -(PRINTER_TopMargin * 3)

        ' SaveImageEx runs before any printing, while gblnSaveImages still equals SaveImage.
        ' PrintPaperNotToFile sets the flag back to False.
        If SaveImage Then SaveImageEx(MyGraphics, theJobNumber, ImgBarcode)

        If PrintPaper Then
            If CompressImage Then
                PrintPageWithCompression(MyGraphics, theJobNumber, ImgBarcode)
            Else
                MyGraphics.PageUnit = GraphicsUnit.Document
                ' Under Mono the page is drawn on a bitmap first, as for a print to file.
                If myPrintToFile OrElse myIsTextPlacedInPoints Then
                    If Not LocalPrintToFile(MyGraphics, theJobNumber, ImgBarcode) Then
                        If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                            Dim usecStackTrace As New StackTrace(True)
                            Dim usecFrame As StackFrame = usecStackTrace.GetFrame(0)
                            TraceWrapper.TracePrintCom("Drawing image on the bitmap failed while printing to file.", TraceLevel.Warning, usecFrame.GetMethod().Name)
                        End If
                    End If
                Else
                    PrintPaperNotToFile(MyGraphics, theJobNumber, ImgBarcode)
                End If
            End If
        End If

        ' Always True. The results of the print paths are ignored here, and their failures surface
        ' only through status events and trace output.
        Return True
    End Function

    ''' <summary>
    ''' Draws the form image and the variable data, then either the draft message or the barcodes,
    ''' directly on the printer Graphics without compression.
    ''' </summary>
    Private Function PrintPaperNotToFile(ByRef MyGraphics As System.Drawing.Graphics, ByVal theJobNumber As Integer, ByRef _Barcode As clsTalBarClass) As Boolean
        MyGraphics.PageUnit = GraphicsUnit.Document
        Dim FormID As Integer, FormDocID As Integer, ActPageNumber As Integer
        Dim lRet As Integer
        Dim barcodeMsg As String
        Dim errormessage As String
        Dim preloadedimage As Bitmap
        Dim BoolBlankCreatedHere As Boolean

        gblnSaveImages = False
        BoolBlankCreatedHere = False

        ' Put correct margins
        Dim HMargin As System.Int16 = -(PRINTER_LeftMargin * 3)
        Dim VMargin As System.Int16 = -(PRINTER_TopMargin * 3)

        preloadedimage = GetPreLoadedFormImage(FormID, ActPageNumber, FormDocID)

        If myIsValidFormID = False Then
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Invalid form ID greater than 32. Print job cancelled.", System.DateTime.Now.ToString, ePrintJobOutcome.InvalidFormID)
            Return False
        End If

        ' If there is no pre-loaded form image, build it
        If preloadedimage Is Nothing Then

            ' Unlike the compressed path, this blank is always portrait, with no landscape case
            ' for form 32.
            preloadedimage = New Bitmap(2550, 3300)
            ' the bitmap above is an 8.5" x 11" blank
            ' the width in pixels is 8.5 X 300 DPI = 2550
            ' the height in pixels is 11 X 300 DPI = 3300
            ' 300 DPI seems to work well for us.

            Dim LScreen As New Rectangle(0, 0, 2550, 3300)  ' width 8-1/2 x height 11
            Dim myusecgraphics As Graphics = Graphics.FromImage(preloadedimage)
            myusecgraphics.FillRectangle(Brushes.White, LScreen)
            myusecgraphics.Dispose()
            BoolBlankCreatedHere = True
            Debug.Print("Form " & _Pages(PRINT_PAGEINDEX).FormID.ToString & " " & _Pages(PRINT_PAGEINDEX).PageNumber)

        End If
        ' End of form image retrieval from precached pre-scanned forms

        Try
            ' A failed form image draw is only traced, and the variable data is still painted on
            ' the page.
            MyGraphics.DrawImage(preloadedimage, HMargin, VMargin)
        Catch ex As Exception
            If TraceWrapper.DoTrace(System.Diagnostics.TraceLevel.Warning) Then
                Dim usecStackTrace As New StackTrace(True)
                Dim usecFrame As StackFrame = usecStackTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("Drawing non compressed image on the bitmap failed.", System.Diagnostics.TraceLevel.Warning, usecFrame.GetMethod().Name)
            End If
        End Try

        ' Render the variable data here.
        PaintPage(theJobNumber, PRINT_PAGEINDEX, MyGraphics, HMargin, VMargin, False)
        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim usecStackTrace As New StackTrace(True)
            Dim usecFrame As StackFrame = usecStackTrace.GetFrame(0)
            TraceWrapper.TracePrintCom("Painted text image on the page - not compression.", TraceLevel.Verbose, usecFrame.GetMethod().Name)
        End If

        ' Draft message support
        If Not m_strDraftMessage = "" Then
            Dim usesf As New StringFormat
            Dim drawfont As Font
            Dim drawbox As New RectangleF(180, 2500, 2190, 500)
            Try
                drawfont = New Font(m_strDraftFontName, m_intDraftFontSize)
            Catch
                drawfont = New Font(m_def_DraftFontName, 16)
            End Try
            If Me.DraftAlignment = DraftAlignmentValues.Center Then
                usesf.Alignment = StringAlignment.Center
            ElseIf Me.DraftAlignment = DraftAlignmentValues.RightJustify Then
                usesf.Alignment = StringAlignment.Far
            Else
                usesf.Alignment = StringAlignment.Near
            End If
            usesf.FormatFlags = StringFormatFlags.NoClip

            MyGraphics.DrawString(m_strDraftMessage, drawfont, Brushes.Black, drawbox, usesf)
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim usecStackTrace As New StackTrace(True)
                Dim usecFrame As StackFrame = usecStackTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("Writing draft message '" & m_strDraftMessage & "'", TraceLevel.Verbose, usecFrame.GetMethod().Name)
            End If
            drawfont.Dispose()
        Else
            ' The same exclusions apply as in the compressed path: forms 32, 50 and 52 get no
            ' barcodes.
            If FormID <> 32 And FormID <> 50 And FormID <> 52 Then ' 50 is the Batch Cover Sheet - no barcodes
                Dim lBarcodeHDC As IntPtr = MyGraphics.GetHdc()
                _Barcode.MessageBuffer2D = Left(BuildBarcodeString(PRINT_PAGEINDEX), 1325) & vbNullChar
                _Barcode.OutputHDC = lBarcodeHDC
                _Barcode.Preferences = 65536 ' for output hdc
                _Barcode.XPosInInches = 0.5 ' Offset in inches on the actual page
                _Barcode.YPosInInches = 8.2
                lRet = _Barcode.Print_2DBarcode ' print
                If lRet <> 0 Then
                    errormessage = GetTalBarErrString(lRet)
                    RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, errormessage, System.DateTime.Now.ToString, ePrintJobOutcome.UnableToRender2DBarcodeSave)
                    LogThis("Unable to print 2D bar code: " & Format(FormID, "00") & Format(ActPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable print 2 D barcode: " & errormessage)
                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim usecStackTrace As New StackTrace(True)
                        Dim usecFrame As StackFrame = usecStackTrace.GetFrame(0)
                        TraceWrapper.TracePrintCom("UnableToRender2DBarcodeSave: \" & Format(FormID, "00") & Format(ActPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to print to file 2 D barcode: " & errormessage, _
                                TraceLevel.Warning, usecFrame.GetMethod().Name)
                    End If
                End If

                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim usecStackTrace As New StackTrace(True)
                    Dim usecFrame As StackFrame = usecStackTrace.GetFrame(0)
                    TraceWrapper.TracePrintCom("Printed 2 D Bar Code - non compressed base image", TraceLevel.Verbose, usecFrame.GetMethod().Name)
                End If
                System.Windows.Forms.Application.DoEvents()

                barcodeMsg = Format(FormID, "00") & Mid(VALID_YEAR, 3, 2) & _VendorID & Format(ActPageNumber, "00") & "0"
                barcodeMsg = GenerateChecksum(barcodeMsg)
                _Barcode.MessageBuffer = barcodeMsg
                _Barcode.Preferences = 2
                _Barcode.XPosInInches = 2.4
                _Barcode.YPosInInches = 9.6
                lRet = _Barcode.Print_Barcode
                MyGraphics.ReleaseHdc(lBarcodeHDC)

                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim usecStackTrace As New StackTrace(True)
                    Dim usecFrame As StackFrame = usecStackTrace.GetFrame(0)
                    TraceWrapper.TracePrintCom("Printed 1 D Bar Code - non compressed base image", TraceLevel.Verbose, usecFrame.GetMethod().Name)
                End If
                System.Windows.Forms.Application.DoEvents()
            End If
        End If

        If BoolBlankCreatedHere Then
            preloadedimage.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Unlike RLECompressImageAndPerhapsPrint, this calls EndPage itself, so the page is complete
    ''' when it returns True.
    ''' </summary>
    Private Function RLECompressImageAndPrint(ByRef aBitmapIn As System.Drawing.Bitmap, ByVal theJobNumber As Integer) As Boolean
        Try
            ' GetHbitmap creates a new GDI bitmap owned by the caller, and DeleteObject below
            ' releases it.
            Dim bmphandle As System.IntPtr = aBitmapIn.GetHbitmap()
            'start of compression and printing
            myRLECompress.RLECompressAndPrint(bmphandle, 0, System.Drawing.Printing.PaperSourceKind.FormSource)

            'destroy the bitmap handle
            DeleteObject(bmphandle)

            'There is a Begin and End Page
            'Begin Page typically comes before we place the  compressed data in the printer pipe
            'End Page needs to be called after all data for a particular page has been submitted to the printer for printing.
            myRLECompress.EndPage()
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim usecStackTrace As New StackTrace(True)
                Dim usecFrame As StackFrame = usecStackTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("Successfully compressed separator page image and printed.", TraceLevel.Verbose, usecFrame.GetMethod().Name)
            End If
            Return True
        Catch ex As Exception
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Cannot compress separator page bitmap: " & ex.Message, System.DateTime.Now.ToString, ePrintJobOutcome.UnableToCompressImage)
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                Dim usecStackTrace As New StackTrace(True)
                Dim usecFrame As StackFrame = usecStackTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("Unable to compress separator page image.", TraceLevel.Warning, usecFrame.GetMethod().Name)
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Compresses the bitmap, then either writes it to a numbered file or sends it to the printer
    ''' on the page's tray. It does not end the page; the caller calls EndPage after adding
    ''' barcodes.
    ''' </summary>
    Private Function RLECompressImageAndPerhapsPrint(ByRef aBitmapIn As System.Drawing.Bitmap, ByVal theJobNumber As Integer) As Boolean

        Try
            ' The static counter persists for the instance and rises only on print to file, giving
            ' testcompress0.bmp, testcompress1.bmp and so on. It never resets.
            Static m_rleCompressFileNumber As Integer = 0

            Dim bmphandle As System.IntPtr = aBitmapIn.GetHbitmap()
            'start of compression and printing

            If myPrintToFile Then
                myRLECompress.RLECompressOnly(bmphandle, "c:\testcompress" & m_rleCompressFileNumber.ToString & ".bmp")
                DeleteObject(bmphandle)
                m_rleCompressFileNumber = m_rleCompressFileNumber + 1
            Else
                ' The second argument is 1 for landscape and 0 for portrait. This test has to stay
                ' in step with the landscape test in PrintPageWithCompression.
                If _Pages(PRINT_PAGEINDEX).FormID = Pages.FormTypes.SystemForms And _Pages(PRINT_PAGEINDEX).PageNumber = 2 Then ' Landscape orientation (Safe Harbor)
                    myRLECompress.RLECompressAndPrint(bmphandle, 1, GetTrayType(_Pages(PRINT_PAGEINDEX).PrinterTray))
                Else
                    myRLECompress.RLECompressAndPrint(bmphandle, 0, GetTrayType(_Pages(PRINT_PAGEINDEX).PrinterTray))
                End If
                'destroy the bitmap handle
                DeleteObject(bmphandle)

            End If

            'There is a Begin and End Page
            'Begin Page typically comes before we place the  compressed data in the printer pipe
            'End Page needs to be called after all data for a particular page has been submitted to the printer for printing.
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim usecStackTrace As New StackTrace(True)
                Dim usecFrame As StackFrame = usecStackTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("Successfully compressed image.", TraceLevel.Verbose, usecFrame.GetMethod().Name)
            End If
            Return True
        Catch ex As Exception
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Cannot compress bitmap: " & ex.Message, System.DateTime.Now.ToString, ePrintJobOutcome.UnableToCompressImage)
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                Dim usecStackTrace As New StackTrace(True)
                Dim usecFrame As StackFrame = usecStackTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("Unable to compressed image.", TraceLevel.Warning, usecFrame.GetMethod().Name)
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Matches tray names case-insensitively after trimming, and returns the Kind of the first
    ''' match. An unknown name gives FormSource. Nothing compares equal to "" in Visual Basic, so
    ''' Nothing or an empty name skips the search and returns the default value 0.
    ''' </summary>
    Private Function GetTrayType(ByVal inTrayName As String) As System.Drawing.Printing.PaperSourceKind
        If inTrayName <> "" Then
            For Each usecTray As PaperSource In myPD.PrinterSettings.PaperSources
                If UCase(Trim(inTrayName)) = UCase(Trim(usecTray.SourceName)) Then
                    Return usecTray.Kind
                End If
            Next
            Return System.Drawing.Printing.PaperSourceKind.FormSource
        End If
    End Function

    ''' <summary>
    ''' The validated ID becomes part of every 1D barcode message, so pages printed before this runs
    ''' carry whatever _VendorID held then.
    ''' </summary>
    Private Sub Process_VendorKey()
        Me._VendorID = ValidateKey(m_VendorKey)
        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim usecStackTrace As New StackTrace(True)
            Dim usecFrame As StackFrame = usecStackTrace.GetFrame(0)
            TraceWrapper.TracePrintCom("Completed vendor key validation process.", TraceLevel.Verbose, usecFrame.GetMethod().Name)
        End If
    End Sub

#End Region

End Class
