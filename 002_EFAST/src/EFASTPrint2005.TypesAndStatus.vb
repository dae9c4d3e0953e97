Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' The event delegates, the ELF option, the form enumerations of the ELF export, the form image
''' holder and the status, vendor key, ASCII check, DOL read and image folder routines.
''' </summary>
Partial Public NotInheritable Class EFASTPrint2005

    Public Delegate Sub EFASTProcessJobOutcomeEventHandler(ByVal TheJobNumber As Integer, _
                ByVal ThePrintJobName As String, _
                ByVal Comments As String, _
                ByVal TheDateTime As String, _
                ByVal ThePrintJobOutcome As ePrintJobOutcome, _
                ByVal theFolder As String, _
                ByVal thePrinter As String)
    Public Delegate Sub ELFCreatedEventHandler(ByVal FullFilePath As String, ByVal FilingName As String)
    Public Delegate Sub EncryptionCompleteEventHandler(ByVal FullFilePath As String, ByVal FilingName As String)
    Public Delegate Sub MessageEventHandler(ByVal MsgNum As Integer, ByVal MsgDesc As String)
    Public Delegate Sub PagePrintedEventHandler(ByVal PageNumber As Integer)

    Public Enum eELF As Integer
        NoELFOption = 100
        NoELF = 0
        CreateELF = 1
        AppendELF = 2
    End Enum

    ''' <summary>
    ''' Form ids as CreateELF and the schedule counts name them; the values are those of FormTypes.
    ''' </summary>
    Private Enum FilingForms
        f5500 = FormTypes.Form5500
        f5500EZ = FormTypes.Form5500EZ
        ScheduleA = FormTypes.ScheduleA
        ScheduleB = FormTypes.ScheduleB
        ScheduleC = FormTypes.ScheduleC
        ScheduleD = FormTypes.ScheduleD
        ScheduleE = FormTypes.ScheduleE
        ScheduleF = FormTypes.ScheduleF
        ScheduleH = FormTypes.ScheduleH
        ScheduleI = FormTypes.ScheduleI
        ScheduleR = FormTypes.ScheduleR
        ScheduleG = FormTypes.ScheduleG
        ScheduleP = FormTypes.ScheduleP
        ScheduleT = FormTypes.ScheduleT
        ScheduleSSA = FormTypes.ScheduleSSA
    End Enum

    ''' <summary>
    ''' Page form ids as the FIL and SCH exports name them; the values are those of FormTypes.
    ''' </summary>
    Private Enum ePageFormId
        eF3ADataForm = FormTypes.Form5500
        eA5500SchOneData = FormTypes.ScheduleA
        eA5500SchTwoData = FormTypes.ScheduleB
        eA55005500SchCData = FormTypes.ScheduleC
        eA5500SchDData = FormTypes.ScheduleD
        eADM5500SchEPageData = FormTypes.ScheduleE
        eAWelSch1Data = FormTypes.ScheduleF
        eA5500SchHData = FormTypes.ScheduleH
        eA5500SchIData = FormTypes.ScheduleI
        eA5500SchRData = FormTypes.ScheduleR
        eA2 = FormTypes.ScheduleG
        eADM5500SchPData = FormTypes.ScheduleP
        eADM5500SchTData = FormTypes.ScheduleT
        eADM5500SSAData = FormTypes.ScheduleSSA
    End Enum

    '
    '  this class records the image Key and a reference to the bitmap
    '
    Private NotInheritable Class FormImage

        Private myKey As String
        Private myBitmap As Bitmap

        ''' <summary>
        ''' An empty key or a missing bitmap leaves both TheKey and TheBitmap as Nothing.
        ''' </summary>
        Public Sub New(ByVal aKey As String, ByVal aBitmap As Bitmap)
            If aKey Is Nothing OrElse aKey.Length = 0 Then Exit Sub
            If aBitmap Is Nothing Then Exit Sub

            myKey = aKey
            ' A clone is stored, so the caller keeps ownership of aBitmap.
            myBitmap = CType(aBitmap.Clone, Bitmap)
        End Sub

        Public ReadOnly Property TheBitmap() As Bitmap
            Get
                Return myBitmap
            End Get
        End Property

        Public ReadOnly Property TheKey() As String
            Get
                Return myKey
            End Get
        End Property
    End Class

    '
    ' Sets whether an outcome is an error (logged) and whether the job has reached a final state.
    ' Called by RaiseProcessStatusEvent before the event is raised.
    '
    Private Sub SetJobCompletionStatus(ByVal anOutcome As ePrintJobOutcome, ByRef isAnErrorOutcome As Boolean)

        Select Case anOutcome
            ' steps on the way: neither an error nor the end of the job
            Case ePrintJobOutcome.UnsubmittedForProcessing, ePrintJobOutcome.PrintingStarted, _
                 ePrintJobOutcome.InPrintQueue, ePrintJobOutcome.PrintingSeparaterPage, _
                 ePrintJobOutcome.EncryptionComplete, ePrintJobOutcome.SpooledNowSaving, _
                 ePrintJobOutcome.CreatedFolderForDOLFile, ePrintJobOutcome.SpooledNowELF, _
                 ePrintJobOutcome.FilingSavedNowELF
                isAnErrorOutcome = False
                myIsPrintJobComplete = False
            ' final states
            Case ePrintJobOutcome.SpooledToPrinter, ePrintJobOutcome.PrintJobCancelled, _
                 ePrintJobOutcome.FilingSaved, ePrintJobOutcome.ELFCreated, _
                 ePrintJobOutcome.FilingProcessed, ePrintJobOutcome.ELFFilingSaved
                isAnErrorOutcome = False
                myIsPrintJobComplete = True
            ' errors the job goes on after, or met while the filing is assembled
            Case ePrintJobOutcome.UnableToCompressImage, ePrintJobOutcome.UnableToReadFileForELFAppend, _
                 ePrintJobOutcome.MaxFieldLengthExceeded, ePrintJobOutcome.NumericValueExpectedForField, _
                 ePrintJobOutcome.UnabletoLoadFieldsClass, ePrintJobOutcome.InValidParentForFieldsClass, _
                 ePrintJobOutcome.InvalidpagenumberinForm5500, ePrintJobOutcome.InvalidpagenumberinForm5500EZ, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleA, ePrintJobOutcome.InvalidpagenumberinScheduleB, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleC, ePrintJobOutcome.InvalidpagenumberinScheduleD, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleE, ePrintJobOutcome.InvalidpagenumberinScheduleG, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleH, ePrintJobOutcome.InvalidpagenumberinScheduleI, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleP, ePrintJobOutcome.InvalidpagenumberinScheduleR, _
                 ePrintJobOutcome.InvalidpagenumberinScheduleSSA, ePrintJobOutcome.InvalidpagenumberinScheduleT, _
                 ePrintJobOutcome.InvalidpagenumberinSystemForms, ePrintJobOutcome.Invalidformidentificationnumber
                isAnErrorOutcome = True
                myIsPrintJobComplete = False
            ' errors that end the job, and any outcome not listed
            Case Else
                isAnErrorOutcome = True
                myIsPrintJobComplete = True
        End Select

    End Sub

    '
    '  This routine is called when the class wants to notify the parent of a print status event
    '
    Friend Sub RaiseProcessStatusEvent(ByVal theJobNumber As String, _
                ByVal thePrintJobName As String, _
                ByVal theComments As String, _
                ByVal dt As String, _
                ByVal anOutcome As ePrintJobOutcome)

        ' Reset before the event is raised, so an acknowledgment left over from the previous
        ' status event cannot end the wait below early.
        myStatusIsUpdated = False

        Dim iserr As Boolean
        SetJobCompletionStatus(anOutcome, iserr)

        If iserr Then
            Dim theFullString As String = "Job name: " & thePrintJobName & ", Date Time: " & _
                dt & ", ePrintJobOutcome: " & anOutcome.ToString & ", Comments: " & theComments
            LogThis(theFullString)
        End If

        RaiseEvent EFASTProcessJobOutcome(Integer.Parse(theJobNumber), thePrintJobName, theComments, dt, anOutcome, myFolder, myPrinter)

        ' With waiting switched off, the caller returns as soon as the event is raised; else the
        ' host acknowledges through TheStatusIsUpdated, or the time-out (0 = none) ends the wait.
        If myWaitForStatusUpdateIndicator = False Then
            Exit Sub
        End If
        Dim myTimeLoopCounter As Integer = 0
        Dim myTimeLoopInterval As Integer = 25 'milliseconds
        Do While myStatusIsUpdated = False
            myTimeLoopCounter += 1
            Thread.Sleep(myTimeLoopInterval)
            If myWaitForStatusUpdateTimeOutInterval > 0 AndAlso _
                                        (myTimeLoopCounter * myTimeLoopInterval) >= _
                                        myWaitForStatusUpdateTimeOutInterval Then
                Exit Sub
            End If
        Loop

    End Sub

    ''' <summary>
    ''' The validated ID becomes part of every 1D barcode message.
    ''' </summary>
    Private Sub Process_VendorKey()
        Me._VendorID = ValidateKey(m_VendorKey)
    End Sub

    ''' <summary>
    ''' Accepts only printable ASCII 32 to 126 and rejects * # [ ]. The first bad character raises
    ''' 10011 and returns False. An empty string returns True.
    ''' </summary>
    Private Function Check_ASCII(ByVal vData As String) As Boolean
        Dim intPos As Integer
        Dim intChar As Integer

        For intPos = 1 To Len(vData)
            intChar = Asc(Mid(vData, intPos, 1))
            If intChar < 32 Or intChar > 126 Or intChar = 42 Or intChar = 35 Or intChar = 91 Or intChar = 93 Then
                RaiseMessage(10011, CONST_ERROR_10011 & intChar.ToString)
                Return False
            End If
        Next

        Return True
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

            srFile = New StreamReader(File.OpenRead(strFilename))
            strFileContent = srFile.ReadToEnd()

            ' An encrypted DOL holds the CRYPT record; the marker is case-sensitive.
            blnEncrypt = InStr(1, strFileContent, "0040****CRYPT", CompareMethod.Binary) > 0

            srFile.Close()
            Return True

        Catch ex As Exception

            LogThis("Unable to read file " & strFilename & " to append ELF")
            RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, "Unable to read file " & strFilename & " to append ELF " & " " & ex.Message, Now.ToString(), ePrintJobOutcome.UnableToReadFileForELFAppend)
            Return False
        End Try
    End Function

    '
    '    Create or find the folder for the page images under the application folder
    '
    Private Function SetDefaultImageLocation() As Boolean
        m_strImageLocation = Application.StartupPath & "\Images"

        Try
            If Directory.Exists(m_strImageLocation) = False Then
                Directory.CreateDirectory(m_strImageLocation)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
