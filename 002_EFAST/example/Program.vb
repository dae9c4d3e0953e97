' The host's part for EFASTPrint2005: starts the spooler, builds a 2005 filing (a Form 5500 with a
' Schedule A and attachments) from the command line, queues it as an ELF job (or, with --print,
' --compress or --save-images, as a job that prints and/or saves the page images, then writes the
' ELF), prints the events and the files written, and stops the spooler. --modem KEY writes a modem
' DOL encrypted with the filer's encryption key KEY.
'
'   Example2005 <output folder> <filing name> <EFIN> <EIN> <plan name> [--print] [--compress] [--save-images] [--modem KEY] [attachment file ...]
Imports System.IO
Imports System.Threading
Imports EFAST

Module Program

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive the filing's events. It must be
    ''' assigned before the job is queued, or those events would reach no handler.
    ''' </summary>
    Private WithEvents Filing As EFASTPrint2005
    ''' <summary>
    ''' Starts unsignalled. Only the outcome handler sets it, and Main blocks on it until the job
    ''' has finished.
    ''' </summary>
    Private JobDone As New ManualResetEvent(False)

    Function Main(ByVal args() As String) As Integer
        ' All five positional arguments are required; with fewer, the program prints usage and
        ' exits with code 2.
        If args.Length < 5 Then
            Console.WriteLine("usage: Example2005 <output folder> <filing name> <EFIN> <EIN> <plan name> [--print] [--compress] [--save-images] [--modem KEY] [attachment file ...]")
            Return 2
        End If
        Dim print, compress, saveImages As Boolean
        Dim modemKey As String = Nothing
        Dim attachments As New List(Of String)
        ' Options are read from index 5 on, in any order. Any argument that is not a known flag is
        ' taken as an attachment path. --compress also turns on printing, and --modem takes the
        ' next argument as the key.
        For i As Integer = 5 To args.Length - 1
            Select Case args(i)
                Case "--print" : print = True
                Case "--compress" : print = True : compress = True
                Case "--save-images" : saveImages = True
                Case "--modem" : i += 1 : modemKey = args(i)
                Case Else : attachments.Add(args(i))
            End Select
        Next
        ' Ends with a separator because the library joins this location directly to the filing
        ' name, as in ELFCreateLocation & FilingName & ".DOL".
        Dim folder As String = Path.GetFullPath(args(0)) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)

        Dim spooler As New PrintSpooler()
        ' Makes it a background thread, so it cannot keep the process alive if Main returns before
        ' it is stopped.
        spooler.TheThread.IsBackground = True
        spooler.StartTheThread()
        Console.WriteLine("spooler started")

        Filing = New EFASTPrint2005()
        With Filing
            .ELFCreateLocation = folder
            .FilingName = args(1)
            .EFIN = args(2)
            .EIN = args(3)
            .SoftwareDevIDCode = "X01"
            .RecordTypeIndicator = RecordType.Test
            .TransmissionType = TransType.FloppyDisk
            .CreateDOL = True
            .ThePrintJobNumber = 1
            .ThePrintJobName = "Example 2005 filing " & args(1)
            ' Defaults to a job that only writes the ELF. Print or save options switch it to
            ' PrintWithOptions, which still creates the ELF afterwards.
            .ThePrintJobType = EFASTPrint2005.ePrintJobType.CreateElfJobType
            If print Or saveImages Then
                .ThePrintJobType = EFASTPrint2005.ePrintJobType.PrintWithOptions
                .ThePrintWithOptionsJobTypePrintImages = print
                .ThePrintWithOptionsJobTypeSaveImages = saveImages
                .TheELFOption = EFASTPrint2005.eELF.CreateELF
                .ImageLocation = folder & "Images"
            End If
            ' A modem key switches the transmission to Modem. CreateELF then writes the plain .DOL
            ' to its temporary location, encrypts it into the create location and adds a .RDY
            ' file.
            If modemKey IsNot Nothing Then
                .TransmissionType = TransType.Modem
                .EncryptionKey = modemKey
                .TheDOLEncrypt = True
            End If
        End With

        Dim ds As DataSet = Filing.TheEFAST_DS
        ' Every page is added and filled through the same data set, and fields are looked up by
        ' layout name.
        Dim page1 As Page = Filing.Pages.AddItem(Pages.FormTypes.Form5500, 1, ds)
        page1.Fields(ds)("PLAN-YEAR-BEGIN").Value = "20050101"
        page1.Fields(ds)("PLAN-YEAR-END").Value = "20051231"
        page1.Fields(ds)("PLAN-NAME").Value = args(4)
        page1.Fields(ds)("PLAN-NUM").Value = "001"
        page1.Fields(ds)("SPONS-EIN").Value = args(3)
        page1.Fields(ds)("ENTITY-CODE2").Value = "X"
        Filing.Pages.AddItem(Pages.FormTypes.Form5500, 2, ds).Fields(ds)("TOT-PARTCP-BOY-CNT").Value = "42"
        Filing.Pages.AddItem(Pages.FormTypes.Form5500, 3, ds).Fields(ds)("ADMIN-SIGN-NAME").Value = "Pat Administrator"
        Dim schA As Page = Filing.Pages.AddItem(Pages.FormTypes.ScheduleA, 1, ds)
        schA.Fields(ds)("INS-CARRIER-NAME").Value = "Mutual Carrier"
        schA.Fields(ds)("INS-PERSONS-COVERED-CNT").Value = "40"

        For Each attachmentFile As String In attachments
            Dim att As New Attachment()
            att.FileName = Path.GetFullPath(attachmentFile)
            att.Attachment_Format = Att_Format.PDF
            att.Attachment_Type = Att_Types.Other
            att.AttachTo = Att_To.Filing
            Filing.Attachments.Add(att)
        Next

        ' The compress flag goes to the spooler with the filing, and the returned number is the
        ' one the outcome events report.
        Dim jobNumber As Integer = PrintSpooler.AddPrintJobToSpooler(Filing, compress)
        Console.WriteLine("queued job " & jobNumber)
        ' Waits at most 120000 ms. After a timeout, the listing and shutdown still run.
        If Not JobDone.WaitOne(120000) Then Console.WriteLine("job did not finish in 120 s")

        Console.WriteLine("files written in " & folder & ":")
        ' Searches subfolders too, so the Images folder is listed. Cutting off folder.Length
        ' leaves a relative path, so "C:\out\Images\a.tif" becomes "Images\a.tif".
        For Each f As String In Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
            Console.WriteLine("  " & f.Substring(folder.Length) & " (" & New FileInfo(f).Length & " bytes)")
        Next

        ' The spooler thread is stopped only after the file listing, so no job output is still
        ' being written while the folder is read.
        spooler.TheThread.Abort()
        spooler.TheThread.Join()
        Console.WriteLine("spooler stopped")
        Return 0
    End Function

    Private Sub Filing_EFASTProcessJobOutcome(ByVal TheJobNumber As Integer, ByVal ThePrintJobName As String, ByVal Comments As String, _
            ByVal TheDateTime As String, ByVal ThePrintJobOutcome As EFASTPrint2005.ePrintJobOutcome, ByVal theFolder As String, ByVal thePrinter As String) _
            Handles Filing.EFASTProcessJobOutcome
        ' The comment and the printer are appended only when they are not empty.
        Console.WriteLine("outcome: job " & TheJobNumber & " " & ThePrintJobOutcome.ToString & If(Comments <> "", " - " & Comments, "") & _
                If(thePrinter <> "", " (printer " & thePrinter & ")", ""))
        ' A job that prints or saves ends with FilingProcessed (or UnableToProcessFiling) once its ELF is written.
        If Filing.ThePrintJobType = EFASTPrint2005.ePrintJobType.PrintWithOptions Then
            If ThePrintJobOutcome = EFASTPrint2005.ePrintJobOutcome.FilingProcessed OrElse _
                ThePrintJobOutcome = EFASTPrint2005.ePrintJobOutcome.UnableToProcessFiling Then JobDone.Set()
        ElseIf ThePrintJobOutcome <> EFASTPrint2005.ePrintJobOutcome.InPrintQueue AndAlso Filing.TheIsPrintJobComplete Then
            JobDone.Set()
        End If
    End Sub

    Private Sub Filing_PagePrinted(ByVal PageNumber As Integer) Handles Filing.PagePrinted
        Console.WriteLine("page printed: " & PageNumber)
    End Sub

    Private Sub Filing_EncryptionComplete(ByVal FullFilePath As String, ByVal FilingName As String) Handles Filing.EncryptionComplete
        Console.WriteLine("EncryptionComplete: " & FullFilePath)
    End Sub

    Private Sub Filing_ELFCreated(ByVal FullFilePath As String, ByVal FilingName As String) Handles Filing.ELFCreated
        Console.WriteLine("ELFCreated: " & FullFilePath)
    End Sub

    Private Sub Filing_Message(ByVal MsgNum As Integer, ByVal MsgDesc As String) Handles Filing.Message
        Console.WriteLine("message " & MsgNum & ": " & MsgDesc)
    End Sub

End Module
