Imports System.IO
Imports EFAST
Imports Xunit
Imports Outcome = EFAST.EFASTPrint2005.ePrintJobOutcome

' The rules, branches and error paths the jobs rest on.
Public Class RuleTests

    ''' <summary>
    ''' Setting a value checks it against the field's layout entry: text is uppercased, a
    ''' non-numeric value for a numeric field is cleared with message 10001, and brackets and tabs
    ''' become spaces.
    ''' </summary>
    <Fact>
    Public Sub FieldValuesAreCheckedAgainstTheLayout()
        Dim h As New Host()
        Dim f As Fields = h.Filing.Pages.AddItem(Pages.FormTypes.Form5500, 1, h.DS).Fields(h.DS)
        f("SPONS-EIN").Value = "applied for"
        Assert.Equal("APPLIED FOR", f("SPONS-EIN").Value)
        ' The trailing a makes the date non-numeric, so the field is left empty.
        f("PLAN-YEAR-END").Value = "2005123a"
        Assert.Equal("", f("PLAN-YEAR-END").Value)
        Assert.Contains(10001, h.Messages)
        Assert.True(h.Has(Outcome.NumericValueExpectedForField))
        ' [, ] and the tab each become one space, so a[b]c, tab, d reads A B C D.
        f("PLAN-NAME").Value = "a[b]c" & Chr(9) & "d"
        Assert.Equal("A B C D", f("PLAN-NAME").Value)

        ' Form 5500 has no page 4: AddItem returns Nothing, raises InvalidpagenumberinForm5500 and
        ' adds nothing, so Count stays 1.
        Assert.Null(h.Filing.Pages.AddItem(Pages.FormTypes.Form5500, 4, h.DS))
        Assert.True(h.Has(Outcome.InvalidpagenumberinForm5500))
        Assert.Equal(1, h.Filing.Pages.Count)
    End Sub

    <Fact>
    Public Sub FilingNameRejectsReservedCharacters()
        Dim h As New Host()
        h.Filing.FilingName = "BAD#NAME"
        Assert.Equal("PLAN2005", h.Filing.FilingName)
        Assert.Contains(10011, h.Messages)
    End Sub

    <Fact>
    Public Sub EachSpecialGroupIsExportedOnce()
        Dim h As Host = New Host().WithFiling()
        h.Filing.CreateELF(1, False)
        Dim fil As String = h.Text("PLAN2005.FIL")
        Assert.Contains("[0020]2[0030]1[0040]PAT#", fil)
        ' The group's number appears only once in the whole FIL.
        Assert.Equal(1, Split(fil, "[0020]").Length - 1)
    End Sub

    ''' <summary>
    ''' Each row changes one of EFIN, EIN, transmission type or record type from the first filing;
    ''' appending is then refused with that row's number, 20002 to 20005, also sent as a message,
    ''' and the DOL stays untouched.
    ''' </summary>
    <Theory>
    <InlineData("111111", "987654321", TransType.FloppyDisk, RecordType.Test, 20002)>
    <InlineData("123456", "111111111", TransType.FloppyDisk, RecordType.Test, 20003)>
    <InlineData("123456", "987654321", TransType.CDROM, RecordType.Test, 20004)>
    <InlineData("123456", "987654321", TransType.FloppyDisk, RecordType.Live, 20005)>
    Public Sub AppendRefusesAnotherFiler(ByVal efin As String, ByVal ein As String, ByVal trans As TransType, ByVal rec As RecordType, ByVal code As Integer)
        Dim first As Host = New Host().WithFiling()
        first.Filing.CreateDOL = True
        first.Filing.CreateELF(1, False)
        Dim before As String = first.Text("PLAN2005.DOL")
        Dim second As Host = New Host(first.Folder.TrimEnd(Path.DirectorySeparatorChar)).WithFiling()
        second.Filing.EFIN = efin
        second.Filing.EIN = ein
        second.Filing.TransmissionType = trans
        second.Filing.RecordTypeIndicator = rec

        Assert.Equal(code, second.Filing.CreateELF(2, True))
        Assert.Contains(code, second.Messages)
        Assert.True(second.Has(Outcome.UnableToCreateOrAppendELF))
        Assert.Equal(before, second.Text("PLAN2005.DOL"))
    End Sub

    ''' <summary>
    ''' The first row makes the DOL claim 997 Form 5500 and 1 5500-EZ filings, 998 in all, so the
    ''' appended filing is numbered 999; the second row claims 999 and 1, and appending is refused
    ''' with 20006.
    ''' </summary>
    <Theory>
    <InlineData("000997", 0, "999")>
    <InlineData("000999", 20006, Nothing)>
    Public Sub AppendHoldsAtMostAThousandFilings(ByVal earlier5500 As String, ByVal code As Integer, ByVal number As String)
        Dim first As Host = New Host().WithFiling()
        first.Filing.CreateDOL = True
        first.Filing.CreateELF(1, False)
        Dim dol As String = first.Text("PLAN2005.DOL")
        ' The recap counts the earlier 5500 filings at 34-39 and the 5500-EZ ones at 40-45.
        Dim recap As String = dol.Substring(dol.Length - 64)
        ' Substring(0, 33) keeps positions 1 to 33, the two six-digit counts fill positions 34 to
        ' 45, and Substring(45) keeps the rest, so the record stays 64 characters long.
        recap = recap.Substring(0, 33) & earlier5500 & "000001" & recap.Substring(45)
        ' Only the RECAP at the end is replaced; the rest of the DOL is written back unchanged.
        File.WriteAllText(first.Folder & "PLAN2005.DOL", dol.Substring(0, dol.Length - 64) & recap)
        Dim second As Host = New Host(first.Folder.TrimEnd(Path.DirectorySeparatorChar)).WithFiling()

        Assert.Equal(code, second.Filing.CreateELF(2, True))
        If code = 0 Then
            Dim text As String = second.Text("PLAN2005.DOL")
            ' LastIndexOf finds the appended filing's SUM record, whose filing number starts 49
            ' characters in.
            Dim sum As Integer = text.LastIndexOf("0112****SUM  ")
            Assert.Equal(number, text.Substring(sum + 49, 3))
        Else
            Assert.True(second.Has(Outcome.UnableToCreateOrAppendELF))
        End If
    End Sub

    ''' <summary>
    ''' Attachments and Schedules also work through IList, where RemoveAt shifts later items down.
    ''' </summary>
    <Fact>
    Public Sub CollectionsRemoveByIndex()
        Dim h As New Host()
        Dim atts As IList = h.Filing.Attachments
        Dim names() As String = {"a.pdf", "b.pdf", "c.pdf"}
        For Each n As String In names
            Dim att As New Attachment()
            att.FileName = n
            atts.Add(att)
        Next
        ' Removing b from a, b, c moves c to index 1.
        atts.RemoveAt(1)
        Assert.Equal(2, atts.Count)
        Assert.Equal("c.pdf", h.Filing.Attachments(1).FileName)
        Dim d As New Attachment()
        d.FileName = "d.pdf"
        ' d replaces a, so removing d leaves c alone at index 0.
        atts(0) = d
        atts.Remove(d)
        Assert.Equal("c.pdf", h.Filing.Attachments(0).FileName)

        ' Removing the first of the pages numbered 1 and 2 leaves page 2 at index 0.
        Dim schedules As New Schedules(Nothing)
        schedules.Add(New Schedule(6, "1"))
        schedules.Add(New Schedule(6, "2"))
        CType(schedules, IList).RemoveAt(0)
        Assert.Equal("2", schedules(0).PageNumber)
        Assert.Equal(1, schedules.Count)
    End Sub

    <Fact>
    Public Sub SeparatorPageComesFirstAndADraftMessageTakesThePlaceOfTheBarcodes()
        ' The marker is only in ThePlanName, and the test finds it in the separator page's printed
        ' text, which comes before the form page.
        Dim since As Date = Now
        Dim h As New Host()
        h.Filing.Pages.AddItem(Pages.FormTypes.Form5500, 1, h.DS)
        h.Filing.ThePlanName = Host.Marker()
        h.Filing.ThePrintSeparatorPage = True
        h.Filing.DraftMessage = "DRAFT - NOT FOR FILING"
        Assert.True(h.RunJob(EFASTPrint2005.ePrintJobType.PrintOnly, False, Outcome.SpooledToPrinter))
        ' PagePrinted fires twice with index 0, for the separator page and for the only form page.
        Assert.Equal(New Integer() {0, 0}, h.PagesPrinted.ToArray())

        Dim printout As Host.Printout = Host.FindPrintout(h.Filing.ThePlanName, since)
        Assert.Contains("Filing Separator Page", printout.Text)
        Assert.Equal(2, printout.Pages.Count)
        ' With DraftMessage set, the form page carries no barcodes at all.
        Assert.Empty(printout.Pages(1))
    End Sub

    <Fact>
    Public Sub CompressedPrintingSpoolsTheSeparatorPageOnItsOwn()
        Dim since As Date = Now
        Dim h As New Host()
        h.Filing.Pages.AddItem(Pages.FormTypes.Form5500, 1, h.DS)
        h.Filing.ThePlanName = Host.Marker()
        h.Filing.ThePrintSeparatorPage = True
        Assert.True(h.RunJob(EFASTPrint2005.ePrintJobType.PrintOnly, True, Outcome.SpooledToPrinter))
        Assert.True(h.Has(Outcome.PrintingSeparaterPage))

        Dim printout As Host.Printout = Host.FindPrintout(h.Filing.ThePlanName, since)
        Assert.Contains("Filing Separator Page", printout.Text)
        Assert.Equal(1, printout.Pages.Count)
    End Sub

    <Fact>
    Public Sub AnUnknownPrinterGivesInvalidPrinterSettings()
        Dim h As New Host()
        h.Filing.Pages.AddItem(Pages.FormTypes.Form5500, 1, h.DS)
        h.Filing.PrinterName = "NO-SUCH-PRINTER"
        Assert.True(h.RunJob(EFASTPrint2005.ePrintJobType.PrintOnly, False, Outcome.InvalidPrinterSettings))
        Assert.Contains(10006, h.Messages)
        Assert.False(h.Has(Outcome.SpooledToPrinter))
    End Sub

    <Fact>
    Public Sub EncryptDOLRefusesAMissingOrNonModemDOL()
        Dim h As Host = New Host().WithFiling().Modem()
        Assert.False(h.Filing.EncryptDOL(1))
        Assert.Contains(20011, h.Messages)

        h.Filing.TransmissionType = TransType.FloppyDisk
        h.Filing.CreateELF(1, False)
        Assert.False(h.Filing.EncryptDOL(1))
        Assert.Contains(20012, h.Messages)
        Assert.StartsWith("0064****TRANS", h.Text("PLAN2005.DOL"))
        Assert.Empty(h.Encrypted)
    End Sub

    ' What the ELF, its files and the collections report.

    <Theory>
    <InlineData(False, False)>
    <InlineData(True, False)>
    <InlineData(True, True)>
    Public Sub CreateELFReportsAFileItCannotWrite(ByVal createDOL As Boolean, ByVal append As Boolean)
        Dim h As Host = New Host().WithFiling()
        ' The create location lies under a file, so its folder cannot be made.
        h.Filing.ELFCreateLocation = h.Folder & "report.pdf" & Path.DirectorySeparatorChar & "out" & Path.DirectorySeparatorChar
        h.Filing.CreateDOL = createDOL

        Assert.Equal(90500, h.Filing.CreateELF(1, append))
        Assert.True(h.Has(Outcome.FailedToCreatedFolderForDOLFile))
        Assert.False(h.Has(Outcome.ELFFilingSaved))
        Assert.Empty(h.Created)
    End Sub

    <Fact>
    Public Sub ModemDOLWithAMissingAttachmentIsNotReportedAsSaved()
        Dim h As Host = New Host().WithFiling().Modem()
        h.Filing.Attachments(0).FileName = h.Folder & "missing.pdf"

        Assert.Equal(1, h.Filing.CreateELF(1, False))
        Assert.Contains(20008, h.Messages)
        Assert.True(h.Has(Outcome.UnableToCreateOrAppendELF))
        Assert.False(h.Has(Outcome.ELFFilingSaved))
        Assert.Empty(h.Created)
        Assert.False(File.Exists(h.Folder & "PLAN2005.DOL"))
    End Sub

    <Fact>
    Public Sub ASpecialValuePendingAtTheEndOfAPageStaysInItsRecord()
        Dim h As New Host()
        ' A copy of the layout in which page 3 and the Schedule A page end with an address group
        ' and then a select-one pair.
        Dim ds As DataSet = h.DS.Copy()
        Dim t As DataTable = ds.Tables("tblFields")
        Dim plain As DataRow = t.Select("FieldName = 'ADMIN-NAME'")(0)
        Dim choice As DataRow = t.Select("FieldName = 'ENTITY-CODE1'")(0)
        ' addField clones a model row, so each new field takes the kind of ADMIN-NAME or
        ' ENTITY-CODE1, then sets its own form, page, sequence, name and ELF number.
        Dim addField = Sub(form As Integer, pg As Integer, seq As Integer, name As String, elf As Integer, model As DataRow)
                           Dim r As DataRow = t.NewRow()
                           r.ItemArray = model.ItemArray
                           r("FormID") = form : r("Page") = pg : r("FieldSeq") = seq : r("FieldName") = name : r("ElfFieldNumber") = elf
                           t.Rows.Add(r)
                       End Sub
        ' Form 2 page 3 gains fields 62 to 65 at its end, and form 6 page 1 gains fields 104 to
        ' 107.
        addField(2, 3, 3, "SIGN-ADDR1", 62, plain)
        addField(2, 3, 4, "SIGN-ADDR2", 63, plain)
        addField(2, 3, 5, "SIGN-ROLE-CODE1", 64, choice)
        addField(2, 3, 6, "SIGN-ROLE-CODE2", 65, choice)
        addField(6, 1, 5, "INS-ADDR1", 104, plain)
        addField(6, 1, 6, "INS-ADDR2", 105, plain)
        addField(6, 1, 7, "INS-TYPE-CODE1", 106, choice)
        addField(6, 1, 8, "INS-TYPE-CODE2", 107, choice)

        h.Filing.Pages.AddItem(Pages.FormTypes.Form5500, 1, ds).Fields(ds)("PLAN-NAME").Value = "ACME"
        h.Filing.Pages.AddItem(Pages.FormTypes.Form5500, 2, ds).Fields(ds)("TOT-PARTCP-BOY-CNT").Value = "42"
        Dim p3 As Fields = h.Filing.Pages.AddItem(Pages.FormTypes.Form5500, 3, ds).Fields(ds)
        p3("SIGN-ADDR1").Value = "1 MAIN ST"
        p3("SIGN-ADDR2").Value = "SUITE 2"
        p3("SIGN-ROLE-CODE1").Value = "X"
        Dim a1 As Fields = h.Filing.Pages.AddItem(Pages.FormTypes.ScheduleA, 1, ds).Fields(ds)
        a1("INS-CARRIER-NAME").Value = "MUTUAL"
        a1("INS-ADDR1").Value = "2 ELM ST"
        a1("INS-ADDR2").Value = "SUITE 9"
        a1("INS-TYPE-CODE2").Value = "X"
        ' A second Schedule A page, numbered SCH 002A in the FIL, must not receive values still
        ' pending from the first.
        h.Filing.Pages.AddItem(Pages.FormTypes.ScheduleA, 1, ds).Fields(ds)("INS-CARRIER-NAME").Value = "OTHER"

        Assert.Equal(0, h.Filing.CreateELF(1, False))
        Dim fil As String = h.Text("PLAN2005.FIL")
        ' The two address fields are joined with a space under the first one's number, and the
        ' marked choice goes under the group's first number, both before the page's closing #.
        Assert.Contains("PG003 ][0062]1 MAIN ST SUITE 2[0064]1#", fil)
        ' On Schedule A, marking INS-TYPE-CODE2 gives [0106]2.
        Assert.Contains("[SCH  001A  0001 PG001 ][0100]MUTUAL[0104]2 ELM ST SUITE 9[0106]2#", fil)
        Assert.Contains("[SCH  002A  0001 PG001 ][0100]OTHER#", fil)
    End Sub

    <Fact>
    Public Sub TextAttachmentOnAFieldNamesTheFieldInFourDigits()
        Dim h As Host = New Host().WithFiling()
        Dim note As New Attachment()
        note.Attachment_Format = Att_Format.TEXT_ATTACHMENT
        note.AttachTo = Att_To.Field
        note.Field = "PLAN-NAME"
        note.PageIndex = 0
        note.AttText = "SEE NOTE"
        h.Filing.Attachments.Add(note)

        Assert.Equal(0, h.Filing.CreateELF(1, False))
        Assert.Contains("PG001FD0010 ][100]SEE NOTE#", h.Text("PLAN2005.FIL"))
    End Sub

    <Fact>
    Public Sub AttachmentsAddGivesThePositionAndInsertPlacesAtIt()
        Dim h As New Host()
        Dim atts As IList = h.Filing.Attachments
        Dim named = Function(n As String) New Attachment With {.FileName = n}
        Assert.Equal(0, h.Filing.Attachments.Add(named("a.pdf")))
        Assert.Equal(1, atts.Add(named("b.pdf")))
        atts.Insert(1, named("c.pdf"))

        Assert.Equal(New String() {"a.pdf", "c.pdf", "b.pdf"}, h.Filing.Attachments.Cast(Of Attachment).Select(Function(a) a.FileName).ToArray())
        Assert.Equal(2, atts.IndexOf(h.Filing.Attachments(2)))
    End Sub

    <Fact>
    Public Sub PagesKeyExistsAnswersFalseForAKeyThatIsNoPosition()
        Dim h As Host = New Host().WithFiling()
        Assert.True(h.Filing.Pages.KeyExists("3"))
        Assert.False(h.Filing.Pages.KeyExists("4"))
        Assert.False(h.Filing.Pages.KeyExists("Form5500-1-0"))
    End Sub

End Class
