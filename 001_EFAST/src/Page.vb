

' Represents one page of a form inside an EFASTPrint2008 print job and exposes it to COM under
' fixed class, interface and event identifiers. The page is identified by the form id and page
' number given to the Friend constructor. Its field collection is filled lazily the first time the
' Fields property is read with a DataSet. That read calls Load_Fields, which selects the matching
' rows of tblFields and adds one Field per row, going back through the Fields property for each
' add. Load errors are traced, empty the collection and propagate to the caller, and the page
' stays unloaded so a later read tries again.
<Microsoft.VisualBasic.ComClass("0C367D6B-2008-47ef-A8DA-A8DD0CCDA796", "8EE79A5A-2008-4ae7-9EC7-FB6B1C04953F", "0E90A29C-2008-4c94-AB1B-1AA4C06B99D0")> _
Partial Public Class Page
    'Member variables for ComClass interfaces
    Public Const ClassId As String = "0C367D6B-2008-47ef-A8DA-A8DD0CCDA796"
    ''' <summary>
    ''' These two constants repeat the second and third arguments of the ComClass attribute, so any
    ''' change must be made in both places to keep the COM identity consistent.
    ''' </summary>
    Public Const InterfaceId As String = "8EE79A5A-2008-4ae7-9EC7-FB6B1C04953F"
    Public Const EventsId As String = "0E90A29C-2008-4c94-AB1B-1AA4C06B99D0"

    ''' <summary>
    ''' The collection owned by this page, created with the page as its owner in both constructors;
    ''' it is filled by Load_Fields rather than replaced.
    ''' </summary>
    Private _Fields As Fields
    ''' <summary>
    ''' The DataSet most recently passed to Load_Fields, kept so the add calls inside the load loop
    ''' can pass the same DataSet back to the Fields property.
    ''' </summary>
    Private myEFAST_DS As DataSet

    'Variables used by Page class
    Private _intPageNumber As Short '  the current page number
    Private _intFormID As Short '  the form number used by this page
    Private _strFormName As String '  the name of the form
    Private _strPageHeader As String '  the page header
    Private _strPageFooter As String '  the page footer
    Private _Key As String 'page key that contains Form id and page number
    Private _Parent As EFASTPrint2008 'a reference to the print job
    Private _intSchedule_Occurrence As Short
    Private _intPage_Occurrence As Short
    Private _intPageIndex As Short
    Private _blnLoaded As Boolean 'true if fields class is loaded
    Private _intDBID As Integer 'stores the DBID of the data row
    Private _intTemplateIndex As Short
    Private _sPrinterTray As String

    ''' <summary>
    ''' The parameterless constructor used for COM creation leaves the form id and page number at
    ''' zero and Parent unset, so a later Fields read filters for form 0, page 0.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _Fields = New Fields(Me)
    End Sub

    ' Gets the page number (the relative page number inside of the form)
    Public ReadOnly Property PageNumber() As Short
        Get
            Return _intPageNumber
        End Get

    End Property

    ' gets the Form used by this page
    Public ReadOnly Property FormID() As Short
        Get
            Return _intFormID
        End Get
    End Property

    ' When loaded returns a collection of fields
    Public ReadOnly Property Fields(ByVal aDS As DataSet) As Fields
        Get


            If Loaded Then

                ' Once loaded, the same collection is returned on every read and the aDS argument
                ' is ignored, so passing a different DataSet later does not reload the page.
                Fields = _Fields
            Else
                If aDS Is Nothing Then
                    ' A missing DataSet is only traced here; execution continues into Load_Fields,
                    ' where reading its tables fails and the resulting exception is rethrown to
                    ' this caller.
                    If Tracewrapper.DoTrace(TraceLevel.[Error]) Then

                        Dim st As New StackTrace(True)
                        Dim stackFrame As StackFrame
                        stackFrame = st.GetFrame(0)
                        Dim theMethod As System.Reflection.MethodBase
                        theMethod = stackFrame.GetMethod
                        Tracewrapper.tracePrintCom("DA trace error: DS is nothing", TraceLevel.[Error], theMethod.Name)


                    End If
                End If

                ' Load_Fields either returns True or throws, so on an error the exception leaves
                ' this getter before any of the lines below run.
                If Load_Fields(FormID, PageNumber, aDS) Then
                    _blnLoaded = True
                    Fields = _Fields
                Else
                    ' Reached only when Load_Fields returns False: the print job receives the
                    ' error message and a status event with its number, name and the current time
                    ' as text. The property then exits without assigning, so it returns Nothing.
                    _blnLoaded = False
                    Parent.RaiseMessage(CONST_ERROR_10015)
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, CONST_ERROR_10015(1), Now.ToString, EFASTPrint2008.ePrintJobOutcome.UnabletoLoadFieldsClass)
                    If Tracewrapper.DoTrace(TraceLevel.[Error]) Then

                        Dim st As New StackTrace(True)
                        Dim stackFrame As StackFrame
                        stackFrame = st.GetFrame(0)
                        Dim theMethod As System.Reflection.MethodBase
                        theMethod = stackFrame.GetMethod
                        Tracewrapper.tracePrintCom("Unable to load fields.", TraceLevel.[Error], theMethod.Name)

                    End If

                    Exit Property
                End If

            End If
        End Get

    End Property

    Public Property PageHeader() As String
        Get
            PageHeader = _strPageHeader
        End Get
        Set(ByVal Value As String)
            _strPageHeader = Value
        End Set

    End Property

    Public Property PageFooter() As String
        Get
            PageFooter = _strPageFooter

        End Get
        Set(ByVal Value As String)
            _strPageFooter = Value
        End Set

    End Property

    Public Property PrinterTray() As String
        Get
            PrinterTray = _sPrinterTray
        End Get
        Set(ByVal Value As String)
            _sPrinterTray = Value
        End Set
    End Property



    Friend Property FormName() As String
        Get
            FormName = _strFormName
        End Get
        Set(ByVal Value As String)
            _strFormName = Value
        End Set
    End Property

    Friend Property Schedule_Occurrence() As Short
        Get
            Schedule_Occurrence = _intSchedule_Occurrence
        End Get
        Set(ByVal Value As Short)
            _intSchedule_Occurrence = Value
        End Set
    End Property
    Friend Property Page_Occurrence() As Short
        Get
            Page_Occurrence = _intPage_Occurrence
        End Get
        Set(ByVal Value As Short)
            _intPage_Occurrence = Value
        End Set
    End Property
    Friend Property PageIndex() As Short
        Get
            PageIndex = _intPageIndex
        End Get
        Set(ByVal Value As Short)
            _intPageIndex = Value
        End Set
    End Property
    Friend Property Key() As String
        Get
            Key = _Key
        End Get
        Set(ByVal Value As String)
            _Key = Value
        End Set
    End Property

    ''' <summary>
    ''' The print job that receives the messages and status events raised from the Fields property.
    ''' </summary>
    Friend Property Parent() As EFASTPrint2008
        Get
            Parent = _Parent
        End Get
        Set(ByVal Value As EFASTPrint2008)
            Try
                _Parent = Value
            Catch e As Exception
                Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Parent of Fields class is not of type EFASTPrint2008", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InValidParentForFieldsClass)
                If Tracewrapper.DoTrace(TraceLevel.[Error]) Then

                    Dim st As New StackTrace(True)
                    Dim stackFrame As StackFrame
                    stackFrame = st.GetFrame(0)
                    Dim theMethod As System.Reflection.MethodBase
                    theMethod = stackFrame.GetMethod
                    Tracewrapper.tracePrintCom("Unable to get parent of the page.", TraceLevel.[Error], theMethod.Name)

                End If
            End Try

        End Set
    End Property
    Friend Property TemplateIndex() As Short
        Get
            TemplateIndex = _intTemplateIndex
        End Get
        Set(ByVal Value As Short)
            _intTemplateIndex = Value
        End Set

    End Property
    ' Read only property that returns true when the page is fully loaded and initialized
    Friend ReadOnly Property Loaded() As Boolean
        Get
            ' Load_Fields sets this flag before it adds any rows, so it is already True while
            ' loading is in progress, not only once loading has finished.
            Loaded = _blnLoaded
        End Get
    End Property

    ''' <summary>
    ''' Returns True after adding every matching row, and True with no fields when nothing matches.
    ''' Any error is traced, leaves the page unloaded and is rethrown rather than returned as False.
    ''' </summary>
    Private Function Load_Fields(ByVal FormID As Short, ByVal PageNumber As Short, ByVal aDS As DataSet) As Boolean
        Dim drCurrent As DataRow
        Dim drcollection As DataRow()
        Dim stackFrame As StackFrame
        Try

            If aDS Is Nothing Then
                If Tracewrapper.DoTrace(TraceLevel.[Error]) Then

                    Dim st As New StackTrace(True)

                    stackFrame = st.GetFrame(0)
                    Dim theMethod As System.Reflection.MethodBase
                    theMethod = stackFrame.GetMethod
                    Tracewrapper.tracePrintCom("DA trace error: DS is nothing", TraceLevel.[Error], theMethod.Name)


                End If
            End If


            ' Storing the DataSet and marking the page loaded before the loop is required: each
            ' add below reads Me.Fields, and because Loaded is already True that read returns
            ' _Fields directly instead of calling Load_Fields again without end.
            myEFAST_DS = aDS
            _blnLoaded = True

            ' The filter is built by concatenating the two numbers, for example form 3 and page 2
            ' give "FormID = 3 and Page = 2". A null DataSet, or a missing tblFields table, fails
            ' here and goes to the catch block.
            drcollection = myEFAST_DS.Tables("tblFields").Select("FormID = " & FormID & " and Page = " & PageNumber)

            'get first return row
            For Each drCurrent In drcollection
                ' FieldSeq is included in the verbose trace so that a failure on a particular row
                ' can be matched to the last row that was started.
                TraceWrapper.tracePrintCom("Ready To Load Field: (" & FormID & "," & PageNumber & "," & drCurrent.Item("FieldSeq") & ")", TraceLevel.Verbose, "LoadField")
                ' The arguments are positional and must follow the order of the Field constructor.
                ' Each conversion throws on a DBNull value or on a value out of range, for example
                ' a Length above 32767 for CShort. That throw ends the loop, and the catch block
                ' then discards the fields added so far. The fifth argument is True when FixedData
                ' holds text.
                Me.Fields(myEFAST_DS).Add( _
                                                New Field(CStr(drCurrent.Item("FieldName")), _
                                                          CShort(drCurrent.Item("Length")), _
                                                          CStr(drCurrent.Item("Type")), _
                                                          CStr(drCurrent.Item("Format")), _
                                                          CBool(Not (drCurrent.Item("FixedData") = "")), _
                                                          CShort(drCurrent.Item("ElfFieldNumber")), _
                                                          CLng(drCurrent.Item("X0")), _
                                                          CLng(drCurrent.Item("Y0")), _
                                                          CLng(drCurrent.Item("X1")), _
                                                          CLng(drCurrent.Item("Y1")), _
                                                          CStr(drCurrent.Item("FontFace")), _
                                                          CInt(drCurrent.Item("FontSize")), _
                                                          CInt(drCurrent.Item("FieldSeq")), _
                                                          CBool(drCurrent.Item("InBarcode")), _
                                                          CShort(drCurrent.Item("DisplayLength")), _
                                                          CStr(drCurrent.Item("DisplayFormat")), _
                                                          CStr(drCurrent.Item("FixedData")) _
                                                          ) _
                                  )
                TraceWrapper.tracePrintCom("Finished Loading Field: (" & FormID & "," & PageNumber & "," & drCurrent.Item("FieldSeq") & ")", TraceLevel.Verbose, "LoadField")
            Next
            Load_Fields = True
        Catch e As Exception
            If Tracewrapper.DoTrace(TraceLevel.[Error]) Then

                Dim st As New StackTrace(True)

                stackFrame = st.GetFrame(0)
                Dim theMethod As System.Reflection.MethodBase
                theMethod = stackFrame.GetMethod
                Tracewrapper.tracePrintCom("Unable to load fields: (" & FormID & "," & PageNumber & ") " & e.Message, TraceLevel.[Error], theMethod.Name)


            End If
            ' The fields added so far are dropped, so the next read loads the page again.
            _Fields.Clear()
            _blnLoaded = False
            Throw e
        End Try

    End Function

    ''' <summary>
    ''' Only code in the same assembly can create a page with an identity; the field collection
    ''' stays empty and Loaded stays False until Fields is first read with a DataSet.
    ''' </summary>
    Friend Sub New(ByVal NewFormID As Short, _
                ByVal NewPageNumber As Short, _
                ByVal NewParent As EFASTPrint2008, _
                ByVal NewPageIndex As Short, _
                ByVal NewKey As String, _
                ByVal NewTemplateIndex As Short)
        MyBase.New()
        _Fields = New Fields(Me)
        TraceWrapper.tracePrintCom("Initializing Page (" & NewFormID & "," & NewPageNumber & ")", TraceLevel.Info, "Page.New")
        _intFormID = NewFormID
        _intPageNumber = NewPageNumber
        _Parent = NewParent
        _intPageIndex = NewPageIndex
        _Key = NewKey
        _intTemplateIndex = NewTemplateIndex


    End Sub
End Class
