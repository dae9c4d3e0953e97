Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports System.Threading

''' <summary>
''' Page rendering (DrawPage, the separator page) and DOL encryption.
''' </summary>
Partial Public NotInheritable Class EFASTPrint2005

    ''' <summary>
    ''' Renders the page at PRINT_PAGEINDEX at 300 DPI: its form image (a blank page when there is
    ''' none), the field text and the watermark through PaintPage, then the draft message or the 2D
    ''' and 1D barcodes. The page is then saved in ImageLocation, drawn on the printer Graphics g, or
    ''' handed to the RLE compressor, as asked. Returns False when the compressor fails.
    ''' </summary>
    Private Function DrawPage(ByVal theJobNumber As Integer, ByVal CompressImage As Boolean, ByVal PageIndex As Integer, _
            ByVal PrintPaper As Boolean, ByVal SaveImage As Boolean, ByVal g As Graphics) As Boolean
        Dim FormID, ActPageNumber, TemplateIndex As Integer
        Dim lRet As Integer
        Dim MyBitmap As New Bitmap(2550, 3300)

        ' PaintPage places the header and footer by it.
        gblnSaveImages = SaveImage

        ' Put correct margins: negative offsets in Document units (1/300 inch) that shift the page
        ' up and left by the printer margins.
        Dim HMargin As System.Int16 = -(PRINTER_LeftMargin * 3)
        Dim VMargin As System.Int16 = -(PRINTER_TopMargin * 3)

        Dim preloadedimage As Bitmap = GetPreLoadedFormImage(FormID, ActPageNumber, TemplateIndex)

        MyBitmap.SetResolution(300, 300)
        myImgGraphicPrintFast = Graphics.FromImage(MyBitmap)
        myImgGraphicPrintFast.PageUnit = GraphicsUnit.Document
        myImgGraphicPrintFast.Clear(Color.White)
        If Not preloadedimage Is Nothing Then myImgGraphicPrintFast.DrawImage(preloadedimage, HMargin, VMargin)

        PaintPage(theJobNumber, PageIndex, myImgGraphicPrintFast, HMargin, VMargin)

        ' Draft message support
        If m_strDraftMessage <> "" Then
            Dim draftFormat As New StringFormat
            Dim drawfont As Font
            Try
                drawfont = New Font(m_strDraftFontName, m_intDraftFontSize, If(m_blnDraftFontBold, FontStyle.Bold, FontStyle.Regular))
            Catch
                drawfont = New Font(m_def_DraftFontName, 16)
            End Try
            If DraftAlignment = DraftAlignmentValues.Center Then
                draftFormat.Alignment = StringAlignment.Center
            ElseIf DraftAlignment = DraftAlignmentValues.RightJustify Then
                draftFormat.Alignment = StringAlignment.Far
            Else
                draftFormat.Alignment = StringAlignment.Near
            End If
            draftFormat.FormatFlags = StringFormatFlags.NoClip
            Using drawbrush As New SolidBrush(ColorTranslator.FromOle(m_intDraftFontColor))
                myImgGraphicPrintFast.DrawString(m_strDraftMessage, drawfont, drawbrush, New RectangleF(180, 2500, 2190, 500), draftFormat)
            End Using
            drawfont.Dispose()
        Else
            ' The barcodes go onto the page where the 2008 print places them (2D at 0.5", 8.2" and
            ' 1D at 2.4", 9.6" from the printer margins), drawn through the bitmap's device context.
            Dim lBarcodeHDC As IntPtr = myImgGraphicPrintFast.GetHdc()
            _Barcode.OutputHDC = lBarcodeHDC
            _Barcode.MessageBuffer2D = Left(BuildBarcodeString(PageIndex), 1325) & Chr(0)
            _Barcode.Preferences = 65536
            _Barcode.XPosInInches = 0.75 + HMargin / 300
            _Barcode.YPosInInches = 8.35 + VMargin / 300
            lRet = _Barcode.Print_2DBarcode
            If lRet <> 0 Then
                RaiseProcessStatusEvent(theJobNumber, ThePrintJobName, GetTalBarErrString(lRet), Now.ToString, ePrintJobOutcome.UnableToRender2DBarcode)
            End If

            ' The 1D message is the form, the year, the vendor ID, the page and "0", with its
            ' check character.
            _Barcode.MessageBuffer = GenerateChecksum(Format(FormID, "00") & Mid(VALID_YEAR, 3, 2) & _VendorID & Format(ActPageNumber, "00") & "0")
            _Barcode.Preferences = 2
            _Barcode.XPosInInches = 2.65 + HMargin / 300
            _Barcode.YPosInInches = 9.75 + VMargin / 300
            lRet = _Barcode.Print_Barcode
            If lRet <> 0 Then
                RaiseProcessStatusEvent(theJobNumber, ThePrintJobName, GetTalBarErrString(lRet), Now.ToString, ePrintJobOutcome.UnableToRender1DBarcode)
            End If
            myImgGraphicPrintFast.ReleaseHdc(lBarcodeHDC)
        End If
        myImgGraphicPrintFast.Dispose()

        Try
            If SaveImage Then
                ' One PNG per page in ImageLocation, named as PaintPage logs it.
                If m_strImageLocation Is Nothing OrElse m_strImageLocation.Length = 0 Then SetDefaultImageLocation()
                Directory.CreateDirectory(m_strImageLocation)
                Dim imageFile As String = m_strImageLocation & "\" & Format(FormID, "00") & Format(PageIndex, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & ".PNG"
                Try
                    Using imageStream As New FileStream(imageFile, FileMode.Create)
                        MyBitmap.Save(imageStream, ImageFormat.Png)
                    End Using
                    LogThis("Saved Image: " & imageFile & " " & Now.ToString)
                Catch ex As Exception
                    RaiseProcessStatusEvent(theJobNumber, ThePrintJobName, ex.Message, Now.ToString, ePrintJobOutcome.UnableToSaveImage)
                    LogThis("UnableToSaveImage: " & imageFile & "  Error: " & ex.Message)
                End Try
            End If

            If PrintPaper Then
                If CompressImage Then
                    Dim bmphandle As IntPtr = MyBitmap.GetHbitmap()
                    Try
                        myRLECompress.RLECompressAndPrint(bmphandle)
                    Catch ex As Exception
                        LogThis("Cannot compress bitmap: " & ex.Message)
                        Return False
                    Finally
                        DeleteObject(bmphandle)
                    End Try
                Else
                    g.PageUnit = GraphicsUnit.Document
                    g.DrawImage(MyBitmap, 0, 0)
                End If
            End If
        Finally
            MyBitmap.Dispose()
        End Try
        Return True
    End Function

    '******************************************************************************************
    '  The following creates the typical Filing Separator page
    '
    Private Sub PrintSeparator(ByVal Sender As Object, ByVal e As PrintPageEventArgs)
        Dim f As Font = New Font(m_def_DraftFontName, 26, FontStyle.Bold)

        '
        '  set up and print the title of the form
        '
        Dim InchX As Single = 300
        Dim InchY As Single = 50
        e.Graphics.DrawString("EFASTBridge", f, Brushes.Black, InchX, InchY)
        f.Dispose()

        f = New Font(m_def_DraftFontName, 10, FontStyle.Bold)
        InchX = 530
        InchY = 45
        e.Graphics.DrawString("TM", f, Brushes.Black, InchX, InchY)
        f.Dispose()

        f = New Font(m_def_DraftFontName, 26, FontStyle.Bold)
        InchX = 240
        InchY = 150
        e.Graphics.DrawString("Filing Separator Page", f, Brushes.Black, InchX, InchY)
        '
        '  draw rectangle
        '
        e.Graphics.DrawRectangle(Pens.Black, 100, 250, 650, 400)
        f.Dispose()
        '
        '  start printing the EIN and PN and plan name
        '
        f = New Font(m_def_DraftFontName, 20, FontStyle.Bold)
        InchX = 150
        InchY = 300
        e.Graphics.DrawString("EIN:", f, Brushes.Black, InchX, InchY)
        InchX = 250
        e.Graphics.DrawString(myEIN, f, Brushes.Black, InchX, InchY)
        InchX = 150
        InchY = 400
        e.Graphics.DrawString("PN:", f, Brushes.Black, InchX, InchY)
        InchX = 250
        e.Graphics.DrawString(myPlanNumber, f, Brushes.Black, InchX, InchY)
        '
        '  start printing the plan name
        '
        e.Graphics.DrawString("Plan Name:", f, Brushes.Black, New RectangleF(150, 500, 100, 200))
        e.Graphics.DrawString(myPlanName, f, Brushes.Black, New RectangleF(250, 500, 350, 200))

        ' PrintSeparatorPage waits on this flag.
        myPrintSeparatorPageComplete = True

        f.Dispose()
    End Sub

    '******************************************************************************************
    '
    ' This procedure prints the Filing Separator Page
    '
    Private Sub PrintSeparatorPage(ByVal theJobNumber As Integer)

        Dim PrintBW As New PrintDocument

        ' Create the PrintPage event handler
        AddHandler PrintBW.PrintPage, AddressOf PrintSeparator

        RaiseProcessStatusEvent(theJobNumber, ThePrintJobName, "", DateTime.Now.ToString, ePrintJobOutcome.PrintingSeparaterPage)

        '
        '  This code prints the separator page using the spooler and associated printer
        '  driver.  This means that it prints at high resolution 
        '
        myPrintSeparatorPageComplete = False
        PrintBW.DocumentName = "Separator Page for " & ThePrintJobName
        PrintBW.Print()

        '
        '  wait for printing to complete
        '
        Do While myPrintSeparatorPageComplete = False
            Thread.Sleep(10)
        Loop

        '
        '  print complete
        '
        PrintBW.Dispose()
        PrintBW = Nothing
    End Sub

    Public Function EncryptDOL(ByVal theJobNumber As Integer) As Boolean
        Dim blnEncrypt As Boolean
        Dim strFileContent As String
        Dim lngStatus As Long
        Dim strTransRecord As String
        Dim streamW As StreamWriter
        Dim fileExtension As String

        Try
            fileExtension = ".DOL"

            'find the DOL file and check if the DOL file is already encrypted
            If ReadfromFile(theJobNumber, m_ELFCreateLocation & m_FilingName & fileExtension, blnEncrypt, strFileContent) Then
                If Not blnEncrypt Then
                    If Len(strFileContent) > 0 Then
                        strTransRecord = Left$(strFileContent, 64)
                    Else
                        RaiseMessage(CONST_ERROR_20011)
                        RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, CONST_ERROR_20011(1), Now.ToString(), ePrintJobOutcome.UnableToEncryptFiling)
                        Return False
                    End If

                    ' The transmission type (position 35 of the TRANS record) must be Modem.
                    If UCase$(Mid(strTransRecord, 35, 1)) = "M" Then
                        If Dir(Mid(m_ELFTempCreateLocation, 1, Len(m_ELFTempCreateLocation) - 1), FileAttribute.Directory) = "" Then
                            MkDir(Mid(m_ELFTempCreateLocation, 1, Len(m_ELFTempCreateLocation) - 1))
                        End If

                        Try
                            ' The plain file moves to the temp folder; the encrypted one is written
                            ' under the same name in the create location.
                            File.Move(m_ELFCreateLocation & m_FilingName & fileExtension, m_ELFTempCreateLocation & m_FilingName & fileExtension)

                            lngStatus = EFCryp32.EFAST_EncryptDOL(m_strEncryptionKey, m_ELFTempCreateLocation, m_ELFCreateLocation, m_FilingName & fileExtension)
                            If lngStatus = giCRYPTO_SUCCESS Then
                                ' Deletes every FilingName.* file in the temp folder.
                                Kill(m_ELFTempCreateLocation & m_FilingName & ".*")
                                streamW = New StreamWriter(m_ELFCreateLocation & m_FilingName & ".RDY")
                                streamW.WriteLine("JF")
                                streamW.Flush()
                                streamW.Close()

                                RaiseEvent EncryptionComplete(m_ELFCreateLocation & m_FilingName & fileExtension, m_FilingName)
                                Return True
                            Else
                                RaiseMessage(CONST_ERROR_20009)
                                RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, CONST_ERROR_20009(1), Now.ToString(), ePrintJobOutcome.UnableToEncryptFiling)
                                Return False
                            End If
                        Catch ex As Exception
                            RaiseMessage(CONST_ERROR_20010)
                            RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, CONST_ERROR_20010(1), Now.ToString(), ePrintJobOutcome.UnableToEncryptFiling)
                            Return False
                        End Try
                    Else
                        RaiseMessage(CONST_ERROR_20012)
                        RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, CONST_ERROR_20012(1), Now.ToString(), ePrintJobOutcome.UnableToEncryptFiling)
                        Return False
                    End If

                Else
                    ' An already encrypted file is reported as complete without being encrypted
                    ' again.
                    RaiseEvent EncryptionComplete(m_ELFCreateLocation & m_FilingName & fileExtension, m_FilingName)

                    RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, "", Now.ToString(), ePrintJobOutcome.EncryptionComplete)

                    Return True
                End If
            Else
                RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, CONST_ERROR_20011(1), Now.ToString(), ePrintJobOutcome.UnableToEncryptFiling)
                RaiseMessage(CONST_ERROR_20011)
                Return False
            End If

        Catch ex As Exception

            RaiseMessage(Err.Number, "EncrptDOL method failed with - Description: " & Err.Description)
            RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, ex.Message & " in EncryptDOL", Now.ToString(), ePrintJobOutcome.UnableToEncryptFiling)
            Return False
        End Try
    End Function

End Class
