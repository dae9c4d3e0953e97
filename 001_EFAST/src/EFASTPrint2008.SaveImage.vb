' Renders one page to a saved image. SaveImageEx takes the page at PRINT_PAGEINDEX and copies it
' onto a preloaded form bitmap, or onto a blank 8.5 by 11 inch one. PaintPage draws the page
' content, then the method adds either the draft message or a 2D and a 1D barcode and passes the
' bitmap to SaveImageToCompressedTIFFile. The shared TalBar object writes each barcode as a WMF
' file in the startup folder, which is read back and drawn onto the page. Each failure is reported
' through RaiseProcessStatusEvent, LogThis and a warning trace, and the method carries on where it
' can.
Imports System.IO


Partial Public NotInheritable Class EFASTPrint2008


#Region "Validation"

    ' Barcodes are not valid for specific forms.
    'if form 32 then set flag

#End Region

#Region "Constants"

    'Printer Objects and variables

#End Region

#Region "Draft mode properties"

    ''' <summary>
    ''' Renders the page at PRINT_PAGEINDEX onto its form image, adds either the draft message or
    ''' the 2D and 1D barcodes, and saves it as a compressed TIFF. Returns True when the page is
    ''' saved, and False when myIsValidFormID is not set or the save fails.
    ''' </summary>
    Private Function SaveImageEx(ByRef MyGraphics As Graphics, ByVal theJobNumber As Integer, ByRef _Barcode As TalBar.clsTalBarClass) As Boolean
        ' The form ID, page number and image index are passed to GetPreLoadedFormImage, then
        ' reused for the 1D barcode text, the form 32/50/52 check and every log file name.
        Dim myInt32FormID As Int32
        Dim myInt32ImageIndex As Int32
        Dim myInt32PageNumber As Int32

        Dim myBitmap As Bitmap
        Dim myBitmapNew As Bitmap
        Dim g As Graphics
        ' Set only when the form bitmap is made here, so the final cleanup disposes that bitmap
        ' and leaves a preloaded one to whatever holds it.
        Dim myBitmapCreatedHere As Boolean

        myBitmapCreatedHere = False

        ' Negated so the form and page content shift left and up by the printer margin. The factor
        ' of three scales it into Document units of 1/300 inch. For example, a margin of 25 gives
        ' -75, a quarter inch at 300 units per inch.
        Dim PrinterMarginX As Int16 = -(PRINTER_LeftMargin * 3)
        Dim lngReturnCode As Integer
        Dim strReturnCodeDescription As String
        Dim imgBarCode As Image
        Dim imgBarCode1D As Image
        Dim myImageBarCodeText As String
        Dim PrinterMarginY As Int16 = -(PRINTER_TopMargin * 3)
        ' The form image is looked up before the validity check, so it is fetched even when the
        ' job is about to be cancelled.
        Dim myFormBitmap As Bitmap = GetPreLoadedFormImage(myInt32FormID, myInt32PageNumber, myInt32ImageIndex)

        ' The only early exit. Nothing has been drawn and no bitmap has been created yet, so there
        ' is nothing to dispose.
        If myIsValidFormID = False Then
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Invalid form ID greater than 32. Print job cancelled.", Now.ToString, ePrintJobOutcome.InvalidFormID)
            SaveImageEx = False
            Exit Function
        End If

        If myFormBitmap Is Nothing Then
            ' Only page 2 of the system forms gets a landscape blank. Every other page without a
            ' preloaded image gets portrait. Because this is And rather than AndAlso, both Item
            ' lookups always run.
            If (_Pages.Item(PRINT_PAGEINDEX).FormID = Pages.FormTypes.SystemForms And _Pages.Item(PRINT_PAGEINDEX).PageNumber = 2) Then
                myIsLandscapeOrientation = True
            Else
                myIsLandscapeOrientation = False
            End If
            'Make a LandscapeOrientation adjustment
            If myIsLandscapeOrientation = True Then
                ' At 300 dots per inch, 3300 by 2550 pixels is 11 by 8.5 inches, and the portrait
                ' case is the same size turned.
                myFormBitmap = New Bitmap(3300, 2550)
            Else
                myFormBitmap = New Bitmap(2550, 3300)
            End If

            ' A new Bitmap starts transparent, so the blank form is filled with white before it is
            ' drawn under the page.
            Dim rect As New Rectangle(0, 0, myFormBitmap.Width, myFormBitmap.Height)
            Dim grBlank As Graphics = Graphics.FromImage(myFormBitmap)
            grBlank.FillRectangle(Brushes.White, rect)
            grBlank.Dispose()
            myBitmapCreatedHere = True
        End If

        ' The working bitmap copies the form's pixel size at 300 dpi. With Document units of 1/300
        ' inch, each drawing coordinate below then maps to one pixel.
        myBitmapNew = New Bitmap(myFormBitmap.Width, myFormBitmap.Height)
        myBitmapNew.SetResolution(300, 300)
        myBitmap = myBitmapNew
        g = Graphics.FromImage(myBitmap)
        g.PageUnit = GraphicsUnit.Document
        ' The form goes down first at the margin offset, and PaintPage receives the same offsets
        ' so the content lines up with the form fields.
        g.DrawImage(myFormBitmap, PrinterMarginX, PrinterMarginY)
        PaintPage(theJobNumber, PRINT_PAGEINDEX, g, PrinterMarginX, PrinterMarginY, False)
        If m_strDraftMessage <> "" Then
            Dim myDraftAlignment As StringFormat
            Dim myDraftMessageRectangle As RectangleF
            myDraftAlignment = New StringFormat()
            ' In 1/300 inch units, this box starts 0.6 inch from the left and about 8.3 inches
            ' down, and is 7.3 inches wide and 1.67 inches tall. It covers the band where the 2D
            ' barcode would otherwise go.
            myDraftMessageRectangle = New RectangleF(180, 2500, 2190, 500)
            Dim myDraftFont As Font
            Try
                ' If the configured font name or size cannot be used, the message falls back to
                ' the default draft font at size 16 instead of failing the page.
                myDraftFont = New Drawing.Font(m_strDraftFontName, m_intDraftFontSize)
            Catch
                myDraftFont = New Drawing.Font(m_def_DraftFontName, 16)
            End Try

            ' Any DraftAlignment other than Center or RightJustify is drawn left-aligned.
            If DraftAlignment = DraftAlignmentValues.Center Then
                myDraftAlignment.Alignment = StringAlignment.Center
            ElseIf DraftAlignment = DraftAlignmentValues.RightJustify Then
                myDraftAlignment.Alignment = StringAlignment.Far
            Else
                myDraftAlignment.Alignment = StringAlignment.Near
            End If
            ' NoClip lets text that does not fit the box still be drawn outside it rather than cut
            ' off.
            myDraftAlignment.FormatFlags = StringFormatFlags.NoClip

            g.DrawString(m_strDraftMessage, myDraftFont, Brushes.Black, myDraftMessageRectangle, myDraftAlignment)

            myDraftFont.Dispose()
            ' Lets queued window messages run after each draft page is drawn.
            Application.DoEvents()
        Else
            'Print the 1D Barcode on the current Bitmap
            If myInt32FormID <> 32 And myInt32FormID <> 50 And myInt32FormID <> 52 Then
                ' Draw the 2D barcode
                _Barcode.MessageBuffer2D = Left(BuildBarcodeString(PRINT_PAGEINDEX), 1325) & Chr(0)
                ' The 2D message is cut to its first 1325 characters and ends with a null
                ' character. Output option 1 writes the symbol to a file instead of drawing it.
                _Barcode.OutputOption = 1 'sends output to a file
                ' The file name also ends with a null character. The name is fixed, so every page
                ' overwrites the same BC417.WMF in the startup folder.
                _Barcode.OutputFilename = Application.StartupPath & "\BC417.WMF" & Chr(0)
                _Barcode.Preferences = 65536 'force error correction
                ' A return code of 0 means the file was written. Any other code is turned into
                ' text by GetTalBarErrString and reported, and the page is still saved, without
                ' the 2D symbol.
                lngReturnCode = _Barcode.Print_2DBarcode()

                If lngReturnCode = 0 Then
                    Try
                        imgBarCode = Image.FromFile(Path.Combine(Application.StartupPath, "BC417.WMF"))
                        ' Placed 0.75 inch from the left and about 8.35 inches down, inside the
                        ' band that the draft message uses on draft pages.
                        g.DrawImage(imgBarCode, 225, 2505)
                    Catch exSaveIMG4 As Exception
                        RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Unable to load 2D Barcode image: " & exSaveIMG4.Message, Now.ToString, ePrintJobOutcome.UnableToRender2DBarcodeSave)
                        LogThis("UnableToSaveImage 04: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to load 2D Barcode image: " & exSaveIMG4.Message)
                        If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                            ' Frame 0 of a new StackTrace is this method, so the trace entry is
                            ' tagged with SaveImageEx's name. The other trace blocks use the same
                            ' pattern.
                            Dim myStackTrace As New StackTrace(True)
                            Dim myStackFrame As StackFrame = myStackTrace.GetFrame(0)
                            TraceWrapper.TracePrintCom("UnableToSaveImage 04: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to load 2D Barcode image: " & exSaveIMG4.Message, TraceLevel.Warning, myStackFrame.GetMethod().Name)
                        End If
                    End Try
                Else
                    strReturnCodeDescription = GetTalBarErrString(lngReturnCode)
                    RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, strReturnCodeDescription, Now.ToString, ePrintJobOutcome.UnableToRender2DBarcodeSave)
                    LogThis("UnableToSaveImage 05: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to save 2 D barcode: " & strReturnCodeDescription)

                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim myStackTrace As New StackTrace(True)
                        Dim myStackFrame As StackFrame = myStackTrace.GetFrame(0)
                        TraceWrapper.TracePrintCom("UnableToSaveImage 05: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to save 2 D barcode: " & strReturnCodeDescription, TraceLevel.Warning, myStackFrame.GetMethod().Name)
                    End If
                End If
                ' The 1D text is a two-digit form ID, "08" from VALID_YEAR, the vendor ID, a
                ' two-digit page number and "0". Form 5, page 3 and vendor "AB" give "0508AB030"
                ' before the checksum.
                myImageBarCodeText = Format(myInt32FormID, "00") & Mid(VALID_YEAR, 3, 2) & _VendorID & Format(myInt32PageNumber, "00") & "0"
                ' GenerateChecksum takes the assembled text, such as "0508AB030", and its result
                ' becomes the full 1D message.
                myImageBarCodeText = GenerateChecksum(myImageBarCodeText)
                _Barcode.MessageBuffer = myImageBarCodeText
                _Barcode.OutputOption = 1 'sends output to a file
                _Barcode.HorizontalDPI = 300
                _Barcode.VerticalDPI = 300
                ' Unlike the 2D call, the 1D call also sets a 300 by 300 dpi output resolution
                ' before writing BC39.WMF.
                _Barcode.Preferences = 65536 + 32768 + 2 'force upc check digit to be generated
                _Barcode.OutputFilename = Application.StartupPath & "\BC39.WMF" & Chr(0)
                ' Print_Barcode_Ex returns a string, and only the exact text "0" counts as
                ' success.
                strReturnCodeDescription = _Barcode.Print_Barcode_Ex()
                If strReturnCodeDescription = "0" Then
                    Try
                        imgBarCode1D = Image.FromFile(Path.Combine(Application.StartupPath, "BC39.WMF"))
                        ' Drawn 2.65 inches from the left and about 9.67 inches down, below the 2D
                        ' symbol.
                        g.DrawImage(imgBarCode1D, 795, 2900)
                        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                            Dim myStackTrace As New StackTrace(True)
                            Dim myStackFrame As StackFrame = myStackTrace.GetFrame(0)
                            TraceWrapper.TracePrintCom("Drew 1D bar code image on bitmap.", TraceLevel.Verbose, myStackFrame.GetMethod().Name)
                        End If
                    Catch exSaveIMG5 As Exception

                        RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, exSaveIMG5.Message & " in DrawPage", Now.ToString, ePrintJobOutcome.UnableToRender1DBarcodeSave)
                        LogThis("UnableToSaveImage 06: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to render to file img1DBarcode = Drawing.Image.FromFile: " & exSaveIMG5.Message)
                        If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                            Dim myStackTrace As New StackTrace(True)
                            Dim myStackFrame As StackFrame = myStackTrace.GetFrame(0)
                            TraceWrapper.TracePrintCom("UnableToSaveImage 06: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to render to file img1DBarcode = Drawing.Image.FromFile: " & exSaveIMG5.Message, TraceLevel.Warning, myStackFrame.GetMethod().Name)
                        End If
                    End Try
                Else
                    ' A one-character result is treated as a TalBar error code and turned into
                    ' text by GetTalBarErrString. A longer result is reported word for word.
                    If Len(strReturnCodeDescription) = 1 Then
                        strReturnCodeDescription = GetTalBarErrString(strReturnCodeDescription)
                        RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, strReturnCodeDescription, Now.ToString, ePrintJobOutcome.UnableToRender1DBarcodeSave)
                        LogThis("UnableToSaveImage 07: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to save 1 D barcode: " & strReturnCodeDescription)
                        If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                            Dim myStackTrace As New StackTrace(True)
                            Dim myStackFrame As StackFrame = myStackTrace.GetFrame(0)
                            TraceWrapper.TracePrintCom("UnableToSaveImage 07: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to save 1 D barcode: " & strReturnCodeDescription, TraceLevel.Warning, myStackFrame.GetMethod().Name)
                        End If
                    Else
                        RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, strReturnCodeDescription, Now.ToString, ePrintJobOutcome.UnableToRender1DBarcodeSave)
                        LogThis("UnableToSaveImage 08: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to save 1 D barcode: " & strReturnCodeDescription)
                        If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                            Dim myStackTrace As New StackTrace(True)
                            Dim myStackFrame As StackFrame = myStackTrace.GetFrame(0)
                            TraceWrapper.TracePrintCom("UnableToSaveImage 08: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to save 1 D barcode: " & strReturnCodeDescription, TraceLevel.Warning, myStackFrame.GetMethod().Name)
                        End If
                    End If
                End If

                ' Image.FromFile keeps its file locked until disposed. Releasing both images here
                ' lets the next page overwrite BC417.WMF and BC39.WMF.
                If imgBarCode IsNot Nothing Then imgBarCode.Dispose()
                If imgBarCode1D IsNot Nothing Then imgBarCode1D.Dispose()
                ' The barcode object is shared with the print paths, which draw onto the page.
                _Barcode.OutputOption = 3
            End If

        End If

        'Make a directory to save the image.
        ' Must handle the case where a user lacks privileges to create the directory.
        If (m_strImageLocation Is Nothing OrElse m_strImageLocation.Length = 0) Then m_strImageLocation = Application.StartupPath & "\Images"

        'Just force it to be created.
        If Not Directory.Exists(m_strImageLocation) Then
            ' A configured folder that cannot be created is replaced with the startup Images
            ' folder. Because that value is kept in the field, later pages also save there.
            Try
                Directory.CreateDirectory(m_strImageLocation)
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim myStackTrace As New StackTrace(True)
                    Dim myStackFrame As StackFrame = myStackTrace.GetFrame(0)
                    TraceWrapper.TracePrintCom("Created folder " & m_strImageLocation, TraceLevel.Verbose, myStackFrame.GetMethod().Name)
                End If
            Catch ex As Exception
                Try
                    ' If the fallback folder also cannot be created, the failure is reported and
                    ' the save is still tried below. That save then raises its own error or
                    ' returns False.
                    m_strImageLocation = Application.StartupPath & "\Images"
                    Directory.CreateDirectory(m_strImageLocation)
                Catch exSaveIMG7 As Exception
                    RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, exSaveIMG7.Message, Now.ToString, ePrintJobOutcome.UnableToSaveImage)
                    LogThis("UnableToSaveImage 09: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to save image file: " & exSaveIMG7.Message)
                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim myStackTrace As New StackTrace(True)
                        Dim myStackFrame As StackFrame = myStackTrace.GetFrame(0)
                        TraceWrapper.TracePrintCom("UnableToSaveImage 09: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to save image file: " & exSaveIMG7.Message, TraceLevel.Warning, myStackFrame.GetMethod().Name)
                    End If
                End Try
            End Try
        End If

        Try
            ' SaveImageToCompressedTIFFile receives only the bitmap and the folder. The names
            ' logged here follow the pattern form, page, underscore, index: for form 5, page 3 and
            ' index 12 that gives "0503_0012".
            If SaveImageToCompressedTIFFile(myBitmap, m_strImageLocation) = True Then
                ' The function result is set to True only here. Every other path through the save
                ' step leaves it False.
                SaveImageEx = True
                LogThis("Saved Image: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & " " & Now.ToString)
                If TraceWrapper.DoTrace(TraceLevel.Info) Then
                    Dim myStackTrace As New StackTrace(True)
                    Dim myStackFrame As StackFrame = myStackTrace.GetFrame(0)
                    TraceWrapper.TracePrintCom("Saved Image: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & " " & Now.ToString, TraceLevel.Info, myStackFrame.GetMethod().Name)
                End If

            Else
                RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, strReturnCodeDescription, Now.ToString, ePrintJobOutcome.UnableToSaveImage)
                LogThis("UnableToSaveImage 10: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000"))
                If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                    Dim myStackTrace As New StackTrace(True)
                    Dim myStackFrame As StackFrame = myStackTrace.GetFrame(0)
                    TraceWrapper.TracePrintCom("UnableToSaveImage 10: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000"), _
                                                    TraceLevel.Warning, myStackFrame.GetMethod().Name)
                End If
            End If
        Catch ex As Exception
            ' Any exception from the save is caught, so the caller sees False and a status event
            ' rather than an exception.
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, ex.Message, Now.ToString, ePrintJobOutcome.UnableToSaveImage)
            LogThis("UnableToSaveImage 11: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: " & ex.Message)
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                Dim myStackTrace As New StackTrace(True)
                Dim myStackFrame As StackFrame = myStackTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("UnableToSaveImage 11: " & m_strImageLocation & "\" & Format(myInt32FormID, "00") & Format(myInt32PageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: " & ex.Message, TraceLevel.Warning, myStackFrame.GetMethod().Name)
            End If
        End Try
        ' Only the blank form made in this call is disposed. A preloaded form bitmap is left
        ' intact for later pages.
        If myBitmapCreatedHere Then

            myFormBitmap.Dispose()
        End If

        ' myBitmap and myBitmapNew refer to the same bitmap. The Graphics drawn on it is released
        ' last.
        myBitmap.Dispose()
        myBitmapNew.Dispose()
        g.Dispose()


    End Function
#End Region

End Class
