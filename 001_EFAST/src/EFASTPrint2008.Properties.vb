' Gives the print object its settable state and loads its formatting data. Property setters check
' and normalise caller input before storing it in fields that the rest of the partial class reads.
' They strip control characters, trim or add trailing backslashes, and check length and numeric
' content. Input that fails a check is reported through RaiseMessage and not stored. SetTheDataSet
' loads the embedded XML formatting data and the Validation2008.XML file once, and must run before
' anything reads TheEFAST_DS or the validation data. Pages and Attachments are created lazily with
' this object as owner, and Dispose detaches and releases the print document.
Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports System.Windows.Forms
Imports System.Text
Imports TalBar

Partial Public NotInheritable Class EFASTPrint2008
    Implements IDisposable


#Region "To Be Set At Class Creation"

    ' By Page Class - The list of page types - to be set in a class specific file.

#End Region

#Region "Set by the Start Print Request"

    ' By PrintOutput Class

#End Region

#Region "Set During Start Print"

#End Region

#Region "Public Property definitions that are deprecated since the adoption of .Net"

    'Reason for Deprecated PrinterTray Property
    'The PrinterTray property is being deprecated since the Windows XP installation does not 
    'like reference to an alternate tray. Testing on a Windows XP machine installed via the EFAST print installation 
    'created "hangs" on the assembly and never printed anything to the jet printer. The Windows XP machine print driver layout was
    'set so modifications could not be made by the user.

    Public Property TheSeparatorPageTray() As String
        Get
            Return mySeparatorPageTray
        End Get
        Set(ByVal Value As String)
            mySeparatorPageTray = Value
        End Set
    End Property

    Public Property TheSeparatorPageIsLandscape() As Boolean
        Get
            Return mySeparatorPageIsLandscape
        End Get
        Set(ByVal Value As Boolean)
            mySeparatorPageIsLandscape = Value
        End Set
    End Property

    Public ReadOnly Property ThePrinter() As String
        Get
            Return myPrinter
        End Get
    End Property

    ''' <summary>
    ''' The setter strips control characters before storing, so the getter returns the cleaned text
    ''' rather than what the caller passed in; ThePlanNumber and TheEIN work the same way.
    ''' </summary>
    Public Property ThePlanName() As String
        Get
            Return myPlanName
        End Get
        Set(ByVal Value As String)
            myPlanName = ParseTextLineStrippingControlChars(Value)
        End Set
    End Property

    Public Property ThePrintJobIsReleased() As Boolean
        Get
            ' Reading this property has a side effect. While myWaitForStatusUpdateIndicator is
            ' False, the getter forces myPrintJobIsReleased to True and keeps it there. A caller
            ' that does not wait for status updates therefore sees the job as released, even if
            ' False was set earlier.
            If myWaitForStatusUpdateIndicator = False Then
                myPrintJobIsReleased = True
            End If
            Return myPrintJobIsReleased
        End Get
        Set(ByVal Value As Boolean)
            myPrintJobIsReleased = Value
        End Set
    End Property

    Public Property ThePlanNumber() As String
        Get
            Return myPlanNumber
        End Get
        Set(ByVal Value As String)
            myPlanNumber = ParseTextLineStrippingControlChars(Value)
        End Set
    End Property

    Public Property TheEIN() As String
        Get
            Return myEIN
        End Get
        Set(ByVal Value As String)
            myEIN = ParseTextLineStrippingControlChars(Value)
        End Set
    End Property

    Public Property ThePrintSeparatorPage() As Boolean
        Get
            Return myPrintSeparatorPage
        End Get
        Set(ByVal Value As Boolean)
            myPrintSeparatorPage = Value
        End Set
    End Property

    Public Property ThePrintJobName() As String
        Get
            Return myPrintJobName
        End Get
        Set(ByVal Value As String)
            myPrintJobName = Value
            ' Tracing runs only at Verbose level. Frame 0 of a new StackTrace is the current
            ' method, so the trace names this property setter as its source.
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim sf As StackFrame
                Dim st As New StackTrace(True)
                sf = st.GetFrame(0)
                TraceWrapper.TracePrintCom("The print job name is " & myPrintJobName, TraceLevel.Verbose, sf.GetMethod.Name)
            End If
        End Set
    End Property

    Public Property ThePrintJobNumber() As Integer
        Get
            Return myPrintJobNumber
        End Get
        Set(ByVal Value As Integer)
            myPrintJobNumber = Value
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim sf As StackFrame
                Dim st As New StackTrace(True)
                sf = st.GetFrame(0)
                TraceWrapper.TracePrintCom("The print job number is " & CStr(myPrintJobNumber), TraceLevel.Verbose, sf.GetMethod.Name)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Write-only flag; the value is only kept in myStatusIsUpdated and cannot be read back through
    ''' this property.
    ''' </summary>
    Public WriteOnly Property TheStatusIsUpdated() As Boolean
        Set(ByVal Value As Boolean)
            myStatusIsUpdated = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the DataSet that SetTheDataSet reads from the embedded EFAST_DATA resource; callers
    ''' receive that same DataSet object and share its tables.
    ''' </summary>
    Public ReadOnly Property TheEFAST_DS() As DataSet
        Get
            Return myEFAST_DS
        End Get
    End Property

    ''' <summary>
    ''' The getter and setter use the EFASTrm member, which SetTheDataSet also assigns from
    ''' SpoolerResourceManager on its first load.
    ''' </summary>
    Public Property TheEFASTrm() As SpoolerResource
        Get
            Return EFASTrm
        End Get
        Set(ByVal Value As SpoolerResource)
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim sf As StackFrame
                Dim st As New StackTrace(True)
                sf = st.GetFrame(0)
                TraceWrapper.TracePrintCom("The SpoolerResource is nothing.", TraceLevel.Error, sf.GetMethod.Name)
            End If
            EFASTrm = Value
        End Set
    End Property

    Public ReadOnly Property Pages() As Pages
        Get
            ' Created on first access with this object as its owner; every later read returns that
            ' same Pages instance.
            If _Pages Is Nothing Then
                _Pages = New Pages(Me)
            End If

            Return _Pages
        End Get
    End Property


#End Region


#Region "Public Property definitions - To be set only once by calling application"


    Public Property VendorKey() As String

        Get
            Return m_VendorKey
        End Get

        Set(ByVal Value As String)
            Dim sf As StackFrame
            Dim st As StackTrace
            Dim sf1 As StackFrame
            Dim st1 As StackTrace
            ' Only the lengths of the key before and after stripping are traced, never its text,
            ' so a difference between the two lengths shows that control characters were removed.
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                st = New StackTrace(True)
                sf = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Value passed in for the vendor key has a length of " & Len(Value), TraceLevel.Verbose, sf.GetMethod.Name)
            End If
            m_VendorKey = ParseTextLineStrippingControlChars(Value)
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                st1 = New StackTrace(True)
                sf1 = st1.GetFrame(0)
                TraceWrapper.TracePrintCom("Vendor key after stripping control characters has a length of " & Len(m_VendorKey), TraceLevel.Verbose, sf1.GetMethod.Name)
            End If
        End Set

    End Property

    Public ReadOnly Property MsgNum() As Integer
        Get
            Return m_MsgNum
        End Get
    End Property

    Public ReadOnly Property MsgDesc() As String
        Get
            Return m_MsgDesc
        End Get
    End Property

    Public Property PrinterName() As String

        Get
            Return m_PrinterName
        End Get

        Set(ByVal Value As String)
            m_PrinterName = Value
            ' Tracing runs only at Verbose level and records the printer name exactly as it was
            ' assigned.
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim sf As StackFrame
                Dim st As New StackTrace(True)
                sf = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Set the printer name to " & m_PrinterName, TraceLevel.Verbose, sf.GetMethod.Name)
            End If
        End Set

    End Property

    Public Property PrinterTray() As String

        Get
            Return m_PrinterTray
        End Get

        Set(ByVal Value As String)
            m_PrinterTray = Value
        End Set

    End Property

    Public Property EnableLogging() As Boolean

        Get
            Return m_EnableLogging
        End Get

        Set(ByVal Value As Boolean)
            m_EnableLogging = Value
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim sf As StackFrame
                Dim st As New StackTrace(True)
                sf = st.GetFrame(0)
                TraceWrapper.TracePrintCom("The EnableLogging property is " & CStr(m_EnableLogging), TraceLevel.Verbose, sf.GetMethod.Name)
            End If
        End Set

    End Property

    Public Property LogPath() As String

        Get
            Return myLoggingPath
        End Get

        Set(ByVal Value As String)
            ' Strip off any ending backslash.
            If Right(Value, 1) = "\" Then
                ' Only one trailing backslash is removed. "C:\Logs\" is stored as "C:\Logs", and
                ' "C:\Logs\\" is stored as "C:\Logs\".
                myLoggingPath = Left(Value, Len(Value) - 1)
            Else
                myLoggingPath = Value
            End If
        End Set

    End Property

    Public Property ImageLocation() As String

        Get
            Return m_strImageLocation
        End Get

        Set(ByVal Value As String)
            ' Same single-backslash trim as LogPath, so later code can append "\" and a file name
            ' without doubling the separator.
            If Right(Value, 1) = "\" Then
                m_strImageLocation = Left(Value, Len(Value) - 1)
            Else
                m_strImageLocation = Value
            End If
        End Set

    End Property

    Public Property CustomField() As String

        Get
            Return m_strCustomField
        End Get

        Set(ByVal Value As String)
            Dim bRetVal As Boolean
            ' For a value over 50 characters, Err.Raise raises error 10010 from this setter, which
            ' ends the assignment.
            bRetVal = (Value.Length > 50)
            If bRetVal Then
                Err.Raise(10010, "CustomField", "Maximum field length for custom field is 50.")
                Value = Left(Value, 50)
            End If
            m_strCustomField = Value

            ' m_strCustomField is stored before the ASCII check, so a non-ASCII value is still
            ' kept in the field; the check only controls whether the value is added to
            ' m_strSysInfo.
            bRetVal = Check_ASCII(Value)

            ' Don't continue unless we have good data
            If bRetVal Then
                ' A Static local in an instance member is kept per instance. Only the first
                ' ASCII-valid value set on this object is appended to m_strSysInfo; later values
                ' change m_strCustomField only.
                Static bCheckedSysInfo As Boolean = False
                If bCheckedSysInfo = False Then
                    m_strCustomField = Value
                    ' Removes the last two characters of m_strSysInfo, then appends the custom
                    ' field and a new vbCrLf. For example "Info" & vbCrLf with "ABC" becomes
                    ' "InfoABC" & vbCrLf. m_strSysInfo needs at least two characters, or Left is
                    ' given a negative length and throws.
                    m_strSysInfo = Left(m_strSysInfo, m_strSysInfo.Length - 2)
                    m_strSysInfo = m_strSysInfo & m_strCustomField & vbCrLf
                    bCheckedSysInfo = True
                End If
            End If
        End Set

    End Property

    Public Property DraftAlignment() As DraftAlignmentValues

        Get
            Return m_intDraftAlign
        End Get

        Set(ByVal Value As DraftAlignmentValues)
            m_intDraftAlign = Value
        End Set

    End Property

    Public Property DraftFontBold() As Boolean

        Get
            Return m_blnDraftFontBold
        End Get

        Set(ByVal Value As Boolean)
            m_blnDraftFontBold = Value
        End Set

    End Property

    Public Property DraftFontColor() As Integer

        Get
            Return m_intDraftFontColor
        End Get

        Set(ByVal Value As Integer)
            m_intDraftFontColor = Value
        End Set

    End Property

    Public Property DraftFontName() As String

        Get
            Return m_strDraftFontName
        End Get

        Set(ByVal Value As String)
            m_strDraftFontName = Value
        End Set

    End Property

    Public Property DraftFontSize() As Short

        Get
            Return m_intDraftFontSize
        End Get

        Set(ByVal Value As Short)
            m_intDraftFontSize = Value
        End Set

    End Property

    Public Property DraftMessage() As String

        Get
            Return m_strDraftMessage
        End Get

        Set(ByVal Value As String)
            m_strDraftMessage = Value
        End Set

    End Property

    Public ReadOnly Property Attachments() As Attachments
        Get

            ' Lazily created like Pages, with this object passed in as the owner; every later read
            ' returns that same instance.
            If _Attachments Is Nothing Then
                _Attachments = New Attachments(Me)
            End If

            Return _Attachments
        End Get
    End Property

    Public Property FilingName() As String

        Get
            Return m_FilingName
        End Get

        Set(ByVal Value As String)
            ' A non-ASCII name is ignored without any message and the previous value stays. An
            ' ASCII name of up to 30 characters is stored, and 31 or more raises
            ' CONST_ERROR_20007.
            If Check_ASCII(Value) Then
                If Len(Value) < 31 Then
                    m_FilingName = Value
                Else
                    RaiseMessage(CONST_ERROR_20007)
                End If
            End If
        End Set

    End Property
    Public Property Pin1() As String

        Get
            Return m_strPin1
        End Get

        Set(ByVal Value As String)
            ' Up to 16 characters are accepted, with no content check. A longer PIN is reported as
            ' message 1010 and the previous PIN stays; Pin2 follows the same rule.
            If Len(Value) > 16 Then
                RaiseMessage(1010, "Pin 1 has a length of " & Len(Value) & " where 16 or less is expected.")
            Else
                m_strPin1 = Value
            End If
        End Set

    End Property

    Public Property Pin2() As String
        Get
            Return m_strPin2
        End Get

        Set(ByVal Value As String)
            If Len(Value) > 16 Then
                RaiseMessage(1010, "Pin 2 has a length of " & Len(Value) & " where 16 or less is expected.")
            Else
                m_strPin2 = Value
            End If

        End Set
    End Property

    Public Property SignerID1() As String

        Get
            Return m_strSignerID1
        End Get

        Set(ByVal Value As String)
            ' IsNumeric accepts any string Visual Basic can convert to a number, so a sign, a
            ' decimal point or surrounding spaces pass this test. The nine-character limit counts
            ' those characters too.
            If IsNumeric(Value) Then
                If Len(Value) > 9 Then
                    RaiseMessage(0, "Signer ID 1 has a length of " & Len(Value) & " where 9 or less is expected.")
                Else
                    m_strSignerID1 = Value
                End If
            Else
                RaiseMessage(0, "Signer ID 1 must be numeric.")
            End If
        End Set

    End Property
    Public Property SignerID2() As String

        Get
            Return m_strSignerID2
        End Get

        Set(ByVal Value As String)
            ' Same rules as SignerID1: the value must be numeric and at most nine characters,
            ' otherwise message 0 is raised and the stored ID is unchanged.
            If IsNumeric(Value) Then
                If Len(Value) > 9 Then
                    RaiseMessage(0, "Signer ID 2 has a length of " & Len(Value) & " where 9 or less is expected.")
                Else
                    m_strSignerID2 = Value
                End If
            Else
                RaiseMessage(0, "Signer ID 2 must be numeric.")
            End If
        End Set

    End Property

    Public Property SoftwareDevIDCode() As String

        Get
            Return m_strSDID
        End Get

        Set(ByVal Value As String)
            ' Only the length is checked, up to three characters of any kind; a longer code raises
            ' message 1010 and leaves the previous code in place.
            If Len(Value) > 3 Then
                RaiseMessage(1010, "Software Developer ID Code has a length of " & Len(Value) & " where 3 or less is expected.")
            Else
                m_strSDID = Value
            End If
        End Set

    End Property
    Public Property EFIN() As String
        Get
            Return mstrEFIN
        End Get
        Set(ByVal Value As String)
            ' EFIN is formatted left justified, right blank filled
            ' The EFIN takes up 6 bytes (Length in the spec says 3-6)
            If IsNumeric(Value) Then
                ' The value is stored as given. Only the numeric test and the six-character limit
                ' are applied here; no padding or justification is done.
                If Len(Value) > 6 Then
                    RaiseMessage(1010, "EFIN has a length of " & Len(Value) & " where 6 or less is expected.")
                Else
                    mstrEFIN = Value
                End If
            Else
                RaiseMessage(0, "EFIN must be numeric.")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Separate from TheEIN: this property keeps mstrEIN, TheEIN keeps myEIN, and only this setter
    ''' requires a numeric value of at most nine characters after control characters are stripped.
    ''' </summary>
    Public Property EIN() As String
        Get
            Return mstrEIN
        End Get
        Set(ByVal Value As String)
            ' 9 bytes numeric right justified and zero-space filled
            Value = ParseTextLineStrippingControlChars(Value)
            If IsNumeric(Value) Then
                If Len(Value) > 9 Then
                    RaiseMessage(1010, "EIN has a length of " & Len(Value) & " where 9 or less is expected.")
                Else
                    mstrEIN = Value
                End If
            Else
                RaiseMessage(0, "EIN must be numeric.")
            End If
        End Set
    End Property
    Public Property RecordTypeIndicator() As RecordType
        Get
            Return mintRecordTypeIND
        End Get
        Set(ByVal Value As RecordType)
            mintRecordTypeIND = Value
        End Set
    End Property
    Public Property TransmissionType() As TransType
        Get
            Return mintTransType
        End Get
        Set(ByVal Value As TransType)
            mintTransType = Value
        End Set
    End Property

    Public Property EncryptionKey() As String

        Get
            Return m_strEncryptionKey
        End Get

        Set(ByVal Value As String)
            m_strEncryptionKey = Value
        End Set

    End Property

    Public Property CreateDOL() As Boolean

        Get
            Return m_bCreateDOL
        End Get

        Set(ByVal Value As Boolean)
            m_bCreateDOL = Value
        End Set

    End Property

    Public Property ELFCreateLocation() As String

        Get
            Return m_ELFCreateLocation
        End Get

        Set(ByVal Value As String)
            ' Guarantees a trailing backslash, unlike LogPath and ImageLocation, which remove one.
            If Right(Value, 1) <> "\" Then
                m_ELFCreateLocation = Value & "\"
            Else
                m_ELFCreateLocation = Value
            End If
            ' The temp folder is derived only here, so it follows every change to
            ' ELFCreateLocation. Setting "D:\Out" gives "D:\Out\" and "D:\Out\Temp\".
            m_ELFTempCreateLocation = m_ELFCreateLocation & "Temp\"

        End Set

    End Property

#End Region


#Region "Framework support methods and others not used in the Class"

    ''' <summary>
    ''' Returns the folder of the executing assembly with its trailing separator, so a file name can
    ''' be appended directly, as SetTheDataSet does for Validation2008.XML.
    ''' </summary>
    Private Shared Function GetAssemblyPath() As String
        Dim strTmp As String
        Dim iLen As Integer
        Dim iKey As Integer
        Dim i As Integer

        ' Get the original location of this process
        strTmp = Assembly.GetExecutingAssembly.Location

        ' Check for the \ delimited file name and strip off that info
        ' since all we want is the original path for the application
        iLen = Len(strTmp)
        ' Scans from the end for the last backslash, or the directory separator of this system.
        ' For example, "C:\App\EFAST.dll" gives iKey = 7 and the result "C:\App\", separator
        ' included. A path with no separator gives "".
        For i = iLen To 1 Step -1
            If Mid(strTmp, i, 1) = "\" Or Mid(strTmp, i, 1) = IO.Path.DirectorySeparatorChar Then
                iKey = i
                Exit For
            End If
        Next i

        ' Dump out of this function with whatever
        ' location information we have obtained, if any
        If iKey > 0 Then
            GetAssemblyPath = Left(strTmp, iKey)
        Else
            GetAssemblyPath = ""
        End If

    End Function

#End Region

#Region "IDisposable"
    Friend Sub Dispose() Implements IDisposable.Dispose
        ' Always takes the managed path. The Boolean overload makes any call after the first
        ' return at once.
        Dispose(True)
    End Sub

    Private Sub Dispose(ByVal Disposing As Boolean)
        'If we are already disposed then exit
        If myDisposed Then
            Exit Sub
        End If

        If Disposing Then
            ' The PrintPage handler is removed before the print document is disposed, so
            ' PD_PrintImage is detached from it. myPD is then cleared. When Disposing is False,
            ' only the disposed flag is set.
            RemoveHandler myPD.PrintPage, AddressOf PD_PrintImage
            myPD.Dispose()
            myPD = Nothing
        End If

        myDisposed = True
    End Sub

#End Region


    Private Function SetTheDataSet(ByVal aEFASTPrint2008 As EFASTPrint2008) As Boolean
        Try
            ' Loading happens only while myEFAST_DS is Nothing. Once it is set, later calls skip
            ' both the resource and the validation file and return True. That includes the case
            ' where an earlier call set it and then failed on Validation2008.XML.
            If myEFAST_DS Is Nothing Then
                ' The spooler resource is assigned on the object passed in, while myEFASTrm,
                ' myEFAST_DS and myValidationDS below belong to Me.
                aEFASTPrint2008.EFASTrm = SpoolerResourceManager.GetResourceManager("A print job name")
                myEFASTrm = New System.Resources.ResourceManager("EFAST.EFASTPRINT", aEFASTPrint2008.GetType.Assembly)
                Dim InputString As String = CStr(myEFASTrm.GetObject("EFAST_DATA"))
                ' When the resource is missing, only a trace is written. GetBytes then throws on
                ' the Nothing string, and the outer Catch returns False.
                If InputString Is Nothing Then
                    Dim st As StackTrace
                    Dim sf As StackFrame
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        st = New StackTrace(True)
                        sf = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("XML formatting data missing.", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                End If
                Dim utf8Encoding As New System.Text.UTF8Encoding(True)
                Dim Buffer As Byte()
                ' GetBytes does not add the byte order mark, even though the encoding is created
                ' with one, so the buffer holds only the XML text.
                Buffer = utf8Encoding.GetBytes(InputString)
                Dim MS As MemoryStream = New MemoryStream(Buffer)
                ' The stream already wraps Buffer. Writing the same bytes leaves the content
                ' unchanged but moves the position to the end, which is why the Seek back to the
                ' start must come before ReadXml.
                MS.Write(Buffer, 0, Buffer.Length)
                MS.Seek(0, System.IO.SeekOrigin.Begin)
                Buffer = Nothing
                myEFAST_DS = New DataSet()
                myEFAST_DS.ReadXml(MS)
                MS.Close()
                ' ReadXml has already parsed the text into the DataSet's own tables, so the
                ' resource set is no longer needed.
                myEFASTrm.ReleaseAllResources()
                ' Save the Validation XML into a DataSet for access by the Form Fields Validation Class File Code
                Dim st3 As StackTrace
                Dim sf3 As StackFrame
                Try
                    myValidationDS = New DataSet("FieldValidation")
                    ' GetAssemblyPath ends in a separator, so this reads a path such as
                    ' "C:\App\Validation2008.XML" beside the assembly.
                    myValidationDS.ReadXml(GetAssemblyPath() & "Validation2008.XML")
                    If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                        st3 = New StackTrace(True)
                        sf3 = st3.GetFrame(0)
                        TraceWrapper.TracePrintCom("Loaded VALIDATION2008.XML", TraceLevel.Verbose, sf3.GetMethod.Name)
                    End If
                Catch ex As Exception
                    Dim st2 As StackTrace
                    Dim sf2 As StackFrame
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        st2 = New StackTrace(True)
                        sf2 = st2.GetFrame(0)
                        TraceWrapper.TracePrintCom("VALIDATION2008.XML file missing.", TraceLevel.Error, sf2.GetMethod.Name)
                    End If
                    Dim strMessage As String
                    strMessage = "Unable to locate the file VALIDATION2008.XML. Please place a copy of the VALIDATION2008.XML file into the same folder as the EFAST Print assembly."
                    strMessage = strMessage & Chr(13) & Chr(10)
                    strMessage = strMessage & Chr(13) & Chr(10)
                    strMessage = strMessage & "The EFAST Print assembly is unable to continue and will now terminate."
                    ' The message box blocks until dismissed. Application.Exit then asks the
                    ' message loops to close, and the failure is returned to the caller.
                    MsgBox(strMessage)
                    System.Windows.Forms.Application.Exit()
                    Return False
                End Try
            End If
            Dim st4 As StackTrace
            Dim sf4 As StackFrame
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                st4 = New StackTrace(True)
                sf4 = st4.GetFrame(0)
                TraceWrapper.TracePrintCom("The number of tables in the data set is " & CStr(myEFAST_DS.Tables.Count), TraceLevel.Verbose, sf4.GetMethod.Name)
            End If
            ' True is returned both after a fresh load and when the data was already loaded by an
            ' earlier call.
            SetTheDataSet = True
        Catch ex As Exception
            Dim st1 As StackTrace
            Dim sf1 As StackFrame
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                st1 = New StackTrace(True)
                sf1 = st1.GetFrame(0)
                TraceWrapper.TracePrintCom("Unable to create XML formatting file: " & ex.Message, TraceLevel.Error, sf1.GetMethod.Name)
            End If
            ' Any other failure during loading is traced at Error level and reported as False,
            ' with no message box and without ending the application.
            SetTheDataSet = False
        End Try
    End Function

    ''' <summary>
    ''' Builds a validation table from the page 1 date fields of tblFields and writes it out as XML.
    ''' Each output row copies the source columns and gains a ValidationAction string of
    ''' Name:Argument:Severity tokens, each ending in "|".
    ''' </summary>
    Private Sub GenerateValidation_XML()
        Dim dsXML As DataSet
        Dim dtValidation As DataTable

        Dim strTemp As String
        Dim intCnt As Integer

        Dim dt As DataTable = myEFAST_DS.Tables("tblFields")
        Dim dv As New DataView(dt)
        dsXML = New DataSet("Validation")
        dtValidation = New DataTable("tblFields")

        Try
            'Date field format
            dv.RowFilter = "(Page = '1' AND Type = 'DATE' AND Format = 'YYYYMMDD')"
            Dim dc As DataColumn
            Dim dr As DataRowView
            For Each dc In dt.Columns
                dtValidation.Columns.Add(dc.ColumnName)
            Next
            ' ValidationAction is the last column, which the copy loop below leaves empty for the
            ' rules that follow.
            dtValidation.Columns.Add("ValidationAction")

            dsXML.Tables.Add(dtValidation)
            For Each dr In dv
                Dim drNew As DataRow = dtValidation.NewRow()
                ' Columns are copied by position, which relies on dtValidation having the source
                ' columns in the same order as dt.
                For intCnt = 0 To dtValidation.Columns.Count - 2
                    drNew(intCnt) = dr(intCnt)
                Next
                ' intCnt now points at ValidationAction. That column starts as DBNull in a new
                ' row, hence the IsDBNull tests before each append.
                intCnt = dtValidation.Columns.Count - 1
                If Not dr("DisplayFormat") Is Nothing Then
                    ' The display format picks the severity: "0##" adds a Caution token,
                    ' "0#-#######" adds a Warning token, and any other format adds nothing.
                    If CStr(dr("DisplayFormat")) = "0##" Then
                        If IsDBNull(drNew(intCnt)) Then
                            strTemp = ""
                        Else
                            strTemp = CStr(drNew(intCnt))
                        End If
                        strTemp = strTemp & "DisplayFormat:0##:Caution|"
                        drNew(intCnt) = strTemp
                    ElseIf CStr(dr("DisplayFormat")) = "0#-#######" Then
                        If IsDBNull(drNew(intCnt)) Then
                            strTemp = ""
                        Else
                            strTemp = CStr(drNew(intCnt))
                        End If
                        strTemp = strTemp & "DisplayFormat:0#-#######:Warning|"
                        drNew(intCnt) = strTemp
                    End If
                End If
                'Item Validation action
                If Not dr("Page") Is Nothing Then
                    ' Page 1 date rows get the PYB_PYE rule after any DisplayFormat token. For
                    ' example, a "0##" row ends as "DisplayFormat:0##:Caution|PYB_PYE:X:Error|".
                    If CStr(dr("Page")) = "1" And CStr(dr("TYPE")) = "DATE" Then
                        If IsDBNull(drNew(intCnt)) Then
                            strTemp = ""
                        Else
                            strTemp = CStr(drNew(intCnt))
                        End If
                        strTemp = strTemp & "PYB_PYE:X:Error|"
                        drNew(intCnt) = strTemp
                    End If
                End If
                ' A row that gained no token gets the Unknown placeholder, so that
                ' ValidationAction is not left empty.
                If drNew(intCnt) Is Nothing OrElse CStr(drNew(intCnt)).Length = 0 Then
                    If IsDBNull(drNew(intCnt)) Then
                        strTemp = ""
                    Else
                        strTemp = CStr(drNew(intCnt))
                    End If
                    strTemp = strTemp & "Unknown:X:Unknown|"
                    drNew(intCnt) = strTemp
                End If
                dtValidation.Rows.Add(drNew)
            Next
            ' The file is written to the root of drive C:, while SetTheDataSet reads
            ' Validation2008.XML from the assembly folder.
            dsXML.WriteXml("C:\" & "Validation2008.XML")
        Catch ex As Exception
            ' Errors are only shown in a message box and are not rethrown, so the caller cannot
            ' tell whether the file was written.
            MsgBox(ex.Message)
        End Try
    End Sub


    ' External public methods

    ' By PrintOutput Class
    Friend Sub PrintFiling(ByVal ELFActivityToFollow As Boolean, ByVal theJobNumber As Integer, ByVal thePrintJobName As String, ByVal CompressImage As Boolean)
        ' Forwards to PrintFilingWithOpts with the caller's four arguments plus True and False for
        ' its last two parameters, so every call through this entry point uses those two settings.
        PrintFilingWithOpts(ELFActivityToFollow, theJobNumber, thePrintJobName, CompressImage, True, False)
    End Sub
End Class
