' Prints filing pages and builds the text carried in each page's 2D barcode. Pages can print two
' ways: PD_PrintImage runs once per PrintPage event, while PrintImageCompressed loops over the
' pages itself and hands each one to DrawPage without a Graphics. Both paths share the
' PRINT_PAGEINDEX cursor and the myPrintSeparatorPage flag, and they print a separator page before
' the first filing page when that flag is set. GenerateBarcodeString turns the InBarcode fields of
' one page into newline-separated text. BuildBarcodeString and GetBarcodeString add m_strSysInfo
' in front of that text, and BuildBarcodeString also applies a length limit and padding.
Imports System.Drawing
Imports System.Windows.Forms

Partial Public NotInheritable Class EFASTPrint2008
    Implements IDisposable

#Region "      Public  Variables       "


#End Region

#Region "      Private Methods         "

    'Previous Method
    Private Sub PD_PrintImage(ByVal Sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        ' When the separator flag is set, this event prints only the separator. It clears the flag
        ' and asks for one more page, so the next event prints the page at PRINT_PAGEINDEX, which
        ' this branch does not advance.
        If myPrintSeparatorPage Then
            If myIsTextPlacedInPoints Then
                ' The separator drawn on a bitmap, as for compressed printing.
                Dim aSeparatorBitmap As New Bitmap(2550, 3300)
                aSeparatorBitmap.SetResolution(300, 300)
                DrawSeparatorPageOnBitmap(aSeparatorBitmap)
                ' GraphicsUnit.Document is 1/300 inch, the same as the bitmap's resolution.
                e.Graphics.PageUnit = GraphicsUnit.Document
                e.Graphics.DrawImage(aSeparatorBitmap, 0, 0)
                aSeparatorBitmap.Dispose()
            Else
                PrintSeparator(Sender, e)
            End If
            myPrintSeparatorPage = False
            e.HasMorePages = True
            RaiseEvent PagePrinted(PRINT_PAGEINDEX)
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Printed page  =" & CStr(PRINT_PAGEINDEX), TraceLevel.Verbose, sf.GetMethod.Name)
            End If
        Else
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Start Print Page =" & CStr(Now), TraceLevel.Verbose, sf.GetMethod.Name)
            End If

            ' Lets the UI handle pending messages before each page is drawn.
            Application.DoEvents()
            DrawPage(myPrintJobNumber, myCompressImage, PRINT_PAGEINDEX, True, False, e.Graphics)

            ' On the last page the job stops here. No PagePrinted event is raised for it and the
            ' index stays on that page. Example: with 3 pages, the events for indexes 0 and 1
            ' raise PagePrinted and advance the index, and the event for index 2 ends the job.
            If PRINT_PAGEINDEX = (_Pages.Count() - 1) Then
                e.HasMorePages = False
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("No more pages to print in this filing.", TraceLevel.Verbose, sf.GetMethod.Name)
                End If
            Else
                e.HasMorePages = True
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("Printed page = " & CStr(PRINT_PAGEINDEX) & " at " & CStr(Now) & vbCrLf, _
                            TraceLevel.Verbose, sf.GetMethod.Name)
                End If
                RaiseEvent PagePrinted(PRINT_PAGEINDEX)
                PRINT_PAGEINDEX = PRINT_PAGEINDEX + 1
            End If

        End If

    End Sub

    ''' <summary>
    ''' Prints the separator, if the flag is set, and then every page from PRINT_PAGEINDEX onward,
    ''' all without a PrintPage event. It returns False as soon as DrawPage fails and True once the
    ''' last page is drawn.
    ''' </summary>
    Private Function PrintImageCompressed() As Boolean
        If myPrintSeparatorPage Then
            ' The bitmap is filled white before the separator is drawn, because
            ' RLECompressImageAndPrint compresses every pixel of it.
            Dim myBitmap As System.Drawing.Bitmap = New Bitmap(2550, 3300)
            myBitmap.SetResolution(300, 300)
            Dim r As System.Drawing.Rectangle = _
                                    New Rectangle(0, 0, 2550, 3300)
            Dim myGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(myBitmap)
            myGraphics.FillRectangle(Brushes.White, r)
            myGraphics.Dispose()

            DrawSeparatorPageOnBitmap(myBitmap)

            RLECompressImageAndPrint(myBitmap, myPrintJobNumber)
            myBitmap.Dispose()
        End If
        Do While True
            Application.DoEvents()
            ' Unlike the PD_PrintImage path, this passes Nothing for the Graphics, so DrawPage has
            ' to produce the output itself.
            If Not DrawPage(myPrintJobNumber, myCompressImage, PRINT_PAGEINDEX, True, False, Nothing) Then
                If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("Unable to print compressed filing page.", TraceLevel.Warning, sf.GetMethod.Name)
                End If
                PrintImageCompressed = False
                Exit Function
            End If

            ' The last page ends the loop without a PagePrinted event, the same as in
            ' PD_PrintImage.
            If (PRINT_PAGEINDEX) = (_Pages.Count - 1) Then
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("Finished printing filing using compression.", TraceLevel.Verbose, sf.GetMethod.Name)
                End If
                PrintImageCompressed = True
                Exit Function
            Else
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("Finished printing page = " & CStr(PRINT_PAGEINDEX) & " using compression.", _
                        TraceLevel.Verbose, sf.GetMethod.Name)
                End If
                RaiseEvent PagePrinted(PRINT_PAGEINDEX)
                PRINT_PAGEINDEX = PRINT_PAGEINDEX + 1
            End If
        Loop
    End Function

    'FR 01935 - build barcode string
    Private Function GenerateBarcodeString(ByVal PageIndex As Integer) As String

        Dim strString As String = ""
        Dim iCount As Integer
        Dim strTemp As String
        ' Holds the name of the field that opened the current group. It is set only when it is
        ' empty, so each later field is compared with the group's first field and not with the
        ' field just before it.
        Dim strPreviousField As String = ""
        ' Holds a space for groups whose first field name ends in "0", and is empty for groups
        ' that append bare values or checkbox digits.
        Dim strDelimiter As String = ""
        Dim oPage As Page

        oPage = _Pages(PageIndex)
        LogThis("Build 2D barcode data")

        For iCount = 0 To oPage.Fields(myEFAST_DS).Count - 1
            LogThis("For Field - " & oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldName)
            If oPage.Fields(myEFAST_DS).ItemByIndex(iCount).InBarcode Then
                If IsNumeric(Right(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldName, 1)) _
                    Or IsNumeric(Right(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldName, 2)) Then

                    ' A field belongs to the open group when its name, minus the trailing digits,
                    ' matches the first field's name minus one or two characters. Example: the
                    ' group opens with "ABC9" and the next field is "ABC10". Left("ABC10",3) =
                    ' "ABC" equals Left("ABC9",3), so both fields stay on one line.
                    If strPreviousField <> "" Then
                        If IsNumeric(Right(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldName, 2)) Then
                            If (Left(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldName, Len(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldName) - 2) <> Left(strPreviousField, Len(strPreviousField) - 2)) _
                                And (Left(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldName, Len(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldName) - 2) <> Left(strPreviousField, Len(strPreviousField) - 1)) Then
                                ' RTrim removes the space left after the last value of a
                                ' space-delimited group before its line is closed.
                                strString = RTrim(strString) & vbNewLine
                                strPreviousField = ""
                            End If
                        Else
                            If Left(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldName, Len(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldName) - 1) <> Left(strPreviousField, Len(strPreviousField) - 1) Then
                                strString = RTrim(strString) & vbNewLine
                                strPreviousField = ""
                            End If
                        End If
                    End If

                    If strPreviousField = "" Then
                        If Right(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldName, 1) = "0" Then
                            strDelimiter = " "
                        Else
                            strDelimiter = ""
                        End If
                        strPreviousField = oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldName
                    End If

                    ' With no delimiter, a checked field ("1" or "X" in any case) adds its
                    ' FieldFormat, or if that is empty, the last digit of its name. Example: in a
                    ' group ABC1..ABC4 where only ABC1 and ABC3 are checked, the line reads "13".
                    If strDelimiter = "" Then
                        If oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value = "1" Or UCase(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value) = "X" Then
                            If oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldFormat <> "" Then
                                strString = strString & oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldFormat & strDelimiter
                            Else
                                strString = strString & Right(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldName, 1)
                            End If
                        Else
                            ' An unchecked field with DisplayFormat "X" adds nothing. A field with
                            ' any other DisplayFormat adds its value, formatted the same way as in
                            ' the other branches.
                            If oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value <> "" Then
                                If (oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value = "1" _
                                        Or UCase(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value) = "X") _
                                        And oPage.Fields(myEFAST_DS).ItemByIndex(iCount).DisplayFormat = "X" Then
                                    strString = strString & Right(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldName, 1)
                                ElseIf oPage.Fields(myEFAST_DS).ItemByIndex(iCount).DisplayFormat <> "X" Then
                                    If oPage.Fields(myEFAST_DS).ItemByIndex(iCount).DisplayFormat = "0##" Then
                                        strTemp = Trim(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value)
                                    ElseIf oPage.Fields(myEFAST_DS).ItemByIndex(iCount).DisplayFormat = "0#-#######" Then
                                        strTemp = Trim(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value)
                                        If UCase(strTemp) = "APPLIED FOR" Then
                                            strTemp = ""
                                        End If
                                    Else
                                        strTemp = oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value
                                    End If
                                    strString = strString & strTemp
                                End If
                            End If
                            ' The last field of the page closes its line here because no later
                            ' field will trigger the group break.
                            If iCount = oPage.Fields(myEFAST_DS).Count - 1 Then
                                strString = strString & vbNewLine
                            End If
                        End If
                    Else
                        ' A field with FieldFormat "MM" consumes itself and the next two fields as
                        ' one value: the third field as four digits, then the first and second
                        ' fields as two digits each. Example: values "3", "7" and "12" give "0012"
                        ' & "03" & "07" = "00120307". An empty part is left out, and a fully empty
                        ' result still writes an empty line.
                        If oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldFormat = "MM" Then
                            strTemp = ""
                            If oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value <> "" Then
                                strTemp = Format(CInt(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value), "00")
                            End If
                            If oPage.Fields(myEFAST_DS).ItemByIndex(iCount + 1).Value <> "" Then
                                strTemp = strTemp & Format(CInt(oPage.Fields(myEFAST_DS).ItemByIndex(iCount + 1).Value), "00")
                            End If
                            If oPage.Fields(myEFAST_DS).ItemByIndex(iCount + 2).Value <> "" Then
                                strTemp = Format(CInt(oPage.Fields(myEFAST_DS).ItemByIndex(iCount + 2).Value), "0000") & strTemp
                            End If
                            If strTemp <> "" Then
                                strString = strString & strTemp & vbNewLine
                            Else
                                strString = strString & vbNewLine
                            End If
                            ' Moving the loop counter past the two fields already consumed keeps
                            ' them from being written a second time. Clearing the group lets the
                            ' next numbered field open a new one.
                            iCount = iCount + 2
                            strPreviousField = ""
                            strDelimiter = ""
                        Else
                            ' DisplayFormat "0##" and "0#-#######" values are trimmed. For
                            ' "0#-#######", the text "APPLIED FOR" in any case becomes empty. Any
                            ' other format writes the raw value.
                            If oPage.Fields(myEFAST_DS).ItemByIndex(iCount).DisplayFormat = "0##" Then
                                strTemp = Trim(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value)
                            ElseIf oPage.Fields(myEFAST_DS).ItemByIndex(iCount).DisplayFormat = "0#-#######" Then
                                strTemp = Trim(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value)
                                If UCase(strTemp) = "APPLIED FOR" Then
                                    strTemp = ""
                                End If
                            Else
                                strTemp = oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value
                            End If
                            strString = strString & strTemp & strDelimiter
                        End If
                    End If
                ElseIf Right(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldName, 3) = "IND" Then
                    ' An IND field closes any open group and always writes exactly one line, which
                    ' may be empty.
                    If strPreviousField <> "" Then
                        strString = strString & vbNewLine
                        strPreviousField = ""
                    End If
                    If oPage.Fields(myEFAST_DS).ItemByIndex(iCount).DisplayFormat = "X" Then
                        If oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value = "1" Or UCase(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value) = "X" Then
                            strString = strString & "1" & vbNewLine
                        Else
                            strString = strString & vbNewLine
                        End If
                    ElseIf UCase(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).DisplayFormat) = "Y/N" Then
                        ' Y and N map to 1 and 2, the values 1 and 2 pass through unchanged, and
                        ' anything else, including lowercase y or n, gives an empty line.
                        Select Case oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value
                            Case "Y"
                                strString = strString & "1" & vbNewLine
                            Case "1"
                                strString = strString & oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value & vbNewLine
                            Case "N"
                                strString = strString & "2" & vbNewLine
                            Case "2"
                                strString = strString & oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value & vbNewLine
                            Case Else
                                strString = strString & vbNewLine
                        End Select
                    Else
                        ' With another format, a non-empty value is written only when
                        ' DisplayFormat is empty or contains the value, compared without case.
                        ' Example: format "A/B/C" with value "b" writes "b". Value "D" writes an
                        ' empty line.
                        If (oPage.Fields(myEFAST_DS).ItemByIndex(iCount).DisplayFormat = "" Or _
                            InStr(UCase(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).DisplayFormat), UCase(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value)) > 0) _
                            And oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value <> "" Then
                            If oPage.Fields(myEFAST_DS).ItemByIndex(iCount).DisplayFormat = "0##" Then
                                strTemp = Trim(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value)
                            ElseIf oPage.Fields(myEFAST_DS).ItemByIndex(iCount).DisplayFormat = "0#-#######" Then
                                strTemp = Trim(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value)
                                If UCase(strTemp) = "APPLIED FOR" Then
                                    strTemp = ""
                                End If
                            Else
                                strTemp = oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value
                            End If
                            strString = strString & strTemp & vbNewLine
                        Else
                            strString = strString & vbNewLine
                        End If

                    End If

                Else 'non numeric field (comment field) and unit field
                    ' A field with no numbered suffix closes the open group, and then it writes
                    ' one line of its own.
                    If strPreviousField <> "" Then
                        If IsNumeric(Right(strPreviousField, 1)) Then
                            strString = strString & vbNewLine
                            strPreviousField = ""
                        End If
                    End If

                    ' oPage has already been dereferenced in the lines above, so at this point
                    ' this test always takes its first branch.
                    If Not oPage Is Nothing Then
                        ' For the field with ELF number 2295, only the barcode part from
                        ' GetSchedBPageEFIN2295Fields goes into the barcode. The form and DOL file
                        ' parts are not written.
                        If oPage.Fields(myEFAST_DS).ItemByIndex(iCount).FieldELFNumber <> 2295 Then
                            If oPage.Fields(myEFAST_DS).ItemByIndex(iCount).DisplayFormat = "0##" Then
                                strTemp = Trim(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value)
                            ElseIf oPage.Fields(myEFAST_DS).ItemByIndex(iCount).DisplayFormat = "0#-#######" Then
                                strTemp = Trim(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value)
                                If UCase(strTemp) = "APPLIED FOR" Then
                                    strTemp = ""
                                End If
                            Else
                                strTemp = oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value
                            End If
                            strString = strString & strTemp & vbNewLine
                        Else
                            strTemp = oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value
                            Dim s2295Form, s2295DOLFile, s2295Barcode As String


                            ' The form and DOL file outputs are filled by the call but only the
                            ' barcode part is used here.
                            GetSchedBPageEFIN2295Fields(strTemp, s2295Form, s2295Barcode, s2295DOLFile)
                            strString = strString & s2295Barcode & vbNewLine
                        End If
                    Else
                        If oPage.Fields(myEFAST_DS).ItemByIndex(iCount).DisplayFormat = "0##" Then
                            strTemp = Trim(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value)
                        ElseIf oPage.Fields(myEFAST_DS).ItemByIndex(iCount).DisplayFormat = "0#-#######" Then
                            strTemp = Trim(oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value)
                            If UCase(strTemp) = "APPLIED FOR" Then
                                strTemp = ""
                            End If
                        Else
                            strTemp = oPage.Fields(myEFAST_DS).ItemByIndex(iCount).Value
                        End If

                        strString = strString & strTemp & vbNewLine
                    End If
                End If
            End If
        Next

        oPage = Nothing
        LogThis("Done with 2D")

        ' Makes sure the text ends in a newline even when the last field left an open group or a
        ' trailing space.
        If Right(strString, 2) <> vbNewLine Then
            strString = RTrim(strString) & vbNewLine
        End If
        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            TraceWrapper.TracePrintCom("2d Barcode string = " & strString, TraceLevel.Verbose, sf.GetMethod.Name)
        End If
        ' The null character stays on the string returned to both BuildBarcodeString and
        ' GetBarcodeString.
        strString = strString & vbNullChar
        GenerateBarcodeString = strString
    End Function

    ''' <summary>
    ''' Adds the system information in front of the barcode text only when the combined text stays
    ''' under 1325 characters. Otherwise it puts four empty lines in front of the text instead. Any
    ''' result shorter than 1000 characters is then padded with spaces to exactly 1000.
    ''' </summary>
    Private Function BuildBarcodeString(ByVal PageIndex As Integer) As String
        Dim strTemp As String
        strTemp = GenerateBarcodeString(PageIndex)

        If Len(strTemp) + Len(m_strSysInfo) < 1325 Then
            strTemp = m_strSysInfo & strTemp
        Else
            strTemp = vbNewLine & vbNewLine & vbNewLine & vbNewLine & strTemp
        End If

        ' Example: 400 characters of page text plus 300 of m_strSysInfo gives 700, which is under
        ' 1325, so the prefix is kept. The result is padded with 300 spaces, which come after the
        ' terminating null character.
        If Len(strTemp) < 1000 Then
            strTemp = strTemp & Space(1000 - Len(strTemp))
        End If
        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            TraceWrapper.TracePrintCom("Barcode string = " & strTemp, TraceLevel.Verbose, sf.GetMethod.Name)
        End If

        BuildBarcodeString = strTemp
    End Function

    ''' <summary>
    ''' Public counterpart of BuildBarcodeString. It always adds m_strSysInfo in front and applies
    ''' no length limit or padding, so its result can differ from what BuildBarcodeString makes for
    ''' the same page.
    ''' </summary>
    Public Function GetBarcodeString(ByVal PageIndex As Integer) As String
        Dim strTemp As String
        strTemp = GenerateBarcodeString(PageIndex)

        strTemp = m_strSysInfo & strTemp
        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            TraceWrapper.TracePrintCom("Barcode string = " & strTemp, TraceLevel.Verbose, sf.GetMethod.Name)
        End If

        GetBarcodeString = strTemp
    End Function

    ''' <summary>
    ''' Reads the page at PRINT_PAGEINDEX, not a passed index, and returns its form ID, page number
    ''' and template index through the ByRef arguments. It also returns the page's cached template
    ''' bitmap, or Nothing.
    ''' </summary>
    Private Function GetPreLoadedFormImage(ByRef iFormID As Integer, ByRef iPageNum As Integer, ByRef iIndex As Integer) As Bitmap
        Dim iForm_PageKey As String

        iFormID = _Pages(PRINT_PAGEINDEX).FormID
        ' IDs up to 36, plus 50 and 52, are accepted and set myIsValidFormID. Any other ID clears
        ' the flag and returns early, and iPageNum and iIndex then keep the values the caller
        ' passed in.
        Select Case iFormID
            Case Is <= 36
                myIsValidFormID = True
            Case 50, 52
                myIsValidFormID = True
            Case Else
                myIsValidFormID = False
                If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("FormID greater than 36.  Invalid Form ID.", TraceLevel.Warning, sf.GetMethod.Name)
                End If
                Return Nothing
        End Select

        iPageNum = _Pages(PRINT_PAGEINDEX).PageNumber
        iIndex = _Pages(PRINT_PAGEINDEX).TemplateIndex

        ' System forms have no preloaded image, so they return Nothing after the page number and
        ' index are set.
        If iFormID <> Pages.FormTypes.SystemForms Then
            ' The cache key joins the form ID and page number. Example: form 5, page 2 gives
            ' "F5P2".
            iForm_PageKey = "F" & iFormID.ToString() & "P" & iPageNum.ToString()
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Loaded form image " & iForm_PageKey, TraceLevel.Verbose, sf.GetMethod.Name)
            End If
            Return GetBitmapJIT(iForm_PageKey)
        End If
        Return Nothing
    End Function

#End Region


End Class
