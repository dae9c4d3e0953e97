' Stand-in for jkgPDF, the outside PDF writer that EFASTPrint2008 uses to turn a page image into
' a one-page PDF (SavePDF). Written from its caller: the document settings, PDFBeginDoc,
' PDFImage and PDFEndDoc, with the writing handed to PDFsharp.
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Annotations

Public Class jkgPDF

    Public Enum PDFFormatPgStr
        FORMAT_A4 = 0
        FORMAT_LETTER = 1
        FORMAT_LEGAL = 2
    End Enum

    Public Enum PDFOrientationStr
        ORIENT_PORTRAIT = 0
        ORIENT_LANDSCAPE = 1
    End Enum

    Public Enum PDFUnitStr
        UNIT_PT = 0
        UNIT_MM = 1
        UNIT_CM = 2
        UNIT_IN = 3
    End Enum

    Public Property PDFTitle As String = ""
    Public Property PDFFileName As String = ""
    Public Property PDFFormatPage As PDFFormatPgStr = PDFFormatPgStr.FORMAT_LETTER
    Public Property PDFOrientation As PDFOrientationStr = PDFOrientationStr.ORIENT_PORTRAIT
    Public Property PDFSetUnit As PDFUnitStr = PDFUnitStr.UNIT_PT
    ' Whether to open the file in a viewer once written; no viewer is started here.
    Public Property PDFView As Boolean

    Private myDocument As PdfDocument
    Private myPage As PdfPage

    ' Page size in points.
    Private Function PageSizePt() As XSize
        Dim w As Double, h As Double
        Select Case PDFFormatPage
            Case PDFFormatPgStr.FORMAT_A4 : w = 595.28 : h = 841.89
            Case PDFFormatPgStr.FORMAT_LEGAL : w = 612 : h = 1008
            Case Else : w = 612 : h = 792
        End Select
        If PDFOrientation = PDFOrientationStr.ORIENT_LANDSCAPE Then Return New XSize(h, w)
        Return New XSize(w, h)
    End Function

    ' Points per unit of PDFSetUnit.
    Private Function UnitPt() As Double
        Select Case PDFSetUnit
            Case PDFUnitStr.UNIT_MM : Return 72 / 25.4
            Case PDFUnitStr.UNIT_CM : Return 72 / 2.54
            Case PDFUnitStr.UNIT_IN : Return 72
            Case Else : Return 1
        End Select
    End Function

    Public ReadOnly Property PDFGetPageWidth As Double
        Get
            Return PageSizePt().Width / UnitPt()
        End Get
    End Property

    Public ReadOnly Property PDFGetPageHeight As Double
        Get
            Return PageSizePt().Height / UnitPt()
        End Get
    End Property

    ' Starts a document with one page of the set size.
    Public Sub PDFBeginDoc()
        myDocument = New PdfDocument()
        myDocument.Info.Title = PDFTitle
        myPage = myDocument.AddPage()
        Dim size As XSize = PageSizePt()
        myPage.Width = XUnit.FromPoint(size.Width)
        myPage.Height = XUnit.FromPoint(size.Height)
    End Sub

    ' Draws the image file at (x, y) with the given width and height, in PDFSetUnit units from
    ' the top left corner; a link, when given, covers the image.
    Public Sub PDFImage(ByVal FileName As String, ByVal X As Double, ByVal Y As Double, ByVal Width As Double, ByVal Height As Double, Optional ByVal Link As String = "")
        If myPage Is Nothing Then PDFBeginDoc()
        Dim u As Double = UnitPt()
        Using gfx As XGraphics = XGraphics.FromPdfPage(myPage)
            Using img As XImage = XImage.FromFile(FileName)
                gfx.DrawImage(img, X * u, Y * u, Width * u, Height * u)
            End Using
        End Using
        If Not String.IsNullOrEmpty(Link) Then
            Dim r As New PdfRectangle(New XRect(X * u, myPage.Height.Point - (Y + Height) * u, Width * u, Height * u))
            myPage.AddWebLink(r, Link)
        End If
    End Sub

    ' Writes the document to PDFFileName.
    Public Sub PDFEndDoc()
        If myDocument Is Nothing Then PDFBeginDoc()
        myDocument.Save(PDFFileName)
        myDocument.Close()
        myDocument = Nothing
        myPage = Nothing
    End Sub

End Class
