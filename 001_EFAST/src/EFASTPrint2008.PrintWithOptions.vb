' Sends a filing's pages to a printer or a .PRN file, renders them into a multi-page TIFF, or does
' both, depending on the options passed in. Each stage reports its result through
' RaiseProcessStatusEvent with an ePrintJobOutcome value. When the trace level is enabled, each
' stage also traces through TraceWrapper. Class fields carry state between these steps and the
' page drawing and printing members: myPD, myCompressImage, the margins, PRINT_PAGEINDEX and the
' TIFF encoder objects. LogThis appends text to EFAST.Log only while logging is enabled.
Option Strict Off
Option Explicit On

Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Management

Partial Public NotInheritable Class EFASTPrint2008
    Implements IDisposable

    Private Const mciFormCount As Integer = 15



    ''' <summary>
    ''' Runs the paper stage first and the image stage second, each only when its flag is set. An
    ''' empty filing or an invalid printer raises one status and returns before any image is saved.
    ''' Any exception raised in either stage is caught once at the end and reported as
    ''' UnableToPrintFiling.
    ''' </summary>
    Private Sub PrintFilingWithOpts(ByVal ELFActivityToFollow As Boolean, ByVal theJobNumber As Integer,
                ByVal thePrintJobName As String, ByVal CompressImage As Boolean, ByVal PrintPaper As Boolean,
                ByVal SaveImage As Boolean)

        Dim iCurrentCount As Integer
        ' Holds the entry time for events raised before a later refresh. The invalid-printer
        ' events use it, and so do the saved events when no paper was printed.
        Dim dtNow As Date = Now


        Try
            ' Kept in a field so the paper branch below, and other members of the class, read the
            ' same choice.
            myCompressImage = CompressImage

            '   Do we have a filing to print
            If _Pages.Count = 0 Then
                dtNow = Date.Now
                RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", dtNow.ToString, ePrintJobOutcome.ZeroPageCountInPrintJob)

                '   Log Event
                If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                    ' Frame 0 of a new StackTrace is the current method, so the trace names
                    ' PrintFilingWithOpts. The same pattern repeats throughout this file.
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("Unable to Print File - no pages in the filing. Print job name: " & thePrintJobName, TraceLevel.Warning, sf.GetMethod().Name)
                End If
                Exit Sub
            End If

            '   Initialize form and margins
            PRINTER_LeftMargin = 25
            ' Paper output is offset 25 left and 15 top. The image stage below resets both offsets
            ' to 0.
            PRINTER_TopMargin = 15
            ' Restarting the page index makes each run begin with the first page of _Pages.
            PRINT_PAGEINDEX = 0

            Process_VendorKey()
            If PrintPaper Then
                ' A failed setup ends the whole call, so a requested image save is also skipped.
                If SetUpForPrintingPaper(theJobNumber) = False Then
                    RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", dtNow.ToString, ePrintJobOutcome.PrinterIsNotValid)

                    '   Log Event
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Printer settings invalid (Sixth check). Printer name: " & PrinterName, TraceLevel.Error, sf.GetMethod().Name)
                    End If
                    Exit Sub
                End If

                ' A second check on the settings that setup left on myPD, with the same outcome
                ' and exit.
                If myPD.PrinterSettings.IsValid = False Then
                    RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", dtNow.ToString, ePrintJobOutcome.PrinterIsNotValid)

                    '   Log Event
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Printer settings invalid (Sixth check). Printer name: " & PrinterName, TraceLevel.Error, sf.GetMethod().Name)
                    End If
                    Exit Sub
                End If

                ' Set the DocumentName property.
                myPD.DocumentName = thePrintJobName

                dtNow = Date.Now
                ' Raised before either branch, so the compressed path also reports the start.
                RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", dtNow.ToString, ePrintJobOutcome.PrintingStarted)
                ' Printing has started.

                '   Log Event
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("Printing started.", TraceLevel.Verbose, sf.GetMethod.Name)
                End If

                If myCompressImage Then
                    ' The compressed path hands the whole print to PrintPaperWithCompression. No
                    ' Spooled status is raised here for it.
                    PrintPaperWithCompression(theJobNumber, ELFActivityToFollow, SaveImage)
                Else
                    ' An output name redirects the job to a file. "XXX" or "DEFAULT", matched in
                    ' any case after trimming, maps to the PCL folder under the startup path. For
                    ' example, " default " with job name "Job1" becomes StartupPath\PCL\Job1.PRN.
                    If m_OutputFilename Is Nothing = False Then
                        m_OutputFilename = Trim(m_OutputFilename)
                        If m_OutputFilename.Length > 0 Then
                            If UCase(m_OutputFilename) = "XXX" Or UCase(m_OutputFilename) = "DEFAULT" Then
                                m_OutputFilename = System.Windows.Forms.Application.StartupPath & "\PCL"
                            End If
                            If IO.Directory.Exists(m_OutputFilename) = False Then
                                'attempt to create the directory if it doesn't exist
                                Try
                                    ' The folder is created when missing. If that fails, the name
                                    ' is blanked and UnableToSaveImage is raised, but printing
                                    ' still goes ahead.
                                    IO.Directory.CreateDirectory(m_OutputFilename)
                                    If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                                        Dim st As New StackTrace(True)
                                        Dim sf As StackFrame = st.GetFrame(0)
                                        TraceWrapper.TracePrintCom("Created folder " & m_OutputFilename, TraceLevel.Verbose, sf.GetMethod.Name)
                                    End If
                                Catch ex As Exception
                                    'something went wrong creating the directory...
                                    m_OutputFilename = ""
                                    RaiseProcessStatusEvent(theJobNumber.ToString(), thePrintJobName, "", Now.ToString(),
                                        ePrintJobOutcome.UnableToSaveImage)
                                    LogThis("UnableToSaveImage 12: " & System.Windows.Forms.Application.StartupPath & "\PCL\" & thePrintJobName & "  Error: Unable to save PCL file: " & (ex.Message))
                                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                                        Dim st As New StackTrace(True)
                                        Dim sf As StackFrame = st.GetFrame(0)
                                        TraceWrapper.TracePrintCom("UnableToSaveImage 12: " & m_OutputFilename & thePrintJobName & "  Error: Unable to save PCL file: " & (ex.Message), TraceLevel.Warning, sf.GetMethod.Name)
                                    End If
                                End Try
                            End If
                            ' A folder that could not be created left the name blank, so the job
                            ' goes to the printer.
                            If m_OutputFilename.Length > 0 Then
                                ' The full file path replaces m_OutputFilename, and myPrintToFile
                                ' records that output went to a file.
                                myPD.PrinterSettings.PrintToFile = True
                                m_OutputFilename = IO.Path.Combine(m_OutputFilename, thePrintJobName & ".PRN")
                                myPD.PrinterSettings.PrintFileName = m_OutputFilename
                                myPrintToFile = True
                            End If
                        End If
                    End If

                    ' PrintDocument.Print raises its page events synchronously, so every page has
                    ' been handed to the spooler when this returns.
                    myPD.Print()
                    If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Printing image complete.", TraceLevel.Verbose, sf.GetMethod.Name)
                    End If

                    dtNow = Date.Now
                    ' The outcome depends on the flags. With SaveImage set it is SpooledNowSaving,
                    ' whatever ELFActivityToFollow is. Without SaveImage, ELFActivityToFollow True
                    ' gives SpooledNowELF and False gives SpooledToPrinter.
                    If Not SaveImage Then
                        If Not ELFActivityToFollow Then
                            RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", dtNow.ToString, ePrintJobOutcome.SpooledToPrinter)
                        Else
                            RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", dtNow.ToString, ePrintJobOutcome.SpooledNowELF)
                        End If
                    Else
                        RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", dtNow.ToString, ePrintJobOutcome.SpooledNowSaving)
                    End If
                End If

                'if we have a valid reference then free it up
                If Not myPD Is Nothing Then myPD.Dispose()
            End If


            '  Should we still save the image to a file
            If SaveImage Then
                '   Initialize form and margins
                PRINTER_LeftMargin = 0
                ' The image is drawn with no offset, and the page index restarts so the TIFF
                ' frames are counted from zero.
                PRINTER_TopMargin = 0
                PRINT_PAGEINDEX = 0

                'Get the filename and paths ready for non-PDF processing
                SetImageFileName()

                'Set up TIFF capturing
                Try
                    ' EncoderParameters(1) has a single slot, Param(0). It holds the SaveFlag
                    ' value, and the close below swaps a new value into that slot. An exception in
                    ' this setup is ignored.
                    myEncoder = System.Drawing.Imaging.Encoder.SaveFlag
                    myImageCodecInfo = GetEncoderInfo("image/tiff")
                    myEncoderParameters = New System.Drawing.Imaging.EncoderParameters(1)
                Catch ex As Exception
                End Try

                'Cycle though each page info and print it to the TIFF file...
                For iCurrentCount = 0 To (_Pages.Count - 1)
                    ' Pages are drawn in order from index 0 to Count - 1, one TIFF frame each.
                    DrawPage(theJobNumber, CompressImage, iCurrentCount, False, True, Nothing)

                    ' Kept in step with the loop. After three pages, PRINT_PAGEINDEX ends at 3.
                    PRINT_PAGEINDEX = PRINT_PAGEINDEX + 1S
                Next iCurrentCount

                'add the multiPage close frame
                If Not (myEncoderParameters.Param(0) Is Nothing) Then
                    ' The parameter left from the page loop is released before the slot is reused.
                    myEncoderParameters.Param(0).Dispose()
                End If

                ' Closing the TIFF ends the multi-page file. It must follow the last page, or the
                ' file is left unfinished.
                myEncoderParameters.Param(0) = New System.Drawing.Imaging.EncoderParameter(myEncoder, EncoderValue.Flush)
                multiPageTIF.Close()

                If Not (myEncoderParameters.Param(0) Is Nothing) Then
                    myEncoderParameters.Param(0).Dispose()
                End If

                ' The encoder objects and the bitmap are released and set to Nothing, so the next
                ' save starts from a fresh setup.
                If Not (myEncoderParameters Is Nothing) Then
                    myEncoderParameters.Dispose()
                    myEncoderParameters = Nothing
                End If

                If Not (multiPageTIFBitmap Is Nothing) Then
                    multiPageTIFBitmap.Dispose()
                    multiPageTIFBitmap = Nothing
                End If


                If Not (myImageCodecInfo Is Nothing) Then
                    myImageCodecInfo = Nothing
                End If

                If Not (myEncoder Is Nothing) Then
                    myEncoder = Nothing
                End If

                ' The saved status carries dtNow from its last assignment. That is the time after
                ' spooling when paper was printed, and the entry time otherwise.
                If Not ELFActivityToFollow Then
                    RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", dtNow.ToString, ePrintJobOutcome.FilingSaved)
                Else
                    RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", dtNow.ToString, ePrintJobOutcome.FilingSavedNowELF)
                End If
            End If

        Catch ex As Exception
            ' The exception message is reported with the method name appended. Two RaiseMessage
            ' calls follow: a general notice first, then the raw message.
            dtNow = Date.Now
            RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, ex.Message & " in PrintFilingWithOpts", dtNow.ToString, ePrintJobOutcome.UnableToPrintFiling)
            RaiseMessage(0, "Error While Processing Filing")

            '   Log Event
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Unable to print filing: " & ex.Message, TraceLevel.Warning, sf.GetMethod.Name)
            End If
            RaiseMessage(0, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Signals that the job has reached the queue, using the current time and an empty message.
    ''' </summary>
    Friend Sub RaisePrintJobInQueueEvent(ByVal theJobNumber As Integer, ByVal thePrintJobName As String)
        ' fire event to indicate file is appropriately accessible prior to submission to print queue

        RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", Now.ToString, ePrintJobOutcome.InEFASTQueue)

    End Sub


    ''' <summary>
    ''' Appends one line per call to EFAST.Log in myLoggingPath, creating the folder first if it is
    ''' missing. It uses the Visual Basic file-number functions.
    ''' </summary>
    Private Sub LogThis(ByVal sData As String)

        'write the data to the pre-defined log file
        Dim iFileNumber As Integer
        Try
            ' With logging off, nothing is written and no folder is created.
            If (Not m_EnableLogging) Then GoTo cleanexit

            If (Not System.IO.Directory.Exists(myLoggingPath)) Then System.IO.Directory.CreateDirectory(myLoggingPath)

            ' FreeFile returns an unused file number, and FileClose below releases it after the
            ' single line is written.
            iFileNumber = FreeFile()
            FileOpen(iFileNumber, (myLoggingPath & "\EFAST.Log"), OpenMode.Append)

            PrintLine(iFileNumber, sData)
            FileClose(iFileNumber)

        Catch ex As Exception
            ' Inside the Catch, Err carries the caught exception's number and description, and
            ' these go out through RaiseMessage.
            RaiseMessage(Err.Number, Err.Description)
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Unable to log data.", TraceLevel.Error, sf.GetMethod.Name)
            End If
            GoTo cleanexit
        End Try
        Exit Sub

' Common end point for the disabled and failure paths; no statements follow it.
cleanexit:

    End Sub

End Class
