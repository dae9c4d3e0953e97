Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports EFAST
Imports ZXing
Imports Outcome = EFAST.EFASTPrint2005.ePrintJobOutcome

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

' The host's side of EFASTPrint2005 as a program joins it: a filing with its handlers, built from
' the shipped form layout, writing into a folder of its own.
Friend Class Host

    ''' <summary>
    ''' The filing under test; the handlers attached in New copy what each of its events reports
    ''' into the lists below, which the tests then read.
    ''' </summary>
    Public ReadOnly Filing As New EFASTPrint2005()
    ''' <summary>
    ''' Ends with the directory separator so file names can be appended directly, as Text and
    ''' WithFiling do: a folder X becomes X plus the separator, and Text("PLAN2005.FIL") reads that
    ''' file inside it.
    ''' </summary>
    Public ReadOnly Folder As String
    ''' <summary>
    ''' Outcomes and Comments are filled together under a lock on Outcomes, so Comments(i) is the
    ''' note that came with Outcomes(i).
    ''' </summary>
    Public ReadOnly Outcomes As New List(Of Outcome)
    Public ReadOnly Comments As New List(Of String)
    ''' <summary>
    ''' Only the message number is kept; the other argument of the Message event is dropped.
    ''' </summary>
    Public ReadOnly Messages As New List(Of Integer)
    Public ReadOnly Created As New List(Of String)
    Public ReadOnly PagesPrinted As New List(Of Integer)
    Public ReadOnly Encrypted As New List(Of String)
    ''' <summary>
    ''' When set, every outcome event is answered by setting TheStatusIsUpdated on the filing; the
    ''' spooler test sets it together with the shared TheWaitForStatusUpdateIndicator.
    ''' </summary>
    Public Acknowledge As Boolean

    ''' <summary>
    ''' With no folder a new one is made under the temp path; passing another host's Folder with its
    ''' separator trimmed lets two filings share one folder, as the append tests do. The handlers
    ''' are attached before the properties are set, so any event those setters raise is already
    ''' recorded.
    ''' </summary>
    Public Sub New(Optional ByVal folder As String = Nothing, Optional ByVal jobNumber As Integer = 1)
        ' A GUID in N format is 32 hex digits without hyphens, so each host gets a folder no other
        ' test uses.
        If folder Is Nothing Then folder = Path.Combine(Path.GetTempPath(), "efast2005-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Me.Folder = folder & Path.DirectorySeparatorChar
        AddHandler Filing.EFASTProcessJobOutcome, AddressOf OnOutcome
        AddHandler Filing.Message, Sub(n, d) Messages.Add(n)
        AddHandler Filing.ELFCreated, Sub(p, n) Created.Add(p)
        AddHandler Filing.PagePrinted, Sub(n) PagesPrinted.Add(n)
        AddHandler Filing.EncryptionComplete, Sub(p, n) Encrypted.Add(p)
        ' FilingName PLAN2005 fixes the names the tests read back (PLAN2005.FIL, .DOL, .RDY and
        ' the attachment copies .001 onward); the job name follows the number, so job 11 is named
        ' "job 11".
        With Filing
            .ELFCreateLocation = Me.Folder
            .FilingName = "PLAN2005"
            .EFIN = "123456"
            .EIN = "987654321"
            .SoftwareDevIDCode = "X01"
            .RecordTypeIndicator = RecordType.Test
            .TransmissionType = TransType.FloppyDisk
            .ThePrintJobNumber = jobNumber
            .ThePrintJobName = "job " & jobNumber
        End With
    End Sub

    ''' <summary>
    ''' Only the outcome and its note are kept; the job, name, date, folder and printer arguments
    ''' are ignored.
    ''' </summary>
    Private Sub OnOutcome(ByVal job As Integer, ByVal name As String, ByVal note As String, ByVal dt As String, _
                          ByVal anOutcome As Outcome, ByVal folder As String, ByVal printer As String)
        ' The same lock is taken in Has, since outcome events can arrive on a spooler thread while
        ' the test thread polls.
        SyncLock Outcomes
            Outcomes.Add(anOutcome)
            Comments.Add(note)
        End SyncLock
        If Acknowledge Then Filing.TheStatusIsUpdated = True
    End Sub

    ''' <summary>
    ''' The filing's layout data set; AddItem and Fields take it to look up a page's fields.
    ''' </summary>
    Public ReadOnly Property DS() As DataSet
        Get
            Return Filing.TheEFAST_DS
        End Get
    End Property

    ' A Form 5500 (pages 1 to 3) and a Schedule A page with values, and one attached file.
    Public Function WithFiling(Optional ByVal planName As String = "Acme Plan") As Host
        ' Four pages at positions 0 to 3, the indexes the print tests expect from PagePrinted;
        ' values set through Fields(DS)(name).Value are checked and uppercased, so "Acme Plan"
        ' reads back as ACME PLAN.
        Dim p1 As Page = Filing.Pages.AddItem(Pages.FormTypes.Form5500, 1, DS)
        p1.Fields(DS)("PLAN-YEAR-BEGIN").Value = "20050101"
        p1.Fields(DS)("PLAN-NAME").Value = planName
        p1.Fields(DS)("PLAN-NUM").Value = "001"
        p1.Fields(DS)("ENTITY-CODE2").Value = "X"
        p1.Fields(DS)("FUNDING-IND1").Value = "X"
        p1.Fields(DS)("ADMIN-NAME").Value = "Pat"
        Filing.Pages.AddItem(Pages.FormTypes.Form5500, 2, DS).Fields(DS)("TOT-PARTCP-BOY-CNT").Value = "42"
        Filing.Pages.AddItem(Pages.FormTypes.Form5500, 3, DS)
        Filing.Pages.AddItem(Pages.FormTypes.ScheduleA, 1, DS).Fields(DS)("INS-CARRIER-NAME").Value = "Mutual"
        ' The report is written into the filing's own folder; CreateELF copies it as PLAN2005.001,
        ' whose text the tests compare with this one.
        Dim report As String = Folder & "report.pdf"
        File.WriteAllText(report, "%PDF-1.4 report")
        Dim att As New Attachment()
        att.FileName = report
        att.Attachment_Format = Att_Format.PDF
        att.Attachment_Type = Att_Types.ActuarialAttachment
        Filing.Attachments.Add(att)
        ' Returning the host lets tests chain New Host().WithFiling().Modem().
        Return Me
    End Function

    ' A modem DOL filer with an encryption key of its own.
    Public Function Modem() As Host
        Filing.TransmissionType = TransType.Modem
        Filing.CreateDOL = True
        ' The decryption in JobTests is given this same key to read the encrypted files back.
        Filing.EncryptionKey = "filer key"
        Return Me
    End Function

    ' A plan name no other filing has.
    Public Shared Function Marker() As String
        ' Six uppercase hex digits after PLAN; uppercase because field values are uppercased, so
        ' the marker reads the same in PLAN-NAME, in its barcode and in the printed text.
        Return "PLAN " & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
    End Function

    Public Function Has(ByVal anOutcome As Outcome) As Boolean
        SyncLock Outcomes
            Return Outcomes.Contains(anOutcome)
        End SyncLock
    End Function

    ''' <summary>
    ''' Polls every 25 ms until the outcome has been seen or ms milliseconds have passed; the final
    ''' Has still counts an outcome that arrives just as time runs out.
    ''' </summary>
    Public Function WaitFor(ByVal anOutcome As Outcome, Optional ByVal ms As Integer = 20000) As Boolean
        Dim limit As Date = Now.AddMilliseconds(ms)
        Do Until Has(anOutcome) OrElse Now > limit
            Thread.Sleep(25)
        Loop
        Return Has(anOutcome)
    End Function

    Public Function Text(ByVal fileName As String) As String
        Return File.ReadAllText(Folder & fileName)
    End Function

    ' Queues the filing as a job of the given type on a spooler of its own and waits for the outcome.
    Public Function RunJob(ByVal jobType As EFASTPrint2005.ePrintJobType, ByVal compress As Boolean, ByVal last As Outcome) As Boolean
        ' A fresh spooler per job; Finally stops it whether the wait succeeds, times out or
        ' throws. The result is whether last was seen within 60 s.
        Dim spooler As PrintSpooler = StartSpooler()
        Try
            Filing.ThePrintJobType = jobType
            PrintSpooler.AddPrintJobToSpooler(Filing, compress)
            Return WaitFor(last, 60000)
        Finally
            [Stop](spooler)
        End Try
    End Function

    ' What the PDF printer wrote for a job: the first PDF in ~/PDF written since the test began
    ' whose text or barcodes hold the marker, with its text and the barcodes found on each page.
    Public Class Printout
        Public Text As String
        ''' <summary>
        ''' One array of decoded barcode texts per page image, in file-name order.
        ''' </summary>
        Public ReadOnly Pages As New List(Of String())
    End Class

    Public Shared Function FindPrintout(ByVal marker As String, ByVal since As Date) As Printout
        ' Looks in the PDF folder under HOME, polling every half second for up to 60 s.
        Dim outbox As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        Dim seen As New List(Of String)
        Dim limit As Date = Now.AddSeconds(60)
        Do While Now < limit
            If Directory.Exists(outbox) Then
                For Each pdf As String In Directory.GetFiles(outbox, "*.pdf")
                    ' Files already examined are skipped, as is any last written more than one
                    ' second before since.
                    If seen.Contains(pdf) OrElse File.GetLastWriteTime(pdf) < since.AddSeconds(-1) Then Continue For
                    ' A PDF that pdfinfo cannot read is not added to seen, so a later pass tries
                    ' it again.
                    If Run("pdfinfo", pdf) Is Nothing Then Continue For
                    seen.Add(pdf)
                    Dim found As New Printout With {.Text = Run("pdftotext", pdf, "-")}
                    ' pdftoppm writes one PNG per page named from this unique prefix, so only this
                    ' PDF's pages are picked up; each is decoded and then deleted.
                    Dim pngs As String = Path.Combine(Path.GetTempPath(), "efast2005-" & Guid.NewGuid().ToString("N"))
                    Run("pdftoppm", "-r", "300", "-png", pdf, pngs)
                    For Each png As String In Directory.GetFiles(Path.GetTempPath(), Path.GetFileName(pngs) & "*.png").OrderBy(Function(f) f)
                        found.Pages.Add(Barcodes(png))
                        File.Delete(png)
                    Next
                    ' A match in the text or in any barcode of any page selects the PDF; it is
                    ' deleted so a later search cannot return it, while a PDF without the marker
                    ' stays in seen and is not decoded again.
                    If found.Text.Contains(marker) OrElse found.Pages.Any(Function(p) p.Any(Function(b) b.Contains(marker))) Then
                        File.Delete(pdf)
                        Return found
                    End If
                Next
            End If
            Thread.Sleep(500)
        Loop
        ' Nothing when no matching PDF turns up within 60 s.
        Return Nothing
    End Function

    ' The texts of the PDF417 and Code 39 symbols on a page image.
    Public Shared Function Barcodes(ByVal imageFile As String) As String()
        ' TryHarder plus only the two formats the printed pages carry; DecodeMultiple gives
        ' Nothing when no symbol is found, which is returned as an empty array so a page without
        ' barcodes reads as empty.
        Dim reader As New BarcodeReader()
        reader.Options.TryHarder = True
        reader.Options.PossibleFormats = New List(Of BarcodeFormat) From {BarcodeFormat.PDF_417, BarcodeFormat.CODE_39}
        Using page As New Bitmap(imageFile)
            Dim found() As Result = reader.DecodeMultiple(page)
            If found Is Nothing Then Return New String() {}
            Return found.Select(Function(r) r.Text).ToArray()
        End Using
    End Function

    ' Runs a poppler tool; its output, or Nothing when it fails.
    Private Shared Function Run(ByVal tool As String, ByVal ParamArray arguments() As String) As String
        ' Each argument is wrapped in double quotes so a path with spaces stays one argument;
        ' output is read to the end before WaitForExit, and a non-zero exit code gives Nothing,
        ' which FindPrintout treats as an unreadable file.
        Dim info As New ProcessStartInfo(tool, String.Join(" ", arguments.Select(Function(a) """" & a & """")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return If(p.ExitCode = 0, output, Nothing)
        End Using
    End Function

    ' A spooler thread for one test; Stop ends it.
    Public Shared Function StartSpooler() As PrintSpooler
        Dim spooler As New PrintSpooler()
        ' A background thread does not keep the test process alive if Stop is never reached.
        spooler.TheThread.IsBackground = True
        spooler.StartTheThread()
        Return spooler
    End Function

    Public Shared Sub [Stop](ByVal spooler As PrintSpooler)
        ' Join waits until the thread has ended, so the next test starts without it.
        spooler.TheThread.Abort()
        spooler.TheThread.Join()
    End Sub

End Class
