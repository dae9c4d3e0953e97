Imports System.Drawing
Imports TalBar

Partial Public NotInheritable Class EFASTPrint2008
    Implements IDisposable


    'Flag that indicates whether the application thinks that the FORM ID is
    'Valid.
    'The current page number


    ''' <summary>
    ''' This font name is the fallback used when the configured draft font cannot be created.
    ''' </summary>
    Private Const m_def_DraftFontName As String = "Arial"


    '********************************************************************************
    '********************************************************************************
    'Purpose:
    '********************************************************************************
    'Renders and then prints the current page to a disk file
    'Requires:
    '********************************************************************************
    'Nothing
    'Arguments:
    '********************************************************************************
    'ByRef MyGraphics As System.Drawing.Graphics - The Graphics Object to print to
    'Results:
    '********************************************************************************
    'Nothing
    '********************************************************************************
    'Revision Histroy
    '********************************************************************************
    'Date       Description
    '********************************************************************************
    'MM/DD/YYYY What was done to this function
    '********************************************************************************
    '02/15/2005 Removed references to removal of blank pages for printing.
    '02/03/2005 Corrected error message display for 2D bar code printing error.
    '12/18/2003 Removed forced exception of Rendercross.  Now allowing normal log of details.
    '********************************************************************************
    '********************************************************************************
    Private Function LocalPrintToFile(ByRef MyGraphics As Graphics, ByVal theJobNumber As Integer, ByRef _Barcode As clsTalBarClass) As Boolean
        Dim ImgGraphicPrintFast As Bitmap
        Dim ImgOffScreen As Bitmap
        Dim FormNumber As Integer = 0
        Dim FormVersion As Integer = 0
        Dim pageNumber As Integer = 0

        Dim bDestroyImage As Boolean = False

        ' The offset is the negative left margin times 3, in 1/300-inch document units; a margin
        ' of 25 gives -75, so drawing starts 75 units to the left of the page origin.
        Dim LocalPrinterOffsetX As Short = -PRINTER_LeftMargin * 3I
        Dim res As Integer
        'Variable to store the return values from TalBar calls
        Dim talBarError As String
        'TalBar error string returned from GetTalBarErrString
        Dim barCodeString As String
        'The string barCodeString) holds the encoded barcode string
        Dim myImgPreLoad As Bitmap
        Dim LocalPrinterOffsetY As Integer = -PRINTER_TopMargin * 3I
        ' The image lookup runs before the form ID check, so it happens even for a job that is
        ' then cancelled.
        myImgPreLoad = GetPreLoadedFormImage(FormNumber, pageNumber, FormVersion)

        ' An invalid form ID returns False before anything is drawn; the InvalidFormID outcome
        ' goes out through the status event.
        If myIsValidFormID = False Then
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Invalid form ID greater than 32. Print job cancelled.", Now.ToString, ePrintJobOutcome.InvalidFormID)


            Return False
        End If

        If myImgPreLoad Is Nothing Then
            ' With no stored image, a white 2550 x 3300 page (3300 x 2550 for the landscape form
            ' 32 page 2) stands in, so the offscreen bitmap still gets a full-page background.
            If _Pages(PRINT_PAGEINDEX).FormID = Pages.FormTypes.SystemForms And _Pages(PRINT_PAGEINDEX).PageNumber = 2 Then
                myImgPreLoad = New Bitmap(3300, 2550)
            Else
                myImgPreLoad = New Bitmap(2550, 3300)
            End If
            'does not have an image for a standard page so add a blank image to vector graphics
            Dim myBlankRectangle As New Rectangle(0, 0, myImgPreLoad.Width, myImgPreLoad.Height)
            Dim myTempGraph As Graphics = Graphics.FromImage(myImgPreLoad)
            myTempGraph.FillRectangle(Brushes.White, myBlankRectangle)
            myTempGraph.Dispose()
            ' Only a blank page created here is disposed at the end; an image returned by
            ' GetPreLoadedFormImage is never disposed by this method.
            bDestroyImage = True

        End If

        '=================================
        'New commands introduced here to perform the following
        '1) Create the offscreen bitmap - the render surface
        'We are rendering to a Bitmap instead of directly to the graphics because
        'the print preview command uses a metafile - a vector graphics format to display
        '   the preview, so system.drawing.graphics will be a vector representation of
        'the rendered bitmap (essentially the bitmap is stretched and reprinted by the
        'metafile object at the target resolution and dpi), so preview will appear
        'as though all statics have been output as vector information and pixel
        'information has been lost
        ImgOffScreen = New Bitmap(myImgPreLoad.Width, myImgPreLoad.Height)
        ' 300 dpi matches GraphicsUnit.Document (1/300 inch), so one document unit is one pixel.
        ' A 2550 x 3300 bitmap is therefore exactly 8.5 x 11 inches.
        ImgOffScreen.SetResolution(300, 300)
        ImgGraphicPrintFast = ImgOffScreen
        myImgGraphicPrintFast = Graphics.FromImage(ImgGraphicPrintFast)
        'Ensure that grpFast or the graphics object that we will be rendering to
        'is aligned at the upper left corner of the page X=0, Y=0 and set the
        'grpfast.translatetransform command IF NECESSARY (this is pretty
        'unlikely because the prouction method is located within the page's
        'OnPaint function. By the time the page's onpaint is called, the graphics
        'object has already been aligned)
        myImgGraphicPrintFast.PageUnit = GraphicsUnit.Document

        '-------- now print to graphic region
        myImgGraphicPrintFast.DrawImage(myImgPreLoad, LocalPrinterOffsetX, LocalPrinterOffsetY)

        'Perform the actual renedering of the information, text boxes, bar codes,
        'and the pre-loaded bitmap to the off screen bitmap(ImgOffScreen
        'This is the same event that is called from the forms onPaint method
        PaintPage(theJobNumber, PRINT_PAGEINDEX, myImgGraphicPrintFast, LocalPrinterOffsetX, LocalPrinterOffsetY, False)

        'print the output of the offscreen graphics engine to the graphics
        'region, which in this modules case is setup to render the bitmap
        'to a bitmapped area, then to a disk file: after the draft message, or before the
        'barcodes, which go onto the graphics region itself

        'V2.6.2.0
        If m_strDraftMessage <> "" Then
            '*************************************************************
            'V2.6.0.0
            'We need to print the draft message to the printed page
            'and to the print preview page
            '*************************************************************
            Dim sf As New StringFormat()
            ' In 1/300-inch units this box starts 0.6 inch from the left and about 8.33 inches
            ' down, and is 7.3 inches wide and about 1.67 inches tall.
            Dim rf As New RectangleF(180I, 2500I, 2190I, 500I)
            Dim fDraftFont As Font
            'configure the draft font object
            Try
                ' If the configured name or size makes the Font constructor throw, the message is
                ' drawn in Arial 16 instead.
                fDraftFont = New Font(m_strDraftFontName, m_intDraftFontSize)
            Catch
                fDraftFont = New Font(m_def_DraftFontName, 16.0!)
            End Try
            'now set the alignment of the text
            If DraftAlignment = DraftAlignmentValues.Center Then
                sf.Alignment = StringAlignment.Center
            ElseIf DraftAlignment = DraftAlignmentValues.RightJustify Then
                sf.Alignment = StringAlignment.Far
            Else
                sf.Alignment = StringAlignment.Near
            End If
            'we don't want any automatic line wrapping or ellipsis processing,
            'simply clip the draft message to the bounding rectangle that
            'has been setup
            sf.FormatFlags = StringFormatFlags.NoClip

            myImgGraphicPrintFast.DrawString(m_strDraftMessage, fDraftFont, Brushes.Black, rf, sf)
            MyGraphics.DrawImage(ImgGraphicPrintFast, 0, 0)

            'Free up the system resources by destroying the font object
            fDraftFont.Dispose()
            System.Windows.Forms.Application.DoEvents()

        Else
            MyGraphics.DrawImage(ImgGraphicPrintFast, 0, 0)

            'code to render the 2 bar codes
            'Only print the bar code if the document is not the face sheet
            'changed 01/21/04
            If (FormNumber <> 32) And (FormNumber <> 50) And (FormNumber <> 52) Then
                '===============================================================================
                'BEGIN: 2D BARCODE
                'we now have to print finished results to the graphics
                'also known as the printer
                _Barcode.OutputOption = 3
                Dim localHDC As IntPtr
                'local hdc pointer used to point to graphic's hdc information for the talbar component
                localHDC = MyGraphics.GetHdc
                _Barcode.OutputHDC = localHDC
                ' The 2D message is cut to 1325 characters and then ends with a Chr(0) terminator,
                ' so the buffer holds at most 1326 characters.
                _Barcode.MessageBuffer2D = Left(BuildBarcodeString(PRINT_PAGEINDEX), 1325) & Chr(0)
                '===============================================================================
                '05/20/2005
                _Barcode.Preferences = 65536
                ' The 2D barcode goes 0.5 inch from the left and 8.2 inches down; the 1D barcode
                ' below goes at 2.4 and 9.6 inches.
                _Barcode.XPosInInches = 0.5!
                _Barcode.YPosInInches = 8.2!
                res = _Barcode.Print_2DBarcode

                ' Any nonzero TalBar return code is a failure. It is turned into text by
                ' GetTalBarErrString, then reported through the status event, the log and, if
                ' enabled, the trace.
                If res <> 0 Then
                    talBarError = GetTalBarErrString(res)

                    RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, talBarError, Now.ToString, ePrintJobOutcome.UnableToRender2DBarcodeSave)
                    LogThis("Unable to print bar code to file:" & Format(FormNumber, "00") & Format(pageNumber, "00") & "_" & Format(CInt(PRINT_PAGEINDEX), "0000") & "  Error: " & "Unable to print 2 D barcode top file: " & talBarError)
                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim st As StackTrace = New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("UnableToRender2DBarcodeSave: \" & Format(FormNumber, "00") & Format(pageNumber, "00") & "_" & Format(CInt(PRINT_PAGEINDEX), "0000") & "  Error: " & "Unable to print to file 2 D barcode: " & talBarError, TraceLevel.Warning, sf.GetMethod.Name)
                    End If

                End If
                ' This verbose trace is written whether or not the 2D print succeeded.
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim st As StackTrace = New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("Print to file 2 D Barcode", TraceLevel.Verbose, sf.GetMethod.Name)
                End If


                'END: 2D BARCODE
                '===============================================================================

                '===============================================================================
                'BEGIN: 1D BARCODE
                'Add the new formid + year + vendorid + page
                barCodeString = Format(FormNumber, "00") & Mid(CStr(VALID_YEAR), 3, 2) & _VendorID & Format(pageNumber, "00") & "0"
                ' The checksum is applied to the form, year, vendor and page string. Form 5, page
                ' 3 and VALID_YEAR 2008 give "0508" & _VendorID & "03" & "0" before the checksum.
                barCodeString = GenerateChecksum(barCodeString)
                _Barcode.MessageBuffer = barCodeString

                _Barcode.Preferences = 98306
                _Barcode.Preferences = 2
                _Barcode.XPosInInches = 2.4!
                _Barcode.YPosInInches = 9.6!

                ' A 1D failure does not skip anything else; the method still goes on to clean up
                ' and return True.
                res = _Barcode.Print_Barcode
                'gets the return code

                If res <> 0 Then
                    talBarError = GetTalBarErrString(res)
                    RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, talBarError, Now.ToString, ePrintJobOutcome.UnableToRender2DBarcodeSave)
                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim st As StackTrace = New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Unable to print to file 1D bar code: " & Format(FormNumber, "00") & Format(pageNumber, "00") & "_" & Format(CInt(PRINT_PAGEINDEX), "0000") & "  Error: " & "Unable to print to file 1D barcode: " & talBarError, TraceLevel.Warning, sf.GetMethod.Name)
                    End If


                End If
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim st As StackTrace = New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("Print to file 1 D Barcode", TraceLevel.Verbose, sf.GetMethod.Name)
                End If
                MyGraphics.ReleaseHdc(localHDC)
                'END: 1D BARCODE
                '===============================================================================
            End If
        End If


        'dispose of the graphics object resources, the Graphics before the bitmap it draws on:
        'once the bitmap went onto the printer page, libgdiplus crashes the other way round
        If Not myImgGraphicPrintFast Is Nothing Then
            myImgGraphicPrintFast.Dispose()
        End If

        If Not ImgOffScreen Is Nothing Then
            ImgOffScreen.Dispose()
        End If

        If Not ImgGraphicPrintFast Is Nothing Then
            ImgGraphicPrintFast.Dispose()
        End If

        ' The bDestroyImage check keeps a caller-supplied form image alive; only the blank page
        ' made in this method is freed.
        If bDestroyImage = True Then
            If myImgPreLoad Is Nothing Then
            Else
                myImgPreLoad.Dispose()
            End If


        End If


        ' True is returned even when a barcode failed to print; those failures are reported only
        ' through the status event, the log and the trace.
        Return True
    End Function

End Class
