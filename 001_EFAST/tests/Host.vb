Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports EFAST
Imports ZXing

' The library keeps shared state (spooler queue, wait indicator, trace switches), so the tests run
' one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A host as the library's callers are: one filing object with its events recorded.</summary>
Public Class Host
    Public ReadOnly Filing As New EFASTPrint2008()
    Public ReadOnly Outcomes As New List(Of EFASTPrint2008.ePrintJobOutcome)
    Public ReadOnly Comments As New List(Of String)
    Public ReadOnly Messages As New List(Of Integer)
    Public ReadOnly ElfFiles As New List(Of String)
    Public ReadOnly PagesPrinted As New List(Of Integer)
    Public ReadOnly Encrypted As New List(Of String)
    Public ReadOnly Dir As String
    Public ReadOnly Began As Date = Now.AddSeconds(-1)
    Public OnOutcome As Action(Of EFASTPrint2008.ePrintJobOutcome)

    Public Sub New(Optional ByVal filingName As String = "TESTFIL")
        Dir = Path.Combine(Path.GetTempPath(), "efast2008-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        AddHandler Filing.EFASTProcessJobOutcome, Sub(n, name, c, dt, o, f, p)
                                                      SyncLock Outcomes
                                                          Outcomes.Add(o)
                                                          Comments.Add(c)
                                                      End SyncLock
                                                      If OnOutcome IsNot Nothing Then OnOutcome(o)
                                                  End Sub
        AddHandler Filing.Message, Sub(num, desc) Messages.Add(num)
        AddHandler Filing.ELFCreated, Sub(fullPath, name) ElfFiles.Add(fullPath)
        AddHandler Filing.PagePrinted, Sub(n) PagesPrinted.Add(n)
        AddHandler Filing.EncryptionComplete, Sub(fullPath, name) Encrypted.Add(fullPath)
        With Filing
            .ThePrintJobNumber = 7
            .ThePrintJobName = "Job " & filingName
            .ELFCreateLocation = Dir
            .FilingName = filingName
            .EFIN = "1234"
            .EIN = "12345678"
            .SoftwareDevIDCode = "123"
            .RecordTypeIndicator = RecordType.Test
            .TransmissionType = TransType.FloppyDisk
        End With
    End Sub

    Public Function AddPage(ByVal form As Pages.FormTypes, ByVal page As Short) As Page
        Return Filing.Pages.AddItem(form, page, Filing.TheEFAST_DS)
    End Function

    Public Sub SetValue(ByVal p As Page, ByVal field As String, ByVal value As String)
        p.Fields(Filing.TheEFAST_DS).ItemByKey(field).Value = value
    End Sub

    ''' <summary>A 5500 page 1 and a Schedule A page 1 with the values a filer gives.</summary>
    Public Sub AddFiling(Optional ByVal planName As String = "acme plan")
        Dim p1 = AddPage(Pages.FormTypes.Form5500, 1)
        SetValue(p1, "FORM-PLAN-YEAR-BEGIN-DATE", "20080101")
        SetValue(p1, "FORM-TAX-PRD", "20081231")
        SetValue(p1, "PLAN-NAME1", planName)
        SetValue(p1, "PLAN-NUM", "001")
        Dim sa = AddPage(Pages.FormTypes.ScheduleA, 1)
        SetValue(sa, "INS-CARRIER-NAME", "mutual co")
    End Sub

    Public Function ReadElf(ByVal ext As String) As String
        Return File.ReadAllText(Path.Combine(Dir, Filing.FilingName & ext))
    End Function

    ''' <summary>A modem DOL filer with an encryption key of its own.</summary>
    Public Sub Modem()
        Filing.TransmissionType = TransType.Modem
        Filing.CreateDOL = True
        Filing.EncryptionKey = "filer key"
    End Sub

    ''' <summary>A plan name no other filing has; the page's 2D barcode carries it.</summary>
    Public Shared Function Marker() As String
        Return "PLAN " & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
    End Function

    ''' <summary>The page's barcode text as the 2D symbol holds it (up to its Chr(0)).</summary>
    Public Function Barcode2D(ByVal pageIndex As Integer) As String
        Return Filing.GetBarcodeString(pageIndex).TrimEnd(ChrW(0))
    End Function

    ''' <summary>Queues the filing on a spooler of its own and waits for the job's last outcome, or
    ''' an outcome that ends it; True when the last one came.</summary>
    Public Function RunJob(ByVal jobType As EFASTPrint2008.ePrintJobType, ByVal compress As Boolean, ByVal last As EFASTPrint2008.ePrintJobOutcome) As Boolean
        Dim done As New ManualResetEvent(False)
        Dim ends = {last, EFASTPrint2008.ePrintJobOutcome.UnableToPrintFiling, EFASTPrint2008.ePrintJobOutcome.PrinterIsNotValid}
        OnOutcome = Sub(o) If ends.Contains(o) Then done.Set()
        Filing.ThePrintJobType = jobType
        Dim spooler As New PrintSpooler()
        spooler.StartTheThread()
        Try
            PrintSpooler.AddPrintJobToSpooler(Filing, compress)
            done.WaitOne(60000)
        Finally
            spooler.TerminateThePrintSpooler = True
            spooler.TheThread.Join(10000)
        End Try
        SyncLock Outcomes
            Return Outcomes.Contains(last)
        End SyncLock
    End Function

    ''' <summary>The barcodes on each page that the PDF printer wrote for the filing of this plan
    ''' since the host began (its PDF in ~/PDF, then removed), or Nothing when none came within
    ''' a minute.</summary>
    Public Function Printout(ByVal planName As String) As List(Of String())
        Dim pages = PrintedPages(planName)
        Return If(pages Is Nothing, Nothing, pages.Select(Function(p) p.Codes).ToList())
    End Function

    ''' <summary>The page images (300 dpi) of that same printout, or Nothing.</summary>
    Public Function PrintoutImages(ByVal planName As String) As List(Of Bitmap)
        Dim pages = PrintedPages(planName)
        Return If(pages Is Nothing, Nothing, pages.Select(Function(p) p.Image).ToList())
    End Function

    ' Each page image of the printout of this plan, with its barcodes, as Printout describes.
    Private Function PrintedPages(ByVal planName As String) As List(Of (Image As Bitmap, Codes As String()))
        Dim outbox = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "PDF")
        Dim seen As New HashSet(Of String)
        Dim limit = Now.AddSeconds(60)
        Do While Now < limit
            For Each pdf In If(Directory.Exists(outbox), Directory.GetFiles(outbox, "*.pdf"), New String() {})
                If seen.Contains(pdf) OrElse File.GetLastWriteTime(pdf) < Began OrElse Run("pdfinfo", pdf) Is Nothing Then Continue For
                seen.Add(pdf)
                Dim prefix = NewPrefix()
                Run("pdftoppm", "-r", "300", "-png", pdf, prefix)
                Dim pages = PageImages(prefix).Select(Function(p) (Image:=p, Codes:=Barcodes(p))).ToList()
                If pages.Any(Function(p) p.Codes.Any(Function(b) b.Contains(planName))) Then
                    File.Delete(pdf)
                    Return pages
                End If
            Next
            Thread.Sleep(500)
        Loop
        Return Nothing
    End Function

    ''' <summary>The pages of a PostScript file at 300 dpi, rendered by Ghostscript.</summary>
    Public Shared Function PostScriptPages(ByVal psFile As String) As List(Of Bitmap)
        Dim prefix = NewPrefix()
        Run("gs", "-q", "-dSAFER", "-dNOPAUSE", "-dBATCH", "-sDEVICE=pnggray", "-r300", "-sOutputFile=" & prefix & "-%d.png", psFile)
        Return PageImages(prefix)
    End Function

    ''' <summary>Whether a pixel in the area (300 dpi page pixels) is dark.</summary>
    Public Shared Function HasInk(ByVal page As Bitmap, ByVal area As Rectangle) As Boolean
        For y = area.Top To area.Bottom - 1 Step 2
            For x = area.Left To area.Right - 1 Step 2
                If page.GetPixel(x, y).GetBrightness() < 0.5 Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>Page index of the TIFF that a job of this host saved in Dir.</summary>
    Public Function SavedPage(ByVal index As Integer) As Bitmap
        Using image = System.Drawing.Image.FromFile(Path.Combine(Dir, "Job TESTFIL.TIF"))
            image.SelectActiveFrame(Imaging.FrameDimension.Page, index)
            Return New Bitmap(image)
        End Using
    End Function

    ''' <summary>The barcodes on each page of a multi-page image file.</summary>
    Public Shared Function ImageBarcodes(ByVal imageFile As String) As List(Of String())
        Dim pages As New List(Of String())
        Using image = System.Drawing.Image.FromFile(imageFile)
            For i = 0 To image.GetFrameCount(Imaging.FrameDimension.Page) - 1
                image.SelectActiveFrame(Imaging.FrameDimension.Page, i)
                Using page As New Bitmap(image)
                    pages.Add(Barcodes(page))
                End Using
            Next
        End Using
        Return pages
    End Function

    Private Shared Function NewPrefix() As String
        Return Path.Combine(Path.GetTempPath(), "efast2008-" & Guid.NewGuid().ToString("N"))
    End Function

    ' The page images prefix-1.png, prefix-2.png, … in page order.
    Private Shared Function PageFiles(ByVal prefix As String) As IEnumerable(Of String)
        Dim pngs = Directory.GetFiles(Path.GetDirectoryName(prefix), Path.GetFileName(prefix) & "-*.png")
        Return pngs.OrderBy(Function(f) f.Length).ThenBy(Function(f) f)
    End Function

    ' Reads the page images in page order, and removes their files.
    Private Shared Function PageImages(ByVal prefix As String) As List(Of Bitmap)
        Dim pages As New List(Of Bitmap)
        For Each png In PageFiles(prefix)
            Using page As New Bitmap(png)
                pages.Add(New Bitmap(page))
            End Using
            File.Delete(png)
        Next
        Return pages
    End Function

    ''' <summary>The texts of the PDF417 and Code 39 symbols on a page image, PDF417 first.</summary>
    Public Shared Function Barcodes(ByVal page As Bitmap) As String()
        Dim reader As New BarcodeReader()
        reader.Options.TryHarder = True
        reader.Options.PossibleFormats = New List(Of BarcodeFormat) From {BarcodeFormat.PDF_417, BarcodeFormat.CODE_39}
        Dim found = reader.DecodeMultiple(page)
        If found Is Nothing Then Return New String() {}
        Return found.OrderBy(Function(r) If(r.BarcodeFormat = BarcodeFormat.PDF_417, 0, 1)).Select(Function(r) r.Text).ToArray()
    End Function

    ' Runs a tool; its output, or Nothing when it fails.
    Private Shared Function Run(ByVal tool As String, ByVal ParamArray arguments() As String) As String
        Dim info As New ProcessStartInfo(tool, String.Join(" ", arguments.Select(Function(a) """" & a & """")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return If(p.ExitCode = 0, output, Nothing)
        End Using
    End Function
End Class
