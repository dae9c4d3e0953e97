Imports System.IO
Imports EFAST
Imports Xunit
Imports Outcome = EFAST.EFASTPrint2008.ePrintJobOutcome

Public Class RuleTests

    ' Field values are checked against the layout and Validation2008.XML when the ELF is made: a
    ' failing value stops it with its message and outcome; an overlong alphanumeric value is cut
    ' and the ELF still made; "APPLIED FOR" passes in an EIN field.
    <Theory>
    <InlineData("FORM-PLAN-YEAR-BEGIN-DATE", "17991231", 10015, 0, Outcome.InvalidPYB_PYEYear, "")>
    <InlineData("FORM-TAX-PRD", "2008123", 10015, 0, Outcome.InvalidPYB_PYEYear, "")>
    <InlineData("TOT-PARTCP-BOY-CNT", "12A", 10015, 10001, Outcome.NumericValueExpectedForField, "")>
    <InlineData("TOT-PARTCP-BOY-CNT", "1,000", 10015, 10001, Outcome.NumericValueExpectedForField, "")>
    <InlineData("PLAN-NUM", "1234", 10015, 10010, Outcome.MaxFieldLengthExceeded, "")>
    <InlineData("PLAN-NAME2", "THE LONGEST PLAN NAME THAT ANY SPONSOR EVER GAVE TO A PLAN OF THIS KIND", 0, 0, Outcome.AlphanumericFieldTruncated, "[0005]ACME PLAN THE LONGEST PLAN NAME THAT ANY SPONSOR EVER GAVE TO A PLAN OF THIS KIN[0006]")>
    <InlineData("SPONS-DFE-EIN", "applied for", 0, 0, Outcome.ELFFilingSaved, "[0008]APPLIED FOR#")>
    Public Sub FieldValidation(ByVal field As String, ByVal value As String, ByVal result As Integer, ByVal message As Integer, ByVal outcome As Outcome, ByVal inFil As String)
        Dim h As New Host()
        h.AddFiling()
        h.SetValue(h.Filing.Pages(0), field, value)

        Assert.Equal(result, h.Filing.CreateELF(1, False))

        Assert.Contains(outcome, h.Outcomes)
        If message <> 0 Then Assert.Contains(message, h.Messages)
        Assert.Equal(result = 0, File.Exists(Path.Combine(h.Dir, "TESTFIL.FIL")))
        If inFil <> "" Then Assert.Contains(inFil, h.ReadElf(".FIL"))
    End Sub

    ' Two choice groups in a row are each written once, with the box checked in each.
    <Fact>
    Public Sub ChoiceGroupsWrittenOnce()
        Dim h As New Host()
        h.AddFiling()
        h.SetValue(h.Filing.Pages(0), "TYPE-FILING-IND2", "X")
        h.SetValue(h.Filing.Pages(0), "TYPE-PLAN-IND1", "1")

        Assert.Equal(0, h.Filing.CreateELF(1, False))

        Assert.Contains("[0002]20081231[0003]2[0004]1[0005]ACME PLAN[0006]001#", h.ReadElf(".FIL"))
    End Sub

    ' A page of a form without layout rows is refused with its own message, and a field
    ' attachment naming a field the page lacks stops the ELF.
    <Fact>
    Public Sub UnknownFormAndField()
        Dim h As New Host()
        h.AddFiling()
        Assert.Null(h.AddPage(Pages.FormTypes.ScheduleF, 1))
        Assert.Contains(10003, h.Messages)
        Assert.Contains(Outcome.Invalidformidentificationnumber, h.Outcomes)

        Dim a As New Attachment()
        a.Attachment_Format = Att_Format.TEXT_ATTACHMENT
        a.AttachTo = Att_To.Field
        a.Field = "NO-SUCH-FIELD"
        a.AttText = "note"
        h.Filing.Attachments.Add(a)

        Assert.Equal(1, h.Filing.CreateELF(1, False))
        Assert.Contains(Outcome.ELFFieldNotOnPage, h.Outcomes)
        Assert.Equal(Outcome.UnableToPrintFiling, h.Outcomes.Last())
        Assert.True(h.Filing.TheIsPrintJobComplete)
    End Sub

    ' A missing attachment file ends the copy with message 20008.
    <Fact>
    Public Sub MissingAttachmentFile()
        Dim h As New Host()
        h.AddFiling()
        Dim a As New Attachment()
        a.FileName = Path.Combine(h.Dir, "gone.pdf")
        a.Attachment_Format = Att_Format.PDF
        h.Filing.Attachments.Add(a)

        h.Filing.CreateELF(1, False)

        Assert.Contains(20008, h.Messages)
        Assert.False(File.Exists(Path.Combine(h.Dir, "TESTFIL.001")))
    End Sub

    ' A date whose year passes but whose month or day is impossible stops the ELF.
    <Theory>
    <InlineData("FORM-TAX-PRD", "20081301")>
    Public Sub ImpossibleDateRefused(ByVal field As String, ByVal value As String)
        Dim h As New Host()
        h.AddFiling()
        h.SetValue(h.Filing.Pages(0), field, value)

        Assert.Equal(10015, h.Filing.CreateELF(1, False))

        Assert.Contains(Outcome.InvalidPYB_PYEYear, h.Outcomes)
        Assert.False(File.Exists(Path.Combine(h.Dir, "TESTFIL.FIL")))
    End Sub

End Class
