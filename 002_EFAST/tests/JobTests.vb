Imports System.IO
Imports System.Threading
Imports EFAST
Imports Xunit
Imports Outcome = EFAST.EFASTPrint2005.ePrintJobOutcome

' One test per job of the 2005 library, each from the host's first call.
Public Class JobTests

    ''' <summary>
    ''' A Form 5500 page 1 built from the layout carries form ID 2 and 14 fields, and each value is
    ''' checked as it is set.
    ''' </summary>
    <Fact>
    Public Sub AssemblesAFilingFromTheFormLayout()
        Dim h As New Host()
        Dim p As Page = h.Filing.Pages.AddItem(Pages.FormTypes.Form5500, 1, h.DS)
        ' Trimmed, uppercased and with # turned into a space, "  acme#plan " reads back as ACME
        ' PLAN.
        p.Fields(h.DS)("PLAN-NAME").Value = "  acme#plan "
        ' Four characters are refused for PLAN-NUM, which is then cleared, with message 10010 and
        ' outcome MaxFieldLengthExceeded; WithFiling's three-character 001 is kept.
        p.Fields(h.DS)("PLAN-NUM").Value = "1234"

        Assert.Equal(2, p.FormID)
        Assert.Equal(14, p.Fields(h.DS).Count)
        Assert.Equal("ACME PLAN", p.Fields(h.DS)("PLAN-NAME").Value)
        Assert.Equal("", p.Fields(h.DS)("PLAN-NUM").Value)
        Assert.Contains(10010, h.Messages)
        Assert.True(h.Has(Outcome.MaxFieldLengthExceeded))

        Dim att As New Attachment()
        att.FileName = "a.pdf"
        h.Filing.Attachments.Add(att)
        ' The indexer returns the very instance that was added.
        Assert.Same(att, h.Filing.Attachments(0))
    End Sub

    ''' <summary>
    ''' Filings a and b share one folder and one spooler, and b gets its own FilingName so its files
    ''' differ from a's. TheWaitForStatusUpdateIndicator is shared and set through the class, so
    ''' Finally resets it before other tests run.
    ''' </summary>
    <Fact>
    Public Sub SpoolerQueuesCancelsAndWaitsForReleaseAndAcknowledgement()
        Dim spooler As PrintSpooler = Host.StartSpooler()
        EFASTPrint2005.TheWaitForStatusUpdateIndicator = True
        Try
            Dim a As Host = New Host(jobNumber:=11).WithFiling()
            Dim b As Host = New Host(a.Folder.TrimEnd(Path.DirectorySeparatorChar), 12).WithFiling()
            ' With the shared indicator on, each host acknowledges every outcome by setting
            ' TheStatusIsUpdated.
            a.Acknowledge = True : b.Acknowledge = True
            b.Filing.FilingName = "OTHER"
            a.Filing.ThePrintJobType = EFASTPrint2005.ePrintJobType.CreateElfJobType
            b.Filing.ThePrintJobType = EFASTPrint2005.ePrintJobType.CreateElfJobType

            ' Both the shared and the instance call return the filing's job number, 11 and 12.
            Assert.Equal(11, PrintSpooler.AddPrintJobToSpooler(a.Filing, False))
            Assert.Equal(12, spooler.AddPrintJobToSpooler_(b.Filing, False))
            Assert.True(a.Has(Outcome.InPrintQueue))
            ' Only numbers actually cancelled come back: 12 is queued and 99 is not, so the answer
            ' is {12}.
            Assert.Equal(New Integer() {12}, PrintSpooler.CancelPrintJobs(New Integer() {12, 99}))
            Assert.True(b.Has(Outcome.PrintJobCancelled))

            ' Until ThePrintJobIsReleased is set, job 11 writes nothing during the 600 ms waited
            ' here.
            Thread.Sleep(600)
            Assert.False(File.Exists(a.Folder & "PLAN2005.DOL"))
            a.Filing.ThePrintJobIsReleased = True
            ' After release the job runs on to ELFFilingSaved and marks itself complete.
            Assert.True(a.WaitFor(Outcome.ELFFilingSaved))
            Assert.True(a.Filing.TheIsPrintJobComplete)
            ' The cancelled job 12 has written no OTHER.DOL after job 11 is done.
            Thread.Sleep(600)
            Assert.False(File.Exists(a.Folder & "OTHER.DOL"))
        Finally
            EFASTPrint2005.TheWaitForStatusUpdateIndicator = False
            Host.Stop(spooler)
        End Try
    End Sub

    ''' <summary>
    ''' CreateELF returns 0 on success; its first argument is the filing number, which also numbers
    ''' the attachment copy .001, and False starts a new file instead of appending.
    ''' </summary>
    <Fact>
    Public Sub CreateELFWritesTheFilingAndCopiesItsAttachments()
        Dim h As Host = New Host().WithFiling()
        Assert.Equal(0, h.Filing.CreateELF(1, False))
        Dim fil As String = h.Text("PLAN2005.FIL")
        ' The FIL opens with its header record, then page 1 of the 5500, with the plan year start
        ' 20050101 as the first value.
        Assert.StartsWith("0036****HDR  VX01000000552005      #0094****[FIL       55    PG001 ][0001]20050101", fil)
        ' Values follow their ELF field numbers uppercased, so Mutual on the Schedule A page is
        ' written as [0100]MUTUAL.
        Assert.Contains("#0041****[FIL       55    PG002 ][0050]42#0045****[SCH  001A  0001 PG001 ][0100]MUTUAL#", fil)
        ' The UAI record lists the attachment copy with its PDF format.
        Assert.Contains("****UAI    PLAN2005.001                      PDF B  000   0000PG000FD0000", fil)
        ' SUM: 5500 pages 02, Schedule A 001, B-I 0s, P 000, R and SSA 0s, T 000, schedule pages,
        ' UAI 0001, UAT 0000, filing number 001, blank signer fields.
        Assert.EndsWith("0112****SUM  02" & "001" & "00000000" & "000" & "00" & "000" & "0000001" & "0001" & "0000" & "001" & Space(59) & "#", fil)
        ' The attachment copy holds the report's exact text.
        Assert.Equal("%PDF-1.4 report", h.Text("PLAN2005.001"))
        ' ELFCreated fired once, with the FIL's full path.
        Assert.Equal(New String() {h.Folder & "PLAN2005.FIL"}, h.Created.ToArray())
        Assert.True(h.Has(Outcome.ELFFilingSaved))

        ' The same filing, now with CreateDOL, is written again as PLAN2005.DOL in the same
        ' folder.
        h.Filing.CreateDOL = True
        Assert.Equal(0, h.Filing.CreateELF(1, False))
        Dim dol As String = h.Text("PLAN2005.DOL")
        ' The DOL's TRANS record carries the Test indicator and the EFIN and EIN set in Host, and
        ' the FIL's own records follow it; their first 40 characters are checked.
        Assert.StartsWith("0064****TRANSTEST 123456987654321 DOCX 2005" & Space(20) & "#" & fil.Substring(0, 40), dol)
        ' The DOL ends with its 64-character RECAP record.
        Assert.EndsWith("0064****RECAPTEST 1234569876543210000010000000001000000000006  #", dol)
        ' Created(1) is the second ELFCreated event, after the FIL of the first call.
        Assert.Equal(h.Folder & "PLAN2005.DOL", h.Created(1))
    End Sub

    ''' <summary>
    ''' Through the spooler, PrintWithOptions with ELF option CreateELF and CreateDOL writes the DOL
    ''' and the attachment copy by the time FilingProcessed arrives.
    ''' </summary>
    <Fact>
    Public Sub SpoolerCreatesTheELFForPrintWithOptions()
        Dim spooler As PrintSpooler = Host.StartSpooler()
        Try
            Dim h As Host = New Host().WithFiling()
            h.Filing.CreateDOL = True
            h.Filing.ThePrintJobType = EFASTPrint2005.ePrintJobType.PrintWithOptions
            h.Filing.TheELFOption = EFASTPrint2005.eELF.CreateELF
            PrintSpooler.AddPrintJobToSpooler(h.Filing, False)
            Assert.True(h.WaitFor(Outcome.FilingProcessed))
            Assert.True(File.Exists(h.Folder & "PLAN2005.DOL"))
            Assert.True(File.Exists(h.Folder & "PLAN2005.001"))
        Finally
            Host.Stop(spooler)
        End Try
    End Sub

    ''' <summary>
    ''' A second host in the first one's folder appends its filing to the existing DOL as filing
    ''' number 2; the DOL keeps one TRANS record and holds both plan names.
    ''' </summary>
    <Fact>
    Public Sub AppendsAFilingToTheDOL()
        Dim first As Host = New Host().WithFiling()
        first.Filing.CreateDOL = True
        first.Filing.CreateELF(1, False)
        Dim second As Host = New Host(first.Folder.TrimEnd(Path.DirectorySeparatorChar)).WithFiling("Second Plan")

        Assert.Equal(0, second.Filing.CreateELF(2, True))
        Dim dol As String = second.Text("PLAN2005.DOL")
        ' Split gives one more piece than there are separators, so the count of TRANS records is
        ' Length minus 1.
        Assert.Equal(1, Split(dol, "****TRANS").Length - 1)
        Assert.Contains("[0010]ACME PLAN", dol)
        Assert.Contains("[0010]SECOND PLAN", dol)
        ' Filing number 2 names the second attachment copy .002.
        Assert.Contains("****UAI    PLAN2005.002 ", dol)
        ' The RECAP counts double those of the single filing; its last count, for example, goes
        ' from 6 to 12.
        Assert.EndsWith("0064****RECAPTEST 1234569876543210000020000000002000000000012  #", dol)
        Assert.True(File.Exists(second.Folder & "PLAN2005.002"))
    End Sub

    ''' <summary>
    ''' GetBarcodeString lists page 0's values in field order, one CRLF-ended line each with empty
    ''' lines for empty fields, and ends with a NUL; the print tests drop that NUL before comparing
    ''' with decoded barcodes.
    ''' </summary>
    <Fact>
    Public Sub GetBarcodeStringListsThePageValues()
        Dim h As Host = New Host().WithFiling()
        Dim s As String = h.Filing.GetBarcodeString(0)
        Assert.Contains(vbCrLf & "20050101" & vbCrLf & vbCrLf & vbCrLf & "ACME PLAN" & vbCrLf & "001" & vbCrLf, s)
        Assert.EndsWith(vbCrLf & "PAT" & vbCrLf & Chr(0), s)
    End Sub

    <Fact>
    Public Sub EnableLoggingWritesTheJobLines()
        ' The log lies under the application's startup folder and is shared by all tests; it is
        ' deleted first so only this test's lines are read, which relies on the assembly running
        ' its tests one at a time.
        Dim log As String = Path.Combine(System.Windows.Forms.Application.StartupPath, "Log", "EFAST.Log")
        If File.Exists(log) Then File.Delete(log)
        Dim h As Host = New Host().WithFiling()
        h.Filing.GetBarcodeString(0)
        ' With EnableLogging off, building barcode data writes no log.
        Assert.False(File.Exists(log))

        h.Filing.EnableLogging = True
        h.Filing.GetBarcodeString(0)
        ' Appending in a fresh folder finds no PLAN2005.DOL, so the log records the missing file
        ' and UnableToReadFileForELFAppend.
        h.Filing.CreateELF(1, True)
        Dim lines As String = File.ReadAllText(log)
        Assert.Contains("Build 2D barcode data", lines)
        Assert.Contains("For Field - PLAN-NAME", lines)
        Assert.Contains("PLAN2005.DOL to append ELF. File does not exist.", lines)
        Assert.Contains("ePrintJobOutcome: UnableToReadFileForELFAppend", lines)
    End Sub

    ' Issue 9: rendering. Each filing carries a plan name of its own, by which its printout is found.

    <Fact>
    Public Sub PrintsTheFilingWithItsMarksAndBarcodes()
        ' since is taken before the job, so FindPrintout looks only at PDFs written afterward, and
        ' the marker in PLAN-NAME picks out this job's PDF.
        Dim since As Date = Now
        Dim marker As String = Host.Marker()
        Dim h As Host = New Host().WithFiling(marker)
        Assert.True(h.RunJob(EFASTPrint2005.ePrintJobType.PrintOnly, False, Outcome.SpooledToPrinter))
        ' PagePrinted reports each page index 0 to 3 once, in order.
        Assert.Equal(New Integer() {0, 1, 2, 3}, h.PagesPrinted.ToArray())
        Assert.Equal("THIS IS NOT A VALID EFAST FORM", h.Filing.Pages(0).PageHeader)

        Dim printout As Host.Printout = Host.FindPrintout(marker, since)
        Assert.Equal(4, printout.Pages.Count)
        ' Page 0's printed barcodes include its data string, less the NUL that GetBarcodeString
        ' ends with.
        Assert.Contains(h.Filing.GetBarcodeString(0).TrimEnd(Chr(0)), printout.Pages(0))
        ' Form 02, year 05, vendor XX (no vendor key), page 01, "0" and the check character.
        Assert.Contains("0205XX010V", printout.Pages(0))
        ' Page 3, the Schedule A page, carries the mark with form code 06.
        Assert.Contains("0605XX010Z", printout.Pages(3))
    End Sub

    <Fact>
    Public Sub PrintsTheFilingCompressed()
        Dim since As Date = Now
        Dim marker As String = Host.Marker()
        Dim h As Host = New Host().WithFiling(marker)
        ' Compressed spooling raises no UnableToCompressImage and still prints four pages whose
        ' barcodes decode, checked here on the Schedule A page.
        Assert.True(h.RunJob(EFASTPrint2005.ePrintJobType.PrintOnly, True, Outcome.SpooledToPrinter))
        Assert.False(h.Has(Outcome.UnableToCompressImage))

        Dim printout As Host.Printout = Host.FindPrintout(marker, since)
        Assert.Equal(4, printout.Pages.Count)
        Assert.Contains(h.Filing.GetBarcodeString(3).TrimEnd(Chr(0)), printout.Pages(3))
        Assert.Contains("0205XX010V", printout.Pages(0))
    End Sub

    <Fact>
    Public Sub SavesThePageImagesInImageLocation()
        ' Saving without printing or an ELF puts the page images under ImageLocation and raises
        ' both FilingSaved and FilingProcessed.
        Dim h As Host = New Host().WithFiling()
        h.Filing.ImageLocation = h.Folder & "Images"
        h.Filing.ThePrintWithOptionsJobTypeSaveImages = True
        h.Filing.TheELFOption = EFASTPrint2005.eELF.NoELF
        Assert.True(h.RunJob(EFASTPrint2005.ePrintJobType.PrintWithOptions, False, Outcome.FilingProcessed))
        Assert.True(h.Has(Outcome.FilingSaved))

        Dim images() As String = Directory.GetFiles(h.Folder & "Images").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
        ' Each name starts with the page's form ID in two digits, 02 for Form 5500 and 06 for
        ' Schedule A, and ends with its four-digit position in Pages.
        Assert.Equal(New String() {"0200_0000.PNG", "0201_0001.PNG", "0202_0002.PNG", "0603_0003.PNG"}, images)
        Dim codes() As String = Host.Barcodes(h.Folder & "Images/0200_0000.PNG")
        ' The saved image of page 0 decodes to the same data string and mark as the printout.
        Assert.Contains(h.Filing.GetBarcodeString(0).TrimEnd(Chr(0)), codes)
        Assert.Contains("0205XX010V", codes)
    End Sub

    <Fact>
    Public Sub ProcessWithOptionsPrintsAndSavesThenWritesTheELF()
        Dim since As Date = Now
        Dim marker As String = Host.Marker()
        Dim h As Host = New Host().WithFiling(marker)
        h.Filing.ImageLocation = h.Folder & "Images"
        h.Filing.ThePrintWithOptionsJobTypePrintImages = True
        h.Filing.ThePrintWithOptionsJobTypeSaveImages = True
        h.Filing.TheELFOption = EFASTPrint2005.eELF.CreateELF
        Assert.True(h.RunJob(EFASTPrint2005.ePrintJobType.PrintWithOptions, False, Outcome.FilingProcessed))

        ' Keeping only these four outcomes and comparing them in order shows printing, then
        ' saving, then the ELF, then the end of the job, whatever other outcomes fall between.
        Dim steps() As Outcome = {Outcome.SpooledNowSaving, Outcome.FilingSavedNowELF, Outcome.ELFFilingSaved, Outcome.FilingProcessed}
        Assert.Equal(steps, h.Outcomes.Where(Function(o) steps.Contains(o)).ToArray())
        ' The four saved images, the FIL holding the marker and the printed PDF all come from the
        ' one job.
        Assert.Equal(4, Directory.GetFiles(h.Folder & "Images").Length)
        Assert.Contains(marker, h.Text("PLAN2005.FIL"))
        Assert.NotNull(Host.FindPrintout(marker, since))
    End Sub

    ' A modem DOL, encrypted with the filer's key through efcryp32.

    <Fact>
    Public Sub ModemDOLIsEncryptedWithItsAttachments()
        ' With TheDOLEncrypt on a modem DOL filer, CreateELF encrypts both the DOL and the
        ' attachment copy, each then starting with a CRYPT record, and writes PLAN2005.RDY beside
        ' them.
        Dim h As Host = New Host().WithFiling().Modem()
        h.Filing.TheDOLEncrypt = True
        Assert.Equal(0, h.Filing.CreateELF(1, False))

        Assert.StartsWith("0040****CRYPT", h.Text("PLAN2005.DOL"))
        Assert.StartsWith("0040****CRYPT", h.Text("PLAN2005.001"))
        Assert.Equal("JF", h.Text("PLAN2005.RDY").Trim())
        ' EncryptionComplete fired once, naming the DOL.
        Assert.Equal(New String() {h.Folder & "PLAN2005.DOL"}, h.Encrypted.ToArray())
        Assert.True(h.Has(Outcome.EncryptionComplete))
        ' No plain copy is left behind in the temporary folder.
        Assert.Empty(Directory.GetFiles(h.Folder & "Temp"))

        Directory.CreateDirectory(h.Folder & "plain")
        ' Decrypting with the same key into a separate folder returns 0 and gives back the modem
        ' TRANS record and the report's text.
        Assert.Equal(0, EFAST_DecryptDOL("filer key", h.Folder, h.Folder & "plain", "PLAN2005.DOL"))
        Assert.StartsWith("0064****TRANSTEST 123456987654321 M", h.Text("plain/PLAN2005.DOL"))
        Assert.Equal("%PDF-1.4 report", h.Text("plain/PLAN2005.001"))
    End Sub

    <Fact>
    Public Sub EncryptDOLEncryptsAWrittenModemDOL()
        ' The DOL is written as a floppy filing so it stays plain.
        Dim h As Host = New Host().WithFiling().Modem()
        h.Filing.TransmissionType = TransType.FloppyDisk
        h.Filing.CreateELF(1, False)
        ' The same DOL as a modem transmission (position 35 of its TRANS record).
        Dim dol As String = h.Text("PLAN2005.DOL")
        ' Substring(0, 34) keeps characters 1 to 34, M takes the 35th place, and Substring(35)
        ' keeps the rest where it was.
        File.WriteAllText(h.Folder & "PLAN2005.DOL", dol.Substring(0, 34) & "M" & dol.Substring(35))

        ' EncryptDOL for filing 1 then encrypts the DOL in place, writes RDY and reports through
        ' EncryptionComplete, leaving Temp empty.
        Assert.True(h.Filing.EncryptDOL(1))
        Assert.StartsWith("0040****CRYPT", h.Text("PLAN2005.DOL"))
        Assert.True(File.Exists(h.Folder & "PLAN2005.RDY"))
        Assert.Equal(New String() {h.Folder & "PLAN2005.DOL"}, h.Encrypted.ToArray())
        Assert.Empty(Directory.GetFiles(h.Folder & "Temp"))
    End Sub

    <Fact>
    Public Sub AppendingToAnEncryptedDOLIsRefused()
        ' A second modem filing may not append to the first one's DOL: CreateELF returns 20001,
        ' the same number arrives as a message, and the DOL is left exactly as it was.
        Dim first As Host = New Host().WithFiling().Modem()
        first.Filing.CreateELF(1, False)
        Dim before As String = first.Text("PLAN2005.DOL")
        Dim second As Host = New Host(first.Folder.TrimEnd(Path.DirectorySeparatorChar)).WithFiling().Modem()

        Assert.Equal(20001, second.Filing.CreateELF(2, True))
        Assert.Contains(20001, second.Messages)
        Assert.True(second.Has(Outcome.UnableToCreateOrAppendELF))
        Assert.Equal(before, second.Text("PLAN2005.DOL"))
    End Sub

    ' The stand-in's decryption, to read back what was encrypted.
    Private Declare Function EFAST_DecryptDOL Lib "efcryp32" (ByVal KEY As String, ByVal CipherTextPath As String, _
            ByVal PlainTextPath As String, ByVal DOLBatchFile As String) As Integer

End Class
