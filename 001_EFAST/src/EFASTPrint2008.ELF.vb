' Builds the fixed-width ELF records for a filing and encrypts the finished .DOL file together
' with its numbered attachment files. Every record is a four-digit length, a "****" tag, its
' fields and a closing "#". ExportATT, CreateELFHeader and CreateELFSummary add to the shared
' mintRecordCount, and the summary writes out the mintCount_UAT and mintCount_UAI counters that
' ExportATT raises, so attachments must be exported before the summary is built. m_FilingName
' names the ".NNN" files listed in UAI records as well as the files EncryptDOL moves. The record
' builders report an error and re-raise it, while EncryptDOL and ReadfromFile raise status events
' and return False.
#Region "Imports directives"
Option Strict Off
Option Explicit On
Imports System.Reflection
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
#End Region

Partial Public NotInheritable Class EFASTPrint2008

#Region "EFAST Print General Class Variables"

    'Class constants

    'Purpose of this structure is for a generalized description of use of a 
    '   Attachment
#End Region

#Region "Public class variable to hold count of filing pages and ELF record counts"

#End Region

#Region "EFASTPrint.Pages() variables and procedures"

#End Region

#Region "EFASTPrint.Attachments() variables and procedures"

    ''' <summary>
    ''' Walks Attachments in order and joins one record per attachment: a UAT record of varying
    ''' length that carries the text itself for text-format attachments, or a fixed 100-character
    ''' UAI record naming an external file for every other format. lngStartIndex shifts the file
    ''' numbering, so with lngStartIndex 10 the first UAI file gets extension 00B.
    ''' </summary>
    Private Function ExportATT(Optional ByVal lngStartIndex As Long = 0) As String
        ' Any error, including one GetField rethrows, jumps to Proc_Err, which reports it and
        ' raises it again, so the caller never receives a partial string.
        On Error GoTo Proc_Err
        Dim ATTContent As String
        Dim I As Integer
        Dim J As Integer
        Dim intIndex As Integer
        Dim strTempContent As String
        Dim strNumber As String
        Dim strFileName As String
        Dim strComment As String

        ' Counts only file (UAI) attachments, so their names stay consecutive: a text, file, file
        ' sequence yields .001 and .002.
        intIndex = 0 'Variable to track number of attachments for naming purposes

        strTempContent = ""
        ' When Count is 0 the loop is skipped and ATTContent, never assigned, comes back as
        ' Nothing.
        For I = 0 To Attachments.Count - 1

            If Attachments.Item(I).Attachment_Format = Att_Format.TEXT_ATTACHMENT Then
                mintCount_UAT += 1

                'UAT Record - Text Type attachment
                If Attachments.Item(I).AttachTo = Att_To.Field Then
                    ' Field-level locator: schedule occurrence in 3 digits, the form code, page
                    ' occurrence in 4 digits, "PG" plus page number in 3 digits, and "FD" plus the
                    ' field's ELF number in 4 digits. The later branches keep this layout but zero
                    ' the parts that don't apply.
                    strTempContent &= "****[UAT  "
                    strTempContent &= Space(60)
                    strTempContent &= GetAttachmentTypeLetter(Attachments.Item(I).Attachment_Type)
                    strTempContent &= "  "
                    ' PageIndex must point at an existing page. Format pads with zeros but never
                    ' cuts, so 7 becomes "007" while 1234 would take four places and shift every
                    ' later field.
                    strTempContent &= Format(Pages.Item(Attachments.Item(I).PageIndex).Schedule_Occurrence, "000")
                    strTempContent &= GetFormScheduleAttachedTo(Pages.Item(Attachments.Item(I).PageIndex).FormID)
                    strTempContent &= Format(Pages.Item(Attachments.Item(I).PageIndex).Page_Occurrence, "0000")
                    strTempContent &= "PG"
                    strTempContent &= Format(Pages.Item(Attachments.Item(I).PageIndex).PageNumber, "000")
                    strTempContent &= "FD"
                    ' If the field isn't on the page, GetField rethrows and the whole export ends
                    ' in Proc_Err.
                    strTempContent &= Format(GetField(Attachments.Item(I).Field, Attachments.Item(I).PageIndex), "0000")
                    strTempContent &= " "
                    strTempContent &= "]"
                ElseIf Attachments.Item(I).AttachTo = Att_To.Page Then
                    ' Page-level: same as the field branch, but the field number is fixed at
                    ' "0000".
                    strTempContent &= "****[UAT  "
                    strTempContent &= Space(60)
                    strTempContent &= GetAttachmentTypeLetter(Attachments.Item(I).Attachment_Type)
                    strTempContent &= "  "
                    strTempContent &= Format(Pages.Item(Attachments.Item(I).PageIndex).Schedule_Occurrence, "000")
                    strTempContent &= GetFormScheduleAttachedTo(Pages.Item(Attachments.Item(I).PageIndex).FormID)
                    strTempContent &= Format(Pages.Item(Attachments.Item(I).PageIndex).Page_Occurrence, "0000")
                    strTempContent &= "PG"
                    strTempContent &= Format(Pages.Item(Attachments.Item(I).PageIndex).PageNumber, "000")
                    strTempContent &= "FD"
                    strTempContent &= "0000"
                    strTempContent &= " "
                    strTempContent &= "]"
                ElseIf Attachments.Item(I).AttachTo = Att_To.Schedule Then
                    ' Schedule-level: page occurrence, page number and field are all zeroed; only
                    ' the schedule occurrence and form code come from the page.
                    strTempContent &= "****[UAT  "
                    strTempContent &= Space(60)
                    strTempContent &= GetAttachmentTypeLetter(Attachments.Item(I).Attachment_Type)
                    strTempContent &= "  "
                    strTempContent &= Format(Pages.Item(Attachments.Item(I).PageIndex).Schedule_Occurrence, "000")
                    strTempContent &= GetFormScheduleAttachedTo(Pages.Item(Attachments.Item(I).PageIndex).FormID)
                    strTempContent &= "0000"
                    strTempContent &= "PG"
                    strTempContent &= "000"
                    strTempContent &= "FD"
                    strTempContent &= "0000"
                    strTempContent &= " "
                    strTempContent &= "]"
                ElseIf Attachments.Item(I).AttachTo = Att_To.Filing Then
                    ' Filing-level: no page is read, and three spaces stand in the form-code
                    ' position.
                    strTempContent &= "****[UAT  "
                    strTempContent &= Space(60)
                    strTempContent &= GetAttachmentTypeLetter(Attachments.Item(I).Attachment_Type)
                    strTempContent &= "  "
                    strTempContent &= "000"
                    strTempContent &= "   "
                    strTempContent &= "0000"
                    strTempContent &= "PG"
                    strTempContent &= "000"
                    strTempContent &= "FD"
                    strTempContent &= "0000"
                    strTempContent &= " "
                    strTempContent &= "]"
                End If

                'Divide the Attachment text into 80 BYTE segments if needed and append
                strComment = Attachments.Item(I).AttText
                ' J numbers the segments from 1; each segment's tag is (J-1)*10+100.
                J = 1
                Do While Len(strComment) > 80 And J <> 41
                    ' Segment tags start at 100 and step by 10, so the tags
                    ' run [100], [110], ... [490]. J stops at 41, so at most 40 segments of 80
                    ' characters (3200) are written and any text beyond that is dropped.
                    strTempContent &= "[" & CStr(((J - 1) * 10) + 100) & "]"
                    strTempContent &= Mid(strComment, 1, 80)
                    strComment = Mid(strComment, 81)
                    J += 1
                Loop

                ' Text of 170 characters is written as [100] with 80, [110] with 80, then [120]
                ' with the last 10. Empty text writes no segment, so the record ends in "]#".
                If Len(strComment) > 0 And J <> 41 Then
                    strTempContent &= "[" & CStr(((J - 1) * 10) + 100) & "]"
                    strTempContent &= strComment
                End If

                strTempContent &= "#"

                ' The length includes the four prefix digits themselves, so a 96-character body
                ' gets "0100". PadLeft only pads, so a total of five digits would not be cut.
                Dim strLength As String = (Len(strTempContent) + 4).ToString()
                strTempContent = strLength.PadLeft(4, "0") & strTempContent
            Else
                mintCount_UAI += 1
                ' strTempContent is empty at this point because it is reset after each attachment.
                ' The record therefore starts with the fixed length "0100", which matches the 99
                ' padded characters plus "#".
                strTempContent = "0100" & strTempContent
                'UAI Record - File type attachment
                strTempContent &= "****UAI  "
                strTempContent &= "  "

                intIndex += 1

                ' With zero padding this yields three hex digits: intIndex 1 plus lngStartIndex 10
                ' gives 11, "B", then "00B". EncryptDOL later picks up exactly such
                ' three-hex-digit extensions.
                strNumber = Hex(intIndex + lngStartIndex) 'Make it hexadecimal value so sorting order works correctly
                strNumber = Mid("000", 1, 3 - Len(strNumber)) & strNumber
                strFileName = m_FilingName & "." & strNumber

                strTempContent &= strFileName
                ' Pads the name to 34 characters. A longer name gives Space a negative count,
                ' which raises an error that is handled in Proc_Err.
                strTempContent &= Space(34 - Len(strFileName))
                ' msAtt_Formats and msAtt_Types are indexed directly by the enum values, so every
                ' value used needs an entry.
                strTempContent &= msAtt_Formats(Attachments.Item(I).Attachment_Format)
                strTempContent &= " "
                strTempContent &= msAtt_Types(Attachments.Item(I).Attachment_Type)
                If Attachments.Item(I).AttachTo = Att_To.Field Then
                    strTempContent &= Format(Pages.Item(Attachments.Item(I).PageIndex).Schedule_Occurrence, "000")
                    ' Choose is 1-based, so FormID 0 selects msForms' first entry. Unlike UAT
                    ' records, this takes the code from msForms rather than from
                    ' GetFormScheduleAttachedTo.
                    strTempContent &= Choose(Pages.Item(Attachments.Item(I).PageIndex).FormID + 1, msForms)
                    strTempContent &= Format(Pages.Item(Attachments.Item(I).PageIndex).Page_Occurrence, "0000")
                    strTempContent &= "PG"
                    strTempContent &= Format(Pages.Item(Attachments.Item(I).PageIndex).PageNumber, "000")
                    strTempContent &= "FD"
                    strTempContent &= GetField(Attachments.Item(I).Field, Attachments.Item(I).PageIndex).ToString.PadLeft(4, "0")
                    ' Pads the record to 99 characters so "#" becomes the 100th, matching the
                    ' "0100" prefix.
                    strTempContent &= Space(99 - strTempContent.Length)
                    strTempContent &= "#"
                ElseIf Attachments.Item(I).AttachTo = Att_To.Page Then
                    strTempContent &= Format(Pages.Item(Attachments.Item(I).PageIndex).Schedule_Occurrence, "000")
                    strTempContent &= Choose(Pages.Item(Attachments.Item(I).PageIndex).FormID + 1, msForms)
                    strTempContent &= Format(Pages.Item(Attachments.Item(I).PageIndex).Page_Occurrence, "0000")
                    strTempContent &= "PG"
                    strTempContent &= Format(Pages.Item(Attachments.Item(I).PageIndex).PageNumber, "000")
                    strTempContent &= "FD"
                    strTempContent &= "0000"
                    strTempContent &= Space(99 - strTempContent.Length)
                    strTempContent &= "#"

                ElseIf Attachments.Item(I).AttachTo = Att_To.Schedule Then
                    strTempContent &= Format(Pages.Item(Attachments.Item(I).PageIndex).Schedule_Occurrence, "000")
                    strTempContent &= Choose(Pages.Item(Attachments.Item(I).PageIndex).FormID + 1, msForms)
                    strTempContent &= "0000"
                    strTempContent &= "PG"
                    strTempContent &= "000"
                    strTempContent &= "FD"
                    strTempContent &= "0000"
                    strTempContent &= Space(99 - strTempContent.Length)
                    strTempContent &= "#"
                ElseIf Attachments.Item(I).AttachTo = Att_To.Filing Then
                    strTempContent &= "000"
                    strTempContent &= "   "
                    strTempContent &= "0000"
                    strTempContent &= "PG"
                    strTempContent &= "000"
                    strTempContent &= "FD"
                    strTempContent &= "0000"
                    strTempContent &= Space(99 - strTempContent.Length)
                    strTempContent &= "#"
                End If
            End If

            ' Each attachment counts as one record, whichever kind it is.
            mintRecordCount += 1
            ATTContent &= strTempContent
            strTempContent = ""
        Next I

        Return ATTContent

' Reached only through On Error, since the normal path returns first. The error keeps its original
' number and description after CONST_ERROR_90002 is reported.
Proc_Err:
        RaiseMessage(CONST_ERROR_90002)
        Err.Raise(Err.Number, , Err.Description)
    End Function

#End Region

    ''' <summary>
    ''' Looks up the field by key in the page's Fields collection for myEFAST_DS and returns its ELF
    ''' number.
    ''' </summary>
    Private Function GetField(ByVal strFieldID As String, ByVal lngPageIndex As Long) As Long
        Try
            Return Me._Pages.Item(lngPageIndex).Fields(myEFAST_DS).ItemByKey(strFieldID).FieldELFNumber
        Catch ex As Exception
            RaiseProcessStatusEvent(myPrintJobNumber.ToString(), ThePrintJobName, ex.Message, Now.ToString(), ePrintJobOutcome.ELFFieldNotOnPage)
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                ' Frame 0 is this method, so the trace names GetField as the source.
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Unable to locate field '" & strFieldID & "' on page: " & ex.Message & ". Print job name: " & ThePrintJobName, TraceLevel.Warning, sf.GetMethod().Name)
            End If
            ' Rethrowing lets ExportATT's handler run too, so a missing field produces both the
            ' ELFFieldNotOnPage status and the CONST_ERROR_90002 message.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds the header record and adds one to mintRecordCount.
    ''' </summary>
    Private Function CreateELFHeader() As String
        On Error GoTo Proc_Err
        Dim ELFHDR As String
        'The ELF HEADER record is 36 BYTES in length
        ELFHDR = ""

        ELFHDR &= "0036"
        ELFHDR &= "****HDR  "
        ELFHDR &= "V"
        ELFHDR &= m_strSDID
        ' Pads SDID to three characters. A longer SDID makes Space raise an error, which ends in
        ' Proc_Err.
        ELFHDR &= Space(3 - Len(m_strSDID))
        ELFHDR &= "000000"
        ' The fixed parts account for 30 of the 36 characters, so the filing type and VALID_YEAR
        ' together must supply 6 for the declared length to hold.
        ELFHDR &= mstrELFFilingType
        ELFHDR &= VALID_YEAR
        ELFHDR &= Space(6)
        ELFHDR &= "#"

        mintRecordCount += 1
        Return ELFHDR

Proc_Err:
        RaiseMessage(CONST_ERROR_90003)
        Err.Raise(Err.Number, , Err.Description)
    End Function

    ''' <summary>
    ''' Builds the summary from the counters gathered so far, so it reflects only pages and
    ''' attachments counted before the call.
    ''' </summary>
    Private Function CreateELFSummary() As String
        On Error GoTo Proc_Err
        Dim ELFSMY As String
        'ELF Summary record is 112 BYTES in length

        ELFSMY = ""

        ELFSMY &= "0112"                                    'Record Length
        ELFSMY &= "****SUM  "                               'Record Type

        ' 5500 and 5500-EZ page counts are added together and written in two digits.
        ELFSMY &= Format(mint5500_Page_Count + mint5500EZ_Page_Count, "00")                       'Number of 5500s
        ELFSMY &= Format(mintCount_SCHA, "000")            'Number of Schedule A's
        ' These counts are appended without Format, so their width comes from the values as they
        ' are stored.
        ELFSMY &= mintCount_SCHB                            'Number of Schedule B's
        ELFSMY &= mintCount_SCHC                            'Number of Schedule C's
        ELFSMY &= mintCount_SCHD                            'Number of Schedule D's
        ELFSMY &= mintCount_SCHE                            'Number of Schedule E's
        ELFSMY &= mintCount_SCHF                            'Number of Schedule F's
        ELFSMY &= mintCount_SCHG                            'Number of Schedule G's
        ELFSMY &= mintCount_SCHH                            'Number of Schedule H's
        ELFSMY &= mintCount_SCHI                            'Number of Schedule I's
        ELFSMY &= Format(mintCount_SCHP, "000")            'Number of Schedule P's
        ELFSMY &= mintCount_SCHR                            'Number of Schedule R's
        ELFSMY &= mintCount_SCHSSA
        ELFSMY &= Format(mintCount_SCHT, "000")            'Number of Schedule T's
        ELFSMY &= Format(mintSchedule_Page_Count, "0000000") 'Total of all schedules during transmission
        ELFSMY &= Format(mintCount_UAI, "0000")            'Number of Unsupported Attachments (as attachments) during transmission
        ELFSMY &= Format(mintCount_UAT, "0000")            'Number of Unsupported Attachments (as fields/comments) during transmission
        ' The count plus one goes in three digits, so 4 is written as "005". At 1000 or more the
        ' field is "000".
        If mintFilings_Count < 1000 Then
            ELFSMY &= Format(mintFilings_Count + 1, "000")     'Number of Filing Forms, total of all 5500's, Schedule A's and assorted schedules during transmission including Unsupported Attachments (as attachments)
        Else
            ELFSMY &= "000"     'Number of Filing Forms, total of all 5500's, Schedule A's and assorted schedules during transmission including Unsupported Attachments (as attachments)
        End If
        ELFSMY &= " "       'Pin1 Validation Indicator
        ELFSMY &= " "       'Pin2 Validation Indicator

        ' PINs pad to 16 characters and signer IDs to 9. A longer value makes Space raise an
        ' error, which ends in Proc_Err.
        ELFSMY &= m_strPin1 & Space(16 - Len(m_strPin1))    'Pin1
        ELFSMY &= m_strSignerID1 & Space(9 - Len(m_strSignerID1))       'Signer 1 I.D.

        ELFSMY &= " "   'Filler
        ELFSMY &= m_strPin2 & Space(16 - Len(m_strPin2))    'Pin2
        ELFSMY &= m_strSignerID2 & Space(9 - Len(m_strSignerID2))       'Signer 2 I.D.
        ELFSMY &= Space(6)   'Filler
        ELFSMY &= "#"

        mintRecordCount += 1
        Return ELFSMY

Proc_Err:
        RaiseMessage(CONST_ERROR_90004)
        Err.Raise(Err.Number, , Err.Description)
    End Function

    ''' <summary>
    ''' Builds the transmitter record. Unlike the header and summary, it does not add to
    ''' mintRecordCount.
    ''' </summary>
    Private Function Create_Trans_Record() As String
        On Error GoTo Proc_Err
        Dim ELFDWD As String

        'Transmitter Record is 64 bytes
        ELFDWD = ""

        ELFDWD &= "0064"
        ELFDWD &= "****TRANS"
        ELFDWD &= msRecordTypes(mintRecordTypeIND)      'Record Type (See Transmitter Record Types)
        ' CInt raises an error on non-numeric EFIN or EIN text, which ends in Proc_Err. Format
        ' restores any leading zeros the conversion dropped.
        ELFDWD &= Format(CInt(mstrEFIN), "000000")
        ELFDWD &= Format(CInt(mstrEIN), "000000000")
        ELFDWD &= " "                                   'Filler
        ' The fixed parts take 58 of the 64 characters, leaving 6 for the record type and this
        ' one-character code. With a five-character record type, this code lands at character 35,
        ' the one EncryptDOL tests.
        ELFDWD &= msTransTypes(mintTransType)           'Transmission Type "P" = Production
        ELFDWD &= "OCX 2008" & Space(12)
        ELFDWD &= Space(8)                              'Filler
        ELFDWD &= "#"                                   'Indicates the End of the record

        Return ELFDWD

Proc_Err:
        RaiseMessage(CONST_ERROR_90005)
        Err.Raise(Err.Number, , Err.Description)
    End Function

    ''' <summary>
    ''' Encrypts the filing's .DOL file and its attachments once, treats a file that is already
    ''' encrypted as success, and reports every failure by status event and a False result.
    ''' </summary>
    Public Function EncryptDOL(ByVal theJobNumber As Integer) As Boolean
        Dim blnEncrypt As Boolean
        Dim strFileContent As String
        Dim lngStatus As Long
        Dim strTransRecord As String
        Dim streamW As StreamWriter
        Dim fileExtension As String

        Try
            fileExtension = ".DOL"

            'find the DOL file and check if the DOL file is already encrypted
            If ReadfromFile(theJobNumber, m_ELFCreateLocation & m_FilingName & fileExtension, blnEncrypt, strFileContent) Then
                If Not blnEncrypt Then
                    If Len(strFileContent) > 0 Then
                        ' The first 64 characters are the transmitter record, the length
                        ' Create_Trans_Record writes.
                        strTransRecord = Left$(strFileContent, 64)
                    Else
                        RaiseMessage(CONST_ERROR_20011)
                        RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, CONST_ERROR_20011(1), Now.ToString(), ePrintJobOutcome.UnableToEncryptFiling)
                        Return False
                    End If

                    ' Only an "M" at character 35, in either case, is encrypted; any other value
                    ' fails with CONST_ERROR_20012.
                    If UCase$(Mid(strTransRecord, 35, 1)) = "M" Then
                        ' The temp location ends in a separator, which Mid strips so Dir and MkDir
                        ' get a plain folder path.
                        If Dir(Mid(m_ELFTempCreateLocation, 1, Len(m_ELFTempCreateLocation) - 1), FileAttribute.Directory) = "" Then
                            MkDir(Mid(m_ELFTempCreateLocation, 1, Len(m_ELFTempCreateLocation) - 1))
                        End If

                        Try
                            ' The file is moved, not copied. From here the only plain copy is in
                            ' the temp folder until encryption succeeds; on failure it goes back.
                            File.Move(m_ELFCreateLocation & m_FilingName & fileExtension, m_ELFTempCreateLocation & m_FilingName & fileExtension)
                            ' The attachment files (FilingName.NNN) go with it, to be encrypted too.
                            For Each attachmentFile As String In Directory.GetFiles(m_ELFCreateLocation, m_FilingName & ".*")
                                ' Like matches exactly three hex digits after uppercasing, so
                                ' names such as .00B move while .DOL and .RDY do not.
                                If UCase(Path.GetExtension(attachmentFile)) Like ".[0-9A-F][0-9A-F][0-9A-F]" Then File.Move(attachmentFile, m_ELFTempCreateLocation & Path.GetFileName(attachmentFile))
                            Next

                            ' Only a status equal to giCRYPTO_SUCCESS counts as success; any other
                            ' status fails with CONST_ERROR_20009.
                            lngStatus = EFCryp32.EFAST_EncryptDOL(m_strEncryptionKey, m_ELFTempCreateLocation, m_ELFCreateLocation, m_FilingName & fileExtension)
                            If lngStatus = giCRYPTO_SUCCESS Then
                                ' Deletes every filing-named plain file left in temp, so the
                                ' Finally block finds nothing to move back.
                                Kill(m_ELFTempCreateLocation & m_FilingName & ".*")
                                ' Writes a one-line "JF" marker file next to the output before the
                                ' EncryptionComplete event is raised.
                                streamW = New StreamWriter(m_ELFCreateLocation & m_FilingName & ".RDY")
                                streamW.WriteLine("JF")
                                streamW.Flush()
                                streamW.Close()

                                RaiseEvent EncryptionComplete(m_ELFCreateLocation & m_FilingName & fileExtension, m_FilingName)
                                Return True
                            Else
                                RaiseMessage(CONST_ERROR_20009)
                                RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, CONST_ERROR_20009(1), Now.ToString(), ePrintJobOutcome.UnableToEncryptFiling)
                                Return False
                            End If
                        Catch ex As Exception
                            RaiseMessage(CONST_ERROR_20010)
                            RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, CONST_ERROR_20010(1), Now.ToString(), ePrintJobOutcome.UnableToEncryptFiling)
                            Return False
                        Finally
                            ' Plain files still in the temp folder (none after success) go back to
                            ' the create location, unless a file of that name is there.
                            For Each plainFile As String In Directory.GetFiles(m_ELFTempCreateLocation, m_FilingName & ".*")
                                ' Skipping names that already exist keeps File.Move, which refuses
                                ' to overwrite, from throwing inside Finally. Finally runs after
                                ' the Returns above as well.
                                If Not File.Exists(m_ELFCreateLocation & Path.GetFileName(plainFile)) Then File.Move(plainFile, m_ELFCreateLocation & Path.GetFileName(plainFile))
                            Next
                        End Try
                    Else
                        RaiseMessage(CONST_ERROR_20012)
                        RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, CONST_ERROR_20012(1), Now.ToString(), ePrintJobOutcome.UnableToEncryptFiling)
                        Return False
                    End If

                Else
                    ' A file that already holds the CRYPT marker is reported complete without
                    ' being encrypted again.
                    RaiseEvent EncryptionComplete(m_ELFCreateLocation & m_FilingName & fileExtension, m_FilingName)

                    RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, "", Now.ToString(), ePrintJobOutcome.EncryptionComplete)

                    Return True
                End If
            Else
                RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, CONST_ERROR_20011(1), Now.ToString(), ePrintJobOutcome.UnableToEncryptFiling)
                RaiseMessage(CONST_ERROR_20011)
                Return False
            End If

        Catch ex As Exception

            ' Catches failures outside the inner Try, such as a failed MkDir, and turns them into
            ' a False result.
            RaiseMessage(Err.Number, "EncrptDOL method failed with - Description: " & Err.Description)
            RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, ex.Message & " in EncryptDOL", Now.ToString(), ePrintJobOutcome.UnableToEncryptFiling)
            Return False
        End Try
    End Function

    'Return the file content of the file read from the file if the file exists
    Private Function ReadfromFile(ByVal theJobNumber As Integer, ByVal strFilename As String, ByRef blnEncrypt As Boolean, ByRef strFileContent As String) As Boolean
        Dim srFile As StreamReader

        Try
            If Not File.Exists(strFilename) Then
                LogThis("Unable to read file " & strFilename & " to append ELF. File does not exist.")
                RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, "Unable to read file " & strFilename & " to append ELF. File does not exist.", Now.ToString(), ePrintJobOutcome.UnableToReadFileForELFAppend)
                Return False
            End If

            ' The whole file is read into one string, since the marker may appear anywhere in it.
            srFile = New StreamReader(File.OpenRead(strFilename))
            strFileContent = srFile.ReadToEnd()

            blnEncrypt = False

            If Len(strFileContent) > 0 Then
                ' Binary comparison makes the "0040****CRYPT" marker match case-sensitively. An
                ' empty file leaves blnEncrypt False and still returns True, leaving the caller to
                ' reject it.
                If InStr(1, strFileContent, "0040****CRYPT", CompareMethod.Binary) > 0 Then
                    blnEncrypt = True
                Else
                    blnEncrypt = False
                End If
            End If

            srFile.Close()
            Return True

        Catch ex As Exception

            LogThis("Unable to read file " & strFilename & " to append ELF")
            RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, "Unable to read file " & strFilename & " to append ELF " & " " & ex.Message, Now.ToString(), ePrintJobOutcome.UnableToReadFileForELFAppend)
            Return False
        End Try
    End Function

End Class
