Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports VB = Microsoft.VisualBasic
Imports System.Management

Imports System.Runtime.InteropServices

Partial Public NotInheritable Class EFASTPrint2005





    '******* Begin NEW SUMMARY CODE *******
    '******* End NEW SUMMARY CODE *******





    ''' <summary>
    ''' Returns 0 on success. It returns 1 on an unhandled error, when an attachment of a modem DOL
    ''' cannot be copied or when EncryptDOL fails, and returns the code from element 0 of the error
    ''' constant when a check against the existing file fails or the file cannot be written. When
    ''' blnAppend is set, the filing is added to the existing .DOL; otherwise a new file is written.
    ''' </summary>
    Public Function CreateELF(ByVal theJobNumber As Integer, ByVal blnAppend As Boolean) As Integer
        On Error GoTo ERROR_CreateEFILE

        Dim blnComplete As Boolean
        Dim sFile As String
        Dim oSchedules As Schedules = New Schedules(Me)
        Dim oSchedule As Schedule
        Dim i As Integer
        Dim j As Integer
        Dim lngAttStartIndex As Integer
        Dim str5500_Page1 As String
        Dim str5500_Page2 As String
        Dim str5500_Page3 As String
        Dim str5500EZ_Page4 As String
        Dim strSummary As String    '64 byte summary from EFILE
        Dim strDOL_Recap As String
        Dim strTransRecord As String
        Dim strDetailRecord As String
        Dim sSchedules As String
        Dim strFilingRecord As String
        Dim strELFHeader As String
        Dim strELFSummary As String
        Dim DOLEncrypted As Boolean
        Dim blnCopyStatus As Boolean

        ' All counters are fields, so they must be reset on every call. Otherwise a previous job's
        ' totals would appear in this recap.
        gblnAppend = blnAppend

        mintRecordCount = 0
        mint5500FilingCount = 0
        mint5500EZFilingCount = 0
        mint5500_Page_Count = 0
        mint5500EZ_Page_Count = 0
        mintSchedule_Page_Count = 0
        mintCount_5500 = 0
        mintCount_5500EZ = 0
        mintCount_SCHA = 0
        mintCount_SCHB = 0
        mintCount_SCHC = 0
        mintCount_SCHD = 0
        mintCount_SCHE = 0
        mintCount_SCHF = 0
        mintCount_SCHG = 0
        mintCount_SCHH = 0
        mintCount_SCHI = 0
        mintCount_SCHR = 0
        mintCount_SCHP = 0
        mintCount_SCHT = 0
        mintCount_SCHSSA = 0
        mintCount_UAT = 0
        mintCount_UAI = 0

        mintFilings_Count = 0

        If gblnAppend Then
            If ReadfromFile(theJobNumber, ELFCreateLocation & FilingName & ".DOL", DOLEncrypted, sFile) Then
                If Len(sFile) > 0 Then
                    strSummary = Left(sFile, 64)
                    strDOL_Recap = Right(sFile, 64)

                    ' Drops the leading 64-character record and the trailing 64-character recap,
                    ' keeping only the filings between them. For example, a 1000-character file
                    ' keeps characters 65 to 936, which is 872 characters. A file shorter than 128
                    ' characters makes the length negative, which Mid rejects, so control goes to
                    ' the error handler.
                    sFile = VB.Mid(sFile, 65, Len(sFile) - 128)

                End If
                'compare the header information with what is already in the file
                If Not DOLEncrypted Then 'we can only check if the file is not encrypted
                    ' The EFIN, EIN, transmission type and record type of the new filing must
                    ' match those of the existing file. These fields can only be read when the
                    ' file is not encrypted.
                    If mstrEFIN <> VB.Mid(strSummary, 19, 6) Then
                        'Error: The EFIN (Electronic Filing Indentification Number) in the 42 byte header does not match the EFIN in the EFAST profile
                        'created by the FILENET application for the current filing.
                        RaiseMessage(CONST_ERROR_20002)
                        Me.RaiseProcessStatusEvent(theJobNumber, Me.ThePrintJobName, CONST_ERROR_20002(1), Now.ToString, ePrintJobOutcome.UnableToCreateOrAppendELF)

                        CreateELF = CInt(CONST_ERROR_20002(0))
                        Exit Function
                    End If
                    If mstrEIN <> VB.Mid(strSummary, 25, 9) Then

                        'Error: The EIN (Employer Identification Number) in the 42 byte header does not match the EIN in the EFAST profile
                        'created by the FILENET application for the current filing.
                        RaiseMessage(CONST_ERROR_20003)

                        Me.RaiseProcessStatusEvent(theJobNumber, Me.ThePrintJobName, CONST_ERROR_20003(1), Now.ToString, ePrintJobOutcome.UnableToCreateOrAppendELF)

                        CreateELF = CInt(CONST_ERROR_20003(0))
                        Exit Function
                    End If
                    ' msTransTypes and msRecordTypes are indexed by the enum value. A value
                    ' outside the array goes to the error handler.
                    If msTransTypes(CInt(mintTransType)) <> VB.Mid(strSummary, 35, 1) Then

                        'Error: The Transmission Type (position 35) in the 42 byte header does not match the Transmission Type in the 
                        'EFILE User Profile created by the FILENET application for the current filing.
                        RaiseMessage(CONST_ERROR_20004)

                        Me.RaiseProcessStatusEvent(theJobNumber, Me.ThePrintJobName, CONST_ERROR_20004(1), Now.ToString, ePrintJobOutcome.UnableToCreateOrAppendELF)

                        CreateELF = CInt(CONST_ERROR_20004(0))
                        Exit Function
                    End If
                    If msRecordTypes(CInt(mintRecordTypeIND)) <> VB.Mid(strSummary, 14, 5) Then

                        'Error: Record Type (position 14) does not match value in Record Type record of FILE file already 
                        'criated for the filing.. You must have all the same as what you already have.
                        RaiseMessage(CONST_ERROR_20005)

                        Me.RaiseProcessStatusEvent(theJobNumber, Me.ThePrintJobName, CONST_ERROR_20005(1), Now.ToString, ePrintJobOutcome.UnableToCreateOrAppendELF)

                        CreateELF = CInt(CONST_ERROR_20005(0))
                        Exit Function
                    End If

                    ' Positions 46-49 of the prior recap give the starting offset for this
                    ' filing's attachment records and attachment file numbers, so their numbering
                    ' carries on from the existing file. Without a prior recap this stays 0.
                    lngAttStartIndex = CInt(Mid(strDOL_Recap, 46, 4))
                    ' Filings already in the file are the 5500 count at 34-39 plus the 5500-EZ
                    ' count at 40-45. For example, 000012 and 000003 give 15.
                    mintFilings_Count = CInt(Mid(strDOL_Recap, 34, 6)) + CInt(Mid(strDOL_Recap, 40, 6))

                    If mintFilings_Count > 999 Then
                        'Error: Unable to create DOL file.  The total number of filings greater than 999.
                        RaiseMessage(CONST_ERROR_20006)

                        Me.RaiseProcessStatusEvent(theJobNumber, Me.ThePrintJobName, CONST_ERROR_20006(1), Now.ToString, ePrintJobOutcome.UnableToCreateOrAppendELF)

                        CreateELF = CInt(CONST_ERROR_20006(0))
                        Exit Function
                    End If
                Else
                    'Error: The Digitally Signed Attestation is encrypted, please provide an encryption key to save the current filing
                    'or rerun the current filing with encryption disabled.
                    RaiseMessage(CONST_ERROR_20001)

                    Me.RaiseProcessStatusEvent(theJobNumber, Me.ThePrintJobName, CONST_ERROR_20001(1), Now.ToString, ePrintJobOutcome.UnableToCreateOrAppendELF)

                    CreateELF = CInt(CONST_ERROR_20001(0))
                    Exit Function
                End If
            End If
        End If  'If gblnAppend

        'Begin tracking schedule counts
        For i = 0 To Pages.Count - 1
            If Pages.Item(i).FormID = FilingForms.f5500 Then 'Process Form 5500
                mint5500_Page_Count = mint5500_Page_Count + 1
                mstrELFFilingType = "55"
                mint5500FilingCount = 1
                If Pages.Item(i).PageNumber = 1 Then
                    str5500_Page1 = ExportFILData(Pages.Item(i))
                    str5500_Page1 = IsFILBlank(str5500_Page1, mstrELFFilingType)
                ElseIf Pages.Item(i).PageNumber = 2 Then
                    str5500_Page2 = ExportFILData(Pages.Item(i))
                    str5500_Page2 = IsFILBlank(str5500_Page2, mstrELFFilingType)
                ElseIf Pages.Item(i).PageNumber = 3 Then
                    str5500_Page3 = ExportFILData(Pages.Item(i))
                    str5500_Page3 = IsFILBlank(str5500_Page3, mstrELFFilingType)
                    blnComplete = True
                End If

            ElseIf Pages.Item(i).FormID = FilingForms.f5500EZ Then  'Process 5500-EZ
                mint5500EZ_Page_Count = mint5500EZ_Page_Count + 1
                mstrELFFilingType = "EZ"
                mint5500EZFilingCount = 1
                If Pages.Item(i).PageNumber = 1 Then
                    str5500_Page1 = ExportFILData(Pages.Item(i))
                    str5500_Page1 = IsFILBlank(str5500_Page1, mstrELFFilingType)
                ElseIf Pages.Item(i).PageNumber = 2 Then
                    str5500_Page2 = ExportFILData(Pages.Item(i))
                    str5500_Page2 = IsFILBlank(str5500_Page2, mstrELFFilingType)
                ElseIf Pages.Item(i).PageNumber = 3 Then
                    str5500_Page3 = ExportFILData(Pages.Item(i))
                    str5500_Page3 = IsFILBlank(str5500_Page3, mstrELFFilingType)
                ElseIf Pages.Item(i).PageNumber = 4 Then
                    str5500EZ_Page4 = ExportFILData(Pages.Item(i))
                    str5500EZ_Page4 = IsFILBlank(str5500EZ_Page4, mstrELFFilingType)
                    blnComplete = True
                End If
            End If

            ' Stops at the last page of the main form, page 3 for a 5500 or page 4 for a 5500-EZ.
            ' Schedule pages are picked up by the second loop, which scans every page.
            If blnComplete Then Exit For
        Next i
        blnComplete = False
        str5500_Page1 = str5500_Page1 & str5500_Page2 & str5500_Page3 & str5500EZ_Page4

        'If no form pages were exported, the filing is not counted
        If Len(str5500_Page1) = 0 Then
            If mstrELFFilingType = "55" Then
                mint5500FilingCount = mint5500FilingCount - 1
            Else
                mint5500EZFilingCount = mint5500EZFilingCount - 1
            End If
        End If


        For i = 0 To Pages.Count - 1
            'Only add one of each Schedule to the Schedules collection.
            If Pages.Item(i).FormID <> FilingForms.f5500 And Pages.Item(i).FormID <> FilingForms.f5500EZ Then
                j = oSchedules.Add(New Schedule(Pages.Item(i).FormID, CStr(Pages.Item(i).PageNumber)))
                oSchedule = oSchedules.Item(j)
                Debug.Write("FormID: " & CStr(oSchedule.FormID) & " Sch Occ: " & CStr(oSchedule.Schedule_Occurrence) & " Page Num: " & oSchedule.PageNumber & " page occ: " & CStr(oSchedule.Page_Occurrence))

                ' Writes the occurrence numbers back onto the page so that the export and any
                ' later reader use the same values. CShort fails above 32767.
                Pages.Item(i).Schedule_Occurrence = CShort(oSchedule.Schedule_Occurrence)
                Pages.Item(i).Page_Occurrence = CShort(oSchedule.Page_Occurrence)

                strDetailRecord = ExportSCHData(Pages.Item(i), oSchedule.Schedule_Occurrence, oSchedule.Page_Occurrence)
                Debug.Write(strDetailRecord)
                '***********************************************************************************
                'Bypass (Do not write record) if the detail record length is 33 (Largest one).
                'This blank detail record will be ignored by Filenet when the ELF is printed.
                'Note: The only way to get this blank detail record is to do a filing with a signature only.
                'NOTE: Based on the AS400 file, 33 is not the real length of the detail record - could vary 
                'depending on the detail record type.
                'E.g. if the Edition date is present in the detail, then it causes an extra 17 bytes.
                'Bypass only if the detail record has all the form fields values blank. 
                '***********************************************************************************
                If Len(strDetailRecord) = 33 Then
                    strDetailRecord = ""
                    mintRecordCount = mintRecordCount - 1
                Else
                    'Update Schedule Count Statistics and append to EFILE
                    Update_Schedule_Counts(oSchedule)
                End If

                sSchedules = sSchedules & strDetailRecord

            End If

        Next i

        ' Attachment records are numbered from lngAttStartIndex, so on append they follow
        ' those already in the file.
        strDetailRecord = ExportATT(lngAttStartIndex)

        strFilingRecord = str5500_Page1 & sSchedules & strDetailRecord

        strELFHeader = CreateELFHeader()
        strELFSummary = CreateELFSummary()

        ' Record order is header, form pages, schedule records, attachment records, then summary.
        strFilingRecord = strELFHeader & strFilingRecord & strELFSummary

        If gblnAppend Then
            strTransRecord = Create_Trans_Record()
            'Begin debug of recap - tracking counts from prior DOL
            If strDOL_Recap <> "" Then
                ' Adds the prior recap's totals to this filing's totals, so the new recap
                ' describes the whole file and not just the filing being added.
                mint5500FilingCount = mint5500FilingCount + CInt(Mid(strDOL_Recap, 34, 6))
                mint5500EZFilingCount = mint5500EZFilingCount + CInt(Mid(strDOL_Recap, 40, 6))
                mintCount_UAI = mintCount_UAI + CInt(Mid(strDOL_Recap, 46, 4))
                mintRecordCount = mintRecordCount + CInt(Mid(strDOL_Recap, 50, 12))
            End If            'End debug of recap - tracking counts from prior DOL

            strSummary = Create_Recap()

            ' The old leading record and recap have already been stripped from sFile. The file is
            ' rebuilt as a new transmission record, the old filings, the new filing and a new
            ' recap.
            strFilingRecord = (strTransRecord & sFile & strFilingRecord & strSummary)
            If Not WriteToFile(theJobNumber, strFilingRecord, m_ELFCreateLocation & m_FilingName & ".DOL") Then
                Debug.Assert(False)
                CreateELF = CInt(CONST_ERROR_90500(0))
                Exit Function
            End If

            'Now Append attachments if any
            blnCopyStatus = Copy_Attachments(m_ELFCreateLocation, lngAttStartIndex)

        Else
            ' With m_bCreateDOL off, a .FIL file is written holding only the header, the records
            ' and the summary, with no transmission record or recap.
            If m_bCreateDOL = False Then
                If Not WriteToFile(theJobNumber, strFilingRecord, m_ELFCreateLocation & m_FilingName & ".FIL") Then
                    Debug.Assert(False)
                    CreateELF = CInt(CONST_ERROR_90500(0))
                    Exit Function
                End If

                'Now Append attachments if any
                blnCopyStatus = Copy_Attachments(m_ELFCreateLocation)
            Else
                strTransRecord = Create_Trans_Record()
                strSummary = Create_Recap()

                strFilingRecord = (strTransRecord & strFilingRecord & strSummary)
                ' For a modem transmission, the plain .DOL and its attachments are written to the
                ' temporary folder first. The encryptor then writes the encrypted .DOL into the
                ' create location. After that the plain copies are deleted and a .RDY file marks the
                ' filing as ready.
                If TransmissionType = TransType.Modem Then
                    'Copy File to temp location
                    If Dir((VB.Mid(m_ELFTempCreateLocation, 1, Len(m_ELFTempCreateLocation) - 1)), VB.FileAttribute.Directory) = "" Then
                        'Create Directory
                        MkDir((VB.Mid(m_ELFTempCreateLocation, 1, Len(m_ELFTempCreateLocation) - 1)))
                    End If
                    If Not WriteToFile(theJobNumber, strFilingRecord, m_ELFTempCreateLocation & m_FilingName & ".DOL") Then
                        Debug.Assert(False)
                        CreateELF = CInt(CONST_ERROR_90500(0))
                        Exit Function
                    End If
                    blnCopyStatus = Copy_Attachments(m_ELFTempCreateLocation)
                    If blnCopyStatus Then
                        'Encrypt the file
                        Dim lngLastError As Long
                        lngLastError = EFCryp32.EFAST_EncryptDOL(m_strEncryptionKey, m_ELFTempCreateLocation, m_ELFCreateLocation, m_FilingName & ".DOL")
                        ' A return value of zero from EFAST_EncryptDOL means the encryption
                        ' succeeded.
                        If lngLastError = giCRYPTO_SUCCESS Then
                            'Move the files: the DOL and its attachments
                            Kill(m_ELFTempCreateLocation & m_FilingName & ".*")
                            'Create .RDY File
                            Dim RDY_Writer As New System.IO.StreamWriter(m_ELFCreateLocation & m_FilingName & ".RDY")
                            ' Writes the "JF" placeholder line, leaving room for the filing type.
                            RDY_Writer.WriteLine("JF") 'Make room for filing type
                            RDY_Writer.Flush()
                            RDY_Writer.Close()

                        Else
                            'Error: Failure during encryption
                            RaiseMessage(CONST_ERROR_20009)

                            Me.RaiseProcessStatusEvent(theJobNumber, Me.ThePrintJobName, CONST_ERROR_20009(1), Now.ToString, ePrintJobOutcome.UnableToCreateOrAppendELF)

                            CreateELF = CInt(CONST_ERROR_20009(0))
                            Exit Function

                        End If
                    Else
                        'Error: an attachment was not copied, so nothing was encrypted
                        Me.RaiseProcessStatusEvent(theJobNumber, Me.ThePrintJobName, "", Now.ToString, ePrintJobOutcome.UnableToCreateOrAppendELF)
                        CreateELF = 1
                        Exit Function
                    End If
                Else
                    If Not WriteToFile(theJobNumber, strFilingRecord, m_ELFCreateLocation & m_FilingName & ".DOL") Then
                        Debug.Assert(False)
                        CreateELF = CInt(CONST_ERROR_90500(0))
                        Exit Function
                    End If
                    blnCopyStatus = Copy_Attachments(m_ELFCreateLocation)
                End If
            End If
        End If
        oSchedules.Dispose()
        oSchedule = Nothing

        ' A new filing without CreateDOL was written as a .FIL, every other as a .DOL.
        Dim strELFExtension As String = IIf(Not gblnAppend And Not m_bCreateDOL, ".FIL", ".DOL")

        ' Raised once the file has been written, before the optional EncryptDOL pass.
        RaiseEvent ELFCreated(m_ELFCreateLocation & m_FilingName & strELFExtension, m_FilingName)

        ' A failure here returns 1 even though the unencrypted file was already written and
        ' ELFCreated was already raised.
        If myDOLEncrypt Then
            If EncryptDOL(theJobNumber) = False Then
                RaiseProcessStatusEvent(theJobNumber, ThePrintJobName, "", Now.ToString, ePrintJobOutcome.UnableToEncryptFiling)
                Return 1
            End If
            RaiseProcessStatusEvent(theJobNumber, ThePrintJobName, "", Now.ToString, ePrintJobOutcome.EncryptionComplete)
        End If

        Me.RaiseProcessStatusEvent(theJobNumber, Me.ThePrintJobName, m_ELFCreateLocation & m_FilingName & strELFExtension, Now.ToString, ePrintJobOutcome.ELFFilingSaved)

        CreateELF = 0        'Return a value of zero (0) to the PrintQueue object signifying success


        Exit Function

        'Local Error handler
ERROR_CreateEFILE:

        Me.RaiseProcessStatusEvent(theJobNumber, Me.ThePrintJobName, Err.Description & " in CreateELF", Now.ToString, ePrintJobOutcome.UnableToPrintFiling)
        Me.RaiseMessage(Err.Number, "CreateELF - " & Err.Description)

        CreateELF = 1        'Return a value of one (1) to the PrintQueue object signifying failure

    End Function


    ''' <summary>
    ''' A 33-character page export is treated as blank. It is returned empty, and both the page
    ''' count for its form type and the record count are lowered by one.
    ''' </summary>
    Private Function IsFILBlank(ByVal strContent As String, ByVal strType As String) As String

        If Len(strContent) = 33 Then
            strContent = ""
            If strType = "55" Then
                mint5500_Page_Count = mint5500_Page_Count - 1
            ElseIf strType = "EZ" Then
                mint5500EZ_Page_Count = mint5500EZ_Page_Count - 1
            End If
            mintRecordCount = mintRecordCount - 1
        End If

        IsFILBlank = strContent

    End Function
    ''' <summary>
    ''' Adds one to the schedule page count for each page that is kept. Each schedule's count holds
    ''' the highest occurrence seen, which equals the number of instances of that schedule. For
    ''' example, Schedule A pages with occurrences 1, 2 and 2 give a page count of 3 and
    ''' mintCount_SCHA of 2. Form pages, UAT and UAI are not counted here.
    ''' </summary>
    Private Sub Update_Schedule_Counts(ByVal oSchedule As Schedule)

        Select Case oSchedule.FormID
            Case FilingForms.f5500
            Case FilingForms.f5500EZ
            Case FilingForms.ScheduleA
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHA Then
                    mintCount_SCHA = CInt(oSchedule.Schedule_Occurrence)
                End If
            Case FilingForms.ScheduleB
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHB Then
                    mintCount_SCHB = CInt(oSchedule.Schedule_Occurrence)
                End If
            Case FilingForms.ScheduleC
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHC Then
                    mintCount_SCHC = CInt(oSchedule.Schedule_Occurrence)
                End If
            Case FilingForms.ScheduleD
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHD Then
                    mintCount_SCHD = CInt(oSchedule.Schedule_Occurrence)
                End If
            Case FilingForms.ScheduleE
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHE Then
                    mintCount_SCHE = CInt(oSchedule.Schedule_Occurrence)
                End If
            Case FilingForms.ScheduleF
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHF Then
                    mintCount_SCHF = CInt(oSchedule.Schedule_Occurrence)
                End If
            Case FilingForms.ScheduleH
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHH Then
                    mintCount_SCHH = CInt(oSchedule.Schedule_Occurrence)
                End If
            Case FilingForms.ScheduleI
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHI Then
                    mintCount_SCHI = CInt(oSchedule.Schedule_Occurrence)
                End If
            Case FilingForms.ScheduleR
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHR Then
                    mintCount_SCHR = CInt(oSchedule.Schedule_Occurrence)
                End If
            Case FilingForms.ScheduleG
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHG Then
                    mintCount_SCHG = CInt(oSchedule.Schedule_Occurrence)
                End If
            Case FilingForms.ScheduleP
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHP Then
                    mintCount_SCHP = CInt(oSchedule.Schedule_Occurrence)
                End If
            Case FilingForms.ScheduleT
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHT Then
                    mintCount_SCHT = CInt(oSchedule.Schedule_Occurrence)
                End If
            Case FilingForms.ScheduleSSA
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHSSA Then
                    mintCount_SCHSSA = CInt(oSchedule.Schedule_Occurrence)
                End If
        End Select

    End Sub


    ''' <summary>
    ''' Builds the 64-character recap that ends a .DOL file: "0064" at 1-4, "****RECAP" at 5-13,
    ''' record type from 14, EFIN at 19-24, EIN at 25-33, 5500 count at 34-39, 5500-EZ count at
    ''' 40-45, UAI count at 46-49, record count at 50-61, two spaces and "#". The append path reads
    ''' these same offsets back, so any change here must be matched there. A count wider than its
    ''' mask is not cut short, so it would lengthen the record and shift the later fields.
    ''' </summary>
    Private Function Create_Recap() As String
        On Error GoTo Create_Recap_Error

        Dim strDOL_Recap As String = ""

        strDOL_Recap = strDOL_Recap & "0064"
        strDOL_Recap = strDOL_Recap & "****RECAP"
        strDOL_Recap = strDOL_Recap & msRecordTypes(CInt(mintRecordTypeIND))
        strDOL_Recap = strDOL_Recap & Format(CInt(mstrEFIN), "000000")
        strDOL_Recap = strDOL_Recap & Format(CInt(mstrEIN), "000000000")
        strDOL_Recap = strDOL_Recap & Format(mint5500FilingCount, "000000")
        strDOL_Recap = strDOL_Recap & Format(mint5500EZFilingCount, "000000")
        strDOL_Recap = strDOL_Recap & Format(mintCount_UAI, "0000")  'Bug in DOL process - Should be detail record count minus Summary record (No adjustment)
        strDOL_Recap = strDOL_Recap & Format(mintRecordCount, "000000000000") ' 6 detail record count, and 6 schedule counts
        strDOL_Recap = strDOL_Recap & "  "
        strDOL_Recap = strDOL_Recap & "#"
        Create_Recap = strDOL_Recap

        Exit Function

Create_Recap_Error:

        'Raise an error code to the class with the error message
        RaiseMessage(CONST_ERROR_90006)
        ' Raises the error again so that CreateELF's handler reports the failure.
        Err.Raise(Err.Number, , Err.Description)

    End Function


    ''' <summary>
    ''' Copies each non-text attachment to strLocation as FilingName.NNN. NNN is i + 1 +
    ''' lngStartIndex in hex, padded to three digits. For example, i = 0 and a start of 10 give 11,
    ''' which is "00B". Text attachments are skipped but still use up an index.
    ''' </summary>
    Private Function Copy_Attachments(ByVal strLocation As String, Optional ByVal lngStartIndex As Long = 0) As Boolean

        On Error GoTo Copy_Attachments_Error

        Dim intErrorStep As Short

        Dim i As Integer
        Dim strFileNum As String
        Dim strAttachmentName As String

        For i = 0 To Attachments.Count - 1
            intErrorStep = 1
            If Attachments.Item(i).Attachment_Format <> Att_Format.TEXT_ATTACHMENT Then
                'Check to see if file exists
                If Dir(Attachments.Item(i).FileName) <> "" Then
                    strFileNum = Hex(i + 1 + lngStartIndex)
                    strFileNum = VB.Mid("000", 1, 3 - VB.Len(strFileNum)) & strFileNum
                    strAttachmentName = m_FilingName & "." & strFileNum

                    'Copy file to new location
                    intErrorStep = 3

                    FileCopy(Attachments.Item(i).FileName, strLocation & strAttachmentName)

                    intErrorStep = 4
                Else
                    ' The first missing attachment ends the copy with False. Files already copied
                    ' stay where they are.
                    RaiseMessage(20008, CONST_ERROR_20008 & Attachments.Item(i).FileName)

                    Return False


                End If
            End If

        Next i

        Return True

Copy_Attachments_Error:

        ' intErrorStep shows which step failed. Step 1 is the existence check and step 3 is the
        ' copy. Any other step reports the raw error.
        If intErrorStep = 1 Then
            RaiseMessage(90501, CONST_ERROR_90501 & Attachments.Item(i).FileName)
        ElseIf intErrorStep = 3 Then
            RaiseMessage(90503, CONST_ERROR_90503 & Attachments.Item(i).FileName)
        Else
            'Raise an error code to the class with the error message
            RaiseMessage(Err.Number, Err.Description)
        End If

        Return False

    End Function

    ''' <summary>
    ''' For "-IND" and "-CODE" fields, a value is returned only when the field holds "1" or "X".
    ''' Other fields return a value whatever they hold. The value is FieldFormat, or, when
    ''' FieldFormat is empty, the last character of the field name.
    ''' </summary>
    Private Function GetFieldValue(ByVal MyField As Field) As String

        Dim strFieldValue As String

        If InStr(MyField.FieldName, "-IND") > 0 Or InStr(MyField.FieldName, "-CODE") > 0 Then
            If MyField.Value = "1" Or MyField.Value = "X" Then
                If MyField.FieldFormat <> "" Then
                    strFieldValue = MyField.FieldFormat
                Else
                    strFieldValue = VB.Right(MyField.FieldName, 1)
                End If
            End If
        Else
            If MyField.FieldFormat <> "" Then
                strFieldValue = MyField.FieldFormat
            Else
                strFieldValue = VB.Right(MyField.FieldName, 1)
            End If
        End If

        GetFieldValue = strFieldValue

    End Function

End Class
