Option Strict On
Option Explicit On 

Imports System.IO
Imports System.Drawing.Printing
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Threading


Partial Public NotInheritable Class EFASTPrint2008

    '
    '  Storage and constants for printing
    '

    '
    '  Default values used when preparing imges
    '

    '
    '   images that have been converted are stored in this folder
    '

    ''' <summary>
    ''' The job number arrives here as an Integer; RaiseProcessStatusEvent parses it from the string
    ''' it is given.
    ''' </summary>
    Public Delegate Sub EFASTProcessJobOutcomeEventHandler(ByVal TheJobNumber As Integer, _
                ByVal ThePrintJobName As String, _
                ByVal Comments As String, _
                ByVal TheDateTime As String, _
                ByVal ThePrintJobOutcome As ePrintJobOutcome, _
                ByVal theFolder As String, _
                ByVal thePrinter As String)
    Public Delegate Sub ELFCreatedEventHandler(ByVal FullFilePath As String, ByVal FilingName As String)
    Public Delegate Sub EncryptionCompleteEventHandler(ByVal FullFilePath As String, ByVal FilingName As String)
    Public Delegate Sub MessageEventHandler(ByVal MsgNum As Integer, ByVal MsgDesc As String)
    Public Delegate Sub PagePrintedEventHandler(ByVal PageNumber As Integer)

    '
    '  this class records the image Key and a reference to the bitmap
    '
    Private NotInheritable Class FormImage

        Private myKey As String
        Private myBitmap As Bitmap
        Private myRLEBitmap As Bitmap

        ''' <summary>
        ''' An empty key or a missing bitmap leaves both TheKey and TheBitmap as Nothing rather than
        ''' throwing, so callers must check for Nothing.
        ''' </summary>
        Public Sub New(ByVal aKey As String, ByVal aBitmap As Bitmap)
            If aKey Is Nothing OrElse aKey.Length = 0 Then
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("The bitmap aKey is nothing or is zero length.", TraceLevel.Error, sf.GetMethod.Name)
                End If
                Exit Sub
            End If

            If aBitmap Is Nothing Then Exit Sub

            myKey = aKey
            ' A clone is stored, so the caller keeps ownership of aBitmap and may dispose it after
            ' construction.
            myBitmap = CType(aBitmap.Clone, Bitmap)

        End Sub

        Public ReadOnly Property TheBitmap() As Bitmap
            Get
                Return myBitmap
            End Get
        End Property

        Public ReadOnly Property TheKey() As String
            Get
                Return myKey
            End Get
        End Property
    End Class

    '
    '******************************************************************************************
    ' The following routine is used to find out about outcome of starting the printer.
    ' This routine is called by RaiseProcessStatusEvent.
    '
    Private Sub SetJobCompletionStatus(anOutcome As ePrintJobOutcome, _
         ByRef isAnErrorOutcome As Boolean)

        ' Each outcome sets two independent flags: isAnErrorOutcome decides whether the event is
        ' logged and traced at Warning, and myIsPrintJobComplete records whether the job has
        ' reached a final state. A new enum value must be added here or it falls to Case Else.
        Select Case anOutcome

            ' Steps of a job that goes on.
            Case ePrintJobOutcome.UnsubmittedForProcessing, _
                 ePrintJobOutcome.PrintingStarted, _
                 ePrintJobOutcome.InEFASTQueue, _
                 ePrintJobOutcome.PrintingSeparaterPage, _
                 ePrintJobOutcome.ELFCreated, _
                 ePrintJobOutcome.SpooledNowSaving, _
                 ePrintJobOutcome.CreatedFolderForDOLFile, _
                 ePrintJobOutcome.SpooledNowELF, _
                 ePrintJobOutcome.FilingSavedNowELF, _
                 ePrintJobOutcome.ParsingFilingInEFXFile, _
                 ePrintJobOutcome.AlphanumericFieldTruncated
                isAnErrorOutcome = False
                myIsPrintJobComplete = False

            ' The last step of a job that succeeded.
            Case ePrintJobOutcome.SpooledToPrinter, _
                 ePrintJobOutcome.FilingSaved, _
                 ePrintJobOutcome.FilingProcessed, _
                 ePrintJobOutcome.EncryptionComplete, _
                 ePrintJobOutcome.ELFFilingSaved
                isAnErrorOutcome = False
                myIsPrintJobComplete = True

            ' Errors after which the filing or the job goes on.
            Case ePrintJobOutcome.UnableToRender1DBarcode, _
                 ePrintJobOutcome.UnableToRender2DBarcode, _
                 ePrintJobOutcome.UnableToCompressImage, _
                 ePrintJobOutcome.UnabletoLoadFieldsClass, _
                 ePrintJobOutcome.InValidParentForFieldsClass, _
                 ePrintJobOutcome.InvalidpagenumberinForm5500, _
                 ePrintJobOutcome.InvalidpagenumberinForm5500EZ, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleA, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleB, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleC, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleD, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleE, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleG, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleH, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleI, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleP, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleR, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleSSA, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleT, _
                 ePrintJobOutcome.InvalidpagenumberinSystemForms, _
                 ePrintJobOutcome.Invalidformidentificationnumber, _
                 ePrintJobOutcome.UnableToSaveImage, _
                 ePrintJobOutcome.UnableToRender1DBarcodeSave, _
                 ePrintJobOutcome.UnableToRender2DBarcodeSave, _
                 ePrintJobOutcome.UnableToReadFileForELFAppend, _
                 ePrintJobOutcome.UnknownFieldValidationError, _
                 ePrintJobOutcome.ELFFieldNotOnPage
                isAnErrorOutcome = True
                myIsPrintJobComplete = False

            ' Errors that end the job.
            Case ePrintJobOutcome.ZeroPageCountInPrintJob, _
                 ePrintJobOutcome.InvalidPrinterSettings, _
                 ePrintJobOutcome.HorizontalPrinterResolutionTooLow, _
                 ePrintJobOutcome.VerticalPrinterResolutionTooLow, _
                 ePrintJobOutcome.PaperSourceNotFound, _
                 ePrintJobOutcome.UnableToPrintFiling, _
                 ePrintJobOutcome.PrintJobCancelled, _
                 ePrintJobOutcome.UnableToProcessFiling, _
                 ePrintJobOutcome.UnableToOpenELFFile, _
                 ePrintJobOutcome.UnableToCreateOrAppendELF, _
                 ePrintJobOutcome.UnableToEncryptFiling, _
                 ePrintJobOutcome.MaxFieldLengthExceeded, _
                 ePrintJobOutcome.NumericValueExpectedForField, _
                 ePrintJobOutcome.InvalidOrMissingCreationTypeForDOL, _
                 ePrintJobOutcome.FailedToCreatedFolderForDOLFile, _
                 ePrintJobOutcome.FailedToWriteToELFFile, _
                 ePrintJobOutcome.PrinterIsNotValid, _
                 ePrintJobOutcome.InvalidEFXTextLine, _
                 ePrintJobOutcome.PrintJobCancelledByUser, _
                 ePrintJobOutcome.InvalidFormID, _
                 ePrintJobOutcome.InvalidPYB_PYELength, _
                 ePrintJobOutcome.InvalidPYB_PYEYear
                isAnErrorOutcome = True
                myIsPrintJobComplete = True

            ' Unlisted outcomes are treated as both an error and complete, so they get logged and
            ' no job is left looking in progress.
            Case Else
                '
                '  Should never get here, but, just in case
                '
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("DA trace error: unknown ePrintOutCome.", TraceLevel.Error, sf.GetMethod.Name)
                End If
                isAnErrorOutcome = True
                myIsPrintJobComplete = True
        End Select


        ' Error outcomes trace at Warning and others at Info, matching the level
        ' RaiseProcessStatusEvent picks.
        If isAnErrorOutcome Then
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Set job completion status (error outcome) to " & myIsPrintJobComplete.ToString, _
                              TraceLevel.Warning, sf.GetMethod.Name)
            End If
        Else
            If TraceWrapper.DoTrace(TraceLevel.Info) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Set job completion status to " & myIsPrintJobComplete.ToString, _
                              TraceLevel.Info, sf.GetMethod.Name)
            End If
        End If
    End Sub

    '*****************************************************************************************
    '
    ' The following routine writes out the passed string to the log file.
    ' This routine is called by RaiseProcessStatusEvent.
    '
    Private Sub LogErrorOutcomeEvent(ByVal s As String)
        ' A Nothing or empty message is replaced so the log never gets a blank entry.
        If s Is Nothing OrElse s.Length = 0 Then
            s = "Unknown error event"
        End If
        LogThis(s)
        If TraceWrapper.DoTrace(TraceLevel.Warning) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            TraceWrapper.TracePrintCom("Logging error outcome event to '" & s & "'", _
                          TraceLevel.Warning, sf.GetMethod.Name)
        End If
    End Sub


    '*****************************************************************************************
    '
    '  This routine is called when the class wants to notify the parent of a print status event
    '
    Friend Sub RaiseProcessStatusEvent(ByVal theJobNumber As String, _
                ByVal thePrintJobName As String, _
                ByVal theComments As String, _
                ByVal dt As String, _
                ByVal anOutcome As ePrintJobOutcome)

        ' Reset before the event is raised, so an acknowledgment left over from the previous
        ' status event cannot end the wait below early.
        myStatusIsUpdated = False

        Dim theFullString As String = "Job name: " & thePrintJobName & ", Date Time: " & _
            dt & ", ePrintJobOutcome: " & anOutcome.ToString & ", Comments: " & _
            theComments

        '
        ' If this is an error event this procedure will set the global status 
        ' finished flags and error flag.
        '
        Dim iserr As Boolean
        ' This must run before the event is raised, so myIsPrintJobComplete already reflects this
        ' outcome when handlers run.
        SetJobCompletionStatus(anOutcome, iserr)

        Dim aTraceLevel As TraceLevel = TraceLevel.Info
        If iserr Then

            ' Error outcome
            LogErrorOutcomeEvent(theFullString)
            aTraceLevel = TraceLevel.Warning
        End If

        ' Integer.Parse throws on a Nothing or non-numeric job number, and then no event is raised
        ' and no wait happens. The event is raised before the wait so the host can respond while
        ' this thread polls.
        RaiseEvent EFASTProcessJobOutcome(Integer.Parse(theJobNumber), thePrintJobName, theComments, dt, anOutcome, myFolder, myPrinter)

        If TraceWrapper.DoTrace(aTraceLevel) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            ' This event is the program's primary mechanism for
            ' tracking progress and finding errors.
            TraceWrapper.TracePrintCom(theFullString, aTraceLevel, sf.GetMethod.Name)
        End If

        ' With waiting switched off, the caller returns as soon as the event and trace are done.
        If myWaitForStatusUpdateIndicator = False Then
            Exit Sub
        End If
        ' The loop polls every 25 ms until myStatusIsUpdated becomes True. Elapsed time is counted
        ' as passes times 25, and sleep overrun is ignored.
        Dim myTimeLoopCounter As Integer = 0
        Dim myTimeLoopInterval As Integer = 25 'milliseconds
        Do While myStatusIsUpdated = False
            myTimeLoopCounter += 1
            Thread.Sleep(myTimeLoopInterval)
            ' A timeout of zero or less means wait with no limit. For example, a timeout of 1000
            ' ends the wait after 40 passes (40 × 25 = 1000).
            If myWaitForStatusUpdateTimeOutInterval > 0 AndAlso _
                                        (myTimeLoopCounter * myTimeLoopInterval) >= _
                                        myWaitForStatusUpdateTimeOutInterval Then
                Exit Sub
            End If
        Loop

    End Sub

    '***********************************************************************************************************
    '
    '  This routine prints the separator page onto a Bitmap
    '
    Private Sub DrawSeparatorPageOnBitmap(ByRef aBitmap As Bitmap)
        ' A missing bitmap is traced and skipped without throwing, so nothing is drawn and
        ' myPrintSeparatorPageComplete is left unchanged.
        If aBitmap Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("DA trace error: Bitmap is nothing", TraceLevel.Error, sf.GetMethod.Name)
            End If
            Exit Sub
        End If

        Dim g As Graphics = Graphics.FromImage(aBitmap)
        ' Document units are 1/300 inch, so all coordinates below are in those units.
        g.PageUnit = GraphicsUnit.Document

        Dim f As Font = New Font(m_def_DraftFontName, 26, FontStyle.Bold)

        ' 2550 by 3300 document units is 8.5 by 11 inches at 1/300 inch per unit.
        Dim myRectangle As New Rectangle(0, 0, 2550, 3300)

        '
        ' erase the entire sheet
        '
        g.FillRectangle(Brushes.White, myRectangle)
        '
        ' set up and print the title of the form
        '
        Dim mystring As String = "EFASTBridge"
        ' The layout matches PrintSeparator, with every x scaled by xScale and every y by yScale. For
        ' example, the title goes at 300 × 3.0722892 ≈ 921.7 across and 50 × 3.3 = 165 down. Keep
        ' both routines in step when changing the layout.
        Dim xScale As Single = 3.0722892
        Dim yScale As Single = 3.3
        Dim InchX As Single = 300 * xScale
        Dim InchY As Single = 50 * yScale
        g.DrawString("EFASTBridge", f, Brushes.Black, InchX, InchY)
        f.Dispose()

        f = New Font(m_def_DraftFontName, 10, FontStyle.Bold)
        InchX = 530 * xScale
        InchY = 45 * yScale
        g.DrawString("TM", f, Brushes.Black, InchX, InchY)
        f.Dispose()

        f = New Font(m_def_DraftFontName, 26, FontStyle.Bold)
        InchX = 240 * xScale
        InchY = 150 * yScale
        g.DrawString("Filing Separator Page", f, Brushes.Black, InchX, InchY)
        '
        '  draw rectangle
        '
        g.DrawRectangle(Pens.Black, 100 * xScale, 250 * yScale, 650 * xScale, 400 * yScale)
        f.Dispose()
        '
        '  start printing the EIN and PN and plan name
        '
        f = New Font(m_def_DraftFontName, 20, FontStyle.Bold)
        InchX = 150 * xScale
        InchY = 300 * yScale
        g.DrawString("EIN:", f, Brushes.Black, InchX, InchY)
        InchX = 250 * xScale
        ' Drawn as a single unbounded line, so a long EIN or plan number is not wrapped or
        ' clipped.
        g.DrawString(myEIN, f, Brushes.Black, InchX, InchY)
        InchX = 150 * xScale
        InchY = 400 * yScale
        g.DrawString("PN:", f, Brushes.Black, InchX, InchY)
        InchX = 250 * xScale
        g.DrawString(myPlanNumber, f, Brushes.Black, InchX, InchY)
        '
        '  start printing the plan name
        '
        Dim myDrawString As New RectangleF
        ' Unlike the EIN and PN lines, the plan name is drawn into a rectangle, so it wraps within
        ' 350 × xScale units and is cut off below 200 × yScale units.
        myDrawString.X = 150 * xScale
        myDrawString.Y = 500 * yScale
        myDrawString.Width = 100 * xScale
        myDrawString.Height = 200 * yScale

        g.DrawString("Plan Name:", f, Brushes.Black, myDrawString)
        myDrawString.X = 250 * xScale
        myDrawString.Y = 500 * yScale
        myDrawString.Width = 350 * xScale
        myDrawString.Height = 200 * yScale
        g.DrawString(myPlanName, f, Brushes.Black, myDrawString)

        ' Set only after everything is drawn. The Nothing-bitmap path returns before this point.
        myPrintSeparatorPageComplete = True
        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            ' Debug tracing only
            TraceWrapper.TracePrintCom("Printing separator page.", _
                      TraceLevel.Verbose, sf.GetMethod.Name)
        End If

        ' Disposes the font and the Graphics built from aBitmap. The bitmap itself stays with the
        ' caller.
        f.Dispose()
        g.Dispose()
    End Sub

    '******************************************************************************************
    '  The following creates the typical Filing Separator page
    '
    Private Sub PrintSeparator(ByVal Sender As Object, ByVal e As PrintPageEventArgs)
        ' This is the PrintPage handler. HasMorePages is never set, so the document is always one
        ' page. Coordinates use the printer Graphics default unit without any scaling.
        Dim f As Font = New Font(m_def_DraftFontName, 26, FontStyle.Bold)

        '
        '  set up and print the title of the form
        '
        Dim mystring As String = "EFASTBridge"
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
        Dim myDrawString As New RectangleF
        myDrawString.X = 150
        myDrawString.Y = 500
        myDrawString.Width = 100
        myDrawString.Height = 200

        e.Graphics.DrawString("Plan Name:", f, Brushes.Black, myDrawString)
        myDrawString.X = 250
        myDrawString.Y = 500
        myDrawString.Width = 350
        myDrawString.Height = 200
        ' The plan name wraps inside a 350 by 200 box, and text past the box height is cut off.
        e.Graphics.DrawString(myPlanName, f, Brushes.Black, myDrawString)

        ' PrintSeparatorPageC waits on this flag. Setting it anywhere before the page is fully
        ' drawn would end that wait early.
        myPrintSeparatorPageComplete = True
        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            ' Debug tracing only
            TraceWrapper.TracePrintCom("Printing separator page.", _
                      TraceLevel.Verbose, sf.GetMethod.Name)
        End If

        f.Dispose()
    End Sub

    '******************************************************************************************
    '
    ' This procedure prints the Filing Separator Page
    '
    Private Sub PrintSeparatorPageC(ByVal theJobNumber As Integer)

        Dim PrintBW As New PrintDocument

        ' Create the PrintPage event handler
        AddHandler PrintBW.PrintPage, AddressOf PrintSeparator

        ' The "printing separator page" status goes out, including any acknowledgment wait, before
        ' the flag is reset and printing starts.
        RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "", DateTime.Now.ToString, ePrintJobOutcome.PrintingSeparaterPage)

        '
        '  This code prints the separator page using the spooler and associated printer
        '  driver.  This means that it prints at high resolution 
        '
        myPrintSeparatorPageComplete = False
        ' myPrintSeparatorPageComplete is cleared just above. If it were cleared after Print, the
        ' True set by PrintSeparator would be overwritten and the wait below would never end.
        PrintBW.DocumentName = "Separator Page for " & ThePrintJobName

        ' Print raises PrintPage on this thread, and PrintSeparator sets
        ' myPrintSeparatorPageComplete. The loop below only ends once that handler has run.
        ' When Print throws, the document is disposed before the error goes on to the caller.
        Try
            PrintBW.Print()
        Catch
            PrintBW.Dispose()
            Throw
        End Try

        '
        '  wait for printing to complete
        '
        Do While myPrintSeparatorPageComplete = False
            ' Sleeps 10 milliseconds per pass. There is no timeout, so the
            ' loop waits as long as the flag stays False.
            Thread.Sleep(10)
        Loop

        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            ' Debug tracing only
            TraceWrapper.TracePrintCom("Printing separator page.", _
                      TraceLevel.Verbose, sf.GetMethod.Name)
        End If
        '
        '  print complete
        '
        PrintBW.Dispose()
        PrintBW = Nothing
    End Sub

    '***********************************************************************************************************
    '
    '    find the current working directory
    '    Create or find the directory for the ler files
    '
    Private Function SetDefaultImageLocation() As Boolean
        ' The folder is always under the application startup path. This field is set even when
        ' creating the folder fails.
        m_strImageLocation = Application.StartupPath & "\Images"


        ' CreateDirectory runs only when the folder is missing. Any failure is traced and reported
        ' as False instead of being thrown.
        Try
            If Directory.Exists(m_strImageLocation) = False Then
                Directory.CreateDirectory(m_strImageLocation)
            End If
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Images folder '" & Application.StartupPath() & "\Images" & "' exists.", _
                                        TraceLevel.Verbose, sf.GetMethod.Name)
            End If
            Return True
        Catch ex As Exception
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Unable to create the images folder '" & Application.StartupPath() & "\Images" & "'", _
                                        TraceLevel.Error, sf.GetMethod.Name)
            End If
            Return False
        End Try
    End Function


    '******************************************************************************************
    ' CopyArrayTo: Copies a byte array allocated on the C# side
    '              to a local array allocated on the VB side
    ' 
    ' Arguments:
    '              hpvDest   - Destination byte array
    '              hpvSource - Source byte array
    '
    Public Class Win32API
        ''' <summary>
        ''' Copies cbCopy bytes from hpvSource to the address in hpvDest, as RtlMoveMemory did.
        ''' cbCopy must not exceed hpvSource.Length or the space available at hpvDest.
        ''' </summary>
        Public Overloads Shared Sub CopyArrayTo(ByVal hpvDest As IntPtr, _
                                 ByVal hpvSource As Byte(), _
                                 ByVal cbCopy As Integer)
            Marshal.Copy(hpvSource, 0, hpvDest, cbCopy)
        End Sub
    End Class

    '*****************************************************************************************
    '*
    '*   Values and pointers needed to access the print spooler.
    '*
    '******************************************************************************************
    '
    '  the following structure defines the preferences for the DEVMODE structure
    '
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure DEVMODE
        ' The fields for the Unicode version of DEVMODE 
        <VBFixedString(32), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=32)> _
        Public dmDeviceName As String
        ''' <summary>
        ''' Sequential layout means the field order and the fixed string sizes define the marshaled
        ''' memory layout. Do not reorder, insert or resize fields.
        ''' </summary>
        Public dmSpecVersion As Short
        Public dmDriverVersion As Short
        Public dmSize As Short
        Public dmDriverExtra As Short
        Public dmFields As Int32

        Public dmOrientation As Short
        Public dmPaperSize As Short
        Public dmPaperLength As Short
        Public dmPaperWidth As Short

        Public dmScale As Short
        Public dmCopies As Short
        Public dmDefaultSource As Short
        Public dmPrintQuality As Short
        Public dmColor As Short
        Public dmDuplex As Short
        Public dmYResolution As Short
        Public dmTTOption As Short
        Public dmCollate As Short
        <VBFixedString(32), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=32)> _
        Public dmFormName As String
        Public dmUnusedPadding As Short
        Public dmBitsPerPel As Int32
        Public dmPelsWidth As Int32
        Public dmPelsHeight As Int32
        Public dmDisplayFlags As Int32
        Public dmDisplayFrequency As Int32
        ''' <summary>
        ''' Reserves 2048 characters after the fixed fields, so the marshaled structure is larger
        ''' than the fields above alone.
        ''' </summary>
        <VBFixedString(2048), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=2048)> _
        Public dmSpacer As String

    End Structure

    Private Structure MEMORYSTATUS
        Public dwLength As Long
        Public dwMemoryLoad As Long
        Public dwTotalPhys As Long
        Public dwAvailPhys As Long
        Public dwTotalPageFile As Long
        Public dwAvailPageFile As Long
        Public dwTotalVirtual As Long
        Public dwAvailVirtual As Long
    End Structure

    Private Structure MYVERSION
        Public lMajorVersion As Long
        Public lMinorVersion As Long
        Public lExtraInfo As Long
        Public sPatchLevel As String
    End Structure

End Class
