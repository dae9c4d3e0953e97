' Renders form pages and builds the 2D barcode text for them. PaintPage draws a watermark, then
' each non-fixed field's formatted value inside its rectangle, then a centered header and footer.
' PD_PrintImage is the per-page print callback: it can emit a separator page first, then draws the
' page at PRINT_PAGEINDEX and advances that shared counter until the last page.
' PrintImageCompressed walks the same counter without a printer Graphics. GenerateBarcodeString
' turns the barcode fields of a page into CRLF-separated lines ending in Chr(0);
' BuildBarcodeString and GetBarcodeString add the system-info prefix, and BuildBarcodeString also
' pads.
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms
Partial Public NotInheritable Class EFASTPrint2005




    ''' <summary>
    ''' Every exception inside is caught and logged with a name built from the form ID, the page
    ''' index and PRINT_PAGEINDEX, so a failure on one page does not propagate to the caller.
    ''' </summary>
    Private Function PaintPage(ByVal theJobNumber As Integer, ByVal PageIndex As Integer, ByRef e As System.Drawing.Graphics _
            , ByVal LeftMarginAdjust As Short, ByVal TopMarginAdjust As Short)
        Try
            
            Dim theField As Field
            Dim strTextToDraw As String
            Dim theFont As Font
            Dim theFontAlign As StringFormat
            Dim thePen As Pen
            Dim theRectF As RectangleF

            theFontAlign = New StringFormat
            thePen = New Pen(Brushes.Black)

            
            ' A failed watermark only trips a debug assertion; the fields are still drawn on top.
            If (DrawWatermark(e, PageIndex) = False) Then
                System.Diagnostics.Debug.Assert(False)
            End If
            

            ' Only fields with a non-empty value that are not marked FixedData are drawn.
            For Each theField In _Pages(PageIndex).Fields(myEFAST_DS)
                If theField.Value.Length > 0 And theField.FixedData = False Then

                    ' theFontAlign is one object reused for every field, so its Alignment is set
                    ' afresh each time; it is also handed to EPFormat below.
                    If UCase(theField.FieldType) = "NUMERIC" = True Then
                        theFontAlign.Alignment = StringAlignment.Far
                    Else
                        theFontAlign.Alignment = StringAlignment.Near
                    End If


                    ' On Schedule A, an NAIC field whose value is zero is drawn as "00000" and
                    ' right-aligned instead of being formatted.
                    If Me.Pages(PageIndex).FormID = FormTypes.ScheduleA Then
                        If InStr(UCase(theField.FieldName), "NAIC") > 0 And GetVal(theField.Value) = 0 Then
                            strTextToDraw = "00000"
                            theFontAlign.Alignment = StringAlignment.Far
                        Else
                            strTextToDraw = EPFormat(theField.Value, _
                                    theField.DisplayFormat, theField.DisplayLength, theField.FieldLength, theFontAlign, theField.FieldFormat)
                        End If

                    Else
                        If Not theField Is Nothing Then

                            ' For ELF field 2295, only the form number part that
                            ' GetSchedBPageEFIN2295Fields extracts from the value is drawn.
                            If theField.FieldELFNumber <> "2295" Then
                                If Not theField.Value Is Nothing Then
                                    strTextToDraw = EPFormat(theField.Value, _
                                        theField.DisplayFormat, theField.DisplayLength, theField.FieldLength, theFontAlign, theField.FieldFormat)
                                Else
                                    System.Diagnostics.Debug.Assert(False)
                                    strTextToDraw = EPFormat("", _
                                        theField.DisplayFormat, theField.DisplayLength, theField.FieldLength, theFontAlign, theField.FieldFormat)
                                End If


                            Else
                                Dim str2295DOLData As String
                                Dim str2295Barcode As String
                                Dim str2295FormNumber As String
                                Dim strELFValue As String

                                strELFValue = theField.Value
                                ' The same helper is used in GenerateBarcodeString, which takes
                                ' the barcode part of the value instead of the form number part.
                                GetSchedBPageEFIN2295Fields(strELFValue, str2295FormNumber, str2295Barcode, str2295DOLData)
                                strTextToDraw = EPFormat(str2295FormNumber, _
                                        theField.DisplayFormat, theField.DisplayLength, theField.FieldLength, theFontAlign, theField.FieldFormat)
                            End If

                        Else
                            strTextToDraw = ""
                            System.Diagnostics.Debug.Assert(False)
                        End If
                    End If

                    FixAmpersand(strTextToDraw)
                    ' A new Font is made per field from the field's face and size and disposed
                    ' right after drawing.
                    theFont = New Font(theField.FontFace, theField.FontSize)
                    ' The margin adjustments cancel out in width and height, so only the origin
                    ' moves; e.g. X1=100, X2=400, LeftMarginAdjust=10 gives X=110 and width 300.
                    theRectF = New RectangleF(theField.X1 + LeftMarginAdjust, theField.Y1 + TopMarginAdjust, theField.X2 + LeftMarginAdjust - (theField.X1 + LeftMarginAdjust), theField.Y2 + TopMarginAdjust - (theField.Y1 + TopMarginAdjust))
                    theFontAlign.Trimming = StringTrimming.None
                    ' WRAP fields may wrap inside the rectangle; all others stay on one line.
                    ' NoClip is set in both cases, so text can run past the rectangle.
                    If theField.DisplayFormat = "WRAP" Then
                        theFontAlign.FormatFlags = StringFormatFlags.NoClip
                    Else
                        theFontAlign.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
                    End If
                    e.DrawString(strTextToDraw, theFont, Brushes.Black, theRectF, theFontAlign)
                    theFont.Dispose()
                End If
            Next
            ' Header and footer share one Courier New 12 font, centered over a 2510-unit-wide band
            ' starting at x=20; the margin adjustments are not applied to them.
            theFont = New Font("Courier New", 12)
            theFontAlign.Alignment = StringAlignment.Center

            ' When images are being saved, header and footer both sit 75 units lower (80 and 3195)
            ' than in the other case (5 and 3120).
            If gblnSaveImages = True Then
                theRectF = New RectangleF(20, 80, 2510, 50)
                e.DrawString(_Pages(PageIndex).PageHeader, theFont, Brushes.Black, theRectF, theFontAlign)

                theRectF = New RectangleF(20, 3195, 2510, 50)
                e.DrawString(_Pages(PageIndex).PageFooter, theFont, Brushes.Black, theRectF, theFontAlign)
            Else
                theRectF = New RectangleF(20, 5, 2510, 50)
                e.DrawString(_Pages(PageIndex).PageHeader, theFont, Brushes.Black, theRectF, theFontAlign)

                theRectF = New RectangleF(20, 3120, 2510, 50)
                e.DrawString(_Pages(PageIndex).PageFooter, theFont, Brushes.Black, theRectF, theFontAlign)
            End If
            theFont.Dispose()
            thePen.Dispose()
            theFontAlign.Dispose()


            ' Example: FormID 5, PageIndex 3 and PRINT_PAGEINDEX 12 produce the name part
            ' "0503_0012".
            LogThis("Printed Image: " & m_strImageLocation & "\" & Format(_Pages(PageIndex).FormID, "00") & Format(PageIndex, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & " " & Now.ToString)
        Catch ex As Exception
            LogThis("Failed to print image: " & m_strImageLocation & "\" & Format(_Pages(PageIndex).FormID, "00") & Format(PageIndex, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & " " & ex.Message & " " & Now.ToString)
        End Try
    End Function
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Sub PD_PrintImage(ByVal Sender As Object, ByVal e As PrintPageEventArgs)
        ' When the flag is set, this call prints only the separator. Clearing the flag and forcing
        ' HasMorePages makes the next call print the real page. PRINT_PAGEINDEX is not advanced,
        ' so PagePrinted fires twice with the same index.
        If myPrintSeparatorPage = True Then
            PrintSeparator(Sender, e)
            myPrintSeparatorPage = False
            e.HasMorePages = True
            RaiseEvent PagePrinted(PRINT_PAGEINDEX)

        Else
            System.Diagnostics.Debug.Write("Start=" & Now & vbCrLf)

            ' Lets the UI process pending messages between pages.
            Application.DoEvents()
            ' The page at PRINT_PAGEINDEX is drawn onto the printer Graphics; this handler only
            ' advances the index and starts from whatever value it holds at the first call.
            DrawPage(myPrintJobNumber, myCompressImage, PRINT_PAGEINDEX, True, _
                    False, e.Graphics)

            ' With three pages (indices 0 to 2), HasMorePages turns False after index 2 is drawn.
            If PRINT_PAGEINDEX = _Pages.Count - 1 Then
                e.HasMorePages = False
            Else
                e.HasMorePages = True
            End If
            System.Diagnostics.Debug.Write("End=" & Now & vbCrLf)
            RaiseEvent PagePrinted(PRINT_PAGEINDEX)
            ' The index is advanced after the event, so handlers see the page that was just
            ' printed.
            PRINT_PAGEINDEX = PRINT_PAGEINDEX + 1
        End If
    End Sub

    Private Function PrintImageCompressed() As Boolean
        ' Only meant for compressed-image mode; no Graphics is passed to DrawPage here.
        System.Diagnostics.Debug.Assert(myCompressImage)

        Do
            Application.DoEvents()

            
            If DrawPage(myPrintJobNumber, myCompressImage, PRINT_PAGEINDEX, True, _
                    False, Nothing) = False Then
                ' On failure the index is left on the page that failed.
                Return False

            End If
            If PRINT_PAGEINDEX = _Pages.Count - 1 Then
                ' On the last page, the function returns before PagePrinted is raised and before
                ' the index advances, so PRINT_PAGEINDEX ends at Count - 1.
                Return True
            End If
            System.Diagnostics.Debug.Write("End=" & Now & vbCrLf)


            RaiseEvent PagePrinted(PRINT_PAGEINDEX)
            PRINT_PAGEINDEX = PRINT_PAGEINDEX + 1

        Loop

    End Function


    ''' <summary>
    ''' Walks the page's fields in order and uses only those with InBarcode set. Names ending in
    ''' digits are grouped onto one line while their stem matches; names ending in IND give one line
    ''' each; all others give one line with their value.
    ''' </summary>
    Private Function GenerateBarcodeString(ByVal PageIndex As Integer) As String
        Dim strBarcode As String
        Dim strSeparator As String
        Dim strTempValue As String
        Dim strPrevFldName As String
        Dim strELFValue As String
        Dim str2295FormNumber As String
        Dim str2295Barcode As String
        Dim str2295DOLData As String
        Dim myPage As Page

        strBarcode = ""
        strSeparator = ""
        strPrevFldName = ""

        myPage = _Pages(PageIndex)


        LogThis("Build 2D barcode data")

        For i As Integer = 0 To myPage.Fields(myEFAST_DS).Count - 1


            LogThis("For Field - " & myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName)


            If myPage.Fields(myEFAST_DS).ItemByIndex(i).InBarcode = True Then


                ' strPrevFldName holds the first name of the open group, not the last one, so
                ' every comparison below is against the group's first field.
                If IsNumeric(Strings.Right(myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 1)) Or IsNumeric(Strings.Right(myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 2)) Then
                    If strPrevFldName <> "" Then
                        If IsNumeric(Strings.Right(myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 2)) Then
                            ' For a two-digit suffix, the current stem is matched against the
                            ' previous name less two or less one characters. For example, "AMT9"
                            ' then "AMT10" stay together because both give "AMT", while "BAL10"
                            ' after "AMT9" closes the line.
                            If Not (Strings.Left(myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, Strings.Len(myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName) - 2) = Strings.Left(strPrevFldName, Strings.Len(strPrevFldName) - 2)) And Not (Strings.Left(myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, Strings.Len(myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName) - 2) = Strings.Left(strPrevFldName, Strings.Len(strPrevFldName) - 1)) Then
                                ' RTrim removes the trailing space left by a space-separated group
                                ' before the line is closed.
                                strBarcode = RTrim(strBarcode) & vbCrLf
                                strPrevFldName = ""
                            End If
                        ElseIf Strings.Left(myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, Strings.Len(myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName) - 1) <> Strings.Left(strPrevFldName, Strings.Len(strPrevFldName) - 1) Then
                            strBarcode = RTrim(strBarcode) & vbCrLf
                            strPrevFldName = ""
                        End If
                    End If

                    If strPrevFldName = "" Then
                        ' A group whose first field ends in "0" joins its values with spaces. Any
                        ' other group is treated as a set of check boxes with no separator.
                        If Strings.Right(myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 1) = "0" Then strSeparator = " " Else strSeparator = ""
                        strPrevFldName = myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName


                    End If
                    ' In a check-box group, a checked box ("1" or "X") contributes its
                    ' FieldFormat, or else the last character of its name. With "TYPE1" to
                    ' "TYPE3", TYPE2 checked and no FieldFormat, the line gets "2".
                    If strSeparator = "" Then
                        If myPage.Fields(myEFAST_DS).ItemByIndex(i).Value = "1" Or UCase(myPage.Fields(myEFAST_DS).ItemByIndex(i).Value) = "X" Then
                            If myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldFormat <> "" Then
                                strBarcode = strBarcode & myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldFormat & strSeparator
                            Else
                                strBarcode = strBarcode & Strings.Right(myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 1)

                            End If
                        Else

                            ' Only values other than "1" or "X" reach this point. A field whose
                            ' DisplayFormat is not "X" adds its raw value; an unchecked X box adds
                            ' nothing.
                            If myPage.Fields(myEFAST_DS).ItemByIndex(i).Value <> "" And _
                                    ((myPage.Fields(myEFAST_DS).ItemByIndex(i).Value = "1" Or UCase(myPage.Fields(myEFAST_DS).ItemByIndex(i).Value) = "X") And myPage.Fields(myEFAST_DS).ItemByIndex(i).DisplayFormat = "X") Then
                                strBarcode = strBarcode & Strings.Right(myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 1)

                            ElseIf myPage.Fields(myEFAST_DS).ItemByIndex(i).DisplayFormat <> "X" Then
                                strBarcode = strBarcode & myPage.Fields(myEFAST_DS).ItemByIndex(i).Value

                            End If


                            ' The last field on the page closes the line itself.
                            If i = myPage.Fields(myEFAST_DS).Count - 1 Then
                                strBarcode = strBarcode & vbCrLf
                            End If
                        End If

                    Else

                        ' An "MM" field and the two fields after it form one date line: the third
                        ' value as four digits, then this value and the next as two digits each.
                        ' For example, "3", "7", "2004" give "20040307". Two more fields must
                        ' follow, and non-empty values must convert with CInt.
                        If myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldFormat = "MM" Then
                            strTempValue = ""
                            If myPage.Fields(myEFAST_DS).ItemByIndex(i).Value <> "" Then
                                strTempValue = Format(CInt(myPage.Fields(myEFAST_DS).ItemByIndex(i).Value), "00")
                            End If
                            If myPage.Fields(myEFAST_DS).ItemByIndex(i + 1).Value <> "" Then
                                strTempValue = strTempValue & Format(CInt(myPage.Fields(myEFAST_DS).ItemByIndex(i + 1).Value), "00")
                            End If
                            If myPage.Fields(myEFAST_DS).ItemByIndex(i + 2).Value <> "" Then
                                strTempValue = Format(CInt(myPage.Fields(myEFAST_DS).ItemByIndex(i + 2).Value), "0000") & strTempValue
                            End If

                            If strTempValue <> "" Then
                                strBarcode = strBarcode & strTempValue & vbCrLf
                            Else
                                strBarcode = strBarcode & vbCrLf

                            End If

                            ' Moving the loop variable on skips the two fields already used for
                            ' the date, whether or not they are InBarcode. The group is then
                            ' reset.
                            i = i + 2
                            strPrevFldName = ""
                            strSeparator = ""
                        Else
                            ' Other fields in a space-separated group add their value followed by
                            ' one space.
                            strBarcode = strBarcode & myPage.Fields(myEFAST_DS).ItemByIndex(i).Value & strSeparator


                        End If
                    End If


                ElseIf Right(myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 3) = "IND" Then 'IND field
                    ' An IND field first closes any open group line.
                    If strPrevFldName <> "" Then
                        strBarcode = strBarcode & vbCrLf
                        strPrevFldName = ""
                    End If
                    ' An X indicator writes "1" when checked and an empty line otherwise.
                    If myPage.Fields(myEFAST_DS).ItemByIndex(i).DisplayFormat = "X" Then
                        If myPage.Fields(myEFAST_DS).ItemByIndex(i).Value = "1" Or UCase(myPage.Fields(myEFAST_DS).ItemByIndex(i).Value) = "X" Then
                            strBarcode = strBarcode & "1" & vbCrLf
                        Else
                            strBarcode = strBarcode & vbCrLf
                        End If
                    ElseIf UCase(myPage.Fields(myEFAST_DS).ItemByIndex(i).DisplayFormat) = "Y/N" Then

                        strTempValue = myPage.Fields(myEFAST_DS).ItemByIndex(i).Value

                        ' The comparison is case-sensitive: "Y" or "1" writes 1, "N" or "2" writes
                        ' 2, and anything else, including "y", writes an empty line.
                        If strTempValue = "Y" Then
                            strBarcode = strBarcode & "1" & vbCrLf
                        ElseIf strTempValue = "1" Then
                            strBarcode = strBarcode & myPage.Fields(myEFAST_DS).ItemByIndex(i).Value & vbCrLf

                        ElseIf strTempValue = "N" Then
                            strBarcode = strBarcode & "2" & vbCrLf
                        ElseIf strTempValue = "2" Then
                            strBarcode = strBarcode & myPage.Fields(myEFAST_DS).ItemByIndex(i).Value & vbCrLf
                        Else
                            strBarcode = strBarcode & vbCrLf
                        End If

                    Else
                        ' Other indicators emit their value only when DisplayFormat is empty or
                        ' contains the value, ignoring case. With DisplayFormat "ABC", the value
                        ' "b" is written.
                        If (myPage.Fields(myEFAST_DS).ItemByIndex(i).DisplayFormat = "" Or InStr(UCase(myPage.Fields(myEFAST_DS).ItemByIndex(i).DisplayFormat), UCase(myPage.Fields(myEFAST_DS).ItemByIndex(i).Value)) > 0) _
                                And myPage.Fields(myEFAST_DS).ItemByIndex(i).Value <> "" Then
                            strBarcode = strBarcode & myPage.Fields(myEFAST_DS).ItemByIndex(i).Value & vbCrLf
                        Else
                            strBarcode = strBarcode & vbCrLf
                        End If
                    End If
                Else
                    If strPrevFldName <> "" Then
                        ' A plain field closes an open group line only when the remembered name
                        ' ends in a digit.
                        If IsNumeric(Right(strPrevFldName, 1)) Then
                            strBarcode = strBarcode & vbCrLf
                            strPrevFldName = ""
                        End If
                    End If


                    If Not myPage Is Nothing Then
                        If myPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber <> "2295" Then

                            strBarcode = strBarcode & myPage.Fields(myEFAST_DS).ItemByIndex(i).Value & vbCrLf
                        Else
                            strELFValue = myPage.Fields(myEFAST_DS).ItemByIndex(i).Value
                            ' For ELF field 2295, only the barcode part extracted from the value
                            ' goes into the line.
                            GetSchedBPageEFIN2295Fields(strELFValue, str2295FormNumber, str2295Barcode, str2295DOLData)
                            strBarcode = strBarcode & str2295Barcode & vbCrLf
                        End If

                    Else
                        strBarcode = strBarcode & myPage.Fields(myEFAST_DS).ItemByIndex(i).Value & vbCrLf
                    End If


                End If


            End If

        Next
        myPage = Nothing
        LogThis("Done with 2D")

        ' Guarantees the text ends in CRLF after trimming trailing spaces, then a Chr(0)
        ' terminator is appended.
        If Strings.Right(strBarcode, 2) <> vbCrLf Then
            strBarcode = RTrim(strBarcode) & vbCrLf
        End If

        strBarcode = strBarcode & Chr(0)

        Return strBarcode
    End Function

    Private Function BuildBarcodeString(ByVal PageIndex As Integer) As String
        Dim strBarcode As String
        System.Diagnostics.Debug.Write("Start BarcodeString = " & Format(Now, "HH:mm:ss:ff") & vbCrLf)

        strBarcode = GenerateBarcodeString(PageIndex)

        System.Diagnostics.Debug.Write("End BarcodeString = " & Format(Now, "HH:mm:ss:ff") & vbCrLf)


        ' The system info is prepended only while the total stays under 1325 characters. For
        ' example, 1200 + 100 = 1300 keeps it; above the limit it is replaced by four empty lines.
        If (Strings.Len(strBarcode) + Strings.Len(m_strSysInfo)) < 1325 Then
            strBarcode = m_strSysInfo & strBarcode
        Else
            strBarcode = vbCrLf & vbCrLf & vbCrLf & vbCrLf & strBarcode
        End If

        ' Strings shorter than 1000 characters are padded with spaces after the Chr(0); a
        ' 640-character string gains 360 spaces.
        If Strings.Len(strBarcode) < 1000 Then
            strBarcode = strBarcode & Strings.Space(1000 - Strings.Len(strBarcode))
        End If
        Return strBarcode

    End Function

    ''' <summary>
    ''' Unlike BuildBarcodeString, the system info is always prepended here, with no length limit
    ''' and no padding.
    ''' </summary>
    Public Function GetBarcodeString(ByVal PageIndex As Integer) As String

        Dim strBarcode As String

        strBarcode = GenerateBarcodeString(PageIndex)
        strBarcode = m_strSysInfo & strBarcode

        Return strBarcode
    End Function
    ''' <summary>
    ''' The incoming argument values are ignored. All three are overwritten from the page at
    ''' PRINT_PAGEINDEX, even when no bitmap is returned.
    ''' </summary>
    Private Function GetPreLoadedFormImage(ByRef iFormID As Integer, ByRef iPageNum As Integer, ByRef iIndex As Integer) As Bitmap
        iFormID = _Pages(PRINT_PAGEINDEX).FormID
        iPageNum = _Pages(PRINT_PAGEINDEX).PageNumber
        iIndex = _Pages(PRINT_PAGEINDEX).TemplateIndex
        ' Only form IDs below 32 have a bitmap, looked up by name; form 5 page 2 gives "F5P2".
        ' Other forms return Nothing.
        If iFormID < 32 Then
            Return GetBitmap("F" & iFormID.ToString & "P" & iPageNum.ToString)
        End If
        Return Nothing
    End Function
    Private Function GetTalBarErrString(ByVal ErrCode As Integer) As String
        ' Maps each known barcode error code to its enum name for logging. Any other code trips a
        ' debug assertion and returns a generic message.
        Select Case ErrCode
            Case eTalBarErrCode.TALErr_UnknownError
                Return "TALErr_UnknownError"
            Case eTalBarErrCode.TALErr_InvalidMsgLen
                Return "TALErr_InvalidMsgLen"
            Case eTalBarErrCode.TALErr_InvalidCommentLen
                Return "TALErr_InvalidCommentLen"
            Case eTalBarErrCode.TALErr_InvalidSupplement
                Return "TALErr_InvalidSupplement"
            Case eTalBarErrCode.TALErr_InvalidSupplementLen
                Return "TALErr_InvalidSupplementLen"
            Case eTalBarErrCode.TALErr_InvalidBarWidth
                Return "TALErr_InvalidBarWidth"
            Case eTalBarErrCode.TALErr_InvalidBarWidthReduction
                Return "TALErr_InvalidBarWidthReduction"
            Case eTalBarErrCode.TALErr_InvalidHeight
                Return "TALErr_InvalidHeight"
            Case eTalBarErrCode.TALErr_InvalidColor
                Return "TALErr_InvalidColor"
            Case eTalBarErrCode.TALErr_InvalidOrientation
                Return "TALErr_InvalidOrientation"
            Case eTalBarErrCode.TALErr_InvalidNarrowToWideRatio
                Return "TALErr_InvalidNarrowToWideRatio"
            Case eTalBarErrCode.TALErr_InvalidFontSize
                Return "TALErr_InvalidFontSize"
            Case eTalBarErrCode.TALErr_BarCodeTooLarge
                Return "TALErr_BarCodeTooLarge"
            Case eTalBarErrCode.TALErr_InvalidPrinterResolution
                Return "TALErr_InvalidPrinterResolution"
            Case eTalBarErrCode.TALErr_MissingFileName
                Return "TALErr_MissingFileName"
            Case eTalBarErrCode.TALErr_UnableToCreateMetafile
                Return "TALErr_UnableToCreateMetafile"
            Case eTalBarErrCode.TALErr_InvalidDeviceContext
                Return "TALErr_InvalidDeviceContext"
            Case eTalBarErrCode.TALErr_InvalidOutputOption
                Return "TALErr_InvalidOutputOption"
            Case Else
                System.Diagnostics.Debug.Assert(False)
                Return "Unknown BarCode Error"
        End Select
    End Function

End Class
