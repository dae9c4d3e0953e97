Imports System.IO

Partial Public NotInheritable Class EFASTPrint2008
#Region " Member Variables "
#End Region
#Region " ELF Processing "
    ''' <summary>
    ''' Accepts only printable ASCII 32 to 126 and rejects * # [ ], since "#" ends a record and "*"
    ''' marks the RECAP tag in this format. The first bad character raises 10011 and returns False.
    ''' An empty string returns True.
    ''' </summary>
    Private Function Check_ASCII(ByVal vData As String) As Boolean
        Dim intPos As Integer
        Dim intChar As Integer

        For intPos = 1 To Len(vData)
            intChar = Asc(Mid(vData, intPos, 1))
            If intChar < 32 Or intChar > 126 Then
                RaiseMessage(10011, CONST_ERROR_10011 & intChar.ToString)
                Check_ASCII = False
                If DoTrace(TraceLevel.Warning) Then
                    TracePrintCom("Data fails ascii check: " & CONST_ERROR_10011 & intChar.ToString & "*** Data: " & vData, TraceLevel.Warning, New StackTrace(True).GetFrame(0).GetMethod.Name)
                End If
                Exit Function
            End If
            ' Reject the reserved characters * # [ ]
            If intChar = 42 Or intChar = 35 Or intChar = 91 Or intChar = 93 Then
                RaiseMessage(10011, CONST_ERROR_10011 & intChar.ToString)
                Check_ASCII = False
                If DoTrace(TraceLevel.Warning) Then
                    TracePrintCom("Data fails ascii check: " & CONST_ERROR_10011 & intChar.ToString & "*** Data: " & vData, TraceLevel.Warning, New StackTrace(True).GetFrame(0).GetMethod.Name)
                End If
                Exit Function
            End If
        Next

        Check_ASCII = True
        If DoTrace(TraceLevel.Verbose) Then
            TracePrintCom("Data passes ascii check.", TraceLevel.Verbose, New StackTrace(True).GetFrame(0).GetMethod.Name)
        End If
    End Function

    ''' <summary>
    ''' Returns 0 on success, 1 on an unexpected error or an EncryptDOL failure, and otherwise
    ''' element (0) of the matching error constant. With blnAppend set, the existing .DOL is read,
    ''' checked against this filer and wrapped again. Otherwise a .FIL or a .DOL is written,
    ''' depending on m_bCreateDOL.
    ''' </summary>
    Function CreateELF(ByVal theJobNumber As Integer, ByVal blnAppend As Boolean) As Integer

        On Error GoTo HandleError

        Dim bSucceeded As Boolean

        Dim intPageIndex As Integer
        Dim intMBSBPageIndex As Integer
        Dim lngEncryptResult As Long
        Dim rblnFilingError As Boolean
        Dim myPreviousUAICount As Integer
        Dim ptrThisSchedule As Schedule
		Dim ptrTheseSchedules As Schedules
        ptrTheseSchedules = New Schedules(Me)
        gblnAppend = blnAppend

		' Validate the field data on the Pages object before creating the ELF
        If Not Me.Pages.ValidateFieldData Then
			Return CONST_ERROR_10015(0)
		End If


        ' All counters are reset on every call, so the header, summary and recap reflect only this
        ' job plus, when appending, the previous recap's totals.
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
		mintCount_SCHMB = 0
		mintCount_SCHSB = 0
		mintCount_UAT = 0
        mintCount_UAI = 0

        mintFilings_Count = 0

        Dim sPrevTransRecord As String
        Dim sPrevRecapRecord As String
        Dim sELF_Data As String
        Dim strSCHData As String
        Dim strFILData As String
        Dim strCIFData As String
        Dim strTransRecord As String
        Dim strRecapRecord As String
        Dim f5500EZAttached As Boolean
        Dim sCIF_Attached As String
        Dim strEZPage4Data As String
        Dim PDFLoop As Integer
        Dim sPrevDOL As String


        If gblnAppend Then
            If ReadfromFile(theJobNumber, ELFCreateLocation & FilingName + ".DOL", rblnFilingError, sPrevDOL) Then
                If Len(sPrevDOL) > 0 Then
                    sPrevTransRecord = Left(sPrevDOL, 64)
                    sPrevRecapRecord = Right(sPrevDOL, 64)
                    ' Keeps only the body between the previous transmitter record (first 64
                    ' characters) and the previous recap (last 64). For example, a 1000-character
                    ' file leaves characters 65 to 936, which is 872 characters. The file must
                    ' hold at least these two 128 characters of records.
                    sPrevDOL = Mid(sPrevDOL, 65, Len(sPrevDOL) - 128)
                End If
                If rblnFilingError = False Then
                    ' Compares, zero-padded as the transmitter record writes them, against the
                    ' fields of the previous transmitter record. The EFIN, EIN, transaction type
                    ' and record type must all match before an append is allowed.
                    If Format(CInt(mstrEFIN), "000000") <> Mid(sPrevTransRecord, 19, 6) Then
                        ' you can not append to this ELF because the data belongs to another EFIN
                        RaiseMessage(CONST_ERROR_20002)
						RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, CONST_ERROR_20002(1), Now.ToString, ePrintJobOutcome.UnableToCreateOrAppendELF)
						Return CONST_ERROR_20002(0)
					End If
					If Format(CInt(mstrEIN), "000000000") <> Mid(sPrevTransRecord, 25, 9) Then
						RaiseMessage(CONST_ERROR_20003)
						RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, CONST_ERROR_20003(1), Now.ToString, ePrintJobOutcome.UnableToCreateOrAppendELF)
						Return CONST_ERROR_20003(0)
					End If
                    If msTransTypes(mintTransType) <> Mid(sPrevTransRecord, 35, 1) Then
                        RaiseMessage(CONST_ERROR_20004)
						RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, CONST_ERROR_20004(1), Now.ToString, ePrintJobOutcome.UnableToCreateOrAppendELF)
						Return CONST_ERROR_20004(0)
					End If
					If msRecordTypes(mintRecordTypeIND) <> Mid(sPrevTransRecord, 14, 5) Then
						RaiseMessage(CONST_ERROR_20005)
						RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, CONST_ERROR_20005(1), Now.ToString, ePrintJobOutcome.UnableToCreateOrAppendELF)
						Return CONST_ERROR_20005(0)
					End If
                    ' Inventory how many attachments have been previously processed for the impending DOLs
                    myPreviousUAICount = CInt(Mid(sPrevRecapRecord, 46, 4))
                    ' Sums the previous recap's 5500 (34-39) and 5500-EZ (40-45) filing counts.
                    ' For example, 400 + 600 = 1000 exceeds 999, so the append is refused.
                    mintFilings_Count = CInt(Mid(sPrevRecapRecord, 34, 6)) + CInt(Mid(sPrevRecapRecord, 40, 6))
                    ' Determine how many filings can be accumulated into one ELF before we must create a new DOL
                    If mintFilings_Count > 999 Then
                        RaiseMessage(CONST_ERROR_20006)
						RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, CONST_ERROR_20006(1), Now.ToString, ePrintJobOutcome.UnableToCreateOrAppendELF)
						Return CONST_ERROR_20006(0)
					End If
				Else
					RaiseMessage(CONST_ERROR_20001)
					RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, CONST_ERROR_20001(1), Now.ToString, ePrintJobOutcome.UnableToCreateOrAppendELF)
					Return CONST_ERROR_20001(0)
				End If
			End If
		End If

        PRINT_PAGEINDEX = 0

        ' Delete any temp files for MBSB
        If Directory.Exists(GetAssemblyPath() & "ELFMBSB\") Then
            Dim MBSBTempFile() As String = Directory.GetFiles(GetAssemblyPath() & "ELFMBSB\")
            For PDFLoop = 0 To UBound(MBSBTempFile)
                File.Delete(MBSBTempFile(PDFLoop))
            Next
        End If

        ' Create the temporary images for MBSB
        For intMBSBPageIndex = 0 To _Pages.Count - 1

            ' Create the rasterized images
            If _Pages.Item(intMBSBPageIndex).FormID = Pages.FormTypes.ScheduleMB Or _Pages.Item(intMBSBPageIndex).FormID = Pages.FormTypes.ScheduleSB Then
                SaveImageMBSB(theJobNumber)
            End If

            ' Kept equal to intMBSBPageIndex plus one after each page, and reset to 0 just before this loop.
            PRINT_PAGEINDEX = CShort(PRINT_PAGEINDEX + 1)

        Next

        ' Create the filing objects, header, schedule QC and summary objects for each filing
        For intPageIndex = 0 To Me.Pages.Count - 1
            If Me.Pages.Item(intPageIndex).FormID = Pages.FormTypes.Form5500 Then
                ' Declare 5500 Page Count
                mint5500_Page_Count = mint5500_Page_Count + 1
                mstrELFFilingType = "55"
                mint5500FilingCount = 1

                ' Incase the first page is a filing, we need the first 3 filing pages before we can
                If Me.Pages.Item(intPageIndex).PageNumber = 1 Then
                    strFILData = ExportFILData(Me.Pages.Item(intPageIndex))
                    strFILData = IsFILBlank(strFILData, mstrELFFilingType)

                ElseIf Me.Pages.Item(intPageIndex).PageNumber = 2 Then
                    ' export the filing data here & flag page as blank if blank
                    strCIFData = ExportFILData(Me.Pages.Item(intPageIndex))
                    strCIFData = IsFILBlank(strCIFData, mstrELFFilingType)

                ElseIf Me.Pages.Item(intPageIndex).PageNumber = 3 Then


                    ' Export the CIF data here
                    sCIF_Attached = ExportFILData(Me.Pages.Item(intPageIndex))
                    ' flag page as Blank there is No data BEYOND the MS & AT fields - INCLUDES PageNumber+PageID+RecordCode+TransType = 33 Characters
                    sCIF_Attached = IsFILBlank(sCIF_Attached, mstrELFFilingType)
                    f5500EZAttached = True
                End If

            ElseIf Me.Pages.Item(intPageIndex).FormID = Pages.FormTypes.Form5500EZ Then
                mint5500EZ_Page_Count = mint5500EZ_Page_Count + 1
                mstrELFFilingType = "EZ"
                mint5500EZFilingCount = 1

                ' Incase the first page is a filing, we need the first 3 filing pages before we can
                If Me.Pages.Item(intPageIndex).PageNumber = 1 Then
                    strFILData = ExportFILData(Me.Pages.Item(intPageIndex))
                    strFILData = IsFILBlank(strFILData, mstrELFFilingType)

                ElseIf Me.Pages.Item(intPageIndex).PageNumber = 2 Then
                    ' export the filing data here & flag page as blank if blank
                    strCIFData = ExportFILData(Me.Pages.Item(intPageIndex))
                    strCIFData = IsFILBlank(strCIFData, mstrELFFilingType)

                ElseIf Me.Pages.Item(intPageIndex).PageNumber = 3 Then

                    sCIF_Attached = ExportFILData(Me.Pages.Item(intPageIndex))
                    sCIF_Attached = IsFILBlank(sCIF_Attached, mstrELFFilingType)

                ElseIf Me.Pages.Item(intPageIndex).PageNumber = 4 Then
                    strEZPage4Data = ExportFILData(Me.Pages.Item(intPageIndex))
                    strEZPage4Data = IsFILBlank(strEZPage4Data, mstrELFFilingType)
                    f5500EZAttached = True
                End If
            End If
            If f5500EZAttached = True Then
                Exit For
            End If
        Next

        f5500EZAttached = False
        ' Append the 5500 and 5500EZ filing occurrences of a DOL

        strFILData = (strFILData & strCIFData & sCIF_Attached & strEZPage4Data)

        ' If there is no filing data, decrease the filing counter
        If Len(strFILData) = 0 Then
            If mstrELFFilingType = "55" Then
                mint5500FilingCount = mint5500FilingCount - 1
            Else
                mint5500EZFilingCount = mint5500EZFilingCount - 1
            End If
        End If

        For intPageIndex = 0 To Me.Pages.Count - 1

            ' Forms 2 and 4 were handled as filing pages, and forms 50 and 52 as MBSB images, so
            ' only the remaining forms are exported as schedules here.
            If Me.Pages.Item(intPageIndex).FormID <> Pages.FormTypes.Form5500 And Me.Pages.Item(intPageIndex).FormID <> Pages.FormTypes.Form5500EZ And Me.Pages.Item(intPageIndex).FormID <> Pages.FormTypes.ScheduleMB And Me.Pages.Item(intPageIndex).FormID <> Pages.FormTypes.ScheduleSB Then

                ptrThisSchedule = ptrTheseSchedules.Item(ptrTheseSchedules.Add(New Schedule(Me.Pages.Item(intPageIndex).FormID, Me.Pages.Item(intPageIndex).PageNumber.ToString)))

                Me.Pages.Item(intPageIndex).Schedule_Occurrence = CShort(ptrThisSchedule.Schedule_Occurrence)
                Me.Pages.Item(intPageIndex).Page_Occurrence = CShort(ptrThisSchedule.Page_Occurrence)
                ' call ExportSCHData once for each schedule found
                strSCHData = ExportSCHData(Me.Pages.Item(intPageIndex), ptrThisSchedule.Schedule_Occurrence, ptrThisSchedule.Page_Occurrence)

                ' A 33-character result holds only the prefix fields, so the page is dropped and
                ' the record it added is taken back out of the count.
                If Len(strSCHData) = 33 Then
                    strSCHData = ""
                    mintRecordCount = mintRecordCount - 1
                Else
                    Update_Schedule_Counts(ptrThisSchedule)
                End If
                sELF_Data = sELF_Data & strSCHData
            End If


        Next

        ' Create the ATT format
        strCIFData = ExportATT(myPreviousUAICount)

        ' Determine the sELF_Data collected for the UA(s).
        sELF_Data = strFILData & sELF_Data & strCIFData

        ' Create the ELF header
        strFILData = CreateELFHeader()

        ' Create the ELF summary
        strSCHData = CreateELFSummary()

        ' Assemble All Parts together
        sELF_Data = strFILData & sELF_Data & strSCHData

        If gblnAppend Then

            'Create the Transmitter Record
            strTransRecord = Create_Trans_Record()
            'Determine the record count in the replacement DOL
            If sPrevRecapRecord <> "" Then
                ' Adds the previous recap's totals so the new recap covers the whole file. For
                ' example, 3 earlier 5500 filings plus the 1 here gives 6... 3 + 1 = 4.
                mint5500FilingCount = mint5500FilingCount + CInt(Mid(sPrevRecapRecord, 34, 6))
                mint5500EZFilingCount = mint5500EZFilingCount + CInt(Mid(sPrevRecapRecord, 40, 6))
				mintCount_UAI = mintCount_UAI + CInt(Mid(sPrevRecapRecord, 46, 4))
				mintRecordCount = mintRecordCount + CInt(Mid(sPrevRecapRecord, 50, 12))
			End If

			'Create the recap record
			strRecapRecord = Create_Recap()

			'Now combine everything into one object
			sELF_Data = strTransRecord & sPrevDOL & sELF_Data & strRecapRecord
			'Write the DOL to disk
			If Not WriteToFile(theJobNumber, sELF_Data, m_ELFCreateLocation & m_FilingName + ".DOL") Then
                If DoTrace(TraceLevel.Warning) Then
                    TracePrintCom("Unable to write DOL file (4): " & m_ELFCreateLocation & m_FilingName, TraceLevel.Warning, New StackTrace(True).GetFrame(0).GetMethod.Name)
                End If
                Return CONST_ERROR_90500(0)
			End If

            ' Now copy the filing attachments to disk here
            bSucceeded = Copy_Attachments(m_ELFCreateLocation, myPreviousUAICount)

        Else
            If Not m_bCreateDOL Then
                ' Writes ELF data as a FIL file
                If Not WriteToFile(theJobNumber, sELF_Data, m_ELFCreateLocation & m_FilingName + ".FIL") Then
                    If DoTrace(TraceLevel.Warning) Then
                        TracePrintCom("Unable to write DOL file (3): " & m_ELFCreateLocation & m_FilingName, TraceLevel.Warning, New StackTrace(True).GetFrame(0).GetMethod.Name)
                    End If
                    Return CONST_ERROR_90500(0)
                End If
                bSucceeded = Copy_Attachments(m_ELFCreateLocation, 0)
            Else
                'Create the Transmitter Record
                strTransRecord = Create_Trans_Record()
                ' You are not going to add records to this DOL so don't worry about the UAI record adjustments.
                'Create the recap record
                strRecapRecord = Create_Recap()

                'Now combine everything into one object
                sELF_Data = strTransRecord & sELF_Data & strRecapRecord
                'Write the DOL to disk
                If TransmissionType = TransType.Modem Then
                    ' Strips the trailing separator before testing or creating the folder, so
                    ' m_ELFTempCreateLocation must end with one.
                    If Dir(Mid(m_ELFTempCreateLocation, 1, Len(m_ELFTempCreateLocation) - 1), FileAttribute.Directory) = "" Then MkDir(Mid(m_ELFTempCreateLocation, 1, Len(m_ELFTempCreateLocation) - 1))

                    If Not WriteToFile(theJobNumber, sELF_Data, m_ELFTempCreateLocation & m_FilingName + ".DOL") Then
                        If DoTrace(TraceLevel.Warning) Then
                            TracePrintCom("Unable to write DOL file (2): " & m_ELFCreateLocation & m_FilingName, TraceLevel.Warning, New StackTrace(True).GetFrame(0).GetMethod.Name)
                        End If
                        Return CONST_ERROR_90500(0)
                    Else
                        ' Copy the filing(s) and cif attachments to disk here in the temp directory
                        bSucceeded = Copy_Attachments(m_ELFTempCreateLocation, 0)

                        If bSucceeded Then
							' encrypt the DOL & rename (*.ETL)
							lngEncryptResult = EFCryp32.EFAST_EncryptDOL(m_strEncryptionKey, m_ELFTempCreateLocation, m_ELFCreateLocation, m_FilingName + ".DOL")
							' Zero means EFAST_EncryptDOL succeeded. The plain temp files are then
							' deleted, and a .RDY marker is written next to the encrypted output.
							If CBool(lngEncryptResult) = False Then
								' delete the temp files
								Kill(m_ELFTempCreateLocation & m_FilingName & ".*")
								' write the *.RDY document in the ELF create location
								Dim myTextStream As StreamWriter = New StreamWriter(m_ELFCreateLocation & m_FilingName + ".RDY")
								myTextStream.WriteLine("JF")
								myTextStream.Flush()
								myTextStream.Close()
							Else
								RaiseMessage(CONST_ERROR_20009)
								RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, CONST_ERROR_20009(1), Now.ToString, ePrintJobOutcome.UnableToCreateOrAppendELF)
								Return CONST_ERROR_20009(0)
							End If
                        Else
                            ' An attachment was not copied (Copy_Attachments raised its message), so
                            ' the DOL is not encrypted and the filing is not saved.
                            RaiseMessage(CONST_ERROR_20009)
                            RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, CONST_ERROR_20009(1), Now.ToString, ePrintJobOutcome.UnableToCreateOrAppendELF)
                            Return CONST_ERROR_20009(0)
                        End If
                    End If
                Else
                    If Not WriteToFile(theJobNumber, sELF_Data, m_ELFCreateLocation & m_FilingName + ".DOL") Then
                        If DoTrace(TraceLevel.Warning) Then
                            TracePrintCom("Unable to write DOL file (1): " & m_ELFCreateLocation & m_FilingName, TraceLevel.Warning, New StackTrace(True).GetFrame(0).GetMethod.Name)
                        End If
                        Return CONST_ERROR_90500(0)
                    Else
                        ' Now copy the filing attachments to disk here
                        bSucceeded = Copy_Attachments(m_ELFCreateLocation, 0)
                    End If
                End If
            End If
        End If

        'Dispose Of the Schedules and Schedule objects
        ptrTheseSchedules.Dispose()
        ptrThisSchedule = Nothing

		RaiseEvent ELFCreated(m_ELFCreateLocation & m_FilingName + If(gblnAppend Or m_bCreateDOL, ".DOL", ".FIL"), m_FilingName)

		If myDOLEncrypt = True Then
			'EncryptDOL returns TRUE if successful...
			If EncryptDOL(theJobNumber) = False Then
                ' process error...
                RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, "", Now.ToString, ePrintJobOutcome.UnableToEncryptFiling)
                Return 1
            End If
            RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, "", Now.ToString, ePrintJobOutcome.EncryptionComplete)
        End If

        RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, m_ELFCreateLocation & m_FilingName + If(gblnAppend Or m_bCreateDOL, ".DOL", ".FIL"), Now.ToString, ePrintJobOutcome.ELFFilingSaved)

        ' Reached only when no step above returned early.
        CreateELF = 0
        Exit Function

' Any unhandled error in the steps above lands here, reports UnableToPrintFiling and returns 1.
HandleError:
        RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, Err.Description & " in CreateELF", Now.ToString, ePrintJobOutcome.UnableToPrintFiling)
        RaiseMessage(Err.Number, "CreateELF - " & Err.Description)
        CreateELF = 1
    End Function

    ''' <summary>
    ''' Content of exactly 33 characters carries nothing beyond the prefix fields. It is treated as
    ''' blank: one page is removed from the 5500 or EZ page count and one record from the record
    ''' count, and an empty string is returned.
    ''' </summary>
    Private Function IsFILBlank(ByVal strContent As String, ByVal strType As String) As String
        ' flag page as Blank there is No data BEYOND the MS & AT fields - INCLUDES PageNumber+PageID+RecordCode+TransType = 33 Characters
        If Len(strContent) = 33 Then
            strContent = ""

            If strType = "55" Then
                mint5500_Page_Count = mint5500_Page_Count - 1
            ElseIf strType = "EZ" Then
                mint5500EZ_Page_Count = mint5500EZ_Page_Count - 1
            End If

            ' Remove the extra record count from the total
            mintRecordCount = mintRecordCount - 1
        End If
        IsFILBlank = strContent
    End Function

    ''' <summary>
    ''' Each schedule page adds one to the schedule page count. The per-schedule counter keeps the
    ''' highest occurrence seen, so Schedule A occurrences 1, 2 and 1 leave mintCount_SCHA at 2.
    ''' Forms 2 and 4 change nothing.
    ''' </summary>
    Private Sub Update_Schedule_Counts(ByVal oSchedule As Schedule)
        Select Case oSchedule.FormID
            Case Pages.FormTypes.Form5500

            Case Pages.FormTypes.Form5500EZ

            Case Pages.FormTypes.ScheduleA
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHA Then mintCount_SCHA = CInt(oSchedule.Schedule_Occurrence)

            Case Pages.FormTypes.ScheduleB
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHB Then mintCount_SCHB = CInt(oSchedule.Schedule_Occurrence)

            Case Pages.FormTypes.ScheduleC
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHC Then mintCount_SCHC = CInt(oSchedule.Schedule_Occurrence)

            Case Pages.FormTypes.ScheduleD
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHD Then mintCount_SCHD = CInt(oSchedule.Schedule_Occurrence)

            Case Pages.FormTypes.ScheduleE
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHE Then mintCount_SCHE = CInt(oSchedule.Schedule_Occurrence)

            Case Pages.FormTypes.ScheduleF
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHF Then mintCount_SCHF = CInt(oSchedule.Schedule_Occurrence)

            Case Pages.FormTypes.ScheduleH
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHH Then mintCount_SCHH = CInt(oSchedule.Schedule_Occurrence)

            Case Pages.FormTypes.ScheduleI
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHI Then mintCount_SCHI = CInt(oSchedule.Schedule_Occurrence)

            Case Pages.FormTypes.ScheduleR
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHR Then mintCount_SCHR = CInt(oSchedule.Schedule_Occurrence)

            Case Pages.FormTypes.ScheduleG
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHG Then mintCount_SCHG = CInt(oSchedule.Schedule_Occurrence)

            Case Pages.FormTypes.ScheduleP
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHP Then mintCount_SCHP = CInt(oSchedule.Schedule_Occurrence)

            Case Pages.FormTypes.ScheduleT
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHT Then mintCount_SCHT = CInt(oSchedule.Schedule_Occurrence)

            Case Pages.FormTypes.ScheduleSSA
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHSSA Then mintCount_SCHSSA = CInt(oSchedule.Schedule_Occurrence)

            Case Pages.FormTypes.ScheduleMB
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHMB Then mintCount_SCHMB = CInt(oSchedule.Schedule_Occurrence)

            Case Pages.FormTypes.ScheduleSB
                mintSchedule_Page_Count = mintSchedule_Page_Count + 1
                If oSchedule.Schedule_Occurrence > mintCount_SCHSB Then mintCount_SCHSB = CInt(oSchedule.Schedule_Occurrence)

        End Select
    End Sub

    ''' <summary>
    ''' Builds the 64-character RECAP record that closes a DOL: "0064" and "****RECAP" (1-13),
    ''' record type (14-18), EFIN (19-24), EIN (25-33), 5500 filing count (34-39), 5500-EZ filing
    ''' count (40-45), UAI count (46-49), record count (50-61), two blanks (62-63) and "#" (64). The
    ''' append path in CreateELF reads the previous recap back at these same offsets, so the layout
    ''' and widths must stay in step with it.
    ''' </summary>
    Private Function Create_Recap() As String
        'This function creates the RECAP record
        On Error GoTo HandleError

        Dim strResponse As String

        strResponse = ""
        strResponse = strResponse & "0064"
        strResponse = strResponse & "****RECAP"
        strResponse = strResponse & msRecordTypes(mintRecordTypeIND)
        ' Zero-pads to six digits, e.g. EFIN "1234" becomes "001234". A non-numeric EFIN or EIN
        ' makes CInt throw, which goes to HandleError and is raised again to the caller.
        strResponse = strResponse & Format(CInt(mstrEFIN), "000000") 'CHANGED FOR VARIABLE EFIN LENGTH
        strResponse = strResponse & Format(CInt(mstrEIN), "000000000")

		strResponse = strResponse & Format(mint5500FilingCount, "000000")
		strResponse = strResponse & Format(mint5500EZFilingCount, "000000")
		strResponse = strResponse & Format(mintCount_UAI, "0000")
		strResponse = strResponse & Format(mintRecordCount, "000000000000")
        'Blanks added for next year's version of DOL construction
        strResponse = strResponse & "  "
        strResponse = strResponse & "#"

        Return strResponse

HandleError:
        RaiseMessage(CONST_ERROR_90006)
        ' Re-raises after reporting, so a failure here reaches CreateELF's HandleError and
        ' CreateELF returns 1.
        Err.Raise(Err.Number, , Err.Description)
    End Function

#End Region
End Class
