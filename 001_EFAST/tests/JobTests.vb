Imports System.IO
Imports System.Threading
Imports EFAST
Imports Xunit
Imports Outcome = EFAST.EFASTPrint2008.ePrintJobOutcome

Public Class JobTests

    ' Pages per form and page, field values cleaned as they are set, attachments to the
    ' filing, a schedule, a page and a field (their UAI records locate them), and the refusal of a
    ' page the form does not have.
    <Fact>
    Public Sub AssembleFiling()
        Dim h As New Host()
        h.AddFiling()
        Dim p1 = h.Filing.Pages(0)
        h.SetValue(p1, "SPONS-DFE-NAME", " big#co   [inc] ")
        Assert.Equal(2, h.Filing.Pages.Count)
        Assert.Equal("ACME PLAN", p1.Fields(h.Filing.TheEFAST_DS).ItemByKey("PLAN-NAME1").Value)
        Assert.Equal("BIG CO INC ", p1.Fields(h.Filing.TheEFAST_DS).ItemByKey("SPONS-DFE-NAME").Value)

        Dim attFile = Path.Combine(h.Dir, "att.pdf")
        File.WriteAllText(attFile, "%PDF")
        For Each target In {Att_To.Filing, Att_To.Schedule, Att_To.Page, Att_To.Field}
            Dim a As New Attachment()
            a.FileName = attFile
            a.Attachment_Format = Att_Format.PDF
            a.Attachment_Type = Att_Types.Amend
            a.AttachTo = target
            a.PageIndex = If(target = Att_To.Field, 0, 1)
            a.Field = "PLAN-NAME1"
            h.Filing.Attachments.Add(a)
        Next
        Assert.Equal(4, h.Filing.Attachments.Count)

        Assert.Null(h.AddPage(Pages.FormTypes.Form5500, 4))
        Assert.Contains(10002, h.Messages)
        Assert.Contains(Outcome.InvalidpagenumberinForm5500, h.Outcomes)
        Assert.Equal(2, h.Filing.Pages.Count)

        Assert.Equal(0, h.Filing.CreateELF(1, False))
        Dim fil = h.ReadElf(".FIL")
        Assert.Contains("PDF A  000   0000PG000FD0000", fil)
        Assert.Contains("PDF A  001A  0000PG000FD0000", fil)
        Assert.Contains("PDF A  001A  0001PG001FD0000", fil)
        Assert.Contains("PDF A  0005  0000PG001FD0005", fil)
        For i = 1 To 4
            Assert.True(File.Exists(Path.Combine(h.Dir, "TESTFIL.00" & i)))
        Next
    End Sub

    ' The spooler runs a queued ELF job once the host releases it; a job still waiting is
    ' cancelled; status events wait for the host's acknowledgement; the host reads the job's end.
    <Fact>
    Public Sub QueueCancelAndRelease()
        Dim spooler As New PrintSpooler()
        Dim a As New Host("JOBA"), b As New Host("JOBB")
        a.AddFiling() : b.AddFiling()
        b.Filing.ThePrintJobNumber = 8
        Dim done As New ManualResetEvent(False)
        Dim completeWhileQueued As Boolean = True
        For Each h In {a, b}
            Dim host = h
            host.Filing.ThePrintJobType = EFASTPrint2008.ePrintJobType.CreateElfJobType
            host.OnOutcome = Sub(o)
                                 If o = Outcome.InEFASTQueue Then completeWhileQueued = host.Filing.TheIsPrintJobComplete
                                 host.Filing.TheStatusIsUpdated = True
                                 If o = Outcome.ELFFilingSaved Then done.Set()
                             End Sub
        Next
        Try
            EFASTPrint2008.TheWaitForStatusUpdateIndicator = True
            EFASTPrint2008.TheWaitForStatusUpdateTimeOutInterval = 5000
            spooler.TheImageResourcePath_ = AppDomain.CurrentDomain.BaseDirectory
            spooler.StartTheThread()
            a.Filing.ThePrintJobIsReleased = False
            Assert.Equal(7, PrintSpooler.AddPrintJobToSpooler(a.Filing, False))
            Assert.Equal(8, spooler.AddPrintJobToSpooler_(b.Filing, False))
            Thread.Sleep(500)
            Assert.False(File.Exists(Path.Combine(a.Dir, "JOBA.FIL")))
            Assert.Equal(New Integer() {8}, PrintSpooler.CancelPrintJobs(New Integer() {8, 99}))
            a.Filing.ThePrintJobIsReleased = True
            Assert.True(done.WaitOne(20000))
        Finally
            EFASTPrint2008.TheWaitForStatusUpdateIndicator = False
            spooler.TerminateThePrintSpooler = True
            spooler.TheThread.Join(5000)
        End Try
        Assert.False(completeWhileQueued)
        Assert.True(a.Filing.TheIsPrintJobComplete)
        Assert.Equal(New Outcome() {Outcome.InEFASTQueue, Outcome.ELFFilingSaved}, a.Outcomes.ToArray())
        Assert.Equal(New Outcome() {Outcome.InEFASTQueue, Outcome.PrintJobCancelled}, b.Outcomes.ToArray())
        Assert.True(File.Exists(Path.Combine(a.Dir, "JOBA.FIL")))
        Assert.False(File.Exists(Path.Combine(b.Dir, "JOBB.FIL")))
    End Sub

    ' CreateELF writes FilingName.FIL, or with CreateDOL the DOL wrapped in its TRANS and
    ' RECAP records, copies the attachment as FilingName.001 and names the file it wrote.
    <Theory>
    <InlineData(False, ".FIL")>
    <InlineData(True, ".DOL")>
    Public Sub CreateElf(ByVal createDol As Boolean, ByVal ext As String)
        Dim h As New Host()
        h.AddFiling()
        Dim attFile = Path.Combine(h.Dir, "in.txt")
        File.WriteAllText(attFile, "attached")
        Dim a As New Attachment()
        a.FileName = attFile
        a.Attachment_Format = Att_Format.txt
        h.Filing.Attachments.Add(a)
        h.Filing.CreateDOL = createDol

        Assert.Equal(0, h.Filing.CreateELF(1, False))

        Dim elf = h.ReadElf(ext)
        Assert.Equal({Path.Combine(h.Dir, "TESTFIL" & ext)}, h.ElfFiles.Select(Function(f) f.Replace("\", "/")).ToArray())
        Assert.Equal(Outcome.ELFFilingSaved, h.Outcomes.Last())
        Assert.EndsWith("TESTFIL" & ext, h.Comments.Last())
        Assert.Contains("****HDR  V123000000552008      #", elf)
        Assert.Contains("****[FIL       55    PG001 ][0001]20080101[0002]20081231[0005]ACME PLAN[0006]001#", elf)
        Assert.Contains("****[SCH  001A  0001 PG001 ][0100]MUTUAL CO#", elf)
        Assert.Contains("****UAI    TESTFIL.001                       TXT B  000   0000PG000FD0000", elf)
        Assert.Contains("****SUM  01", elf)
        Assert.Equal(createDol, elf.StartsWith("0064****TRANSTEST 001234012345678 D"))
        Assert.Equal(createDol, elf.EndsWith("0064****RECAPTEST 0012340123456780000010000000001000000000005  #"))
        Assert.False(File.Exists(Path.Combine(h.Dir, "TESTFIL" & If(createDol, ".FIL", ".DOL"))))
        Assert.Equal("attached", File.ReadAllText(Path.Combine(h.Dir, "TESTFIL.001")))
    End Sub

    Private Shared Function WriteDol() As Host
        Dim first As New Host()
        first.AddFiling()
        first.Filing.CreateDOL = True
        Assert.Equal(0, first.Filing.CreateELF(1, False))
        Return first
    End Function

    ' A second filing of the same filer is appended to the DOL; the recap then counts both.
    <Fact>
    Public Sub AppendToDol()
        Dim first = WriteDol()
        Dim second As New Host()
        second.Filing.ELFCreateLocation = first.Dir
        second.AddFiling()
        second.Filing.TheAppendELF = True

        Assert.Equal(0, second.Filing.CreateELF(2, second.Filing.TheAppendELF))

        Dim dol = first.ReadElf(".DOL")
        Assert.Equal(2, (dol.Length - dol.Replace("****[FIL", "").Length) \ 8)
        Assert.StartsWith("0064****TRANSTEST 001234012345678 D", dol)
        Assert.EndsWith("0064****RECAPTEST 001234012345678" & "000002" & "000000" & "0000" & "000000000008" & "  #", dol)
        Assert.Equal({Path.Combine(first.Dir, "TESTFIL.DOL")}, second.ElfFiles.Select(Function(f) f.Replace("\", "/")).ToArray())
    End Sub

    ' Job 4, refusals: another EFIN, EIN, transmission or record type, or a DOL already holding
    ' 1000 filings (an encrypted DOL: EncryptionTests).
    <Theory>
    <InlineData("EFIN", 20002)>
    <InlineData("EIN", 20003)>
    <InlineData("TRANS", 20004)>
    <InlineData("RECORD", 20005)>
    <InlineData("COUNT", 20006)>
    Public Sub AppendRefused(ByVal change As String, ByVal code As Integer)
        Dim first = WriteDol()
        Dim dolFile = Path.Combine(first.Dir, "TESTFIL.DOL")
        Dim before = File.ReadAllText(dolFile)
        Dim second As New Host()
        second.Filing.ELFCreateLocation = first.Dir
        second.AddFiling()
        Select Case change
            Case "EFIN" : second.Filing.EFIN = "4321"
            Case "EIN" : second.Filing.EIN = "87654321"
            Case "TRANS" : second.Filing.TransmissionType = TransType.CDROM
            Case "RECORD" : second.Filing.RecordTypeIndicator = RecordType.Live
            Case "COUNT" : File.WriteAllText(dolFile, before.Substring(0, before.Length - 31) & "000999000001" & before.Substring(before.Length - 19))
        End Select
        Dim written = File.ReadAllText(dolFile)

        Assert.Equal(code, second.Filing.CreateELF(2, True))

        Assert.Contains(code, second.Messages)
        Assert.Equal(Outcome.UnableToCreateOrAppendELF, second.Outcomes.Last())
        Assert.True(second.Filing.TheIsPrintJobComplete)
        Assert.Equal(written, File.ReadAllText(dolFile))
    End Sub

    ' A choice group after a repeating group at the end of a page is written in that
    ' page's record, after the group: on a schedule page and on a Form 5500 page.
    <Theory>
    <InlineData(1, "INS", 105, 6, "[0105]NOTE[0106]2#")>
    <InlineData(0, "PLAN", 11, 15, "[0011]NOTE[0012]2#")>
    Public Sub ChoiceAfterGroupEndsPage(ByVal pageIndex As Integer, ByVal prefix As String, ByVal elf As Integer, ByVal seq As Integer, ByVal expected As String)
        Dim h As New Host()
        h.AddFiling()
        Dim page = h.Filing.Pages(pageIndex)
        Dim fields = page.Fields(h.Filing.TheEFAST_DS)
        fields.Add(New Field(prefix & "-NOTE1", 35, "Alphanumeric", "", False, elf, 300, 1500, 1200, 1550, "Courier New", 10, seq, True, 35, "", ""))
        fields.Add(New Field(prefix & "-KIND-IND1", 1, "selectone", "", False, elf + 1, 300, 1600, 350, 1650, "Courier New", 10, seq + 1, True, 1, "X", ""))
        fields.Add(New Field(prefix & "-KIND-IND2", 1, "selectone", "", False, elf + 1, 400, 1600, 450, 1650, "Courier New", 10, seq + 2, True, 1, "X", ""))
        h.SetValue(page, prefix & "-NOTE1", "note")
        h.SetValue(page, prefix & "-KIND-IND2", "X")

        Assert.Equal(0, h.Filing.CreateELF(1, False))

        Assert.Contains(expected, h.ReadElf(".FIL"))
    End Sub

    ' The barcode text of a page: the system lines, then one line per field or group.
    <Fact>
    Public Sub BarcodeString()
        Dim h As New Host()
        h.AddFiling()
        h.SetValue(h.Filing.Pages(0), "TYPE-FILING-IND2", "X")
        h.SetValue(h.Filing.Pages(0), "SPONS-DFE-EIN", "applied for")

        Dim text = h.Filing.GetBarcodeString(0)

        Assert.Contains(vbCrLf & "20080101" & vbCrLf & "20081231" & vbCrLf & "2" & vbCrLf & vbCrLf & "ACME PLAN" & vbCrLf & "001" & vbCrLf & vbCrLf & vbCrLf, text)
        Assert.EndsWith(vbCrLf & vbNullChar, text)
        Assert.Contains("MUTUAL CO" & vbCrLf, h.Filing.GetBarcodeString(1))
    End Sub

    ' The text-file listener writes the library's trace lines from the level set on until
    ' it is set back to 0; levels are clamped to Off..Verbose.
    <Fact>
    Public Sub Tracing()
        Dim tw As New TraceWrapper()
        tw.TheConsoleListenerTraceLevel_ = 9
        Assert.Equal(4, TraceWrapper.TheConsoleListenerTraceLevel)
        TraceWrapper.TheConsoleListenerTraceLevel = -3
        Assert.Equal(0, tw.TheConsoleListenerTraceLevel_)

        Dim base = AppDomain.CurrentDomain.BaseDirectory
        Dim before = Directory.GetFiles(base, "*Trace*.txt").Length
        Dim h As New Host()
        Try
            TraceWrapper.TheTextFileListenerTraceLevel = 3
            h.AddFiling()
        Finally
            TraceWrapper.TheTextFileListenerTraceLevel = 0
        End Try
        h.AddPage(Pages.FormTypes.Form5500, 2)
        Dim traces = Directory.GetFiles(base, "*Trace*.txt").OrderBy(Function(f) File.GetLastWriteTime(f)).ToArray()
        Assert.Equal(before + 1, traces.Length)
        Dim text As String
        Using s As New FileStream(traces.Last(), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            text = New StreamReader(s).ReadToEnd()
        End Using
        Assert.Contains("Page.New, Initializing Page (2,1)", text)
        Assert.Contains("Page.New, Initializing Page (6,1)", text)
        Assert.DoesNotContain("Initializing Page (2,2)", text)
        Assert.DoesNotContain("Ready To Load Field", text)
    End Sub

    ' Saving a filing's images loads the form images; DisposeAllFormImages frees them and
    ' reports whether any were held.
    <Fact>
    Public Sub DisposeFormImages()
        EFASTPrint2008.DisposeAllFormImages()
        Dim h As New Host()
        h.AddFiling()
        h.Filing.ImageLocation = h.Dir
        h.Filing.ThePrintJobType = EFASTPrint2008.ePrintJobType.PrintWithOptions
        h.Filing.ThePrintWithOptionsJobTypeSaveImages = True
        h.Filing.ThePrintWithOptionsJobTypePrintImages = False
        h.Filing.TheELFOption = EFASTPrint2008.eELF.NoELF
        Dim spooler As New PrintSpooler()
        Dim done As New ManualResetEvent(False)
        h.OnOutcome = Sub(o) If h.Filing.TheIsPrintJobComplete Then done.Set()
        spooler.StartTheThread()
        PrintSpooler.AddPrintJobToSpooler(h.Filing, False)
        done.WaitOne(60000)
        spooler.TerminateThePrintSpooler = True
        spooler.TheThread.Join(5000)

        Assert.True(h.Filing.DisposeAllFormImages_())
        Assert.False(EFASTPrint2008.DisposeAllFormImages())
    End Sub

    ' A page is found by its key: form name, page and index joined with dashes.
    <Fact>
    Public Sub PageKeyExists()
        Dim h As New Host()
        h.AddFiling()

        Assert.True(h.Filing.Pages.KeyExists("Form5500-1-0"))
        Assert.True(h.Filing.Pages.KeyExists("ScheduleA-1-1"))
        Assert.False(h.Filing.Pages.KeyExists("ScheduleA-1-0"))
    End Sub

    ' The schedules of an ELF are found, added and removed through the list members too.
    <Fact>
    Public Sub SchedulesAsList()
        Dim s As New Schedules(Nothing)
        Dim a As New Schedule(6, "1"), b As New Schedule(6, "2")
        s.Add(a)
        Dim list As IList = s
        list.Add(b)

        Assert.Equal(0, s.IndexOf(a))
        Assert.True(s.Contains(b))
        Assert.True(list.Contains(a))
        list.Remove(a)
        Assert.Equal(1, s.Count)
        Assert.Equal(0, list.IndexOf(b))
    End Sub

    ' Each schedule is held under a key of its own, so removing one by key removes only it.
    <Fact>
    Public Sub ScheduleKeysUnique()
        Dim s As New Schedules(Nothing)
        For i = 1 To 3
            s.Add(New Schedule(6, "1"))
        Next
        s.Remove(0)
        s.Add(New Schedule(6, "1"))

        s.Remove(s.Keys(2))

        Assert.Equal(2, s.Count)
    End Sub

    ' The filing's attachments are found, added and removed through the list members too.
    <Fact>
    Public Sub AttachmentsAsList()
        Dim h As New Host()
        Dim a As New Attachment(), b As New Attachment()
        h.Filing.Attachments.Add(a)
        Dim list As IList = h.Filing.Attachments
        list.Add(b)

        Assert.True(h.Filing.Attachments.Contains(a))
        Assert.Equal(1, list.IndexOf(b))
        list.Remove(a)
        Assert.Equal(1, h.Filing.Attachments.Count)
        Assert.True(list.Contains(b))
        Dim c As New Attachment()
        list.Insert(0, c)
        Assert.True(list.Contains(c))
    End Sub

    ' A layout row with an empty value fails the page's field load each time it is read, and a
    ' queued job of such a filing ends with UnableToPrintFiling.
    <Fact>
    Public Sub FieldLoadFailure()
        Dim h As New Host()
        h.AddFiling()
        Dim ds = h.Filing.TheEFAST_DS.Copy()
        ds.Tables("tblFields").Select("FormID = 6 and Page = 1 and FieldSeq > 1")(0)("Length") = DBNull.Value
        Dim p = h.Filing.Pages.AddItem(Pages.FormTypes.ScheduleA, 1, ds)

        Assert.ThrowsAny(Of Exception)(Function() p.Fields(ds))
        Assert.ThrowsAny(Of Exception)(Function() p.Fields(ds))

        Assert.False(h.RunJob(EFASTPrint2008.ePrintJobType.CreateElfJobType, False, Outcome.ELFFilingSaved))
        Assert.Equal(Outcome.UnableToPrintFiling, h.Outcomes.Last())
    End Sub

End Class
