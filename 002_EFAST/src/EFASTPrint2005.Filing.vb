Imports System.IO
Imports System.Drawing
Imports System.Text

#Region " EFASTPrint2005 class "

Partial Public NotInheritable Class EFASTPrint2005

    Implements IDisposable 'force the programmer to call dispose

    'shared variables
    'the EFASTPrint2005 class should maintain a reference
    'to the EFAST data set



    'local variables to store Properties values



    'create an array of local variables to
    'store arrays of counts for the Print Form



    'add global variables needed for header

    ' add post draft sign properties...

    ' add global variable for printer properties - need to set defaults in Initialize block

    'these are the names of the directories, set from within the host

    ' signature properties
#Region "Setters/Getters"
    Public Property Pin2() As String
        Get
            Return m_strPin2
        End Get
        Set(ByVal Value As String)
            If Len(Value) <= 16 Then
                m_strPin2 = Value
            Else
                RaiseMessage(1010, "Pin 2 has a length of " & Len(Value) & " where 16 or less is expected.")
            End If
        End Set
    End Property

    Public Property SignerID1() As String
        Get
            Return m_strSignerID1
        End Get
        Set(ByVal Value As String)
            If IsNumeric(Value) Then
                If Len(Value) <= 9 Then
                    m_strSignerID1 = Value
                Else
                    RaiseMessage(0, "Signer ID 1 has a length of " & Len(Value) & " where 9 or less is expected.")
                End If
            Else
                RaiseMessage(0, "Signer ID 1 must be numeric.")
            End If
        End Set
    End Property

    Public Property SignerID2() As String
        Get
            Return m_strSignerID2
        End Get
        Set(ByVal Value As String)
            If IsNumeric(Value) Then
                If Len(Value) <= 9 Then
                    m_strSignerID2 = Value
                Else
                    RaiseMessage(0, "Signer ID 2 has a length of " & Len(Value) & " where 9 or less is expected.")
                End If
            Else
                RaiseMessage(0, "Signer ID 2 must be numeric.")
            End If
        End Set
    End Property

    Public Property SoftwareDevIDCode() As String
        Get
            Return m_strSDID
        End Get
        Set(ByVal Value As String)
            If Len(Value) <= 3 Then
                m_strSDID = Value
            Else
                RaiseMessage(1010, "Software Developer ID Code has a length of " & Len(Value) & " where 3 or less is expected.")
            End If
        End Set
    End Property

    Public Property EFIN() As String
        Get
            Return mstrEFIN
        End Get
        Set(ByVal Value As String)
            If IsNumeric(Value) Then
                If Len(Value) <= 6 Then
                    mstrEFIN = Value
                Else
                    RaiseMessage(1010, "EFIN has a length of " & Len(Value) & " where 6 or less is expected.")
                End If
            Else
                RaiseMessage(0, "EFIN must be numeric.")
            End If
        End Set
    End Property

    Public Property EIN() As String
        Get
            Return mstrEIN
        End Get
        Set(ByVal Value As String)
            If IsNumeric(Value) Then
                If Len(Value) <= 9 Then
                    mstrEIN = Value
                Else
                    RaiseMessage(1010, "EIN has a length of " & Len(Value) & " where 9 or less is expected.")
                End If
            Else
                RaiseMessage(0, "EIN must be numeric.")
            End If
        End Set
    End Property

    Public Property RecordTypeIndicator() As RecordType
        Get
            Return mintRecordTypeIND
        End Get
        Set(ByVal Value As RecordType)
            mintRecordTypeIND = Value
        End Set
    End Property

    Public Property TransmissionType() As TransType
        Get
            Return mintTransType
        End Get
        Set(ByVal Value As TransType)
            mintTransType = Value
        End Set
    End Property

    Public Property EncryptionKey() As String
        Get
            Return m_strEncryptionKey
        End Get
        Set(ByVal Value As String)
            m_strEncryptionKey = Value
        End Set
    End Property

    Public Property CreateDOL() As Boolean
        Get
            Return m_bCreateDOL
        End Get
        Set(ByVal Value As Boolean)
            m_bCreateDOL = Value
        End Set
    End Property

    Public Property ELFCreateLocation() As String
        Get
            Return m_ELFCreateLocation
        End Get
        Set(ByVal Value As String)
            m_ELFCreateLocation = Value
            m_ELFTempCreateLocation = m_ELFCreateLocation & "Temp\"
        End Set
    End Property
#End Region

#Region "IDisposable implementation"

    'by making this a Friend Sub, it is hidden from users
    Friend Sub Dispose() Implements IDisposable.Dispose

        Debug.WriteLine("Dispose method")
        Dispose(True)

    End Sub

    Private Sub Dispose(ByVal Disposing As Boolean)

        If Me.myDisposed Then Return

        If Disposing Then
            ' release the objects
            RemoveHandler myPD.PrintPage, AddressOf PD_PrintImage
            myPD.Dispose()
            myPD = Nothing
        End If

        Me.myDisposed = True

    End Sub

#End Region

#Region " Constructor and initialization "

    'the PrintJobClass NEEDS a copy of the EFAST dataset in order
    'to initialize itself.
    Private Function SetTheDataSet(ByVal aEFASTPrint2005 As EFASTPrint2005) As Boolean

        Try

            If myEFAST_DS Is Nothing Then

                aEFASTPrint2005.EFASTrm = SpoolerResourceManager.GetResourceManager("A print job name")
                myEFASTrm = New System.Resources.ResourceManager("EFAST.EFASTPRINT", aEFASTPrint2005.GetType().Assembly)
                Dim lstrTheData As String = CStr(myEFASTrm.GetObject("EFAST_DATA"))
                Debug.Assert(Not lstrTheData Is Nothing) 'the resource file is the vehicle for sending this data
                Dim myUTF8Encoding As UTF8Encoding = New UTF8Encoding(True)
                Dim myBytes() As Byte = myUTF8Encoding.GetBytes(lstrTheData)
                Dim myMemoryStream As MemoryStream = New MemoryStream(myBytes)
                myMemoryStream.Write(myBytes, 0, myBytes.Length)
                myMemoryStream.Seek(0, SeekOrigin.Begin)
                myBytes = Nothing
                myEFAST_DS = New DataSet
                myEFAST_DS.ReadXml(myMemoryStream)

                myMemoryStream.Close()
                myEFASTrm.ReleaseAllResources()

            End If

            Return True

        Catch ex As Exception

            Debug.Assert(False)
            Return False

        End Try

    End Function

#End Region

    Friend Sub PrintFiling(ByVal ELFActivityToFollow As Boolean, ByVal theJobNumber As Integer, ByVal thePrintJobName As String, ByVal CompressImage As Boolean)
        PrintFilingWithOpts(ELFActivityToFollow, theJobNumber, thePrintJobName, CompressImage, True, False)
    End Sub

    Friend Sub ProcessFiling(ByVal CompressImage As Boolean, ByVal theJobNumber As Integer, ByVal thePrintJobName As String, ByVal PrintFiling As Boolean, ByVal CreateELF As eELF, ByVal SaveImage As Boolean)

        Dim ELFActivityToFollow As Boolean
        Try

            If CreateELF = eELF.NoELFOption Then
                RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "Unknown create elf option type.", Now.ToString, ePrintJobOutcome.UnableToPrintFiling)
                Exit Sub
            End If

            ELFActivityToFollow = (CreateELF = eELF.CreateELF) Or (CreateELF = eELF.AppendELF)

            If PrintFiling Or SaveImage Then
                If Not PrintFilingWithOpts(ELFActivityToFollow, theJobNumber, thePrintJobName, CompressImage, PrintFiling, SaveImage) Then
                    RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "Unable to print filing", Now.ToString, ePrintJobOutcome.UnableToProcessFiling)
                    Exit Sub
                End If
            End If

            If CreateELF = eELF.CreateELF Then
                If Me.CreateELF(theJobNumber, False) <> 0 Then
                    RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "Unable to create ELF", Now.ToString, ePrintJobOutcome.UnableToProcessFiling)
                    Exit Sub
                End If
            ElseIf CreateELF = eELF.AppendELF Then
                If Me.CreateELF(theJobNumber, True) <> 0 Then
                    RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "Unable to append ELF", Now.ToString, ePrintJobOutcome.UnableToProcessFiling)
                    Exit Sub
                End If
            End If

            RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", Now.ToString, ePrintJobOutcome.FilingProcessed)

        Catch ex As Exception

            RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "Unable to ProcessFiling: " & ex.Message, Now.ToString, ePrintJobOutcome.UnableToProcessFiling)

        End Try

    End Sub

    Private Function PrintFilingWithOpts(ByVal ELFActivityToFollow As Boolean, ByVal theJobNumber As Integer, ByVal thePrintJobName As String, ByVal CompressImage As Boolean, ByVal PrintPaper As Boolean, ByVal SaveImage As Boolean) As Boolean

        Dim myPrintStartTimeNow As Date
        Try

            myCompressImage = CompressImage

            'this method should be called from within it's class
            If _Pages.Count = 0 Then
                myPrintStartTimeNow = Date.Now
                RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.ZeroPageCountInPrintJob)
                Exit Function

            End If

            'setting printer parameters
            PRINTER_LeftMargin = CONST_DESIRED_LEFT_MARGIN
            PRINTER_TopMargin = 15

            'now back to printing
            PRINT_PAGEINDEX = 0

            'Add BackGround Process to add DAI Key to Vendor Key(s) for Vendor Authentication
            Call Process_VendorKey()

            'create a NEW printing object to spool the page and attach the
            'EventHandler (on each line) for calling the DrawPage method

            'only attempt to print when flag so indicates
            If PrintPaper = True Then

                myPD = New System.Drawing.Printing.PrintDocument
                myPD.PrintController = New System.Drawing.Printing.StandardPrintController
                AddHandler myPD.PrintPage, AddressOf PD_PrintImage

                'If prop value set in.Net
                'Iniitialize is not actually called.  We're using
                'the ByVal'd printer and tray name only
                'If not done here, then must use Property Let
                'definition outside of namespace to access
                If Not (PrinterName Is Nothing) AndAlso PrinterName <> "" Then

                    ' Mono throws on a printer name it does not know, where .NET leaves the settings
                    ' invalid; IsValid below reports it either way.
                    Try
                        myPD.PrinterSettings.PrinterName = PrinterName
                    Catch ex As NullReferenceException
                    End Try
                    If Not myPD.PrinterSettings.IsValid Then

                        myPrintStartTimeNow = Date.Now
                        RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.InvalidPrinterSettings)
                        RaiseMessage(CONST_ERROR_10006)
                        Debug.Assert(False)
                        Exit Function

                    End If
                Else

                    'assume the default printer is the printer used
                    'for EFAST printing.  Initialize is not physically
                    'called, but after creating the PrintJob object is 
                    'the first thing that happens.  Specifying the ByVal'd
                    'PrinterName is the only way to set Initialize
                    PrinterName = myPD.PrinterSettings.PrinterName

                End If

                'reset global variable used to track printer name
                'this variable is used to determine the method of drawing.
                myPrinter = PrinterName

                'NOTE: this introduced a couple of problems that appear to be due to the way out Form is handled.  I believe that there is somehow an inherent slowdown where we attempt to alter the form attributes.  For example, changing the printer resolution actually reset the form to come out in landscape mode instead of portrait, which leads to many incorrect page settings among other problems.  So IMO, we should consider not attempting to change this as all that will do is slow down the printing process.  It appears that 300 horizontal is always there. If not, can throw this event and exit function. 
                'Note: Consider not setting page orientation as the unit should process unrotated and just print landscape as currently done
                'MOVED HERE BECAUSE THE PRINTERRESOLUTION IS NOT AVAILABLE UNTIL AFTER THE PRINTER IS "SELECTED", BUT WE NEED TO CONSISTENTLY MEASURE THE SIZE OF THINGS BY PIXELS
                Dim PrintRes As Printing.PrinterResolution
                For Each PrintRes In myPD.PrinterSettings.PrinterResolutions
                    If PrintRes.X > 300 And PrintRes.X < myPD.DefaultPageSettings.PrinterResolution.X Then
                        myPD.DefaultPageSettings.PrinterResolution = PrintRes
                    ElseIf PrintRes.X = 300 Then
                        myPD.DefaultPageSettings.PrinterResolution = PrintRes
                        Exit For
                    End If
                Next PrintRes

                ' exit if the printer settings are not valid
                If Not myPD.PrinterSettings.IsValid Then
                    myPrintStartTimeNow = Date.Now
                    RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.InvalidPrinterSettings)
                    Debug.Assert(False)
                    Exit Function
                ElseIf myPD.DefaultPageSettings.PrinterResolution.X < 300 Then
                    myPrintStartTimeNow = Date.Now
                    RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.HorizontalPrinterResolutionTooLow)
                    RaiseMessage(CONST_ERROR_10007)
                    Debug.Assert(False)
                    Exit Function
                ElseIf myPD.DefaultPageSettings.PrinterResolution.Y < 300 Then
                    myPrintStartTimeNow = Date.Now
                    RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.VerticalPrinterResolutionTooLow)
                    RaiseMessage(CONST_ERROR_10007)
                    Debug.Assert(False)
                    Exit Function
                End If

                ' Make sure that tray setting is valid...
                If PrinterTray <> "" Then

                    Dim blnTrayFound As Boolean = False
                    Dim thePaperSource As System.Drawing.Printing.PaperSource
                    For Each thePaperSource In myPD.PrinterSettings.PaperSources
                        If UCase(Trim(PrinterTray)) = UCase(Trim(thePaperSource.SourceName)) Then
                            myPD.DefaultPageSettings.PaperSource = thePaperSource
                            blnTrayFound = True
                            Exit For
                        End If
                    Next

                    If Not blnTrayFound Then
                        myPrintStartTimeNow = Date.Now
                        RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.PaperSourceNotFound)
                        RaiseMessage(CONST_ERROR_10008)
                        Exit Function
                    End If
                End If

                If Not myPD.PrinterSettings.IsValid Then

                    RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.PrinterIsNotValid)
                    Debug.Assert(False)
                    Exit Function
                End If
                myPD.DocumentName = thePrintJobName

                If Not myPD.PrinterSettings.IsValid Then

                    myPrintStartTimeNow = Date.Now
                    RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.InvalidPrinterSettings)
                    Debug.Assert(False)
                    Exit Function
                End If

                myPrintStartTimeNow = Date.Now
                RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.PrintingStarted)

                'crete a print job and check the status

                If myCompressImage Then
                    If myPrintSeparatorPage = True Then
                        PrintSeparatorPage(theJobNumber)
                    End If

                    myRLECompress.PrintJobName = thePrintJobName
                    myRLECompress.StartPrintDocument()
                    If PrintImageCompressed() Then

                        If SaveImage = False Then
                            If ELFActivityToFollow = False Then
                                RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.SpooledToPrinter)
                            Else
                                RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.SpooledNowELF)
                            End If
                        Else
                            RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.SpooledNowSaving)

                        End If
                        myRLECompress.EndDocumentPrinting()

                    Else
                        If myRLECompress.FromHandleSucceeded Then
                            RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "Unable to compress image for remote printing", myPrintStartTimeNow.ToString, ePrintJobOutcome.UnableToCompressImage)
                        Else
                            RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "Unable to get handle for GDI+ bitmap", myPrintStartTimeNow.ToString, ePrintJobOutcome.UnableToCompressImage)
                        End If
                        myRLECompress.EndDocumentPrinting()
                        myCompressImage = False ' Don't want to compress again
                        myPD.Print()
                        myPrintStartTimeNow = Date.Now
                        If SaveImage = False Then
                            If ELFActivityToFollow = False Then
                                RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.SpooledToPrinter)
                            Else
                                RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.SpooledNowELF)
                            End If
                        Else
                            RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.SpooledNowSaving)

                        End If
                    End If
                Else
                    myPD.Print()
                    myPrintStartTimeNow = Date.Now
                    If SaveImage = False Then
                        If ELFActivityToFollow = False Then
                            RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.SpooledToPrinter)
                        Else
                            RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.SpooledNowELF)
                        End If
                    Else
                        RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.SpooledNowSaving)

                    End If
                End If
                If Not (myPD Is Nothing) Then myPD.Dispose()
            End If

            'continue with save bitmap to graphics directory
            If SaveImage = True Then

                'reset printer dimensions
                PRINTER_LeftMargin = 0
                PRINTER_TopMargin = 0
                PRINT_PAGEINDEX = 0

                Dim lciPageIndex As Integer
                For lciPageIndex = 0 To _Pages.Count - 1
                    DrawPage(theJobNumber, CompressImage, lciPageIndex, False, True, Nothing)
                    PRINT_PAGEINDEX = PRINT_PAGEINDEX + 1
                Next lciPageIndex
                If ELFActivityToFollow = False Then
                    RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.FilingSaved)
                Else
                    RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", myPrintStartTimeNow.ToString, ePrintJobOutcome.FilingSavedNowELF)
                End If

            End If
            Return True


        Catch ex As Exception


            myPrintStartTimeNow = Date.Now
            RaiseProcessStatusEvent(theJobNumber, thePrintJobName, ex.Message & " in PrintFilingWithOpts", myPrintStartTimeNow.ToString, ePrintJobOutcome.UnableToPrintFiling)
            RaiseMessage(0, "Error While Processing Filing")
            Trace.WriteLine("Unable to print print job: " & ex.Message)
            RaiseMessage(0, ex.Message)

        End Try


    End Function

    Friend Sub RaisePrintJobInQueueEvent(ByVal theJobNumber As Integer, ByVal thePrintJobName As String)
        'Get the process start time
        'after this method returns, the PrintPage event of the PrintDocument
        'class will be raised to signal that we have an image available to draw
        RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "", Now.ToString, ePrintJobOutcome.InPrintQueue)
    End Sub

    Friend Sub Clear()

        'call clear to reuse this instance pf the EFASTPrint2005 object
        m_PrinterName = ""
        m_PrinterTray = ""
        m_DraftAlignment = DraftAlignmentValues.LeftJustify
        mintSchedule_Page_Count = 0
        mint5500_Page_Count = 0
        mintCount_5500 = 0
        mintCount_5500EZ = 0
        mintCount_SCHA = 0
        mintCount_SCHB = 0
        mintCount_SCHC = 0
        mintCount_SCHD = 0
        mintCount_SCHE = 0
        mintCount_SCHF = 0
        mintCount_SCHG = 0
        mintCount_SCHH = 0
        mintCount_SCHI = 0
        mintCount_SCHR = 0
        mintCount_SCHP = 0
        mintCount_SCHT = 0
        mintCount_SCHSSA = 0
        mintCount_UAT = 0
        mintCount_UAI = 0
        m_strPin1 = ""
        m_strPin2 = ""
        m_strSignerID1 = ""
        m_strSignerID2 = ""
        mintRecordCount = 0
        mint5500FilingCount = 0
        mint5500EZFilingCount = 0
        mint5500_Page_Count = 0
        mint5500EZ_Page_Count = 0
        mintFilings_Count = 0
        m_strImageLocation = ""
        If Not _Pages Is Nothing Then
            _Pages.Dispose()
            _Pages = Nothing
        End If
        If Not _Attachments Is Nothing Then
            _Attachments.Dispose()
            _Attachments = Nothing
        End If
        If Not _Schedules Is Nothing Then
            _Schedules.Dispose()
            _Schedules = Nothing
        End If

    End Sub


End Class

#End Region
