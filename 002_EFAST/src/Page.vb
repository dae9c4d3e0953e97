''' <summary>
''' Represents one page of a form, identified by a form ID and page number, and fills its Fields
''' collection from the tblFields table of a DataSet the first time Fields is read. Pages.AddItem
''' builds each instance through the Friend constructor, which sets the form ID, page number, parent
''' print object, list position, key and template index. Header, footer, printer tray and occurrence
''' values are plain settable state. Loading happens once: after a successful load the Loaded flag
''' makes later reads return the same collection and ignore the DataSet argument. Errors raised
''' while building Field objects reach the caller of Fields as exceptions.
''' </summary>
<ComClass(Page.ClassId, Page.InterfaceId, Page.EventsId)> _
Public Class Page


#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "0C367D6B-49A1-47ef-A8DA-A8DD0CCDA796"
    Public Const InterfaceId As String = "8EE79A5A-63A9-4ae7-9EC7-FB6B1C04953F"
    Public Const EventsId As String = "0E90A29C-1E3D-4c94-AB1B-1AA4C06B99D0"
#End Region

    ''' <summary>
    ''' Created with this page as its owner; Load_Fields fills it, and the Fields property hands out
    ''' this same instance.
    ''' </summary>
    Private _Fields As New Fields(Me)
    Private myEFAST_DS As DataSet
    Private _intPageNumber As Int16
    Private _intFormID As Int16
    Private _strFormName As String
    Private _strPageHeader As String
    Private _strPageFooter As String
    Private _Key As String
    Private _Parent As EFASTPrint2005
    Private _intSchedule_Occurrence As Int16
    Private _intPage_Occurrence As Int16
    Private _intPageIndex As Int16
    ''' <summary>
    ''' Guards the one-time load in the Fields property; it is set before any rows are read, so the
    ''' loop in Load_Fields can reach the collection without starting another load.
    ''' </summary>
    Private _blnLoaded As Boolean
    Private _intDBID As Integer
    Private _intTemplateIndex As Int16

    ''' <summary>
    ''' COM needs this parameterless constructor. A page made this way has form ID and page number 0
    ''' and no Parent, so a load would filter tblFields on FormID = 0 and Page = 0.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Establishes the Forms' Page number
    ''' </summary>
    Public ReadOnly Property PageNumber() As Int16
        Get
            PageNumber = _intPageNumber
        End Get
    End Property
    ''' <summary>
    ''' Establishes the Forms' Form ID
    ''' </summary>
    Public ReadOnly Property FormID() As Int16
        Get
            FormID = _intFormID
        End Get
    End Property
    ''' <summary>
    ''' Returns a object reference to the page's Fields collection
    ''' </summary>
    Public ReadOnly Property Fields(ByVal aDS As DataSet) As Fields
        Get
            If Loaded Then
                Fields = _Fields
            Else
                Debug.Assert(Not aDS Is Nothing)
                If Load_Fields(FormID, PageNumber, aDS) Then
                    _blnLoaded = True
                    Fields = _Fields
                Else
                    _blnLoaded = False
                    Parent.RaiseMessage(EFAST.CONST_ERROR_10015)
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, EFAST.CONST_ERROR_10015(1), Now.ToString, EFASTPrint2005.ePrintJobOutcome.UnabletoLoadFieldsClass)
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
    Private _sPrinterTray As String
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
    Friend Property Schedule_Occurrence() As Int16
        Get
            Schedule_Occurrence = _intSchedule_Occurrence
        End Get
        Set(ByVal Value As Int16)
            _intSchedule_Occurrence = Value
        End Set
    End Property
    Friend Property Page_Occurrence() As Int16
        Get
            Page_Occurrence = _intPage_Occurrence
        End Get
        Set(ByVal Value As Int16)
            _intPage_Occurrence = Value
        End Set
    End Property
    Friend Property PageIndex() As Int16
        Get
            PageIndex = _intPageIndex
        End Get
        Set(ByVal Value As Int16)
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

    Friend Property Parent() As EFASTPrint2005
        Get
            Parent = _Parent
        End Get
        Set(ByVal Value As EFASTPrint2005)
            Try
                _Parent = Value
            Catch ex As Exception
                Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Parent of Fields class is not of type EFASTPrint2005", Now.ToString, EFASTPrint2005.ePrintJobOutcome.InValidParentForFieldsClass)
            End Try
        End Set
    End Property
    Friend Property TemplateIndex() As Int16
        Get
            TemplateIndex = _intTemplateIndex
        End Get
        Set(ByVal Value As Int16)
            _intTemplateIndex = Value
        End Set
    End Property
    'exposed with Loaded Property
    Friend ReadOnly Property Loaded() As Boolean
        Get
            Loaded = _blnLoaded
        End Get
    End Property
    ''' <summary>
    ''' Selects the tblFields rows for this form and page, for example "FormID = 6 and Page = 2",
    ''' and adds one Field per row in the order Select returns them. It returns True, or lets any
    ''' lookup or conversion error escape to the caller.
    ''' </summary>
    Private Function Load_Fields(ByVal FormID As Int16, ByVal PageNumber As Int16, ByVal aDS As DataSet) As Boolean
        Try
            Debug.Assert(Not aDS Is Nothing)
            myEFAST_DS = aDS
            ' This must come before the loop, because otherwise each Fields(...) call below would
            ' see Loaded as false and start another load.
            _blnLoaded = True
            Dim rows() As DataRow = myEFAST_DS.Tables("tblFields").Select("FormID = " & CStr(FormID) + " and Page = " & CStr(PageNumber))
            Dim oRow As DataRow
            For Each oRow In rows
                ' FixedData is used twice: it sets the fixed flag, which is true when its text is
                ' non-empty, and it is passed as the last argument. A DBNull in a column converted
                ' with CStr, CShort, CLng or CInt makes the conversion throw.
                Fields(myEFAST_DS).Add(New Field(CStr(oRow.Item("FieldName")), _
                CShort(oRow.Item("Length")), CStr(oRow.Item("Type")), _
                CStr(oRow.Item("Format")), CBool(Not (oRow.Item("FixedData") = "")), _
                CShort(oRow.Item("ElfFieldNumber")), CLng(oRow.Item("X0")), _
                CLng(oRow.Item("Y0")), CLng(oRow.Item("X1")), CLng(oRow.Item("Y1")), CStr(oRow.Item("FontFace")), _
                CInt(oRow.Item("FontSize")), CInt(oRow.Item("FieldSeq")), CBool(oRow.Item("InBarcode")), CShort(oRow.Item("DisplayLength")), CStr(oRow.Item("DisplayFormat")), CStr(oRow.Item("FixedData"))))
            Next
            Load_Fields = True
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Called by Pages.AddItem. PageIndex is the page's position in that list at creation, and Key
    ''' and TemplateIndex come from the same call.
    ''' </summary>
    Friend Sub New(ByVal NewFormID As Int16, ByVal NewPageNumber As Int16, ByVal NewParent As EFASTPrint2005, ByVal NewPageIndex As Int16, ByVal NewKey As String, ByVal NewTemplateIndex As Int16)
        _intFormID = NewFormID
        _intPageNumber = NewPageNumber
        _Parent = NewParent
        _intPageIndex = NewPageIndex
        _Key = NewKey
        _intTemplateIndex = NewTemplateIndex
    End Sub


End Class
