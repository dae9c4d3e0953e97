' Serializes one schedule page of a filing into a single length-prefixed text record, and supplies
' small lookups that give codes for forms and attachments. ExportSCHData writes a header naming
' the schedule and page, then walks the page's barcode fields in order, emitting each value after
' its four-digit number in brackets. Handle_Special_Fields gets first look at every barcode field;
' it builds multi-box answers and split numeric groups in the shared gstrSpecialFieldValue and
' keeps its place in Static locals, so fields must arrive in page order and pending values carry
' from one call to the next. ExportSCHData flushes whatever is still pending when the page ends
' and counts each record in mintRecordCount.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports RLECOMPRESSLib2008
Partial Public NotInheritable Class EFASTPrint2008
    Implements IDisposable


#Region " Special Field Code Functions "

    ''' <summary>
    ''' Returns the record for one page: the header, the tagged field values, a closing "#", and a
    ''' four-digit length in front; lngSchOccur and lngPageOccur go into the header as zero-padded
    ''' occurrence numbers.
    ''' </summary>
    Private Function ExportSCHData(ByVal MyPage As Page, ByVal lngSchOccur As Long, ByVal lngPageOccur As Long) As String
        Dim x As Integer  'counter for each field on the given page
        ' True while strCurrentFieldValue holds an open repeating group that has not yet been
        ' appended.
        Dim blnGroupBusy As Boolean
        Dim strNextString As String
        ' Name of the last barcode field with up to two trailing digits removed; the next field
        ' joins the open group when its own name, cut the same way, matches this.
        Dim strPreviousFieldName As String
        ' Accumulates the open repeating group as its bracketed tag plus the members' values
        ' joined by single spaces.
        Dim strCurrentFieldValue As String

        Dim lngCharacterCount As Long 'total number of characters in next string

        Dim specSkip As Integer 'Used for handling special case fields
        ' Receives a finished value from an earlier special group when Handle_Special_Fields sees
        ' the field prefix change; emptied after each append.
        Dim strSpecialPrevFieldData As String
        ' Outputs of GetSchedBPageEFIN2295Fields; only the DOL file value is written.
        Dim s2295Barcode As String
        Dim s2295DOLFile As String
        Dim s2295Form As String

        ' Header example: occurrence 1, Schedule A, page occurrence 2, page number 3 gives
        ' "****[SCH  001A  0002 PG003 ]".
        strNextString = "****[SCH  "
        strNextString = strNextString & Format(lngSchOccur, "000")

        ' Most schedule codes are padded to three characters so the header keeps fixed columns; MB
        ' and SB are appended as two characters, and a form not listed adds nothing.
        Select Case MyPage.FormID
            Case Pages.FormTypes.ScheduleA
                strNextString = strNextString & "A  "
            Case Pages.FormTypes.ScheduleB
                strNextString = strNextString & "B  "
            Case Pages.FormTypes.ScheduleC
                strNextString = strNextString & "C  "
            Case Pages.FormTypes.ScheduleD
                strNextString = strNextString & "D  "
            Case Pages.FormTypes.ScheduleE
                strNextString = strNextString & "E  "
            Case Pages.FormTypes.ScheduleF
                strNextString = strNextString & "F  "
            Case Pages.FormTypes.ScheduleH
                strNextString = strNextString & "H  "
            Case Pages.FormTypes.ScheduleI
                strNextString = strNextString & "I  "
            Case Pages.FormTypes.ScheduleR
                strNextString = strNextString & "R  "
            Case Pages.FormTypes.ScheduleG
                strNextString = strNextString & "G  "
            Case Pages.FormTypes.ScheduleP
                strNextString = strNextString & "P  "
            Case Pages.FormTypes.ScheduleT
                strNextString = strNextString & "T  "
            Case Pages.FormTypes.ScheduleSSA
                strNextString = strNextString & "SSA"
            Case Pages.FormTypes.ScheduleMB
                strNextString = strNextString & "MB"
            Case Pages.FormTypes.ScheduleSB
                strNextString = strNextString & "SB"

        End Select

        strNextString = strNextString & Format(lngPageOccur, "0000")
        strNextString = strNextString & " PG" & Format(MyPage.PageNumber, "000") & " ]"

        ' Collection order matters: grouping and the special-field state both compare each field
        ' with the one before it.
        For x = 0 To (MyPage.Fields(myEFAST_DS).Count - 1) 'Write Out All Fields For The Page
            ' Fields not marked for the barcode are skipped entirely and do not update
            ' strPreviousFieldName.
            If MyPage.Fields(myEFAST_DS).ItemByIndex(x).InBarcode Then
                ' Return codes: 3 means the special value is complete, 1 that it is still being
                ' built, 2 that the field is not special, and -1 that the handler hit an error; 2
                ' and -1 both fall through to normal processing below.
                specSkip = Handle_Special_Fields(MyPage.Fields(myEFAST_DS).ItemByIndex(x), strSpecialPrevFieldData) 'Check For, And Handle Special Case Fields
                If specSkip = 3 Then
                    'Special Field Handled And Returned Properly Formatted Value
                    strNextString = strNextString & gstrSpecialFieldValue
                    ' Cleared so the same value is not appended again by the end-of-page flush.
                    gstrSpecialFieldValue = ""

                ElseIf specSkip = 1 Then
                    'Special Field Handled, But Is Not Ready To Be Outputed
                    If strSpecialPrevFieldData <> "" Then
                        ' On Schedule R, a flushed special value longer than six characters is cut
                        ' to seven, the bracketed tag plus one character, so "[0123]AB" becomes
                        ' "[0123]A".
                        If MyPage.FormID <> Pages.FormTypes.ScheduleR Then
                            strNextString = strNextString & strSpecialPrevFieldData
                        Else
                            If strSpecialPrevFieldData.Substring(0, 6) = "[0250]" Or strSpecialPrevFieldData.Substring(0, 6) = "[0260]" Then	 'Don't truncate if it's coming from one of the specific checkboxes
                                strNextString = strNextString & strSpecialPrevFieldData
                            Else
                                If Len(strSpecialPrevFieldData) > 6 Then strSpecialPrevFieldData = Left(strSpecialPrevFieldData, 7)
                                strNextString = strNextString & strSpecialPrevFieldData
                            End If
                        End If
                        strSpecialPrevFieldData = ""
                    End If
                ElseIf specSkip = 2 Or specSkip = -1 Then
                    'Fields is excluded from output
                    strNextString = strNextString & strSpecialPrevFieldData
                    ' The flushed value from an earlier special group belongs before this field,
                    ' so it is written first even though this field then goes through the normal
                    ' path.
                    strSpecialPrevFieldData = ""
                End If

                If specSkip <> 3 And specSkip <> 1 Then 'Handled any special case stuff, so we can skip all by codechecking

                    ' A name ending in a digit counts as a repeating-group member unless "IND"
                    ' appears in its last five characters or "CODE" in its last six; those
                    ' indicator and code fields go to the single-field branch instead.
                    If IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, 1)) = True And InStr(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, 5), "IND") < 1 And (IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, 1)) = True And InStr(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, 6), "CODE") < 1) Then

                        ' Two trailing digits: the field continues the group if the stored
                        ' previous name equals this name less two characters or less one; e.g.
                        ' previous "AMT9" was stored as "AMT", and "AMT10" less two is "AMT", so
                        ' it joins.
                        If IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, 2)) = True Then

                            If strPreviousFieldName = Left(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, Len(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName) - 2) Or strPreviousFieldName = Left(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, Len(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName) - 1) Then

                                ' Members are joined with one space, so a group whose members hold
                                ' A, B and C is written as its tag followed by "A B C".
                                strCurrentFieldValue = strCurrentFieldValue & " " & MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value
                                blnGroupBusy = True
                            Else
                                ' A new group starts here, so the previous one is written first,
                                ' unless it trims to a value ending in "]", which is what a group
                                ' of only empty members leaves.
                                If blnGroupBusy = True Then
                                    If Right(Trim(strCurrentFieldValue), 1) = "]" Then
                                        strCurrentFieldValue = ""
                                    Else
                                        strNextString = strNextString & strCurrentFieldValue & ""

                                        strCurrentFieldValue = ""
                                    End If
                                End If
                                ' The tag takes the first member's ELF number, e.g. 12 becomes
                                ' "[0012]"; later members add only their values.
                                strCurrentFieldValue = "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value
                                blnGroupBusy = True
                            End If
                        Else
                            ' Single trailing digit: the group continues when this name less its
                            ' last character equals the stored previous name.
                            If strPreviousFieldName = Left(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, Len(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName) - 1) Then
                                strCurrentFieldValue = strCurrentFieldValue & " " & MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value
                                blnGroupBusy = True
                            Else
                                If blnGroupBusy = True Then
                                    If Right(Trim(strCurrentFieldValue), 1) = "]" Then
                                        strCurrentFieldValue = ""
                                    Else
                                        strNextString = strNextString & strCurrentFieldValue & ""

                                        strCurrentFieldValue = ""
                                    End If
                                End If
                                strCurrentFieldValue = "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value
                                blnGroupBusy = True
                            End If
                        End If
                    Else 'This is not a repeating field
                        ' A non-repeating field closes any open group first, so the group lands in
                        ' the record before this field's value.
                        If blnGroupBusy = True Then
                            If Right(Trim(strCurrentFieldValue), 1) = "]" Then
                                strCurrentFieldValue = ""
                            Else
                                strNextString = strNextString & strCurrentFieldValue & ""

                                strCurrentFieldValue = ""
                            End If
                            blnGroupBusy = False
                        End If

                        ' Blank values produce no output at all, not even the tag.
                        If Trim(MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value) <> "" Then
                            ' Names ending in a digit here are the IND or CODE fields kept out of
                            ' grouping above.
                            If IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, 1)) = True Then
                                ' A value of "1" or "X" (any case), or any value in a "-IND"
                                ' field, is written as the FieldFormat code, or as the name's last
                                ' digit when that is empty; a box named ...-IND3 with no format
                                ' writes "3".
                                If MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value = "1" Or UCase(MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value) = "X" Or InStr(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, "-IND") > 0 Then
                                    If MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldFormat <> "" Then
                                        strNextString = strNextString & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldFormat & ""
                                    Else
                                        strNextString = strNextString & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldELFNumber, "0000") & "]" & Right(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName, 1) & ""
                                    End If
                                Else
                                    strNextString = strNextString & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value & ""
                                End If

                            Else 'if packed field
                                ' Name without a trailing digit: DisplayFormat "X" marks a
                                ' checkbox, which is written as 1 whatever its non-blank value is.
                                Select Case UCase(MyPage.Fields(myEFAST_DS).ItemByIndex(x).DisplayFormat)
                                    Case "X"
                                        strNextString = strNextString & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldELFNumber, "0000") & "]1"
                                    Case Else
                                        ' ELF number 2295 is rewritten through
                                        ' GetSchedBPageEFIN2295Fields; every other field is
                                        ' written as entered.
                                        If MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldELFNumber <> 2295 Then
                                            strNextString = strNextString & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value & ""
                                        Else
                                            Dim sVal As String = MyPage.Fields(myEFAST_DS).ItemByIndex(x).Value
                                            GetSchedBPageEFIN2295Fields(sVal, s2295Form, s2295Barcode, s2295DOLFile)
                                            strNextString = strNextString & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldELFNumber, "0000") & "]" & s2295DOLFile & ""
                                        End If
                                End Select
                            End If
                        End If
                    End If
                End If
                ' Stored for the group test on the next barcode field, with up to two trailing
                ' digits removed: "AMT12" becomes "AMT1", then "AMT".
                strPreviousFieldName = MyPage.Fields(myEFAST_DS).ItemByIndex(x).FieldName
                If IsNumeric(Right(strPreviousFieldName, 1)) = True Then
                    strPreviousFieldName = Left(strPreviousFieldName, Len(strPreviousFieldName) - 1)
                    If IsNumeric(Right(strPreviousFieldName, 1)) = True Then
                        strPreviousFieldName = Left(strPreviousFieldName, Len(strPreviousFieldName) - 1)
                    End If
                End If
            End If
        Next x

        ' Any group or special value still open after the last field is written here, the
        ' repeating group first.
        If blnGroupBusy = True Then
            If Right(Trim(strCurrentFieldValue), 1) = "]" Then
                strCurrentFieldValue = ""
            Else
                strNextString = strNextString & strCurrentFieldValue & ""

                strCurrentFieldValue = ""
            End If
            blnGroupBusy = False
        End If
        ' A special value still pending after the last field is written unless it is only a tag,
        ' meaning its first "]" is its last character; the Schedule R rule used in the loop
        ' applies here too.
        If Not gstrSpecialFieldValue = "" Then
            If InStr(gstrSpecialFieldValue, "]") = Len(gstrSpecialFieldValue) Then
                gstrSpecialFieldValue = ""
            Else
                If MyPage.FormID <> Pages.FormTypes.ScheduleR Then
                    strNextString = strNextString & gstrSpecialFieldValue
                Else
                    If gstrSpecialFieldValue.Substring(0, 6) = "[0250]" Or gstrSpecialFieldValue.Substring(0, 6) = "[0260]" Then	 'Don't truncate if it's coming from one of the specific checkboxes
                        strNextString = strNextString & gstrSpecialFieldValue
                    Else
                        If Len(gstrSpecialFieldValue) > 6 Then gstrSpecialFieldValue = Left(gstrSpecialFieldValue, 7)
                        strNextString = strNextString & gstrSpecialFieldValue
                    End If
                End If
                ' Cleared so the next page does not inherit this value, though the handler's
                ' Static locals still carry over.
                gstrSpecialFieldValue = ""
            End If
        End If

        ' The length prefix counts itself: a 50-character body ending in "#" gets 54, written as
        ' "0054", so the whole record is 54 characters.
        strNextString = strNextString & "#"
        lngCharacterCount = Len(strNextString) + 4
        strNextString = Format(lngCharacterCount, "0000") & strNextString

        ' Each call yields one record, so the class-level count rises by one per exported page.
        mintRecordCount = mintRecordCount + 1

        Return strNextString

    End Function
    ''' <summary>
    ''' Derives three codes from the value of field 2295: keep at most four characters, drop the
    ''' last, and append "0"; "12345" becomes "1234", then sForm "123", and "1230" for both sBarcode
    ''' and sDOLFile. Null, empty or one-character input sets all three to "0".
    ''' </summary>
    Private Sub GetSchedBPageEFIN2295Fields(ByVal sIn As String, ByRef sForm As String, ByRef sBarcode As String, ByRef sDOLFile As String)
        If sIn Is Nothing OrElse sIn.Length = 0 OrElse sIn.Length = 1 Then
            ' sIn is passed ByVal, so this assignment changes only the local copy.
            sIn = "0"
            sForm = "0"
            sBarcode = "0"
            sDOLFile = "0"
        Else
            If sIn.Length > 4 Then

                sIn = Left(sIn, 4)
            End If
            Dim nLen As Integer = sIn.Length
            sForm = Left(sIn, nLen - 1)
            sBarcode = sForm + "0"
            sDOLFile = sBarcode
        End If
    End Sub
    ''' <summary>
    ''' Decides whether a field belongs to a special group and, if so, builds its output in
    ''' gstrSpecialFieldValue instead of letting ExportSCHData write it. When a field's prefix
    ''' differs from the last special prefix, the pending value moves into strPreviousFieldData for
    ''' the caller to append.
    ''' </summary>
    Private Function Handle_Special_Fields(ByVal MyField As Field, ByRef strPreviousFieldData As String) As Integer
        On Error GoTo err_trap

        Dim strFieldPrefix As String
        ' Static locals keep their values across calls and pages; the hit flags are reset only
        ' when a group member ending in 1 is seen.
        Static strLastFieldPrefix As String

        Static blnNoYesHit As Boolean
        Static blnSelectOneHit As Boolean

        ' The prefix is the name without up to two trailing digits, e.g. "DATE-X10" gives
        ' "DATE-X", so all members of one group share it.
        If IsNumeric(Right(MyField.FieldName, 1)) = True Then
            If IsNumeric(Right(MyField.FieldName, 2)) = True Then
                strFieldPrefix = Mid(MyField.FieldName, 1, Len(MyField.FieldName) - 2)
            Else
                strFieldPrefix = Mid(MyField.FieldName, 1, Len(MyField.FieldName) - 1)
            End If
        Else
            strFieldPrefix = MyField.FieldName
        End If

        ' A prefix change ends the pending group: a value that is empty or only a tag is dropped,
        ' anything else is handed back through strPreviousFieldData. This runs for ordinary fields
        ' too, since only special groups set strLastFieldPrefix.
        If strFieldPrefix <> strLastFieldPrefix Then
            If InStr(gstrSpecialFieldValue, "]") = Len(gstrSpecialFieldValue) Then
                gstrSpecialFieldValue = ""
            End If
            strPreviousFieldData = gstrSpecialFieldValue
            gstrSpecialFieldValue = ""
        End If

        Select Case LCase(MyField.FieldType)
            ' Yes/no pair: member 1 opens the tag, the first member with a value adds
            ' GetFieldValue's result, and member 2 closes the group with code 3; a pair with no
            ' answer yields nothing.
            Case "yes\no"
                If Right(MyField.FieldName, 1) = "1" Then
                    blnNoYesHit = False
                    gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
                End If
                ' blnNoYesHit keeps only the first answered box, so if both boxes hold values
                ' member 1 wins.
                If MyField.Value <> "" And blnNoYesHit = False Then
                    blnNoYesHit = True

                    If Trim(MyField.Value) <> "" Then
                        gstrSpecialFieldValue = gstrSpecialFieldValue & GetFieldValue(MyField)
                    End If
                End If
                Handle_Special_Fields = 1 'Field Handled, but group isn't ready for writing yet
                If Right(MyField.FieldName, 1) = "2" Then
                    If InStr(gstrSpecialFieldValue, "]") = Len(gstrSpecialFieldValue) Then
                        gstrSpecialFieldValue = ""
                    End If
                    Handle_Special_Fields = 3
                End If
                strLastFieldPrefix = strFieldPrefix
            ' Select-one works like yes/no but never returns 3; its value is released through
            ' strPreviousFieldData when a different prefix arrives, or by the end-of-page flush.
            Case "selectone"
                If Right(MyField.FieldName, 1) = "1" Then
                    blnSelectOneHit = False
                    gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
                End If

                If MyField.Value <> "" And blnSelectOneHit = False Then
                    blnSelectOneHit = True
                    If Trim(MyField.Value) <> "" Then
                        gstrSpecialFieldValue = gstrSpecialFieldValue & GetFieldValue(MyField)
                    End If
                End If
                Handle_Special_Fields = 1
                strLastFieldPrefix = strFieldPrefix
            Case "selectmulti"
                ' For the three named groups a second answered box replaces the answer with a
                ' fixed code, "9" for the plan-entity and cover-basis groups and "3" for the
                ' refund group.
                Select Case strFieldPrefix
                    Case "TYPE-PLAN-ENTITY-IND"
                        If Right(MyField.FieldName, 1) = "1" Then
                            blnSelectOneHit = False
                            gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
                        End If
                        If MyField.Value <> "" And blnSelectOneHit = False Then
                            blnSelectOneHit = True
                            If Trim(MyField.Value) <> "" Then
                                gstrSpecialFieldValue = gstrSpecialFieldValue & GetFieldValue(MyField)
                            End If
                        ElseIf MyField.Value <> "" And blnSelectOneHit = True Then
                            ' Mid up to the first "]" keeps the tag and drops the earlier answer
                            ' before the code is added.
                            gstrSpecialFieldValue = Mid(gstrSpecialFieldValue, 1, InStr(1, gstrSpecialFieldValue, "]")) & "9"
                        End If
                        Handle_Special_Fields = 1
                        strLastFieldPrefix = strFieldPrefix
                    Case "WLFR-REFUND-IND"
                        If Right(MyField.FieldName, 1) = "1" Then
                            blnSelectOneHit = False
                            gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
                        End If
                        If MyField.Value <> "" And blnSelectOneHit = False Then
                            blnSelectOneHit = True
                            If Trim(MyField.Value) <> "" Then
                                gstrSpecialFieldValue = gstrSpecialFieldValue & GetFieldValue(MyField)
                            End If
                        ElseIf MyField.Value <> "" And blnSelectOneHit = True Then
                            gstrSpecialFieldValue = Mid(gstrSpecialFieldValue, 1, InStr(1, gstrSpecialFieldValue, "]")) & "3"
                        End If
                        Handle_Special_Fields = 1
                        strLastFieldPrefix = strFieldPrefix
                    Case "QUAL-SATISFY-COVER-BASIS-IND"
                        If Right(MyField.FieldName, 1) = "1" Then
                            blnSelectOneHit = False
                            gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
                        End If
                        If MyField.Value <> "" And blnSelectOneHit = False Then
                            blnSelectOneHit = True
                            If Trim(MyField.Value) <> "" Then
                                gstrSpecialFieldValue = gstrSpecialFieldValue & GetFieldValue(MyField)
                            End If

                        ElseIf MyField.Value <> "" And blnSelectOneHit = True Then
                            gstrSpecialFieldValue = Mid(gstrSpecialFieldValue, 1, InStr(1, gstrSpecialFieldValue, "]")) & "9"
                        End If
                        Handle_Special_Fields = 1
                        strLastFieldPrefix = strFieldPrefix
                    ' Other multi-select groups append the value of every non-empty box one after
                    ' another after the tag.
                    Case Else
                        If Right(MyField.FieldName, 1) = "1" Then
                            gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
                        End If

                        If MyField.Value <> "" Then
                            gstrSpecialFieldValue = gstrSpecialFieldValue & GetFieldValue(MyField)
                        End If

                        Handle_Special_Fields = 1
                        strLastFieldPrefix = strFieldPrefix
                End Select
            ' Remaining types are special only for the listed split numeric prefixes; every other
            ' field returns 2 without touching strLastFieldPrefix.
            Case Else
                Handle_Special_Fields = 1

                Select Case strFieldPrefix
                    ' Members other than the one ending in 2 each add their value as two digits;
                    ' the member ending in 2 then puts the tag and its own trimmed value in front.
                    ' With values 7, 3 and 123 in that order the result is the tag followed by
                    ' "1230703", returned with code 3.
                    Case "ACTRL-VALUE-DATE", "ACTRL-CHG-FNDNG-MTHD-DATE", "ACTRL-FNDNG-DEFN-WVR-DATE", "PEN-FNDNG-WVRS-DATE", "QUAL-TYPE-SUBSTANTIATION-DATE"
                        If Right(MyField.FieldName, 1) = "2" Then
                            gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]" & Trim(MyField.Value) & gstrSpecialFieldValue
                            If InStr(gstrSpecialFieldValue, "]") = Len(gstrSpecialFieldValue) Then
                                gstrSpecialFieldValue = ""
                            End If
                            Handle_Special_Fields = 3 'Special field handled, and ready for writing to string

                        ElseIf Right(MyField.FieldName, 1) = "0" Then

                            ' CShort fails on non-numeric text, which jumps to err_trap and
                            ' returns -1, so the caller writes the field normally.
                            If MyField.Value <> "" Then gstrSpecialFieldValue = gstrSpecialFieldValue & Format(CShort(Trim(MyField.Value)), "00")
                        Else
                            If MyField.Value <> "" Then gstrSpecialFieldValue = gstrSpecialFieldValue & Format(CShort(Trim(MyField.Value)), "00")

                        End If
                        strLastFieldPrefix = strFieldPrefix
                    Case Else
                        Handle_Special_Fields = 2 'Field Handled, but will be written later
                End Select
        End Select
        Exit Function

' Any runtime error here returns -1, which ExportSCHData handles the same way as 2.
err_trap:
        Handle_Special_Fields = -1

    End Function
    ''' <summary>
    ''' Maps an attachment type to one letter: amended A, original B, unknown Z, and an empty string
    ''' for any other value.
    ''' </summary>
    Private Function GetAttachmentTypeLetter(ByVal aType As Att_Types) As String
        Select Case aType
            Case Att_Types.Amend
                Return "A"
            Case Att_Types.Orig
                Return "B"
            Case Att_Types.Unknown
                Return "Z"
            Case Else
                Return ""
        End Select
    End Function
	
    ''' <summary>
    ''' Returns the code for the form a schedule or attachment belongs to; both main-form variants
    ''' share "5  ".
    ''' </summary>
    Private Function GetFormScheduleAttachedTo(ByVal FormID As Pages.FormTypes) As String

		Select Case FormID
			Case Pages.FormTypes.Form5500 : Return "5  "
            Case Pages.FormTypes.Form_5500_Attachment : Return "Z  " 'Intentionally Route to Paper
            Case Pages.FormTypes.ScheduleA : Return "A  "
            Case Pages.FormTypes.ScheduleB : Return "B  "
            Case Pages.FormTypes.ScheduleC : Return "C  "
            Case Pages.FormTypes.ScheduleD : Return "D  "
            Case Pages.FormTypes.ScheduleE : Return "E  "
            Case Pages.FormTypes.ScheduleG : Return "G  "
            Case Pages.FormTypes.ScheduleH : Return "H  "
            Case Pages.FormTypes.ScheduleI : Return "I  "
            ' Schedules P and T still return their codes, but when warning tracing is on a warning
            ' naming the current method is logged first.
            Case Pages.FormTypes.ScheduleP
                If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                    Dim stPTrace As New StackTrace(True)
                    Dim sfPFrame As StackFrame = stPTrace.GetFrame(0)
                    TraceWrapper.TracePrintCom("Schedule P, which is no longer supported is included in filing.", TraceLevel.Warning, sfPFrame.GetMethod().Name)
                End If
                Return "P  "
            Case Pages.FormTypes.ScheduleR : Return "R  "
            Case Pages.FormTypes.ScheduleSSA : Return "SSA"
            Case Pages.FormTypes.ScheduleT
                If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                    Dim stTTrace As New StackTrace(True)
                    Dim sfTFrame As StackFrame = stTTrace.GetFrame(0)
                    TraceWrapper.TracePrintCom("Schedule T, which is no longer supported is included in filing.", TraceLevel.Warning, sfTFrame.GetMethod().Name)
                End If
                Return "T  "
            Case Pages.FormTypes.Form_5500_SF : Return "5  "
            Case Else
                ' Unlisted forms get two spaces rather than the three-character width of the other
                ' codes.
                Return "  "
        End Select
    End Function
#End Region

End Class
