' Turns a page's fields into length-prefixed export records and writes finished export text to a
' file. ExportFILData handles a main form page and ExportSCHData a schedule page. Both walk the
' page's fields in order and let Handle_Special_Fields claim some of them. They merge runs of
' fields whose names differ only in one or two trailing digits into one tagged entry, and write
' other non-empty fields as "[nnnn]value" keyed by the four-digit ELF number. Both append and
' clear the class-level gstrSpecialFieldValue and add to mintRecordCount, while WriteToFile puts
' the text on disk and reports its outcome through status events and the log.
#Region "Option Statement"

Option Strict Off
Option Explicit On

#End Region

Imports Microsoft.VisualBasic
Imports System.Data.OleDb


Partial Public NotInheritable Class EFASTPrint2005


#Region "Variable & Class Instances"
#End Region

#Region "Export File Generation"

    ''' <summary>
    ''' Builds one FIL record for a main form page: a fixed header, field entries in the order the
    ''' page lists them, a closing "#", and a four-digit length prefix added last. On a normal
    ''' return gstrSpecialFieldValue has been written or cleared, and mintRecordCount has grown by
    ''' one.
    ''' </summary>
    Private Function ExportFILData(ByVal MyPage As Page) As String

        ' Any runtime error jumps to ErrHandler, which reports it and raises it again to the
        ' caller.
        On Error GoTo ErrHandler

        Dim i As Integer
        Dim j As Integer
        Dim lngDataLength As Long
        Dim boolIsHoldingValue As Boolean
        Dim strPreviousFieldData As String
        Dim strPrevFieldPrefix As String
        Dim strTemp As String
        Dim strTempFieldName As String
        Dim strHoldingData As String
        Dim strMultiOccurData As String

        ' The header is "****[FIL" padded with spaces, then a form code and the page number; page
        ' 3 of the F3A data form gives "****[FIL       55    PG003 ]".
        ExportFILData = "****[FIL       "

        ' "55Z" takes the place of one padding space, so both header variants have the same width.
        If MyPage.FormID = ePageFormId.eF3ADataForm Then
            ExportFILData = ExportFILData & "55"
            ExportFILData = ExportFILData & "    PG" & Format(MyPage.PageNumber, "000") & " ]"
        Else
            ExportFILData = ExportFILData & "55Z"
            ExportFILData = ExportFILData & "   PG" & Format(MyPage.PageNumber, "000") & " ]"
        End If

        ExportFILData = ExportFILData & ""

        ' Fields are visited in collection order, and grouping depends on that order: only fields
        ' next to each other in the loop can join one multi-occurrence entry.
        For i = 0 To MyPage.Fields(myEFAST_DS).Count - 1

            ' The return code picks the handling. 3 writes gstrSpecialFieldValue in place of the
            ' field, and 1 writes any text left in strPreviousFieldData in place of the field. 2
            ' writes that text and still treats the field normally below, and any other code goes
            ' straight to normal handling.
            j = Handle_Special_Fields(MyPage.Fields(myEFAST_DS).ItemByIndex(i), strPreviousFieldData)

            If j = 3 Then
                ExportFILData = ExportFILData & gstrSpecialFieldValue
                gstrSpecialFieldValue = ""
            ElseIf j = 1 Then
                If Not strPreviousFieldData = "" Then
                    ExportFILData = ExportFILData & strPreviousFieldData
                    strPreviousFieldData = ""
                End If
            ElseIf j = 2 Then
                If Not strPreviousFieldData = "" Then
                    ExportFILData = ExportFILData & strPreviousFieldData
                    strPreviousFieldData = ""
                End If

            End If

            ' Codes 3 and 1 skip normal handling, but strPrevFieldPrefix is still updated from
            ' this field's name after the block.
            If j <> 3 And j <> 1 Then

                ' A field counts as multi-occurrence when its name ends in a digit, its last five
                ' characters hold no "IND" and its last six no "CODE". "AMT01" qualifies, while
                ' "TYPE-IND1" and "PLAN-CODE2" fall to the single-field branch.
                If IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 1)) And InStr(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 5), "IND") < 1 And (IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 1)) And InStr(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 6), "CODE") < 1) Then

                    ' With two trailing digits the group key is the name minus both digits,
                    ' otherwise minus one, matching how strPrevFieldPrefix is cut at the end of
                    ' each pass.
                    If IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 2)) Then

                        ' Multi Occurance Data fields occur in pairs of numerics such as 01 02 etc.
                        If strPrevFieldPrefix = Left(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, Len(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName) - 2) Then

                            ' A later occurrence adds only its value, after a space, under the
                            ' first occurrence's ELF tag, and empty values are skipped; LINE01
                            ' (ELF 120, "A") then LINE02 ("B") build "[0120]A B".
                            If Not MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value = "" Then
                                strMultiOccurData = strMultiOccurData & " " & MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value
                            End If
                            boolIsHoldingValue = True
                        Else

                            ' A new group first flushes the held one; held text whose trimmed form
                            ' ends in "]" is a tag with no values and is dropped rather than
                            ' written.
                            If boolIsHoldingValue Then
                                If Right(Trim(strMultiOccurData), 1) = "]" Then
                                    strMultiOccurData = ""
                                Else
                                    ExportFILData = ExportFILData & strMultiOccurData & ""
                                    strMultiOccurData = ""
                                End If
                            End If
                            ' Start a new held entry with this field's tag and value; it is
                            ' written only when a later field breaks the group or the loop ends.
                            strMultiOccurData = "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value
                            boolIsHoldingValue = True

                        End If

                    Else

                        ' Same grouping for names ending in a single digit, keyed on the name
                        ' minus that digit.
                        If strPrevFieldPrefix = Left(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, Len(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName) - 1) Then
                            If Not MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value = "" Then
                                strMultiOccurData = strMultiOccurData & " " & MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value
                            End If
                            boolIsHoldingValue = True
                        Else
                            If boolIsHoldingValue Then
                                If Right(Trim(strMultiOccurData), 1) = "]" Then
                                    strMultiOccurData = ""
                                Else
                                    ExportFILData = ExportFILData & strMultiOccurData & ""
                                    strMultiOccurData = ""
                                End If
                            End If
                            strMultiOccurData = "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value
                            boolIsHoldingValue = True
                        End If

                    End If

                Else

                    ' A field outside the multi-occurrence rule ends any held group, which is
                    ' flushed here so the group's text comes before this field in the record.
                    If boolIsHoldingValue Then
                        If Right(Trim(strMultiOccurData), 1) = "]" Then
                            strMultiOccurData = ""
                        Else
                            ExportFILData = ExportFILData & strMultiOccurData & ""
                            strMultiOccurData = ""
                        End If
                        boolIsHoldingValue = False
                    End If

                    ' Blank or whitespace-only values produce no entry.
                    If Trim(MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value) <> "" Then
                        ' Reaching here with a trailing digit means "IND" or "CODE" sits near the
                        ' end of the name.
                        If IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 1)) Then
                            ' For indicator-style input ("1", "X" in any case, or a name
                            ' containing "-IND") the written value is FieldFormat when set, else
                            ' the name's last digit, so "TYPE-IND3" with "X" and no FieldFormat
                            ' gives "[nnnn]3".
                            If (MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value = "1") Or (UCase(MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value) = "X") Or InStr(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, "-IND") > 0 Then
                                If MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldFormat <> "" Then
                                    ExportFILData = ExportFILData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldFormat & ""
                                Else
                                    ExportFILData = ExportFILData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber, "0000") & "]" & Right(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 1) & ""
                                End If
                            Else
                                ExportFILData = ExportFILData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value & ""
                            End If
                        Else
                            ' Names without a trailing digit: a DisplayFormat of "X" in any case
                            ' writes "1" whatever the value, otherwise the value is written as
                            ' given.
                            Select Case UCase(MyPage.Fields(myEFAST_DS).ItemByIndex(i).DisplayFormat)
                                Case "X"
                                    ExportFILData = ExportFILData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber, "0000") & "]1"
                                Case Else
                                    ExportFILData = ExportFILData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value & ""
                            End Select
                        End If
                    End If

                End If

            End If

            ' Keep the name with up to two trailing digits removed as the key for the next field:
            ' "LINE01" becomes "LINE" and "AMT3" becomes "AMT".
            strPrevFieldPrefix = MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName

            If IsNumeric(Right(strPrevFieldPrefix, 1)) Then
                strPrevFieldPrefix = Left(strPrevFieldPrefix, Len(strPrevFieldPrefix) - 1)

                If IsNumeric(Right(strPrevFieldPrefix, 1)) Then
                    strPrevFieldPrefix = Left(strPrevFieldPrefix, Len(strPrevFieldPrefix) - 1)
                End If

            End If

        Next

        ' The loop can end while a group is still held, so it is flushed here with the same
        ' empty-tag rule.
        If boolIsHoldingValue Then
            If Right(Trim(strMultiOccurData), 1) = "]" Then
                strMultiOccurData = ""
            Else
                ExportFILData = ExportFILData & strMultiOccurData & ""
                strMultiOccurData = ""
            End If
            boolIsHoldingValue = False
        End If
        ' Then a pending special value is written, unless its first "]" is its last character,
        ' which means a tag with no value.
        If Not (gstrSpecialFieldValue = "") Then
            If InStr(gstrSpecialFieldValue, "]") = Len(gstrSpecialFieldValue) Then
                gstrSpecialFieldValue = ""
            Else
                ExportFILData = ExportFILData & gstrSpecialFieldValue & ""
                gstrSpecialFieldValue = ""
            End If
        End If

        ' The "#" closes the body before its length is measured.
        ExportFILData = ExportFILData & "#"

        ' The length counts the four prefix digits too, so a 30-character body gives "0034"; a
        ' body over 9995 characters makes Format emit five or more digits.
        lngDataLength = Len(ExportFILData) + 4
        ExportFILData = Format(lngDataLength, "0000") & ExportFILData

        ' Reached only when the record was built without error.
        mintRecordCount = mintRecordCount + 1

        Exit Function
' RaiseMessage reports the generic error, then Err.Raise passes the original number and
' description up to the caller.
ErrHandler:
        RaiseMessage(EFAST.CONST_ERROR_90000)
        Err.Raise(Err.Number, , Err.Description)

        ExportFILData = "ERROR"
    End Function

    ''' <summary>
    ''' Writes strData to strFilename, creating its folder first when missing. A failed folder
    ''' creation or write is raised as a status event for theJobNumber, logged, and answered with
    ''' False; True means the text was written and the writer closed.
    ''' </summary>
    Private Function WriteToFile(ByVal theJobNumber As Integer, ByVal strData As String, ByVal strFilename As String) As Boolean

        Dim Folder As String
        Dim ex As Exception

        Folder = System.IO.Path.GetDirectoryName(strFilename)

        ' A created folder is reported and logged as its own outcome; if creation fails the
        ' function returns before the file is opened.
        If System.IO.Directory.Exists(Folder) = False Then
            Try
                System.IO.Directory.CreateDirectory(Folder)
                RaiseProcessStatusEvent(theJobNumber, ThePrintJobName, strFilename, Now.ToString, ePrintJobOutcome.CreatedFolderForDOLFile)
                LogThis("Created folder for file: " & strFilename)
            Catch ex
                RaiseProcessStatusEvent(theJobNumber, ThePrintJobName, strFilename, Now.ToString, ePrintJobOutcome.FailedToCreatedFolderForDOLFile)
                LogThis("Failed to create  folder for file: " & strFilename & " " & ex.Message)
                Return (False)
            End Try
        End If

        ' The writer is opened outside any Try, so an error opening the file reaches the caller
        ' instead of returning False; an existing file is replaced.
        Dim sw As New System.IO.StreamWriter(strFilename)

        Try
            ' Flush then Close commit the text; a failure in Write, Flush or Close is reported as
            ' a failed ELF write and returns False.
            sw.Write(strData)
            sw.Flush()
            sw.Close()
        Catch ex
            RaiseProcessStatusEvent(theJobNumber, ThePrintJobName, strFilename, Now.ToString, ePrintJobOutcome.FailedToWriteToELFFile)
            LogThis("Failed to write to ELF(DOL) file: " & strFilename & " " & ex.Message)
            Return (False)
        End Try

        Return (True)
    End Function

    ''' <summary>
    ''' Builds one SCH record for a schedule page in the same shape as ExportFILData. Only InBarcode
    ''' fields take part, the header carries schedule and page occurrence numbers, Schedule R trims
    ''' some special values, and ELF field 2295 is reshaped. It has no error handler, so runtime
    ''' errors go straight to the caller.
    ''' </summary>
    Private Function ExportSCHData(ByVal MyPage As Page, ByVal lngSchOccur As Long, ByVal lngPageOccur As Long) As String

        Dim i As Integer
        Dim j As Integer
        Dim lngDataLength As Long
        Dim boolIsHoldingValue As Boolean
        Dim strPreviousFieldData As String
        Dim strPrevFieldPrefix As String
        Dim strTemp As String
        Dim strTempFieldName As String
        Dim strHoldingData As String
        Dim strMultiOccurData As String
        Dim strELFValue As String
        Dim str2295FormNumber As String
        Dim str2295Barcode As String
        Dim str2295DOLData As String

        ' Schedule occurrence 1, a Schedule A page, page occurrence 2 and page 5 give "****[SCH
        ' 001A  0002 PG005 ]".
        ExportSCHData = "****[SCH  "

        ExportSCHData = ExportSCHData & Format(lngSchOccur, "000")

        ' Each schedule code fills three characters so later parts stay aligned; a FormID not
        ' listed adds nothing, leaving the header three characters shorter.
        Select Case MyPage.FormID
            Case ePageFormId.eA5500SchOneData
                ExportSCHData = ExportSCHData & "A  "
            Case ePageFormId.eA5500SchTwoData
                ExportSCHData = ExportSCHData & "B  "
            Case ePageFormId.eA55005500SchCData
                ExportSCHData = ExportSCHData & "C  "
            Case ePageFormId.eA5500SchDData
                ExportSCHData = ExportSCHData & "D  "
            Case ePageFormId.eADM5500SchEPageData
                ExportSCHData = ExportSCHData & "E  "
            Case ePageFormId.eAWelSch1Data
                ExportSCHData = ExportSCHData & "F  "
            Case ePageFormId.eA5500SchHData
                ExportSCHData = ExportSCHData & "H  "
            Case ePageFormId.eA5500SchIData
                ExportSCHData = ExportSCHData & "I  "
            Case ePageFormId.eA5500SchRData
                ExportSCHData = ExportSCHData & "R  "
            Case ePageFormId.eA2 'added for SFP-248
                ExportSCHData = ExportSCHData & "G  "
            Case ePageFormId.eADM5500SchPData
                ExportSCHData = ExportSCHData & "P  "
            Case ePageFormId.eADM5500SchTData
                ExportSCHData = ExportSCHData & "T  "
            Case ePageFormId.eADM5500SSAData
                ExportSCHData = ExportSCHData & "SSA"

        End Select

        ExportSCHData = ExportSCHData & Format(lngPageOccur, "0000")
        ExportSCHData = ExportSCHData & " PG" & Format(MyPage.PageNumber, "000") & " ]"

        For i = 0 To MyPage.Fields(myEFAST_DS).Count - 1

            ' Fields not marked InBarcode are skipped entirely, prefix update included, so they
            ' neither write anything nor break a group around them.
            If MyPage.Fields(myEFAST_DS).ItemByIndex(i).InBarcode = True Then

                j = Handle_Special_Fields(MyPage.Fields(myEFAST_DS).ItemByIndex(i), strPreviousFieldData)
                If j = 3 Then
                    ExportSCHData = ExportSCHData & gstrSpecialFieldValue
                    gstrSpecialFieldValue = ""
                ElseIf j = 1 Then
                    If Not strPreviousFieldData = "" Then
                        ' On Schedule R a special value tagged [0250] or [0260] is cut to its tag
                        ' plus one character, so "[0250]YES" becomes "[0250]Y". Substring(0, 6)
                        ' needs at least six characters, and a shorter value raises to the caller.
                        If MyPage.FormID = ePageFormId.eA5500SchRData Then
                            If (strPreviousFieldData.Substring(0, 6) = "[0250]" Or strPreviousFieldData.Substring(0, 6) = "[0260]") Then
                                If Len(strPreviousFieldData) > 6 Then
                                    strPreviousFieldData = Left(strPreviousFieldData, 7)
                                End If
                                ExportSCHData = ExportSCHData & strPreviousFieldData
                            Else
                                ExportSCHData = ExportSCHData & strPreviousFieldData
                            End If
                        Else
                            ExportSCHData = ExportSCHData & strPreviousFieldData
                        End If
                        strPreviousFieldData = ""
                    End If
                ElseIf j = 2 Then
                    ' Code 2 appends the text with no emptiness check; an empty string adds
                    ' nothing.
                    ExportSCHData = ExportSCHData & strPreviousFieldData
                    strPreviousFieldData = ""
                End If
                If j <> 3 And j <> 1 Then

                    If IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 1)) And InStr(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 5), "IND") < 1 And (IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 1)) And InStr(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 6), "CODE") < 1) Then

                        If IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 2)) Then

                            ' Multi Occurance Data fields occur in pairs of numerics such as 01 02 etc.
                            If strPrevFieldPrefix = Left(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, Len(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName) - 2) Or strPrevFieldPrefix = Left(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, Len(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName) - 1) Then

                                ' Empty values are appended here too, adding a lone space; a group
                                ' of only empty values still trims down to its tag and is dropped
                                ' when flushed.
                                strMultiOccurData = strMultiOccurData & " " & MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value
                                boolIsHoldingValue = True
                            Else

                                If boolIsHoldingValue Then
                                    If Right(Trim(strMultiOccurData), 1) = "]" Then
                                        strMultiOccurData = ""
                                    Else
                                        ExportSCHData = ExportSCHData & strMultiOccurData & ""
                                        strMultiOccurData = ""
                                    End If
                                End If
                                strMultiOccurData = "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value
                                boolIsHoldingValue = True

                            End If

                        Else

                            ' Single trailing digit: keyed on the name minus that digit, with
                            ' empty values also appended.
                            If strPrevFieldPrefix = Left(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, Len(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName) - 1) Then
                                strMultiOccurData = strMultiOccurData & " " & MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value
                                boolIsHoldingValue = True
                            Else
                                If boolIsHoldingValue Then
                                    If Right(Trim(strMultiOccurData), 1) = "]" Then
                                        strMultiOccurData = ""
                                    Else
                                        ExportSCHData = ExportSCHData & strMultiOccurData & ""
                                        strMultiOccurData = ""
                                    End If
                                End If
                                strMultiOccurData = "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value
                                boolIsHoldingValue = True
                            End If

                        End If

                    Else

                        ' Flush any held group before writing this standalone field.
                        If boolIsHoldingValue Then
                            If Right(Trim(strMultiOccurData), 1) = "]" Then
                                strMultiOccurData = ""
                            Else
                                ExportSCHData = ExportSCHData & strMultiOccurData & ""
                                strMultiOccurData = ""
                            End If
                            boolIsHoldingValue = False
                        End If

                        If Trim(MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value) <> "" Then
                            If IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 1)) Then
                                If (MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value = "1") Or (UCase(MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value) = "X") Or InStr(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, "-IND") > 0 Then
                                    If Not MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldFormat = "" Then
                                        ExportSCHData = ExportSCHData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldFormat & ""
                                    Else
                                        ExportSCHData = ExportSCHData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber, "0000") & "]" & Right(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName, 1) & ""
                                    End If

                                Else
                                    ExportSCHData = ExportSCHData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value & ""
                                End If
                            Else
                                Select Case UCase(MyPage.Fields(myEFAST_DS).ItemByIndex(i).DisplayFormat)
                                    Case "X"
                                        ExportSCHData = ExportSCHData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber, "0000") & "]1"
                                    Case Else
                                        ' ELF field 2295 is written in the DOL form from
                                        ' GetSchedBPageEFIN2295Fields, so "1234" goes out as
                                        ' "[2295]1230".
                                        If MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber = 2295 Then
                                            strELFValue = MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value

                                            Call GetSchedBPageEFIN2295Fields(strELFValue, str2295FormNumber, str2295Barcode, str2295DOLData)
                                            'Use the 4 digit Form Number instead of 2 characters of Barcode field
                                            ExportSCHData = ExportSCHData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber, "0000") & "]" & str2295DOLData & ""
                                        Else
                                            ExportSCHData = ExportSCHData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(i).Value & ""
                                        End If

                                End Select
                            End If
                        End If

                    End If

                End If

                ' Prefix key for the next InBarcode field, cut as in ExportFILData.
                strPrevFieldPrefix = MyPage.Fields(myEFAST_DS).ItemByIndex(i).FieldName
                If IsNumeric(Right(strPrevFieldPrefix, 1)) Then
                    strPrevFieldPrefix = Left(strPrevFieldPrefix, Len(strPrevFieldPrefix) - 1)
                    If IsNumeric(Right(strPrevFieldPrefix, 1)) Then
                        strPrevFieldPrefix = Left(strPrevFieldPrefix, Len(strPrevFieldPrefix) - 1)
                    End If
                End If
            End If
        Next

        ' A group still held when the loop ends is flushed with the same empty-tag rule.
        If boolIsHoldingValue Then
            If Right(Trim(strMultiOccurData), 1) = "]" Then
                strMultiOccurData = ""
            Else
                ExportSCHData = ExportSCHData & strMultiOccurData & ""
                strMultiOccurData = ""
            End If
            boolIsHoldingValue = False
        End If
        If Not (gstrSpecialFieldValue = "") Then
            If InStr(gstrSpecialFieldValue, "]") = Len(gstrSpecialFieldValue) Then
                gstrSpecialFieldValue = ""
            Else
                ' The Schedule R trim also applies to a special value still pending after the
                ' loop, with the same six-character requirement.
                If (MyPage.FormID = ePageFormId.eA5500SchRData) Then
                    If (gstrSpecialFieldValue.Substring(0, 6) = "[0250]" Or gstrSpecialFieldValue.Substring(0, 6) = "[0260]") Then
                        If Len(gstrSpecialFieldValue) > 6 Then
                            gstrSpecialFieldValue = Left(gstrSpecialFieldValue, 7)
                        End If
                        ExportSCHData = ExportSCHData & gstrSpecialFieldValue
                    Else
                        ExportSCHData = ExportSCHData & gstrSpecialFieldValue
                    End If
                Else
                    ExportSCHData = ExportSCHData & gstrSpecialFieldValue
                End If
                gstrSpecialFieldValue = ""
            End If
        End If

        ExportSCHData = ExportSCHData & "#"

        ' The length prefix includes its own four digits, as in ExportFILData.
        lngDataLength = Len(ExportSCHData) + 4
        ExportSCHData = Format(lngDataLength, "0000") & ExportSCHData

        mintRecordCount = mintRecordCount + 1

    End Function

    ''' <summary>
    ''' Derives form, barcode and DOL parts of a field-2295 value into its ByRef arguments; sIn is
    ''' ByVal, so the caller's string is not changed.
    ''' </summary>
    Private Sub GetSchedBPageEFIN2295Fields(ByVal sIn As String, ByRef sForm As String, ByRef sBarcode As String, ByRef sDOLFile As String)


        ' Nothing, empty or one-character input sets every output to "0".
        If sIn Is Nothing OrElse sIn.Length = 0 OrElse sIn.Length = 1 Then
            sIn = "0" : sForm = "0" : sBarcode = "0" : sDOLFile = "0"
            Exit Sub
        End If

        ' Only the first four characters count: "12345" is treated as "1234".
        If sIn.Length > 4 Then
            sIn = Left(sIn, 4)
        End If

        ' After the checks above the length is always between 2 and 4.
        Debug.Assert(sIn.Length >= 2 And sIn.Length <= 4)

        Dim ln As Integer = sIn.Length

        ' The form part drops the last character and the barcode puts "0" in its place, so "1234"
        ' gives form "123" and barcode and DOL "1230", and "AB" gives "A" and "A0".
        sForm = Left(sIn, ln - 1)
        sBarcode = sForm & "0"
        sDOLFile = sBarcode

    End Sub

#End Region


End Class
