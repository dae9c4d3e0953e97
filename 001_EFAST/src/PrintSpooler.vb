' Runs a background worker that drains the shared print-job queue one job at a time and dispatches
' each job to its EFASTPrint2008 by job type. Callers enqueue through AddPrintJobToSpooler, which
' wraps the request in a PrintJob. Callers can also cancel still-queued jobs by number through
' CancelPrintJobs. Adding, cancelling and the worker's dequeue all lock the queue's SyncRoot.
' GetAPrintJob stores the dequeued job in myActivePrintJob, which the loop and PrintFiling then
' read. Members ending in an underscore forward to Shared members so that COM clients, which see
' only instance members, can reach them.
Imports System.Runtime.InteropServices
Imports System.Threading

<ComClass(PrintSpooler.ClassId, PrintSpooler.InterfaceId, PrintSpooler.EventsId)> _
Public NotInheritable Class PrintSpooler
    Inherits ThreadWrapperClass

#Region "COM GUIDs"
    Public Const ClassId As String = "9914565D-2008-4509-8C20-E951AA223C45"
    Public Const InterfaceId As String = "287E65F6-2008-45ed-B14C-1740FD9BD02A"
    Public Const EventsId As String = "BA52AE30-2008-4957-9C66-8006B761600D"
#End Region

    ''' <summary>
    ''' Read by the worker loop once per pass; True makes DoTheThreadWork leave its loop.
    ''' </summary>
    Private myPrintSpoolerIsStopped As Boolean = False
    ''' <summary>
    ''' Written only by GetAPrintJob on the worker thread, and it keeps the last job after the queue
    ''' empties because nothing clears it.
    ''' </summary>
    Private myActivePrintJob As PrintJob
    ''' <summary>
    ''' Shared by every spooler instance and defaults to the application's base directory.
    ''' </summary>
    Private Shared myImageResourcePath As String = System.AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Reads and writes the same shared path, so setting it through one instance changes it for all
    ''' instances.
    ''' </summary>
    Public Property TheImageResourcePath_() As String
        Get
            Return PrintSpooler.myImageResourcePath
        End Get
        Set(ByVal value As String)
            PrintSpooler.myImageResourcePath = value
        End Set
    End Property

    Public Shared Property TheImageResourcePath() As String
        Get
            Return PrintSpooler.myImageResourcePath
        End Get
        Set(ByVal value As String)
            PrintSpooler.myImageResourcePath = value
        End Set
    End Property

    ''' <summary>
    ''' The PrintJob is built first, so a null request throws ArgumentNullException before anything
    ''' is queued. The returned number is read after enqueueing, once the in-queue event has been
    ''' raised.
    ''' </summary>
    Public Shared Function AddPrintJobToSpooler(ByVal anEFASTPrint2008 As EFASTPrint2008, ByVal CompressImage As Boolean) As Integer
        Dim aPrintJob As New PrintJob(anEFASTPrint2008, CompressImage)

        AddPrintJob(aPrintJob)

        Return anEFASTPrint2008.ThePrintJobNumber
    End Function

    Public Function AddPrintJobToSpooler_(ByVal anEFASTPrint2008 As EFASTPrint2008, ByVal CompressImage As Boolean) As Integer
        Return AddPrintJobToSpooler(anEFASTPrint2008, CompressImage)
    End Function

    ''' <summary>
    ''' Setting True neither interrupts a job in progress nor discards queued jobs; the loop exits
    ''' after its current pass, and the remaining jobs stay in the shared queue.
    ''' </summary>
    Public Property TerminateThePrintSpooler() As Boolean
        Get
            Return myPrintSpoolerIsStopped
        End Get
        Set(ByVal value As Boolean)
            myPrintSpoolerIsStopped = value
        End Set
    End Property

    ''' <summary>
    ''' Takes at most one job per pass and sleeps 200 ms between passes, so five waiting jobs need
    ''' at least about one second of sleep on top of their processing time.
    ''' </summary>
    Protected Overrides Sub DoTheThreadWork()
        Do While True
            If GetAPrintJob() Then
                'Call printfiling when job is found
                If myActivePrintJob Is Nothing Then
                    ' Traced and skipped rather than thrown, so the loop keeps running.
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Active print job is nothing.", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                Else
                    If Not myActivePrintJob.TheIsCancelled Then    'Dont process cancelled job
                        'Make sure the EFASTPrint2008.ThePrintJobIsReleased = True
                        While Not myActivePrintJob.TheEFASTPrint2008.ThePrintJobIsReleased
                            ' Polls every 10 ms until the request reports itself released; every
                            ' job behind this one waits meanwhile.
                            Thread.Sleep(10)
                        End While

                        If TraceWrapper.DoTrace(TraceLevel.Info) Then
                            Dim st As New StackTrace(True)
                            Dim sf As StackFrame = st.GetFrame(0)
                            TraceWrapper.TracePrintCom("Beginning processing print job '" & myActivePrintJob.TheName, TraceLevel.Info, sf.GetMethod.Name)
                        End If
                        'Print Store
                        PrintFiling(myActivePrintJob.TheJobNumber, myActivePrintJob.TheName, myActivePrintJob.TheCompressImage)

                        If TraceWrapper.DoTrace(TraceLevel.Info) Then
                            Dim st As New StackTrace(True)
                            Dim sf As StackFrame = st.GetFrame(0)
                            TraceWrapper.TracePrintCom("Finished processing print job '" & myActivePrintJob.TheName, TraceLevel.Info, sf.GetMethod.Name)
                        End If
                    End If
                End If
            End If

            ' Waiting for the Print Store to end - add Externally to the class and the
            ' next loop does not occur and the thread ends.
            If myPrintSpoolerIsStopped Then
                ' Checked only after the job step, so a stop request never cuts a job short.
                Exit Do
            End If

            Thread.Sleep(200)
        Loop

        ' Called from the worker's own thread, so it raises ThreadAbortException right here, and
        ' DoTheThreadWork does not return normally.
        TheThread.Abort() 'Abort the thread

    End Sub

    ''' <summary>
    ''' Runs one job according to its type. Returns True when the job was dispatched or skipped, and
    ''' False when it threw. Exceptions are traced and reported as UnableToPrintFiling, not
    ''' rethrown, so one failing job does not stop the worker.
    ''' </summary>
    Private Function PrintFiling(ByVal theJobNumber As Integer, _
                                   ByVal thePrintJobName As String, _
                                   ByVal CompressImage As Boolean) As Boolean
        Try
            ' A request that fails field validation returns True with no dispatch and no status
            ' event raised here.
            If myActivePrintJob.TheEFASTPrint2008.Pages.ValidateFieldData = False Then
                Return True
            End If

            ' Dispatches on the request's own job type. The job number and name parameters are
            ' passed through, but the ELF, append and print/save options come from the request
            ' itself.
            Select Case myActivePrintJob.TheEFASTPrint2008.ThePrintJobType
                Case EFASTPrint2008.ePrintJobType.InValidPrintJobType
                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid print job type for print job '" & myActivePrintJob.TheName & "'", TraceLevel.Warning, sf.GetMethod.Name)
                    End If

                    ' Invalid and unknown types are both reported as UnableToPrintFiling with a
                    ' fixed message, and the method still returns True.
                    myActivePrintJob.TheEFASTPrint2008.RaiseProcessStatusEvent( _
                        CStr(theJobNumber), _
                        thePrintJobName, _
                        "Invalid print job type", _
                        Now.ToString(), _
                        EFASTPrint2008.ePrintJobOutcome.UnableToPrintFiling)

                Case EFASTPrint2008.ePrintJobType.PrintOnly
                    If TraceWrapper.DoTrace(TraceLevel.Info) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Print only job type for '" & myActivePrintJob.TheName & "'", TraceLevel.Info, sf.GetMethod.Name)
                    End If

                    ' This path passes False as the first argument and takes the compress flag
                    ' from the parameter.
                    myActivePrintJob.TheEFASTPrint2008.PrintFiling(False, theJobNumber, thePrintJobName, CompressImage)

                Case EFASTPrint2008.ePrintJobType.PrintWithOptions
                    If TraceWrapper.DoTrace(TraceLevel.Info) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Print with options job type for '" & myActivePrintJob.TheName & "'", TraceLevel.Info, sf.GetMethod.Name)
                    End If

                    ' Reads the compress flag from the job rather than the parameter; both hold
                    ' the same value when DoTheThreadWork makes the call.
                    myActivePrintJob.TheEFASTPrint2008.ProcessFiling(myActivePrintJob.TheCompressImage, _
                                                                     theJobNumber, _
                                                                     thePrintJobName, _
                                                                     myActivePrintJob.TheEFASTPrint2008.ThePrintWithOptionsJobTypePrintImages, _
                                                                     myActivePrintJob.TheEFASTPrint2008.TheELFOption, _
                                                                     myActivePrintJob.TheEFASTPrint2008.ThePrintWithOptionsJobTypeSaveImages)

                Case EFASTPrint2008.ePrintJobType.CreateElfJobType
                    If TraceWrapper.DoTrace(TraceLevel.Info) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Create ELF job type for '" & myActivePrintJob.TheName & "'", TraceLevel.Info, sf.GetMethod.Name)
                    End If

                    ' Only the job number and the request's append setting are passed, so the name
                    ' and compress flag play no part in this path.
                    myActivePrintJob.TheEFASTPrint2008.CreateELF(theJobNumber, myActivePrintJob.TheEFASTPrint2008.TheAppendELF)

                Case Else
                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Unknown job type for '" & myActivePrintJob.TheName & "'", TraceLevel.Warning, sf.GetMethod.Name)
                    End If

                    myActivePrintJob.TheEFASTPrint2008.RaiseProcessStatusEvent( _
                        CStr(theJobNumber), _
                        thePrintJobName, _
                        "Unknown print job type", _
                        Now.ToString(), _
                        EFASTPrint2008.ePrintJobOutcome.UnableToPrintFiling)
            End Select

            Return True
        Catch ex As Exception
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Error in '" & myActivePrintJob.TheName & "' : " & ex.Message, TraceLevel.Warning, sf.GetMethod.Name)
            End If
            ' The exception text becomes the status message. Listeners see the same outcome value
            ' as for a bad job type, but with the failure reason.
            myActivePrintJob.TheEFASTPrint2008.RaiseProcessStatusEvent(CStr(theJobNumber), thePrintJobName, ex.Message, Now.ToString(), EFASTPrint2008.ePrintJobOutcome.UnableToPrintFiling)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Enqueues the job and raises the in-queue event inside one lock, so a cancel from another
    ''' thread cannot run between the two steps. A null job is traced and dropped.
    ''' </summary>
    Private Shared Sub AddPrintJob(ByVal aPrintJob As PrintJob)
        If aPrintJob Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Print Job object is nothing (null).", TraceLevel.Error, sf.GetMethod.Name)
            End If
        Else
            SyncLock myPrintJobQueue.SyncRoot
                myPrintJobQueue.Enqueue(aPrintJob)
                aPrintJob.TheEFASTPrint2008.RaisePrintJobInQueueEvent(aPrintJob.TheJobNumber, aPrintJob.TheName)

                If TraceWrapper.DoTrace(TraceLevel.Info) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("Added print job '" & aPrintJob.TheName & "' to job queue.", TraceLevel.Info, sf.GetMethod.Name)
                End If
            End SyncLock
        End If
    End Sub


    ''' <summary>
    ''' Dequeues in FIFO order under the same lock used for adding and cancelling; returning from
    ''' inside SyncLock still releases the lock. Cancelled jobs are dequeued too, and the caller
    ''' filters them out.
    ''' </summary>
    Private Function GetAPrintJob() As Boolean
        SyncLock myPrintJobQueue.SyncRoot
            If myPrintJobQueue.Count = 0 Then
                Return False
            End If

            myActivePrintJob = CType(myPrintJobQueue.Dequeue(), PrintJob)

            If TraceWrapper.DoTrace(TraceLevel.Info) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Retrived print job from queue '" & myActivePrintJob.TheName & "'", TraceLevel.Info, sf.GetMethod.Name)
            End If

            Return True
        End SyncLock
    End Function

    Public Function CancelPrintJobs_(ByVal jobNumbersToCancel() As Integer) As Integer()
        Return CancelPrintJobs(jobNumbersToCancel)
    End Function

    ''' <summary>
    ''' Only jobs still in the queue can be cancelled, because the active job has already been
    ''' dequeued. Returns Nothing for null or empty input, and also when no queued job matched.
    ''' </summary>
    Public Shared Function CancelPrintJobs(ByVal jobNumbersToCancel() As Integer) As Integer()
        If jobNumbersToCancel Is Nothing OrElse jobNumbersToCancel.GetLength(0) = 0 Then
            Return Nothing
        End If

        Dim indexOfCancelledJobs As Integer
        Dim cancelledJobNumbers() As Integer

        SyncLock myPrintJobQueue.SyncRoot
            ' Each requested number marks the first queued job with that number, then Exit For
            ' leaves only the inner loop. Duplicate requests match again: requesting {7, 9, 7}
            ' with jobs 7 and 8 queued raises two cancel events for job 7 and returns {7, 7}.
            For Each jobNumberToCancel As Integer In jobNumbersToCancel
                For Each aPrintJob As PrintJob In myPrintJobQueue
                    If aPrintJob.TheJobNumber = jobNumberToCancel Then
                        aPrintJob.TheIsCancelled = True
                        ' Grows the result by one slot per match, so its length always equals the
                        ' number of matches.
                        ReDim Preserve cancelledJobNumbers(indexOfCancelledJobs)
                        cancelledJobNumbers(indexOfCancelledJobs) = jobNumberToCancel
                        indexOfCancelledJobs += 1
                        ' Raised while the queue lock is held, so the handler runs before any
                        ' other thread can add or dequeue.
                        aPrintJob.TheEFASTPrint2008.RaiseProcessStatusEvent(CStr(jobNumberToCancel), _
                                                                            aPrintJob.TheName, _
                                                                            "User cancelled", _
                                                                            Now.ToString(), _
                                                                            EFASTPrint2008.ePrintJobOutcome.PrintJobCancelled)
                        Exit For
                    End If
                Next
            Next
        End SyncLock

        If TraceWrapper.DoTrace(TraceLevel.Info) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            TraceWrapper.TracePrintCom("Cancelled print jobs", TraceLevel.Info, sf.GetMethod.Name)
        End If

        Return cancelledJobNumbers
    End Function

    Public Overrides Sub StartTheThread()
        ' Behaves the same as the base implementation; a Thread can be started only once, so a
        ' second call throws ThreadStateException.
        TheThread.Start()
    End Sub

End Class
