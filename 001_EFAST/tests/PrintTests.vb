Imports System.Drawing
Imports System.IO
Imports EFAST
Imports Xunit
Imports JobType = EFAST.EFASTPrint2008.ePrintJobType
Imports Outcome = EFAST.EFASTPrint2008.ePrintJobOutcome

' Printing, print to file, compressed printing, page images and MB/SB pages. Printed pages are
' found in the PDF printer's output by the plan name their 2D barcodes carry.
Public Class PrintTests

    ' A PrintOnly job prints each page on the default printer with the NOT CERTIFIED
    ' marks (no vendor key here), a PDF417 symbol of the page's barcode text and a Code 39 symbol
    ' of its form, year and page; PagePrinted for each page before the last.
    <Fact>
    Public Sub PrintFiling()
        Dim plan = Host.Marker()
        Dim h As New Host()
        h.AddFiling(plan)

        Assert.True(h.RunJob(JobType.PrintOnly, False, Outcome.SpooledToPrinter))

        Assert.Equal({Outcome.InEFASTQueue, Outcome.PrintingStarted, Outcome.SpooledToPrinter}, h.Outcomes.ToArray())
        Assert.Equal({0}, h.PagesPrinted.ToArray())
        Assert.Equal("THIS IS NOT A VALID EFAST FORM", h.Filing.Pages(0).PageFooter)
        Dim pages = h.Printout(plan)
        Assert.Equal(2, pages.Count)
        Assert.Equal(h.Barcode2D(0), pages(0)(0))
        Assert.Matches("^0208.*010.$", pages(0)(1))
        Assert.Equal(h.Barcode2D(1), pages(1)(0))
        Assert.Matches("^0608.*010.$", pages(1)(1))
    End Sub

    ' With OutputFilename a folder, the job goes to <job name>.PRN there (PostScript
    ' here), each page with its barcodes.
    <Fact>
    Public Sub PrintToFile()
        Dim plan = Host.Marker()
        Dim h As New Host()
        h.AddFiling(plan)
        h.Filing.OutputFilename = h.Dir

        Assert.True(h.RunJob(JobType.PrintOnly, False, Outcome.SpooledToPrinter))

        Dim pages = Host.PostScriptPages(Path.Combine(h.Dir, "Job TESTFIL.PRN"))
        Assert.Equal(2, pages.Count)
        Assert.Equal(h.Barcode2D(0), Host.Barcodes(pages(0))(0))
        Assert.Equal(h.Barcode2D(1), Host.Barcodes(pages(1))(0))
        ' Mono prints the file as well: that copy is taken out of the printer's output.
        h.Printout(plan)
    End Sub

    ' A compressed job goes to the printer through Compress, each page with its
    ' barcodes, also when an image save of the filing came before (it draws its barcodes into a
    ' file, and the printed pages must still get theirs).
    <Fact>
    Public Sub CompressedPrinting()
        Dim plan = Host.Marker()
        Dim h As New Host()
        h.AddFiling(plan)
        h.Filing.ImageLocation = h.Dir
        h.Filing.ThePrintWithOptionsJobTypeSaveImages = True
        h.Filing.TheELFOption = EFASTPrint2008.eELF.NoELF
        Assert.True(h.RunJob(JobType.PrintWithOptions, False, Outcome.FilingSaved))

        Assert.True(h.RunJob(JobType.PrintOnly, True, Outcome.SpooledToPrinter))

        Assert.DoesNotContain(Outcome.UnableToCompressImage, h.Outcomes)
        Dim pages = h.Printout(plan)
        Assert.Equal(2, pages.Count)
        Assert.Equal(h.Barcode2D(0), pages(0)(0))
        Assert.Equal(h.Barcode2D(1), pages(1)(0))
        Assert.Matches("^0608.*010.$", pages(1)(1))
    End Sub

    ' PrintWithOptions with SaveImages writes the filing as one multi-page TIFF named
    ' by the job in ImageLocation, each page with its barcodes.
    <Fact>
    Public Sub SaveTiff()
        Dim h As New Host()
        h.AddFiling()
        h.Filing.ImageLocation = h.Dir
        h.Filing.ThePrintWithOptionsJobTypeSaveImages = True
        h.Filing.TheELFOption = EFASTPrint2008.eELF.NoELF

        Assert.True(h.RunJob(JobType.PrintWithOptions, False, Outcome.FilingSaved))

        Assert.DoesNotContain(Outcome.UnableToSaveImage, h.Outcomes)
        Dim pages = Host.ImageBarcodes(Path.Combine(h.Dir, "Job TESTFIL.TIF"))
        Assert.Equal(2, pages.Count)
        Assert.Equal(h.Barcode2D(0), pages(0)(0))
        Assert.Matches("^0208.*010.$", pages(0)(1))
        Assert.Equal(h.Barcode2D(1), pages(1)(0))
    End Sub

    ' PrintWithOptions prints, saves the images, then writes the ELF, its outcomes in
    ' that order.
    <Fact>
    Public Sub ProcessWithOptions()
        Dim plan = Host.Marker()
        Dim h As New Host()
        h.AddFiling(plan)
        h.Filing.ImageLocation = h.Dir
        h.Filing.ThePrintWithOptionsJobTypePrintImages = True
        h.Filing.ThePrintWithOptionsJobTypeSaveImages = True
        h.Filing.TheELFOption = EFASTPrint2008.eELF.CreateELF

        Assert.True(h.RunJob(JobType.PrintWithOptions, False, Outcome.FilingProcessed))

        Assert.Equal({Outcome.InEFASTQueue, Outcome.PrintingStarted, Outcome.SpooledNowSaving, Outcome.FilingSavedNowELF, _
                      Outcome.ELFFilingSaved, Outcome.FilingProcessed}, h.Outcomes.ToArray())
        Assert.True(File.Exists(Path.Combine(h.Dir, "Job TESTFIL.TIF")))
        Assert.Contains("[0005]" & plan, h.ReadElf(".FIL"))
        Assert.Equal(2, h.Printout(plan).Count)
    End Sub

    ' Schedule MB and SB pages go into the ELF as one-page PDF attachments of their
    ' page images.
    <Fact>
    Public Sub MbAndSbPagesAsPdf()
        Dim h As New Host()
        h.AddFiling()
        h.AddPage(Pages.FormTypes.ScheduleMB, 1)
        h.AddPage(Pages.FormTypes.ScheduleSB, 1)

        Assert.Equal(0, h.Filing.CreateELF(1, False))

        Dim fil = h.ReadElf(".FIL")
        For Each n In {"001", "002"}
            Assert.Contains("****UAI    TESTFIL." & n & "                       PDF Z  000   0000PG000FD0000", fil)
            Dim pdf = File.ReadAllText(Path.Combine(h.Dir, "TESTFIL." & n))
            Assert.StartsWith("%PDF", pdf)
            Assert.Contains("/Count 1", pdf)
            Assert.Contains("/Subtype/Image", pdf)
        Next
    End Sub

    ' The landscape page (form 32 page 2) is saved 3300 by 2550 and white across its whole width.
    <Fact>
    Public Sub SaveLandscapePage()
        Dim h As New Host()
        h.AddFiling()
        h.AddPage(Pages.FormTypes.SystemForms, 2)
        h.Filing.ImageLocation = h.Dir
        h.Filing.ThePrintWithOptionsJobTypeSaveImages = True
        h.Filing.TheELFOption = EFASTPrint2008.eELF.NoELF

        Assert.True(h.RunJob(JobType.PrintWithOptions, False, Outcome.FilingSaved))

        Using page = h.SavedPage(2)
            Assert.Equal(New Size(3300, 2550), page.Size)
            Assert.False(Host.HasInk(page, New Rectangle(2600, 200, 650, 1900)))
        End Using
    End Sub

    ' Compressed printing prints the landscape page whole: its header, long enough to pass the
    ' 2550th pixel of the page's 3300, runs along the left edge of the sheet up to near its top.
    <Fact>
    Public Sub CompressedLandscapePage()
        Dim plan = Host.Marker()
        Dim h As New Host()
        h.AddFiling(plan)
        h.AddPage(Pages.FormTypes.SystemForms, 2).PageHeader = StrDup(300, "H"c)

        Assert.True(h.RunJob(JobType.PrintOnly, True, Outcome.SpooledToPrinter))

        Dim printed = h.PrintoutImages(plan)
        Assert.Equal(3, printed.Count)
        Assert.True(Host.HasInk(printed(2), New Rectangle(0, printed(2).Height - 3100, 100, 500)))
    End Sub

    ' A system form field whose value is Nothing is left blank, and the rest of the page (here
    ' its header) is still drawn.
    <Fact>
    Public Sub SaveFieldWithoutValue()
        Dim h As New Host()
        h.AddFiling()
        Dim notice = h.AddPage(Pages.FormTypes.SystemForms, 1)
        notice.Fields(h.Filing.TheEFAST_DS).Add(New Field("NOTICE-TEXT", 200, "Alphanumeric", "", False, 0, 300, 600, 2200, 900, "Courier New", 10, 1, False, 200, "WRAP", ""))
        h.SetValue(notice, "NOTICE-TEXT", Nothing)
        notice.PageHeader = "NOTICE"
        h.Filing.ImageLocation = h.Dir
        h.Filing.ThePrintWithOptionsJobTypeSaveImages = True
        h.Filing.TheELFOption = EFASTPrint2008.eELF.NoELF

        Assert.True(h.RunJob(JobType.PrintWithOptions, False, Outcome.FilingSaved))

        Using page = h.SavedPage(2)
            Assert.True(Host.HasInk(page, New Rectangle(20, 80, 2510, 50)))
        End Using
    End Sub

    ' An unknown printer name ends the job with its outcome and message.
    <Fact>
    Public Sub UnknownPrinter()
        Dim h As New Host()
        h.AddFiling()
        h.Filing.PrinterName = "NoSuchPrinter"

        Assert.True(h.RunJob(JobType.PrintOnly, False, Outcome.PrinterIsNotValid))

        Assert.Contains(Outcome.InvalidPrinterSettings, h.Outcomes)
        Assert.Contains(10006, h.Messages)
    End Sub

    ' The separator page comes first; a draft message takes the place of the barcodes.
    <Fact>
    Public Sub SeparatorAndDraftMessage()
        Dim h As New Host()
        h.AddFiling()
        h.Filing.OutputFilename = h.Dir
        h.Filing.ThePrintSeparatorPage = True
        h.Filing.DraftMessage = "DRAFT - NOT FOR FILING"

        Assert.True(h.RunJob(JobType.PrintOnly, False, Outcome.SpooledToPrinter))

        Dim pages = Host.PostScriptPages(Path.Combine(h.Dir, "Job TESTFIL.PRN"))
        Assert.Equal(3, pages.Count)
        Assert.True(Host.HasInk(pages(0), New Rectangle(300, 750, 1950, 1300)))
        For Each page In pages
            Assert.Empty(Host.Barcodes(page))
        Next
        Assert.True(Host.HasInk(pages(1), New Rectangle(180, 2500, 2190, 500)))
        Assert.True(Host.HasInk(pages(2), New Rectangle(180, 2500, 2190, 500)))
    End Sub

End Class
