' The host's part for EFASTPrint2008: starts the print spooler, builds a 2008 filing (a Form 5500
' with a Schedule A and an attached file) from the command line, queues it as a job, prints the
' events and the files written, and stops the spooler.
'
' EFASTExample OUTDIR FILINGNAME EFIN EIN PLANNAME ATTACHMENT [option ...]
'   (none)       write the ELF as FILINGNAME.FIL in OUTDIR
'   DOL          write the ELF as a DOL
'   MODEM=KEY    write a modem DOL and encrypt it with the filer's encryption key KEY
'   MB           add a Schedule MB page (it goes into the ELF as a PDF attachment)
'   PRINT        print the filing on the default printer (no ELF)
'   PRN          print the filing to OUTDIR\<job name>.PRN (no ELF)
'   TIFF         save the filing as one multi-page TIFF in OUTDIR (no ELF)
'   PROCESS      print, save the TIFF, then write the ELF
'   COMPRESS     print through the RLE compressor
'   SEPARATOR    print a separator page first
'   PRINTER=NAME print on the printer NAME
Imports System.IO
Imports System.Threading
Imports EFAST
Imports Outcome = EFAST.EFASTPrint2008.ePrintJobOutcome

Module Program

    Private Done As New ManualResetEvent(False)
    Private Filing As EFASTPrint2008
    Private LastOutcome As Outcome = Outcome.ELFFilingSaved
    Private Succeeded As Boolean

    Function Main(ByVal args() As String) As Integer
        If args.Length < 6 Then
            Console.WriteLine("usage: EFASTExample OUTDIR FILINGNAME EFIN EIN PLANNAME ATTACHMENT [DOL] [MODEM=KEY] [MB]")
            Console.WriteLine("                    [PRINT|PRN|TIFF|PROCESS] [COMPRESS] [SEPARATOR] [PRINTER=NAME]")
            Return 2
        End If
        Dim outDir As String = Path.GetFullPath(args(0))
        Directory.CreateDirectory(outDir)
        Dim options As New List(Of String)
        For i As Integer = 6 To args.Length - 1
            options.Add(args(i))
        Next
        Dim has = Function(name As String) options.Exists(Function(o) o.ToUpper() = name)
        Dim valueOf = Function(name As String) As String
                          Dim o As String = options.Find(Function(x) x.ToUpper().StartsWith(name & "="))
                          Return If(o Is Nothing, Nothing, o.Substring(name.Length + 1))
                      End Function

        Dim spooler As New PrintSpooler()
        spooler.StartTheThread()

        Filing = New EFASTPrint2008()
        AddHandler Filing.EFASTProcessJobOutcome, AddressOf OnOutcome
        AddHandler Filing.Message, AddressOf OnMessage
        AddHandler Filing.ELFCreated, AddressOf OnELFCreated
        AddHandler Filing.PagePrinted, Sub(n) Console.WriteLine("page printed: " & n)
        AddHandler Filing.EncryptionComplete, Sub(p, n) Console.WriteLine("encrypted: " & p)

        Filing.ThePrintJobNumber = 1
        Filing.ThePrintJobName = "Example " & args(1)
        Filing.ThePrintJobType = EFASTPrint2008.ePrintJobType.CreateElfJobType
        Filing.ELFCreateLocation = outDir
        Filing.FilingName = args(1)
        Filing.EFIN = args(2)
        Filing.EIN = args(3)
        Filing.SoftwareDevIDCode = "123"
        Filing.RecordTypeIndicator = RecordType.Test
        Filing.TransmissionType = TransType.FloppyDisk
        Filing.CreateDOL = has("DOL")
        If valueOf("MODEM") IsNot Nothing Then
            Filing.TransmissionType = TransType.Modem
            Filing.CreateDOL = True
            Filing.EncryptionKey = valueOf("MODEM")
            Filing.TheDOLEncrypt = True
        End If

        If has("PRINT") OrElse has("PRN") Then
            Filing.ThePrintJobType = EFASTPrint2008.ePrintJobType.PrintOnly
            LastOutcome = Outcome.SpooledToPrinter
            If has("PRN") Then Filing.OutputFilename = outDir
        ElseIf has("TIFF") OrElse has("PROCESS") Then
            Filing.ThePrintJobType = EFASTPrint2008.ePrintJobType.PrintWithOptions
            Filing.ImageLocation = outDir
            Filing.ThePrintWithOptionsJobTypeSaveImages = True
            Filing.ThePrintWithOptionsJobTypePrintImages = has("PROCESS")
            Filing.TheELFOption = If(has("PROCESS"), EFASTPrint2008.eELF.CreateELF, EFASTPrint2008.eELF.NoELF)
            LastOutcome = If(has("PROCESS"), Outcome.FilingProcessed, Outcome.FilingSaved)
        End If
        Filing.ThePrintSeparatorPage = has("SEPARATOR")
        If valueOf("PRINTER") IsNot Nothing Then Filing.PrinterName = valueOf("PRINTER")
        Filing.ThePlanName = args(4)
        Filing.TheEIN = args(3)
        Filing.ThePlanNumber = "001"

        Dim p1 As Page = Filing.Pages.AddItem(Pages.FormTypes.Form5500, 1, Filing.TheEFAST_DS)
        With p1.Fields(Filing.TheEFAST_DS)
            .ItemByKey("FORM-PLAN-YEAR-BEGIN-DATE").Value = "20080101"
            .ItemByKey("FORM-TAX-PRD").Value = "20081231"
            .ItemByKey("TYPE-FILING-IND1").Value = "X"
            .ItemByKey("PLAN-NAME1").Value = args(4)
            .ItemByKey("PLAN-NUM").Value = "001"
            .ItemByKey("SPONS-DFE-EIN").Value = args(3)
            .ItemByKey("TOT-PARTCP-BOY-CNT").Value = "42"
        End With
        Dim sa As Page = Filing.Pages.AddItem(Pages.FormTypes.ScheduleA, 1, Filing.TheEFAST_DS)
        With sa.Fields(Filing.TheEFAST_DS)
            .ItemByKey("INS-CARRIER-NAME").Value = "Example Mutual Insurance"
            .ItemByKey("INS-POLICY-FROM-DATE").Value = "20080101"
            .ItemByKey("INS-POLICY-TO-DATE").Value = "20081231"
        End With
        If has("MB") Then Filing.Pages.AddItem(Pages.FormTypes.ScheduleMB, 1, Filing.TheEFAST_DS)

        Dim att As New Attachment()
        att.FileName = Path.GetFullPath(args(5))
        att.Attachment_Format = Att_Format.PDF
        att.Attachment_Type = Att_Types.Orig
        att.AttachTo = Att_To.Filing
        Filing.Attachments.Add(att)

        PrintSpooler.AddPrintJobToSpooler(Filing, has("COMPRESS"))
        Dim finished As Boolean = Done.WaitOne(120000)

        spooler.TerminateThePrintSpooler = True
        spooler.TheThread.Join(10000)
        Console.WriteLine("spooler stopped")

        For Each f As String In Directory.GetFiles(outDir, "*.*")
            If Path.GetFileName(f) <> Path.GetFileName(args(5)) Then
                Console.WriteLine("written: " & Path.GetFileName(f) & " (" & New FileInfo(f).Length & " bytes)")
            End If
        Next
        Return If(finished AndAlso Succeeded, 0, 1)
    End Function

    Private Sub OnOutcome(ByVal jobNumber As Integer, ByVal jobName As String, ByVal comments As String, ByVal dateTime As String, _
                          ByVal outcome As Outcome, ByVal folder As String, ByVal printer As String)
        Console.WriteLine("event: job " & jobNumber & " " & outcome.ToString() & If(comments = "", "", " - " & comments))
        ' The job's last outcome, or an error that ends it.
        If outcome = LastOutcome Then
            Succeeded = True
            Done.Set()
        ElseIf Filing.TheIsPrintJobComplete AndAlso Array.IndexOf(New Outcome() {Outcome.SpooledToPrinter, Outcome.FilingSaved, _
                Outcome.FilingProcessed, Outcome.EncryptionComplete, Outcome.ELFFilingSaved}, outcome) < 0 Then
            Done.Set()
        End If
    End Sub

    Private Sub OnMessage(ByVal msgNum As Integer, ByVal msgDesc As String)
        Console.WriteLine("message: " & msgNum & " " & msgDesc)
    End Sub

    Private Sub OnELFCreated(ByVal fullFilePath As String, ByVal filingName As String)
        Console.WriteLine("ELF created: " & fullFilePath)
    End Sub

End Module
