' The host's part for EFASTPrint2008: starts the print spooler, builds a 2008 filing (a Form 5500
' with a Schedule A and an attached file) from the command line, queues it as an ELF job, prints
' the events and the files written, and stops the spooler.
'
' EFASTExample OUTDIR FILINGNAME EFIN EIN PLANNAME ATTACHMENT [DOL]
Imports System.IO
Imports System.Threading
Imports EFAST

Module Program

    Private Done As New ManualResetEvent(False)

    Function Main(ByVal args() As String) As Integer
        If args.Length < 6 Then
            Console.WriteLine("usage: EFASTExample OUTDIR FILINGNAME EFIN EIN PLANNAME ATTACHMENT [DOL]")
            Return 2
        End If
        Dim outDir As String = Path.GetFullPath(args(0))
        Directory.CreateDirectory(outDir)

        Dim spooler As New PrintSpooler()
        spooler.StartTheThread()

        Dim filing As New EFASTPrint2008()
        AddHandler filing.EFASTProcessJobOutcome, AddressOf OnOutcome
        AddHandler filing.Message, AddressOf OnMessage
        AddHandler filing.ELFCreated, AddressOf OnELFCreated

        filing.ThePrintJobNumber = 1
        filing.ThePrintJobName = "Example " & args(1)
        filing.ThePrintJobType = EFASTPrint2008.ePrintJobType.CreateElfJobType
        filing.ELFCreateLocation = outDir
        filing.FilingName = args(1)
        filing.EFIN = args(2)
        filing.EIN = args(3)
        filing.SoftwareDevIDCode = "123"
        filing.RecordTypeIndicator = RecordType.Test
        filing.TransmissionType = TransType.FloppyDisk
        filing.CreateDOL = args.Length > 6 AndAlso args(6).ToUpper() = "DOL"

        Dim p1 As Page = filing.Pages.AddItem(Pages.FormTypes.Form5500, 1, filing.TheEFAST_DS)
        With p1.Fields(filing.TheEFAST_DS)
            .ItemByKey("FORM-PLAN-YEAR-BEGIN-DATE").Value = "20080101"
            .ItemByKey("FORM-TAX-PRD").Value = "20081231"
            .ItemByKey("TYPE-FILING-IND1").Value = "X"
            .ItemByKey("PLAN-NAME1").Value = args(4)
            .ItemByKey("PLAN-NUM").Value = "001"
            .ItemByKey("SPONS-DFE-EIN").Value = args(3)
            .ItemByKey("TOT-PARTCP-BOY-CNT").Value = "42"
        End With
        Dim sa As Page = filing.Pages.AddItem(Pages.FormTypes.ScheduleA, 1, filing.TheEFAST_DS)
        With sa.Fields(filing.TheEFAST_DS)
            .ItemByKey("INS-CARRIER-NAME").Value = "Example Mutual Insurance"
            .ItemByKey("INS-POLICY-FROM-DATE").Value = "20080101"
            .ItemByKey("INS-POLICY-TO-DATE").Value = "20081231"
        End With

        Dim att As New Attachment()
        att.FileName = Path.GetFullPath(args(5))
        att.Attachment_Format = Att_Format.PDF
        att.Attachment_Type = Att_Types.Orig
        att.AttachTo = Att_To.Filing
        filing.Attachments.Add(att)

        PrintSpooler.AddPrintJobToSpooler(filing, False)
        Dim finished As Boolean = Done.WaitOne(60000)

        spooler.TerminateThePrintSpooler = True
        spooler.TheThread.Join(10000)
        Console.WriteLine("spooler stopped")

        For Each f As String In Directory.GetFiles(outDir, args(1) & ".*")
            Console.WriteLine("written: " & Path.GetFileName(f) & " (" & New FileInfo(f).Length & " bytes)")
        Next
        Return If(finished AndAlso filing.TheIsPrintJobComplete, 0, 1)
    End Function

    Private Sub OnOutcome(ByVal jobNumber As Integer, ByVal jobName As String, ByVal comments As String, ByVal dateTime As String, _
                          ByVal outcome As EFASTPrint2008.ePrintJobOutcome, ByVal folder As String, ByVal printer As String)
        Console.WriteLine("event: job " & jobNumber & " " & outcome.ToString() & If(comments = "", "", " - " & comments))
        Select Case outcome
            Case EFASTPrint2008.ePrintJobOutcome.ELFFilingSaved, EFASTPrint2008.ePrintJobOutcome.UnableToPrintFiling, _
                 EFASTPrint2008.ePrintJobOutcome.UnableToCreateOrAppendELF
                Done.Set()
        End Select
    End Sub

    Private Sub OnMessage(ByVal msgNum As Integer, ByVal msgDesc As String)
        Console.WriteLine("message: " & msgNum & " " & msgDesc)
    End Sub

    Private Sub OnELFCreated(ByVal fullFilePath As String, ByVal filingName As String)
        Console.WriteLine("ELF created: " & fullFilePath)
    End Sub

End Module
