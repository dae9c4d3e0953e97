' Paints one page's field data, watermark, header and footer onto a Graphics surface, and picks
' paper tray and orientation for each page before it prints. PaintPage is the entry point. It
' first calls one of the two watermark routines, then formats and draws every field, then draws
' the header and footer. DrawWatermark can overwrite the page's PageHeader and PageFooter, so it
' must run before PaintPage reads them. SetPrintPageSettings and PaintPage both work out landscape
' from the same rule (SystemForms page 2) and both write the shared myIsLandscapeOrientation
' field. That rule also sets the footer width and position.
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D

Partial Public NotInheritable Class EFASTPrint2008

#Region "Page Printing"
    ''' <summary>
    ''' Returns the numeric value of the longest leading run of characters that VB accepts as a
    ''' number. The result is a string. For an empty input no assignment is made, so the function
    ''' returns Nothing.
    ''' </summary>
    Private Function GetVal(ByVal sString As String) As String

        Dim bIsALphaFound As Boolean
        Dim i As Integer
        Dim tmpNumeric As Double


        bIsALphaFound = False

        If Len(sString) > 0 Then

            ' Grows the prefix one character at a time and stops at the first prefix IsNumeric
            ' rejects. For "123A", the prefixes "1", "12" and "123" pass, "123A" fails, and
            ' Val("123") gives "123". Despite its name, bIsNumeric is True when the prefix is not
            ' numeric.
            For i = 1 To Len(sString)
                Dim bIsNumeric As Boolean
                bIsNumeric = (IsNumeric(Left(sString, i)) = False)

                If bIsNumeric Then
                    ' When the very first character fails, Left(sString, 0) is empty and Val
                    ' returns 0, so the result is "0".
                    GetVal = CStr(Val(Left(sString, i - 1)))
                    Exit Function
                End If
            Next

            ' Reached only when every prefix, including the whole string, passed IsNumeric.
            tmpNumeric = Val(sString)
            GetVal = tmpNumeric.ToString
        End If

        ' The early Exit Function skips this trace, so it is logged only when the whole string was
        ' numeric or empty.
        If DoTrace(TraceLevel.Verbose) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame
            sf = st.GetFrame(0)
            TracePrintCom("GetVal", TraceLevel.Verbose, sf.GetMethod.Name)
        End If


    End Function

    ''' <summary>
    ''' Draws the COPY ONLY water mark on the existing image.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <param name="PageIndex"></param>
    ''' <param name="isCompression"></param>
    ''' <returns></returns>
    ''' <remarks>There is no maryFormLock() check or param here.</remarks>
    Private Function DrawCopyOnlyWatermark(ByRef e As System.Drawing.Graphics, ByVal PageIndex As Integer, ByVal isCompression As Boolean) As Boolean

        ' Without a Graphics there is nothing to draw on. False is the only failure result, and
        ' the caller logs it.
        If e Is Nothing Then
            If DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame
                sf = st.GetFrame(0)
                TracePrintCom("Graphics is nothing in draw copy watermark.", TraceLevel.Error, sf.GetMethod.Name)
            End If
            Return False
        End If

        ' The caller already checks this flag. This line makes the method a no-op that still
        ' reports success if it is called from elsewhere.
        If myDoPrintCopyOnlyWaterMark = False Then Return True

        ' Only form IDs up to 30, plus 50 and 52, get the watermark. For any other form the method
        ' draws nothing and still returns True.
        If _Pages.Item(PageIndex).FormID <= 30 Or _Pages.Item(PageIndex).FormID = 50 Or _Pages.Item(PageIndex).FormID = 52 Then
            Dim myf As Font
            Dim myhatch As HatchBrush
            Dim myFormat As StringFormat
            Dim myRectf As RectangleF

            ' A 20 percent black hatch over a transparent background lets the text underneath stay
            ' readable through the watermark.
            myhatch = New HatchBrush(HatchStyle.Percent20, Color.Black, Color.Transparent)
            myFormat = New StringFormat()
            myf = New Font("Courier New", 60, FontStyle.Bold)

            myFormat.Alignment = StringAlignment.Near
            ' The text is repeated in three bands at Y 400, 1200 and 2000, 800 units apart. Each
            ' rectangle is 2550 wide and is padded 500 below the font height so the large text is
            ' not cut off.
            myRectf = New RectangleF(200, 400, 2550, myf.Height + 500)
            e.DrawString("COPY  ONLY", myf, myhatch, myRectf, myFormat)
            myRectf = New RectangleF(200, 1200, 2550, myf.Height + 500)
            e.DrawString("COPY ONLY", myf, myhatch, myRectf, myFormat)
            myRectf = New RectangleF(200, 2000, 2550, myf.Height + 500)
            e.DrawString("COPY ONLY", myf, myhatch, myRectf, myFormat)
            myf.Dispose()
            myFormat.Dispose()
        End If

        If DoTrace(TraceLevel.Verbose) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame
            sf = st.GetFrame(0)
            TracePrintCom("Draw Copy Only Watermark.", TraceLevel.Verbose, sf.GetMethod.Name)
        End If

        Return True
    End Function


    ''' <summary>
    ''' Draws the "NOT CERTIFIED" under the image, added for  Mantis 0004232
    ''' </summary>
    ''' <param name="e">The Graphics where the print would draw to.</param>
    ''' <param name="PageIndex">The index of the Page object to check if drawing the watermark is necessary.</param>
    ''' <param name="isCompression">Indicates if compression of the image was successful.</param>
    ''' <returns>True if the watermark is drawn, false otherwise.</returns>
    ''' <remarks></remarks>
    Private Function DrawWatermark(ByRef e As System.Drawing.Graphics, ByVal PageIndex As Integer, ByVal isCompression As Boolean) As Boolean

        If e Is Nothing Then
            If DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame
                sf = st.GetFrame(0)
                TracePrintCom("Graphics is nothing in draw watermark.", TraceLevel.Error, sf.GetMethod.Name)
            End If
            Return False
        End If

        ' An alpha of 127 makes the dark gray text about half transparent, so field data drawn
        ' later is still visible under it.
        Dim mybrush As New SolidBrush(Color.FromArgb(127, 25, 25, 25))

        Dim doCheckFormLock As Boolean = False

        ' The watermark applies to the same forms as the copy-only mark: IDs up to 30, plus 50 and
        ' 52.
        If _Pages.Item(PageIndex).FormID <= 30 Or _Pages.Item(PageIndex).FormID = 50 Or _Pages.Item(PageIndex).FormID = 52 Then
            If _Pages.Item(PageIndex).FormID = 50 Or _Pages.Item(PageIndex).FormID = 52 Then
                doCheckFormLock = Not maryFormLock(1)
            Else
                doCheckFormLock = Not maryFormLock(CInt(_Pages.Item(PageIndex).FormID / 2))
            End If

            ' Only element 1 of maryFormLock decides whether to draw, whatever the form ID.
            If maryFormLock(1) = False Then
                Dim myf As Font
                myf = New Font("Courier New", 60, FontStyle.Bold)
                e.DrawString("NOT CERTIFIED", myf, mybrush, 200, 400)
                e.DrawString("NOT CERTIFIED", myf, mybrush, 200, 1200)
                e.DrawString("NOT CERTIFIED", myf, mybrush, 200, 2000)
                ' The replaced text is what PaintPage draws later as header and footer, because
                ' PaintPage reads these properties after calling this method.
                _Pages.Item(PageIndex).PageHeader = "THIS IS NOT A VALID EFAST FORM"
                _Pages.Item(PageIndex).PageFooter = "THIS IS NOT A VALID EFAST FORM"
                myf.Dispose()
            End If

            If DoTrace(TraceLevel.Verbose) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame
                sf = st.GetFrame(0)
                TracePrintCom("Draw watermark.", TraceLevel.Verbose, sf.GetMethod.Name)
            End If
        End If

        ' Returns True whether or not anything was drawn. Only a missing Graphics reports failure.
        Return True

    End Function

    ''' <summary>
    ''' Draws one page. LeftMarginAdjust and TopMarginAdjust shift every field rectangle but not the
    ''' header or footer. Any exception is caught, logged with the image name, and swallowed, so the
    ''' caller never sees the failure.
    ''' </summary>
    Private Sub PaintPage(ByVal theJobNumber As Integer, ByVal PageIndex As Integer, ByRef e As System.Drawing.Graphics, ByVal LeftMarginAdjust As Int16, ByVal TopMarginAdjust As Int16, _
        ByVal isCompression As Boolean)

        Try

            Dim CurrentField As Field
            Dim myFont As Font
            Dim mytopmargin As Single
            Dim myfootertop As Single
            Dim myFormat As StringFormat
            Dim myRectf As RectangleF

            myFormat = New StringFormat()
            Dim myBlackPen As Pen = New Pen(Brushes.Black)

            If DoTrace(TraceLevel.Info) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame
                sf = st.GetFrame(0)
                TracePrintCom("Begin paint page", TraceLevel.Info, sf.GetMethod.Name)
            End If

            ' The copy-only mark is used only when both image saving and the copy-only flag are
            ' on. Otherwise the page gets the NOT CERTIFIED check, which itself depends on
            ' maryFormLock(1).
            If gblnSaveImages And myDoPrintCopyOnlyWaterMark Then
                'NOTE - DrawCopyOnlyWatermark does not even test maryFormLock().
                If DrawCopyOnlyWatermark(e, PageIndex, isCompression) = False Then
                    If DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame
                        sf = st.GetFrame(0)
                        TracePrintCom("Unable to draw COPY ONLY watermark.", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                End If
            Else
                If DrawWatermark(e, PageIndex, isCompression) = False Then
                    If DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame
                        sf = st.GetFrame(0)
                        TracePrintCom("Unable to draw Not Certified watermark.", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                End If
            End If

            ' One StringFormat is shared by all fields. Alignment, Trimming and FormatFlags are
            ' therefore assigned again for each field, so settings from the previous field do not
            ' carry over.
            For Each CurrentField In _Pages.Item(PageIndex).Fields(myEFAST_DS)
                Dim sTemp As String
                ' Empty or Nothing values and FixedData fields are skipped entirely: no format,
                ' font or draw.
                If Len(CurrentField.Value) > 0 And CurrentField.FixedData = False Then

                    ' Numeric fields are right-aligned within their rectangle. Everything else is
                    ' left-aligned.
                    If UCase(CurrentField.FieldType) = "NUMERIC" Then
                        myFormat.Alignment = StringAlignment.Far
                    Else
                        myFormat.Alignment = StringAlignment.Near
                    End If

                    If Me.Pages.Item(PageIndex).FormID = Pages.FormTypes.ScheduleA Then
                        ' On Schedule A, a field whose name contains NAIC and whose leading
                        ' numeric value is zero prints as "00000", right-aligned, instead of going
                        ' through EPFormat. For example, "0" or "0ABC" both give 0.
                        If InStr(UCase(CurrentField.FieldName), "NAIC") > 0 And CDbl(Me.GetVal(CurrentField.Value)) = 0 Then

                            sTemp = "00000"
                            myFormat.Alignment = StringAlignment.Far
                        Else
                            sTemp = EPFormat(CurrentField.Value, CurrentField.DisplayFormat, CurrentField.DisplayLength, CurrentField.FieldLength, myFormat, CurrentField.FieldFormat)

                            If sTemp Is Nothing OrElse sTemp.Length = 0 Then  ''zeros were still printing out
                                If DoTrace(TraceLevel.Warning) Then
                                    Dim st As New StackTrace(True)
                                    Dim sf As StackFrame
                                    sf = st.GetFrame(0)
                                    TracePrintCom("Empty field text.", TraceLevel.Warning, sf.GetMethod.Name)
                                End If
                            End If
                        End If
                    Else
                        If Not (CurrentField Is Nothing) Then
                            ' Field 2295 holds several packed parts. Every other field's value
                            ' goes straight to EPFormat, with an empty string used when the value
                            ' is Nothing.
                            If Not (CurrentField.FieldELFNumber = 2295) Then
                                If Not (CurrentField.Value Is Nothing) Then
                                    sTemp = EPFormat(CurrentField.Value, CurrentField.DisplayFormat, CurrentField.DisplayLength, CurrentField.FieldLength, myFormat, CurrentField.FieldFormat)
                                Else
                                    If DoTrace(TraceLevel.Warning) Then
                                        Dim st As New StackTrace(True)
                                        Dim sf As StackFrame
                                        sf = st.GetFrame(0)
                                        TracePrintCom("No Field text in Draw Page.", TraceLevel.Warning, sf.GetMethod.Name)
                                    End If
                                    sTemp = EPFormat("", CurrentField.DisplayFormat, CurrentField.DisplayLength, CurrentField.FieldLength, myFormat, CurrentField.FieldFormat)
                                End If
                            Else
                                'Mantis 0004746: Use the embedded bit to determine what to display
                                Dim myValue As String = CurrentField.Value
                                Dim s2295Form As String = ""
                                Dim s2295Barcode As String = ""
                                Dim s2295DOLFile As String = ""

                                ' Of the three parts, only s2295Form is formatted and drawn. The
                                ' barcode and file parts are not used on the page.
                                GetSchedBPageEFIN2295Fields(myValue, s2295Form, s2295Barcode, s2295DOLFile)
                                sTemp = EPFormat(s2295Form, CurrentField.DisplayFormat, CurrentField.DisplayLength, CurrentField.FieldLength, myFormat, CurrentField.FieldFormat)
                            End If
                            If sTemp Is Nothing OrElse sTemp.Length = 0 Then
                                If DoTrace(TraceLevel.Warning) Then
                                    Dim st As New StackTrace(True)
                                    Dim sf As StackFrame
                                    sf = st.GetFrame(0)
                                    TracePrintCom("Empty field text.", TraceLevel.Warning, sf.GetMethod.Name)
                                End If
                            End If
                        Else
                            If DoTrace(TraceLevel.Warning) Then
                                Dim st As New StackTrace(True)
                                Dim sf As StackFrame
                                sf = st.GetFrame(0)
                                TracePrintCom("myField is nothing.", TraceLevel.Warning, sf.GetMethod.Name)
                            End If

                            sTemp = ""
                        End If
                    End If

                    FixAmpersand(sTemp)

                    ' A new font is built per field from its own face and size, and disposed once
                    ' that field is drawn.
                    myFont = New Font(CurrentField.FontFace, CurrentField.FontSize)

                    ' The margin adjustments cancel out in width and height, so only the position
                    ' moves. For example, X1=100, X2=400 and LeftMarginAdjust=10 give X=110 and a
                    ' width of 300.
                    myRectf = New RectangleF(CurrentField.X1 + LeftMarginAdjust, CurrentField.Y1 + TopMarginAdjust, CurrentField.X2 + LeftMarginAdjust - (CurrentField.X1 + LeftMarginAdjust), CurrentField.Y2 + TopMarginAdjust - (CurrentField.Y1 + TopMarginAdjust))

                    myFormat.Trimming = StringTrimming.None

                    If CurrentField.DisplayFormat = "WRAP" Then
                        ' NoClip on both paths lets text that overflows the field rectangle still
                        ' be drawn. Only WRAP fields may break onto more lines.
                        myFormat.FormatFlags = StringFormatFlags.NoClip
                    Else
                        myFormat.FormatFlags = CType(StringFormatFlags.NoWrap Or StringFormatFlags.NoClip, StringFormatFlags)
                    End If

                    If sTemp Is Nothing OrElse sTemp.Length = 0 Then
                        If DoTrace(TraceLevel.Warning) Then
                            Dim st As New StackTrace(True)
                            Dim sf As StackFrame
                            sf = st.GetFrame(0)
                            TracePrintCom("sFieldText is nothing or is empty.", TraceLevel.Warning, sf.GetMethod.Name)
                        End If
                    End If

                    If DoTrace(TraceLevel.Verbose) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame
                        sf = st.GetFrame(0)
                        If sTemp Is Nothing Then sTemp = ""
                        TracePrintCom("Drawing field: " & sTemp, TraceLevel.Verbose, sf.GetMethod.Name)
                    End If

                    ' System forms go through the line-by-line routine, which stacks
                    ' CRLF-separated lines itself.
                    If Me.Pages.Item(PageIndex).FormID <> Pages.FormTypes.SystemForms Then
                        e.DrawString(sTemp, myFont, Brushes.Black, myRectf, myFormat)
                    Else
                        Me.DrawstringSystemSystemForm(e, sTemp, myFont, myRectf, myFormat)
                    End If

                    myFont.Dispose()
                End If
            Next

            ''print footer
            myFont = New Font("Courier New", 8)
            Dim mySepPos As Int64
            Dim myfooterbase As Int64
            Dim tmpfooterwidth As Int64
            Dim tmphtlen As Single 'added as required by Mantis 0004234.

            myFormat.Alignment = StringAlignment.Center

            ' A footer containing "::" is split into two lines, drawn in a smaller font. When
            ' PageFooter is Nothing, both elements stay Nothing.
            Dim myfooter(1) As String
            If Not (_Pages.Item(PageIndex).PageFooter Is Nothing) Then
                mySepPos = InStr(_Pages.Item(PageIndex).PageFooter, "::")
                ' mySepPos is 1-based, and a separator at position 1 is not treated as a split.
                ' For "ABC::DEF" (length 8), mySepPos is 4, the left part is 3 characters "ABC",
                ' and the right part is 8-5=3 characters "DEF".
                If mySepPos > 1 Then
                    myfooter(0) = Left(_Pages.Item(PageIndex).PageFooter, CInt(mySepPos - 1))
                    myfooter(1) = Right(_Pages.Item(PageIndex).PageFooter, CInt(Len(_Pages.Item(PageIndex).PageFooter) - (mySepPos + 1)))
                Else
                    myfooter(0) = _Pages.Item(PageIndex).PageFooter
                    myfooter(1) = ""
                End If
            End If

            ' This matches the orientation rule in SetPrintPageSettings. A landscape page gets a
            ' wider band, 3260 instead of 2510, for centering the header and footer.
            If _Pages.Item(PageIndex).FormID = Pages.FormTypes.SystemForms And _Pages.Item(PageIndex).PageNumber = 2 Then
                myIsLandscapeOrientation = True
                tmpfooterwidth = 3260
            Else
                myIsLandscapeOrientation = False
                tmpfooterwidth = 2510
            End If

            ' Saved images and printed pages use different vertical positions.
            ' myfootertop is the footer's Y coordinate.
            If gblnSaveImages Then
                ' Portrait footers sit at 3195 for saved images and 3120 for printing. Landscape
                ' uses 2250 in both cases.
                mytopmargin = 80
                If myIsLandscapeOrientation Then
                    myfootertop = 2250
                Else
                    myfootertop = 3195
                End If
            Else
                mytopmargin = 5
                If myIsLandscapeOrientation Then
                    myfootertop = 2250
                Else
                    myfootertop = 3120
                End If
            End If

            ' The header is drawn centered across the band, using the Center alignment set just
            ' above.
            myFont = New Font("Courier New", 12)
            myRectf = New RectangleF(20, mytopmargin, CInt(tmpfooterwidth), 50)
            e.DrawString(_Pages.Item(PageIndex).PageHeader, myFont, Brushes.Black, myRectf, myFormat)

            ' In VB, Nothing compares equal to "", so a footer with no separator, or a missing
            ' footer, takes this single-line path.
            If myfooter(1) = "" Then
                myFont = New Font("Courier New", 12)
                myRectf = New RectangleF(20, myfootertop, CInt(tmpfooterwidth), 50)
                KilroyTrace("myfooterbase " & myfootertop)
                KilroyTrace("tmpfooterwidth " & tmpfooterwidth)
                KilroyTrace("near or far " & CInt(myFormat.Alignment))
                e.DrawString(myfooter(0), myFont, Brushes.Black, myRectf, myFormat)
            Else
                ' The two-line footer uses 6-point text and starts 6 units higher, so both lines
                ' fit where one 12-point line would go.
                myFont = New Font("Courier New", 6)
                myRectf = New RectangleF(20, myfootertop - 6, CInt(tmpfooterwidth), 50)
                KilroyTrace("myfooterbase " & myfootertop)
                KilroyTrace("tmpfooterwidth " & tmpfooterwidth)
                KilroyTrace("near or far " & CInt(myFormat.Alignment))
                e.DrawString(myfooter(0), myFont, Brushes.Black, myRectf, myFormat)
                tmphtlen = myFont.GetHeight(e)
                ' The second line starts three quarters of a line height below the first, packing
                ' the lines tighter than normal spacing. If GetHeight returned 20, the second line
                ' would sit 15 units lower.
                myRectf = New RectangleF(20, CSng(myfootertop - 6 + tmphtlen * 0.75), CInt(tmpfooterwidth), 50)
                KilroyTrace("myfooterbase " & myfootertop)
                KilroyTrace("tmpfooterwidth " & tmpfooterwidth)
                KilroyTrace("near or far " & CInt(myFormat.Alignment))
                e.DrawString(myfooter(1), myFont, Brushes.Black, myRectf, myFormat)
            End If

            ' The logged name joins the two-digit form ID, the two-digit page index, an underscore
            ' and the four-digit print index. FormID 5, PageIndex 3 and PRINT_PAGEINDEX 12 give
            ' "0503_0012".
            LogThis("Printed Image: " & m_strImageLocation & "\" & Format(_Pages.Item(PageIndex).FormID, "00") & Format(PageIndex, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & " " & Now.ToString)
            myFont.Dispose()

        Catch ex As Exception
            ' The failure entry uses the same image name as the success entry so the two can be
            ' matched in the log.
            LogThis("Failed to print image: " & m_strImageLocation & "\" & Format(_Pages.Item(PageIndex).FormID, "00") & Format(PageIndex, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & " " & ex.Message & " " & Now.ToString)
            If DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame
                sf = st.GetFrame(0)
                TracePrintCom("Failed to paint page: " & ex.Message, TraceLevel.Warning, sf.GetMethod.Name)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Draws the line by line of the data of a field, as the AG has ALL lines for all fields.
    ''' </summary>
    ''' <param name="e">The Graphics where print would be print to.</param>
    ''' <param name="sFieldText">The field data to print.</param>
    ''' <param name="myFont">The font of the data to print.</param>
    ''' <param name="myRectf">The area that needs to be printed.</param>
    ''' <param name="myFormat">The format of the data to print.</param>
    ''' <remarks></remarks>
    Private Sub DrawstringSystemSystemForm(ByVal e As System.Drawing.Graphics, ByVal sFieldText As String, ByVal myFont As Font, ByVal myRectf As RectangleF, ByVal myFormat As StringFormat)

        ' Each missing input is traced and the method returns without drawing. Nothing is thrown
        ' back to PaintPage.
        If myFont Is Nothing Then
            If DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame

                sf = st.GetFrame(0)

                TracePrintCom("Unable to print all lines in system form. No font.", TraceLevel.Warning, sf.GetMethod.Name)
            End If
            Return
        End If

        If e Is Nothing Then
            If DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame

                sf = st.GetFrame(0)

                TracePrintCom("Unable to print all lines in system form. No graphics object.", TraceLevel.Warning, sf.GetMethod.Name)
            End If
            Return
        End If

        If sFieldText Is Nothing Then
            If DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame

                sf = st.GetFrame(0)

                TracePrintCom("Unable to print all lines in system form. No field text.", TraceLevel.Warning, sf.GetMethod.Name)
            End If
            Return
        End If

        If sFieldText.Length = 0 Then
            If DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame

                sf = st.GetFrame(0)

                TracePrintCom("Unable to print all lines in system form. No field text.", TraceLevel.Warning, sf.GetMethod.Name)
            End If
            Return
        End If

        Dim sArray() As String
        ' Only CRLF separates lines. A text with no CRLF gives a one-element array and is drawn as
        ' a single line.
        sArray = Split(sFieldText, vbCrLf)

        If sArray.GetLength(0) = 0 Then
            Return
        End If

        Dim myLineHeight As Single
        ' Lines are spaced at 95 percent of the font's height on this Graphics, slightly tighter
        ' than normal.
        myLineHeight = CSng(0.95 * myFont.GetHeight(e))

        Dim i As Integer
        For i = 0 To sArray.GetLength(0) - 1
            Dim lRectF As RectangleF
            ' Each line keeps the field's full width and height and only moves down. With a font
            ' height of 20, lines start at offsets 0, 19 and 38.
            lRectF = New RectangleF(myRectf.X, myRectf.Y + i * myLineHeight, myRectf.Width, myRectf.Height)

            If Not (sArray(i) Is Nothing) Then
                ' Empty lines are not drawn, but the index still advances, so a blank line leaves
                ' a gap in the stacking.
                If sArray(i).Length > 0 Then
                    e.DrawString(sArray(i), myFont, Brushes.Black, lRectF, myFormat)
                End If
            Else
                If DoTrace(TraceLevel.Warning) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame

                    sf = st.GetFrame(0)

                    TracePrintCom("Unable to print all lines in system form.", TraceLevel.Warning, sf.GetMethod.Name)
                End If
            End If

        Next i

    End Sub

#End Region

#Region "Setting Properties"

    ''' <summary>
    ''' Selects the correct tray(paper ource) to print from.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub SetPrintPageSettings(ByVal sender As Object, ByVal e As System.Drawing.Printing.QueryPageSettingsEventArgs)

        ' The tray comes from the page at PRINT_PAGEINDEX. That index must already point at the
        ' page about to print when this handler runs.
        Dim tmpPrinterTray As String = _Pages.Item(PRINT_PAGEINDEX).PrinterTray

        If myIsUsePageByPagePaperSource = True Then
            For Each currentpapersources As PaperSource In myPD.PrinterSettings.PaperSources
                ' The match ignores case and surrounding spaces. If no source matches, the paper
                ' source is left unchanged.
                If UCase(Trim(tmpPrinterTray)) = UCase(Trim(currentpapersources.SourceName)) Then
                    e.PageSettings.PaperSource = currentpapersources
                    Exit For
                End If
            Next
        Else
            e.PageSettings.PaperSource = myPD.DefaultPageSettings.PaperSource
        End If


        'have to do this here, for selecting the paper source of the separator page, if appropriate.
        For Each currentpapersources As PaperSource In myPD.PrinterSettings.PaperSources
            ' This runs after the per-page choice, so a matching separator-page tray overrides the
            ' page's own tray. The separator tray name is uppercased but not trimmed before it is
            ' compared.
            If myPrintSeparatorPage Then
                If mySeparatorPageTray <> "" Then
                    If UCase(mySeparatorPageTray) = UCase(Trim(currentpapersources.SourceName)) Then
                        e.PageSettings.PaperSource = currentpapersources
                        Exit For
                    End If
                End If
            End If
        Next

        ''have to do this here, for decided landscape/portrait
        If myPrintSeparatorPage Then
            ' While a separator page is printing, its landscape flag wins over the page's own
            ' rule.
            If mySeparatorPageIsLandscape Then
                myIsLandscapeOrientation = True
                e.PageSettings.Landscape = True
            Else
                myIsLandscapeOrientation = False
                e.PageSettings.Landscape = False
            End If
        Else
            ' Only page 2 of a system form prints landscape. This is the same test PaintPage uses
            ' to widen the header and footer.
            If _Pages.Item(PRINT_PAGEINDEX).FormID = Pages.FormTypes.SystemForms Then
                If _Pages.Item(PRINT_PAGEINDEX).PageNumber = 2 Then
                    myIsLandscapeOrientation = True
                    e.PageSettings.Landscape = True
                Else
                    e.PageSettings.Landscape = False
                    myIsLandscapeOrientation = False
                End If
            Else
                e.PageSettings.Landscape = False
                myIsLandscapeOrientation = False
            End If
        End If
    End Sub

#End Region

End Class
