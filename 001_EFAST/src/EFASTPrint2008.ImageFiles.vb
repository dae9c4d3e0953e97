' Turns rendered form pages into files: either pages appended to one multi-page, LZW-compressed,
' palette TIFF written with LibTiff.NET, or one PDF per page built from a temporary JPEG and
' recorded as a filing attachment. SaveImageToCompressedTIFFile opens multiPageTIF on its first
' call and hands each page, reduced by CompressImageTo8Bit, to AddTIFPage. SaveImageMBSB paints
' the current print page over a preloaded or blank form at 300 dpi, then SaveImageToPDFFileMBSB
' scales it, writes the JPEG, calls SavePDF and deletes the JPEG. The steps share the fields
' multiPageTIF, myImageFileName and m_strImageLocation, plus Static locals that hold their values
' per instance between calls. Small helpers map barcode error codes to text, find GDI+ encoders
' and build file names.
Option Strict On
Option Explicit On
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices.Marshal
Imports System.drawing.text
Imports System.Drawing.Printing
Imports System.IO
Imports System.Runtime.InteropServices
Imports BitMiracle.LibTiff.Classic

Partial Public NotInheritable Class EFASTPrint2008


    ''' <summary>
    ''' Each listed code maps to its own enum member name as text. Any other value, including one
    ''' outside the enum, gives "Unknown BarCode Error".
    ''' </summary>
    Private Function GetTalBarErrString(ByVal ErrCode As Int32) As String

        Dim myStackTrace As StackTrace
        Dim StackTraceFrame As StackFrame

        If DoTrace(TraceLevel.Verbose) Then
            myStackTrace = New StackTrace(True)
            ' Frame 0 of a trace captured here is the current method itself, so the name passed to
            ' TracePrintCom is this method's own name. The same pattern in the other methods
            ' reports their own names.
            StackTraceFrame = myStackTrace.GetFrame(0)
            TracePrintCom("Getting talbar 2D error code string for error code = " & ErrCode, TraceLevel.Verbose, StackTraceFrame.GetMethod.Name)
        End If
        Select Case ErrCode

            Case eTalBarErrCode.TALErr_UnknownError
                GetTalBarErrString = "TALErr_UnknownError"
            Case eTalBarErrCode.TALErr_InvalidMsgLen
                GetTalBarErrString = "TALErr_InvalidMsgLen"
            Case eTalBarErrCode.TALErr_InvalidCommentLen
                GetTalBarErrString = "TALErr_InvalidCommentLen"
            Case eTalBarErrCode.TALErr_InvalidSupplement
                GetTalBarErrString = "TALErr_InvalidSupplement"
            Case eTalBarErrCode.TALErr_InvalidSupplementLen
                GetTalBarErrString = "TALErr_InvalidSupplementLen"
            Case eTalBarErrCode.TALErr_InvalidBarWidth
                GetTalBarErrString = "TALErr_InvalidBarWidth"
            Case eTalBarErrCode.TALErr_InvalidBarWidthReduction
                GetTalBarErrString = "TALErr_InvalidBarWidthReduction"

            Case eTalBarErrCode.TALErr_InvalidHeight
                GetTalBarErrString = "TALErr_InvalidHeight"
            Case eTalBarErrCode.TALErr_InvalidColor
                GetTalBarErrString = "TALErr_InvalidColor"
            Case eTalBarErrCode.TALErr_InvalidOrientation
                GetTalBarErrString = "TALErr_InvalidOrientation"
            Case eTalBarErrCode.TALErr_InvalidNarrowToWideRatio
                GetTalBarErrString = "TALErr_InvalidNarrowToWideRatio"
            Case eTalBarErrCode.TALErr_InvalidFontSize
                GetTalBarErrString = "TALErr_InvalidFontSize"
            Case eTalBarErrCode.TALErr_BarCodeTooLarge
                GetTalBarErrString = "TALErr_BarCodeTooLarge"
            Case eTalBarErrCode.TALErr_InvalidPrinterResolution
                GetTalBarErrString = "TALErr_InvalidPrinterResolution"
            Case eTalBarErrCode.TALErr_MissingFileName
                GetTalBarErrString = "TALErr_MissingFileName"
            Case eTalBarErrCode.TALErr_UnableToCreateMetafile
                GetTalBarErrString = "TALErr_UnableToCreateMetafile"
            Case eTalBarErrCode.TALErr_InvalidDeviceContext
                GetTalBarErrString = "TALErr_InvalidDeviceContext"
            Case eTalBarErrCode.TALErr_InvalidOutputOption
                GetTalBarErrString = "TALErr_InvalidOutputOption"
            Case Else
                GetTalBarErrString = "Unknown BarCode Error"
        End Select
    End Function

    ''' <summary>
    ''' Takes the first encoder whose MIME type matches exactly, such as "image/tiff". The
    ''' comparison is case-sensitive because Option Compare is left at Binary. Returns Nothing when
    ''' no encoder matches, so a caller has to check for it.
    ''' </summary>
    Private Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo
        Dim j As Int32
        Dim encoders() As ImageCodecInfo

        encoders = ImageCodecInfo.GetImageEncoders()
        For j = 0 To encoders.Length - 1
            If encoders(j).MimeType = mimeType Then Return encoders(j)
        Next j
        Return Nothing

    End Function

    ''' <summary>
    ''' Once a name is set it is kept, so a later change of job name has no effect until the field
    ''' is emptied again.
    ''' </summary>
    Private Sub SetImageFileName()
        If myImageFileName.Length > 0 Then
            Exit Sub
        End If
        If m_strImageLocation Is Nothing OrElse m_strImageLocation.Length = 0 Then
            SetDefaultImageLocation()
        End If
        If myPrintJobName Is Nothing OrElse myPrintJobName.Length = 0 Then
            ' With location L and no job name the result is "L\Default.TIF"; with job "Job7" it is
            ' "L\Job7.TIF".
            myImageFileName = m_strImageLocation & "\Default.TIF"
        Else
            myImageFileName = m_strImageLocation & "\" & myPrintJobName & ".TIF"
        End If

    End Sub

    Private Function GetTmpFileName() As String

        If m_strImageLocation Is Nothing OrElse m_strImageLocation.Length = 0 Then SetDefaultImageLocation()

        ' No extension is added, and an empty job name still gives "L\_tmp".
        Return m_strImageLocation & "\" & myPrintJobName & "_tmp"

    End Function

    Private Function SaveImageToCompressedTIFFile(ByVal myImage As Bitmap, ByVal myFile As String) As Boolean
        ' A Static local in an instance method lives per instance. Nothing in this method sets it
        ' back to True, so every later call on the same instance appends to the file already open.
        Static myFirstFrame As Boolean = True

        If myImage Is Nothing Then
            If DoTrace(TraceLevel.Warning) Then
                Dim StackTraceFrame As StackFrame
                Dim myStackTrace As StackTrace
                myStackTrace = New StackTrace(True)
                StackTraceFrame = myStackTrace.GetFrame(0)
                TracePrintCom("Unable to save image. Image is nothing : " & myFile, TraceLevel.Warning, StackTraceFrame.GetMethod.Name)
            End If
            Return False
        End If

        Try
            If myFirstFrame Then

                myEncoderParameters.Param(0) = New System.Drawing.Imaging.EncoderParameter(myEncoder, CLng(EncoderValue.MultiFrame))
                ' The reduced first page is kept in the field multiPageTIFBitmap rather than
                ' disposed here.
                multiPageTIFBitmap = CompressImageTo8Bit(myImage)
                ' The file written is the myImageFileName field. myFile appears only in the
                ' trace messages. LibTiff.NET writes the pages, which libgdiplus cannot add.
                multiPageTIF = Tiff.Open(myImageFileName, "w")
                AddTIFPage(multiPageTIFBitmap)

                If (myEncoderParameters.Param(0) IsNot Nothing) Then myEncoderParameters.Param(0).Dispose()

                myEncoderParameters.Param(0) = New System.Drawing.Imaging.EncoderParameter(myEncoder, CLng(EncoderValue.FrameDimensionPage))
                ' On success the caller's bitmap is disposed in both branches, so the caller must
                ' not use it after the call.
                myImage.Dispose()

            Else
                Dim objImage As Bitmap
                objImage = CompressImageTo8Bit(myImage)
                AddTIFPage(objImage)

                myImage.Dispose()
                objImage.Dispose()
            End If

            ' This is set only after a page was written. If the first write throws, the next call
            ' opens the file again.
            myFirstFrame = False

            Return True

        Catch ex As Exception
            ' A failure is reported through the status event and as False; nothing is rethrown.
            RaiseProcessStatusEvent(myPrintJobNumber.ToString, myPrintJobName, ex.Message, Now.ToString, ePrintJobOutcome.UnableToSaveImage)
            If DoTrace(TraceLevel.Warning) Then
                Dim StackTraceFrame As StackFrame
                Dim myStackTrace As StackTrace
                myStackTrace = New StackTrace(True)
                StackTraceFrame = myStackTrace.GetFrame(0)
                TracePrintCom("Unable to save image : " & myFile, TraceLevel.Warning, StackTraceFrame.GetMethod.Name)
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes an 8 bpp indexed page as the next page of multiPageTIF: 8-bit palette colour,
    ''' LZW compressed, at the bitmap's resolution.
    ''' </summary>
    Private Sub AddTIFPage(ByVal aPage As Bitmap)
        Dim width As Integer = aPage.Width
        Dim height As Integer = aPage.Height
        ' The arrays have 256 slots, one per 8-bit index. Slots the palette does not fill stay 0,
        ' which is black.
        Dim red(255), green(255), blue(255) As UShort
        Dim entries() As Color = aPage.Palette.Entries
        For index As Integer = 0 To entries.Length - 1
            ' Multiplying by 257 spreads an 8-bit channel over TIFF's 16-bit colormap range: 0
            ' gives 0, 128 gives 32896 and 255 gives 65535. Byte times the Integer 257 is computed
            ' as Integer, so it cannot overflow.
            red(index) = CUShort(entries(index).R * 257)
            green(index) = CUShort(entries(index).G * 257)
            blue(index) = CUShort(entries(index).B * 257)
        Next
        multiPageTIF.SetField(TiffTag.SUBFILETYPE, FileType.PAGE)
        multiPageTIF.SetField(TiffTag.IMAGEWIDTH, width)
        multiPageTIF.SetField(TiffTag.IMAGELENGTH, height)
        multiPageTIF.SetField(TiffTag.BITSPERSAMPLE, 8)
        multiPageTIF.SetField(TiffTag.SAMPLESPERPIXEL, 1)
        multiPageTIF.SetField(TiffTag.PHOTOMETRIC, Photometric.PALETTE)
        multiPageTIF.SetField(TiffTag.COLORMAP, red, green, blue)
        multiPageTIF.SetField(TiffTag.COMPRESSION, Compression.LZW)
        multiPageTIF.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
        ' Strips of 64 rows are compressed separately; a 3300-row page gives 52 strips, because
        ' 3300/64 is 51.6, rounded up.
        multiPageTIF.SetField(TiffTag.ROWSPERSTRIP, 64)
        multiPageTIF.SetField(TiffTag.XRESOLUTION, aPage.HorizontalResolution)
        multiPageTIF.SetField(TiffTag.YRESOLUTION, aPage.VerticalResolution)
        multiPageTIF.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH)
        ' The page is read as 8 bpp indexed, the form CompressImageTo8Bit is expected to produce,
        ' so each pixel is one palette index byte.
        Dim pageData As BitmapData = aPage.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.ReadOnly, PixelFormat.Format8bppIndexed)
        Try
            Dim row(width - 1) As Byte
            For y As Integer = 0 To height - 1
                ' Rows are copied one at a time because Stride is padded to a multiple of 4 bytes.
                ' A width of 2550 has a stride of 2552, and copying only width bytes drops the
                ' padding.
                Marshal.Copy(pageData.Scan0 + y * pageData.Stride, row, 0, width)
                multiPageTIF.WriteScanline(row, y)
            Next
        Finally
            aPage.UnlockBits(pageData)
        End Try
        ' Writing the directory finishes this page, so the next SetField calls start a new page.
        ' The file itself stays open for later pages.
        multiPageTIF.WriteDirectory()
    End Sub

    ''' <summary>
    ''' The parameter hides the field of the same name and serves as a base path; ".JPG" and ".PDF"
    ''' are appended to it.
    ''' </summary>
    Private Function SaveImageToPDFFileMBSB(ByVal myImage As Bitmap, ByVal myImageFileName As String) As Boolean

        Dim objImage As Bitmap


        If myImage Is Nothing Then
            If DoTrace(TraceLevel.Warning) Then
                Dim StackTraceFrame As StackFrame
                Dim myStackTrace As StackTrace
                myStackTrace = New StackTrace(True)
                StackTraceFrame = myStackTrace.GetFrame(0)
                TracePrintCom("Unable to save image. Image is nothing : " & myImageFileName, TraceLevel.Warning, StackTraceFrame.GetMethod.Name)
            End If
            Return False
        End If

        Try
            'Convert TIFF Image to JPG Image file
            objImage = CompressImageTo8Bit(myImage)
            'Resize JPG file because the file is twice bigger compared to the original Imaging 600 dpi
            'Fixed JPG size, because using the picture size of 8.5 x 11 creates more space
            'around the page. Many of the incoming image pages lose their legibilities. So resizing 
            'the image is needed. 
            Using objCompressed As Bitmap = objImage
                ' New Bitmap(image, size) copies the image with scaling to 1500 x 2200. The Using
                ' block then disposes the 8-bit intermediate, leaving objImage pointing at the
                ' scaled copy.
                objImage = New Bitmap(objCompressed, New Size(1500, 2200))
            End Using
            ' SavePDF reads this exact ".JPG" name, so the JPG must be written before that
            ' call and deleted only after it.
            ' Saved through a stream, which takes the folder's path as the file calls do.
            Using jpgStream As New FileStream(myImageFileName & ".JPG", FileMode.Create)
                objImage.Save(jpgStream, System.Drawing.Imaging.ImageFormat.Jpeg)
            End Using
            objImage.Dispose()
            SavePDF(myImageFileName)
            File.Delete(myImageFileName & ".JPG")
            ' The caller's bitmap is disposed only on success, so the caller must not reuse it
            ' after a True result.
            myImage.Dispose()

            Return True

        Catch ex As Exception

            ' Any failure in conversion, file writing or PDF creation ends here and gives False.
            RaiseProcessStatusEvent(myPrintJobNumber.ToString, myPrintJobName, ex.Message, Now.ToString, ePrintJobOutcome.UnableToSaveImage)
            If DoTrace(TraceLevel.Warning) Then
                Dim StackTraceFrame As StackFrame
                Dim myStackTrace As StackTrace
                myStackTrace = New StackTrace(True)
                StackTraceFrame = myStackTrace.GetFrame(0)
                TracePrintCom("Unable to save image : " & myImageFileName, TraceLevel.Warning, StackTraceFrame.GetMethod.Name)
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a single letter-size, portrait PDF named inFileName &amp; ".PDF", measured in points.
    ''' The JPEG is placed at the origin with the page's full width and height. The JPEG must
    ''' already exist under inFileName &amp; ".JPG" when this is called.
    ''' </summary>
    Private Sub SavePDF(ByVal inFileName As String)
        Dim pdf As New jkgPDF
        pdf.PDFTitle = "EFAST"
        pdf.PDFFileName = inFileName & ".PDF"
        pdf.PDFFormatPage = jkgPDF.PDFFormatPgStr.FORMAT_LETTER
        pdf.PDFOrientation = jkgPDF.PDFOrientationStr.ORIENT_PORTRAIT
        pdf.PDFSetUnit = jkgPDF.PDFUnitStr.UNIT_PT
        pdf.PDFView = False
        pdf.PDFBeginDoc()
        pdf.PDFImage(inFileName & ".JPG", 0, 0, pdf.PDFGetPageWidth, pdf.PDFGetPageHeight, "http:www.dol.gov")
        pdf.PDFEndDoc()
    End Sub

    ''' <summary>
    ''' Renders the page at PRINT_PAGEINDEX over its form to a PDF in the ELFMBSB folder under the
    ''' assembly path, and adds it to Attachments. Returns whether the PDF was saved.
    ''' </summary>
    Private Function SaveImageMBSB(ByVal theJobNumber As Int32) As Boolean

        ' The counter is incremented before use, so the first file on an instance is ELF_1. A new
        ' instance starts again at ELF_1 in the same folder.
        Static myAttFileCount As Long
        Dim myFormID As Int32
        Dim myFormPageNumber As Int32
        Dim myPageIndex As Int32
        Dim imageSaved As Boolean = True
        Dim newFilePath As String = GetAssemblyPath() & "ELFMBSB\"
        Dim myAttFile As String = ""
        Dim myImageFileName As String = ""
        Dim PageWasCreatedHere As Boolean = False
        Dim NewPage As Bitmap
        Dim NewGraphic As Graphics
        Dim BGBitMap As Bitmap
        Dim myImage As Bitmap
        Dim PageLeftLoc As Int16
        Dim PageTopLoc As Int16
        Dim F_imageSaved As Boolean

        If Not System.IO.Directory.Exists(newFilePath) Then System.IO.Directory.CreateDirectory(newFilePath)
        myAttFileCount += 1
        myAttFile = newFilePath & "ELF_" & myAttFileCount.ToString

        '***********************************
        'Create pdf file
        '***********************************
        PageLeftLoc = CShort(-PRINTER_LeftMargin * 3)
        ' The offsets are the negated margins scaled by 3, narrowed to Int16: a margin of 25 gives
        ' -75. CShort throws if the product leaves the Int16 range.
        PageTopLoc = CShort(-PRINTER_TopMargin * 3)
        myImage = GetPreLoadedFormImage(myFormID, myFormPageNumber, myPageIndex)

        ' This check comes after the form image is fetched but before the Try block, so on this
        ' path the Finally cleanup does not run and no file is written.
        If Not myIsValidFormID Then
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Invalid form ID greater than 32. Print job cancelled.", Now.ToString, ePrintJobOutcome.InvalidFormID)
            Return False
        End If

        If myImage Is Nothing Then

            ' Only page 2 of the system forms is treated as landscape; every other page, including
            ' the other system-form pages, is portrait.
            If _Pages(PRINT_PAGEINDEX).FormID = Pages.FormTypes.SystemForms And _Pages(PRINT_PAGEINDEX).PageNumber = 2 Then
                myIsLandscapeOrientation = True
            Else
                myIsLandscapeOrientation = False
            End If

            If myIsLandscapeOrientation Then
                ' At the 300 dpi later set on NewPage, 3300 x 2550 pixels spans 11 x 8.5 inches.
                myImage = New Bitmap(3300, 2550)
            Else
                myImage = New Bitmap(2550, 3300)
            End If

            Dim rec As New RectangleF(0, 0, myImage.Width, myImage.Height)
            ' The blank page is filled white so that uncovered areas are not transparent when
            ' drawn onto NewPage.
            With Graphics.FromImage(myImage)
                .FillRectangle(Brushes.White, rec)
                .Dispose()
            End With
            PageWasCreatedHere = True

        End If

        ' The canvas matches the source size. It is set to 300 dpi so drawing in document units
        ' maps one unit to one pixel.
        NewPage = New Bitmap(myImage.Width, myImage.Height)
        NewPage.SetResolution(300, 300)
        BGBitMap = NewPage
        NewGraphic = Graphics.FromImage(BGBitMap)

        ' A Document unit is 1/300 inch, so an offset of -75 shifts the form 75 pixels, a quarter
        ' inch, left or up.
        NewGraphic.PageUnit = GraphicsUnit.Document
        NewGraphic.DrawImage(myImage, CInt(PageLeftLoc), CInt(PageTopLoc))


        ' The watermark flag is cleared only around this PaintPage call and is left True
        ' afterwards, whatever its value was before.
        myDoPrintCopyOnlyWaterMark = False
        PaintPage(theJobNumber, PRINT_PAGEINDEX, NewGraphic, PageLeftLoc, PageTopLoc, False)
        myDoPrintCopyOnlyWaterMark = True

        Try
            ' If creating the folder fails here, the error is logged and the save is still
            ' attempted; it then fails inside SaveImageToPDFFileMBSB and gives False.
            If Not System.IO.Directory.Exists(newFilePath) Then
                Try
                    System.IO.Directory.CreateDirectory(newFilePath)
                    If DoTrace(TraceLevel.Verbose) Then
                        Dim myStackTrace As StackTrace = New StackTrace(True)
                        Dim StackTraceFrame As StackFrame = myStackTrace.GetFrame(0)
                        TracePrintCom(("Created folder " & newFilePath), TraceLevel.Verbose, StackTraceFrame.GetMethod.Name)
                    End If
                Catch ex As Exception
                    RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, myImageFileName, Now.ToString, ePrintJobOutcome.UnableToSaveImage)
                    LogThis("UnableToSaveImage 01: " & myAttFile & "  Error: Unable to save image file: " & ex.Message)
                    If DoTrace(TraceLevel.Warning) Then
                        Dim StackTraceFrame As StackFrame
                        Dim myStackTrace As StackTrace
                        myStackTrace = New StackTrace(True)
                        StackTraceFrame = myStackTrace.GetFrame(0)
                        TracePrintCom("UnableToSaveImage 01: " & myAttFile & "  Error: Unable to save image file: " & ex.Message, TraceLevel.Warning, StackTraceFrame.GetMethod.Name)
                    End If
                End Try
            Else
                If DoTrace(TraceLevel.Verbose) Then
                    Dim myStackTrace As StackTrace = New StackTrace(True)
                    Dim StackTraceFrame As StackFrame = myStackTrace.GetFrame(0)
                    TracePrintCom("Folder Exists " & newFilePath, TraceLevel.Verbose, StackTraceFrame.GetMethod.Name)
                End If
            End If

            ' On success the callee disposes NewPage, so the later Dispose calls in Finally repeat
            ' on an already disposed bitmap, which Image.Dispose allows.
            F_imageSaved = SaveImageToPDFFileMBSB(NewPage, myAttFile)
            If F_imageSaved Then
                ' The logged name is built from the image location, form ID, form page and page
                ' index, not from the PDF's own path.
                LogThis("Saved Image: " & m_strImageLocation & "\" & _
                    Format(myFormID, "00") & Format(myFormPageNumber, "00") & "_" & _
                    Format(PRINT_PAGEINDEX, "0000") & " " & Now.ToString)
                If DoTrace(TraceLevel.Info) Then
                    Dim myStackTrace As StackTrace = New StackTrace(True)
                    Dim StackTraceFrame As StackFrame = myStackTrace.GetFrame(0)
                    TracePrintCom("Saved Image: " & m_strImageLocation & "\" & _
                            Format(myFormID, "00") & Format(myFormPageNumber, "00") & "_" & _
                            Format(PRINT_PAGEINDEX, "0000") & " " & Now.ToString, TraceLevel.Info, StackTraceFrame.GetMethod.Name)
                End If

                Dim myAttachment As Attachment = New Attachment
                With myAttachment
                    .Attachment_Format = Att_Format.PDF
                    .Attachment_Type = Att_Types.Other
                    .AttachTo = Att_To.Filing
                    ' This name matches the ".PDF" file SavePDF writes for the same base path.
                    .FileName = myAttFile & ".PDF"
                End With
                Me.Attachments.Add(myAttachment)
                myAttachment = Nothing
                imageSaved = True
            Else
                RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, myImageFileName, Now.ToString, ePrintJobOutcome.UnableToSaveImage)
                LogThis("UnableToSaveImage 02 : " & m_strImageLocation & "\" & _
                        Format(myFormID, "00") & Format(myFormPageNumber, "00") & "_" & _
                        Format(PRINT_PAGEINDEX, "0000"))


                If DoTrace(TraceLevel.Warning) Then
                    Dim StackTraceFrame As StackFrame
                    Dim myStackTrace As StackTrace
                    myStackTrace = New StackTrace(True)
                    StackTraceFrame = myStackTrace.GetFrame(0)

                    TracePrintCom("UnableToSaveImage 02: " & m_strImageLocation & "\" & _
                     Format(myFormID, "00") & Format(myFormPageNumber, "00") & "_" & _
                    Format(PRINT_PAGEINDEX, "0000"), TraceLevel.Warning, StackTraceFrame.GetMethod.Name)

                End If
                imageSaved = False
            End If

        Catch ex As Exception
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, myImageFileName, Now.ToString, ePrintJobOutcome.UnableToSaveImage)
            LogThis("UnableToSaveImage 03: " & m_strImageLocation & "\" & _
                    Format(myFormID, "00") & Format(myFormPageNumber, "00") & "_" & _
                    Format(PRINT_PAGEINDEX, "0000") & "  Error: " & ex.Message)
            If DoTrace(TraceLevel.Warning) Then
                Dim StackTraceFrame As StackFrame
                Dim myStackTrace As StackTrace
                myStackTrace = New StackTrace(True)
                StackTraceFrame = myStackTrace.GetFrame(0)
                TracePrintCom("UnableToSaveImage 03: " & m_strImageLocation & "\" & _
                     Format(myFormID, "00") & Format(myFormPageNumber, "00") & "_" & _
                     Format(PRINT_PAGEINDEX, "0000") & "  Error: " & ex.Message, TraceLevel.Warning, StackTraceFrame.GetMethod.Name)
            End If
            imageSaved = False
        Finally

            ' A preloaded form image is not disposed here; only the blank page made in this method
            ' is.
            If PageWasCreatedHere Then
                myImage.Dispose()
            End If

            NewPage.Dispose()
            ' BGBitMap is the same object as NewPage.
            BGBitMap.Dispose()
            NewGraphic.Dispose()

            ' The result is assigned in Finally so every path through the Try returns imageSaved.
            ' The early Return False above bypasses this.
            SaveImageMBSB = imageSaved

        End Try

    End Function

    ''' <summary>
    ''' Always traces at Warning, without a DoTrace check. The reported method name is this method's
    ''' own, not its caller's.
    ''' </summary>
    Private Sub KilroyTrace(ByVal inMessage As String)

        Dim myStackTrace As StackTrace = New StackTrace(True)
        Dim StackTraceFrame As StackFrame = myStackTrace.GetFrame(0)
        TracePrintCom(inMessage, TraceLevel.Warning, StackTraceFrame.GetMethod.Name)

    End Sub

End Class
