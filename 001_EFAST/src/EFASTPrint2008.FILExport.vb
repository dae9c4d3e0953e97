Option Strict Off
Option Explicit On

Partial Public NotInheritable Class EFASTPrint2008

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '@Routine Name - Copy_Attachments
    '[Purpose]      Copies the attachments (other than text attachments) to the DOL location
    '               It increments the DL1 count for each attachment copied
    '[Cycle]        One/None
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function Copy_Attachments(ByVal strLocation As String, Optional ByVal lngStartIndex As Long = 0) As Boolean

        On Error GoTo ErrorHandler

        Dim strFilename As String
        Dim intCount As Integer
        Dim NumberOfDL1Statements As Integer
        Dim intstep As Short

        NumberOfDL1Statements = 0

        For intCount = 0 To Attachments.Count - 1

            intstep = 1

            If Me.Attachments(intCount).Attachment_Format <> Att_Format.TEXT_ATTACHMENT Then

                ' Dir returns "" for a missing file. The first missing non-text attachment reports
                ' an error and stops with False, and files already copied stay in place.
                If Dir(Me.Attachments(intCount).FileName) <> "" Then
                    NumberOfDL1Statements = NumberOfDL1Statements + 1
                    ' Attachments are numbered in hexadecimal from lngStartIndex + 1, and only
                    ' copied files advance the number. With lngStartIndex = 0, the tenth copied
                    ' file gets "A", which is padded to "00A" and named m_FilingName & ".00A".
                    strFilename = Hex(NumberOfDL1Statements + lngStartIndex)
                    strFilename = Mid$("000", 1, 3 - Len(strFilename)) & strFilename
                    strFilename = m_FilingName & "." & strFilename

                    intstep = 3
                    ' strLocation is joined to the file name with nothing in between, so it must
                    ' already end with a path separator.
                    FileCopy(Me.Attachments(intCount).FileName, strLocation & strFilename)
                    intstep = 4
                Else
                    RaiseMessage(eError.NoErrorFound_MissingAtthedDOL, CONST_ERROR_20008 & Me.Attachments(intCount).FileName)
                    Return False
                End If

            End If

        Next

        Return True

ErrorHandler:

        ' intstep records which step failed. 1 means the file check failed, 3 means the copy
        ' failed, and any other value falls back to the raw error.
        If intstep = 1 Then
            RaiseMessage(eError.ErrorFound_CheckingAttachmentsDOL, CONST_ERROR_90501 & Me.Attachments(intCount).FileName)
        ElseIf intstep = 3 Then
            RaiseMessage(eError.ErrorFound_CopyingFileDOL, CONST_ERROR_90503 & Me.Attachments(intCount).FileName)
        Else
            RaiseMessage(Err.Number, Err.Description)
        End If

        Return False

    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '@Routine Name - GetFieldValue(ByVal MyField As field) As String
    '[Purpose]      Applies any specific formatting that is specified
    '               for the field passed to this function
    '[Cycle]        None
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function GetFieldValue(ByVal MyField As Field) As String

        Dim blnFilled As Boolean

        ' For IND and CODE fields, output is produced only when the value is "1" or "X". Any other
        ' value leaves the result as Nothing.
        If (InStr(MyField.FieldName, "-IND") > 0) Or (InStr(MyField.FieldName, "-CODE") > 0) Then
            If (MyField.Value = "1" Or MyField.Value = "X") Then
                ' A non-empty FieldFormat takes priority over the last character of the field
                ' name.
                blnFilled = Not (MyField.FieldFormat = "")
                If blnFilled Then
                    GetFieldValue = MyField.FieldFormat
                Else
                    GetFieldValue = Right(MyField.FieldName, 1)
                End If
            End If
        Else
            blnFilled = Not (MyField.FieldFormat = "")
            If blnFilled Then
                GetFieldValue = MyField.FieldFormat
            Else
                GetFieldValue = Right(MyField.FieldName, 1)
            End If
        End If

        Return GetFieldValue

    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '@Routine Name - ExportFILData(MyPage As Page) As String
    '[Purpose]      Builds the FIL record for a page; puts the field ELF number in square brackets
    '               before each value; values of a field split over several fields with numeric
    '               suffixes are joined into one entry
    '[Cycle]        Main
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function ExportFILData(ByVal MyPage As Page) As String

        Dim blnInDelimiters As Boolean
        Dim PreviousFieldName As String
        Dim strSpecialPrevFieldData As String
        Dim DelineatedTextFieldValue As String
        Dim x As Integer
        Dim Ret As Integer
        Dim lngRecordSize As Long
        Dim TmpStr As String

        On Error GoTo ErrorHandler

        TmpStr = "****[" & "FIL" & "       "

        'Get ELF form page tag
        If MyPage.FormID = Pages.FormTypes.Form5500 Then
            ' Header example: FormID 2, page 3 gives "****[FIL       55    PG003 ]". Any other
            ' FormID uses "55Z   " in the same six positions.
            TmpStr = TmpStr & "55    " & "PG" & Format(MyPage.PageNumber, "000") & " ]"
        Else
            TmpStr = TmpStr & "55Z   " & "PG" & Format(MyPage.PageNumber, "000") & " ]"
        End If
        TmpStr = TmpStr + ""

        For x = 0 To MyPage.Fields(myEFAST_DS).Count - 1
            ' Ret 3 takes its text from gstrSpecialFieldValue, which is cleared right after so it
            ' is not appended twice. Ret 1, Ret 2 and Ret -1 (an error) append strSpecialPrevFieldData, but only Ret 2
            ' and Ret -1 go on to the normal handling below.
            Ret = Handle_Special_Fields(MyPage.Fields(myEFAST_DS).ItemByIndex(x), strSpecialPrevFieldData)

            If Ret = 3 Then
                TmpStr = TmpStr & gstrSpecialFieldValue
                gstrSpecialFieldValue = ""
            ElseIf Ret = 1 Then
                If strSpecialPrevFieldData <> "" Then
                    TmpStr = TmpStr & strSpecialPrevFieldData
                    strSpecialPrevFieldData = ""
                End If
            ElseIf Ret = 2 Or Ret = -1 Then
                If strSpecialPrevFieldData <> "" Then
                    TmpStr = TmpStr & strSpecialPrevFieldData
                    strSpecialPrevFieldData = ""
                End If
            End If

            If (Ret <> 3 And Ret <> 1) Then
                ' A field whose name ends in a digit joins a multi-part group, unless its name
                ' ends in an IND or CODE suffix. Those are emitted on their own as single values.
                If IsNumeric(Right$(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, 1)) And InStr(Right$(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, 5), "IND") < 1 And (IsNumeric(Right$(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, 1)) And InStr(Right$(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, 6), "CODE") < 1) Then
                    'if suffix is numeric and field is not an ind or code...
                    If IsNumeric(Right$(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, 2)) Then
                        'if the field suffix is 2 numbers...
                        If PreviousFieldName = Left$(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, Len(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName) - 2) Then
                            'and if its the same field as before...
                            If MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value <> "" Then
                                ' Continuation parts are joined with a space, and empty parts are
                                ' skipped, so "[0012]MAIN" plus "ST" gives "[0012]MAIN ST".
                                DelineatedTextFieldValue = DelineatedTextFieldValue & " " & MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value
                            End If
                            blnInDelimiters = True
                        Else
                            'if its a different field than before...
                            If blnInDelimiters Then
                                ' A group that still ends in "]" has only its tag and no value, so
                                ' it is dropped rather than written.
                                If Right(Trim(DelineatedTextFieldValue), 1) = "]" Then
                                    DelineatedTextFieldValue = ""
                                Else
                                    TmpStr = TmpStr & DelineatedTextFieldValue & ""
                                    DelineatedTextFieldValue = ""
                                End If
                            End If
                            ' A new group starts with the ELF number of its first part only,
                            ' padded to four digits: 12 becomes "[0012]".
                            DelineatedTextFieldValue = "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value
                            blnInDelimiters = True
                        End If
                    Else
                        'if the field suffix is only 1 number...
                        If PreviousFieldName = Left$(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, Len(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName) - 1) Then
                            'if this field is the same as the previous field...
                            If MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value <> "" Then
                                DelineatedTextFieldValue = DelineatedTextFieldValue & " " & MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value
                            End If
                            blnInDelimiters = True
                        Else
                            'if the field is not the same name as the previous field...
                            If blnInDelimiters Then
                                If Right(Trim(DelineatedTextFieldValue), 1) = "]" Then
                                    DelineatedTextFieldValue = ""
                                Else
                                    TmpStr = TmpStr & DelineatedTextFieldValue & ""
                                    DelineatedTextFieldValue = ""
                                End If
                            End If
                            DelineatedTextFieldValue = "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value
                            blnInDelimiters = True
                        End If
                    End If
                Else
                    'if the field is not numeric...

                    If blnInDelimiters Then
                        If Right(Trim(DelineatedTextFieldValue), 1) = "]" Then
                            DelineatedTextFieldValue = ""
                        Else
                            TmpStr = TmpStr & DelineatedTextFieldValue & ""
                            DelineatedTextFieldValue = ""
                        End If
                        blnInDelimiters = False
                    End If

                    ' Blank or whitespace-only values emit nothing, not even their tag.
                    If Trim(MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value) <> "" Then
                        If IsNumeric(Right$(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, 1)) Then
                            ' A checkbox-style value emits FieldFormat, or the last character of
                            ' the field name when FieldFormat is empty.
                            If (MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value = "1" Or UCase(MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value) = "X" Or InStr(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, "-IND") > 0) Then

                                If MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldFormat <> "" Then
                                    TmpStr = TmpStr & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldFormat & ""
                                Else
                                    TmpStr = TmpStr & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldELFNumber, "0000") & "]" & Right$(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, 1) & ""
                                End If
                            Else
                                TmpStr = TmpStr & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value & ""
                            End If
                        Else
                            Dim UCasedDisplayFormat As String
                            UCasedDisplayFormat = UCase(MyPage.Fields(myEFAST_DS).ItemByIndex(x).DisplayFormat)
                            ' A non-blank field shown with display format X is always written as
                            ' 1, whatever its stored value.
                            If UCasedDisplayFormat = "X" Then
                                TmpStr = TmpStr & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldELFNumber, "0000") & "]1"
                            Else
                                TmpStr = TmpStr & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value & ""
                            End If
                        End If
                    End If
                End If
            End If
            PreviousFieldName = MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName

            ' Up to two trailing digits are stripped so the next field can be matched by base
            ' name: "NAME12" becomes "NAME", and "ADDR3" becomes "ADDR".
            If IsNumeric(Right(PreviousFieldName, 1)) Then
                PreviousFieldName = Left(PreviousFieldName, Len(PreviousFieldName) - 1)
                If IsNumeric(Right(PreviousFieldName, 1)) Then
                    PreviousFieldName = Left(PreviousFieldName, Len(PreviousFieldName) - 1)
                End If
            End If

        Next x

        ' This flushes the last open group after the loop, then any leftover special value. That
        ' value is dropped when its first "]" is its last character, as in "[0040]".
        If blnInDelimiters Then
            If Right(Trim(DelineatedTextFieldValue), 1) = "]" Then
                DelineatedTextFieldValue = ""
            Else
                TmpStr = TmpStr & DelineatedTextFieldValue & ""
                DelineatedTextFieldValue = ""
            End If
            blnInDelimiters = False
        End If
        If gstrSpecialFieldValue <> "" Then
            If InStr(gstrSpecialFieldValue, "]") = Len(gstrSpecialFieldValue) Then
                gstrSpecialFieldValue = ""
            Else
                TmpStr = TmpStr & gstrSpecialFieldValue & ""
                gstrSpecialFieldValue = ""
            End If
        End If

        ''''''''''''''''''''''''''''''''
        'NOTE:  We output at the end of the page the character required to end each page because we MIGHT decide to keep multiple pages in the FIL file
        '       Annoyingly - we then need to make the size tag reflect this by adding this extra character at the end
        ''''''''''''''''''''''''''''''''


        TmpStr = TmpStr & "#"  'One end character at the end - as this is the one and only page in this file! (See NOTE: above)
        ' The size counts the four-digit prefix itself: a 96-character body plus "#" is 97, so the
        ' record is written as "0101" followed by those 97 characters.
        lngRecordSize = Len(TmpStr) + 4
        TmpStr = Format(lngRecordSize, "0000") & TmpStr

        ' Only completed records are counted, because the error path skips this line.
        mintRecordCount = mintRecordCount + 1
        ExportFILData = TmpStr

        Exit Function

ErrorHandler:
        ' The message is reported first, and then the same error is raised again to the caller.
        RaiseMessage(CONST_ERROR_90000)
        Err.Raise(Err.Number, , Err.Description)
        ExportFILData = "ERROR"
    End Function

    Private Function WriteToFile(ByVal theJobNumber As Integer, ByVal strData As String, ByVal strFilename As String) As Boolean

        Dim strPathName As String
        strPathName = System.IO.Path.GetDirectoryName(strFilename)

        If Not System.IO.Directory.Exists(strPathName) Then

            Try
                ' CreateDirectory also creates any missing parent folders, and success is reported
                ' both as an event and in the log.
                System.IO.Directory.CreateDirectory(strPathName)
                Me.RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, strFilename, Now.ToString, ePrintJobOutcome.CreatedFolderForDOLFile)
                LogThis("Created folder for file: " & strFilename)

            Catch ex As Exception
                Me.RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, strFilename, Now.ToString, ePrintJobOutcome.FailedToCreatedFolderForDOLFile)
                LogThis("Failed to create  folder for file: " & strFilename & " " & ex.Message)
                Return False
            End Try
        End If


        ' The file is opened outside the Try, so a failure to open it propagates to the caller
        ' instead of returning False. An existing file is overwritten.
        Dim objStreamWriter As New System.IO.StreamWriter(strFilename)

        Try
            objStreamWriter.Write(strData)
            objStreamWriter.Flush()
            objStreamWriter.Close()

        Catch ex As Exception
            Me.RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, strFilename, Now.ToString, ePrintJobOutcome.FailedToWriteToELFFile)
            LogThis("Failed to write to ELF(DOL) file: " & strFilename & " " & ex.Message)
            ' Close releases the file even when its flush of the unwritten data fails again.
            Try
                objStreamWriter.Close()
            Catch
            End Try
            Return False
        End Try

        Return True

    End Function

End Class
