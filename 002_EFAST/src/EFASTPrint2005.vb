Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Resources

<ComClass(EFASTPrint2005.ClassId, EFASTPrint2005.InterfaceId, EFASTPrint2005.EventsId)> _
Partial Public NotInheritable Class EFASTPrint2005
    
    Implements IDisposable
    ''' <summary>
    ''' Because the class carries the ComClass attribute with EventsId, these events reach COM
    ''' clients through that events interface as well as .NET handlers.
    ''' </summary>
    Public Event PagePrinted As PagePrintedEventHandler

    Public Event EFASTProcessJobOutcome As EFASTProcessJobOutcomeEventHandler
    Public Event ELFCreated As ELFCreatedEventHandler
    Public Event Message As MessageEventHandler
    Public Event EncryptionComplete As EncryptionCompleteEventHandler

    ''' <summary>
    ''' The three GUIDs fix the COM identity of the class, its default interface and its events
    ''' interface; COM clients registered against them depend on these values staying the same.
    ''' </summary>
    Public Const ClassId As String = "535919C1-4D21-45a8-AC80-01AD2693E514"
    Public Const InterfaceId As String = "BC6A3DCC-5A11-4352-9A85-CF8A5F64C357"
    Public Const EventsId As String = "B138BF8C-0BCB-4d77-8C1E-CDD5DFFB25C5"

    ''' <summary>
    ''' Shared by every instance in the process, so setting it through the shared property or any
    ''' instance's underscore property changes how ThePrintJobIsReleased behaves on all instances.
    ''' </summary>
    Private Shared myWaitForStatusUpdateIndicator As Boolean = False
    ''' <summary>
    ''' Both interval setters keep this at zero or above; a negative value is clamped rather than
    ''' rejected.
    ''' </summary>
    Private Shared myWaitForStatusUpdateTimeOutInterval As Integer = 0
    ''' <summary>
    ''' Shared by all instances and exposed read-only through TheEFAST_DS.
    ''' </summary>
    Private Shared myEFAST_DS As System.Data.DataSet
    ''' <summary>
    ''' Filled once by the shared constructor, one entry per name in myImageKeys in the same order,
    ''' and searched linearly by GetBitmap.
    ''' </summary>
    Private Shared myFormImages() As FormImage
    Private Shared myEFASTrm As Resources.ResourceManager
    ''' <summary>
    ''' There are 38 resource names, each read from the EFAST_RES resource file when the class is
    ''' first used. The list is in text order, so "F10P1" comes before "F2P1". A name missing from
    ''' the file yields a FormImage whose bitmap is Nothing, and DisposeAllFormImages later asserts
    ''' on it.
    ''' </summary>
    Private Shared myImageKeys() As String = New String() {"F10P1", "F10P2", "F10P3", _
                                                "F12P1", "F12P2", "F12P3", _
                                                  "F14P1", "F14P2", "F14P3", _
                                                "F18P1", "F18P2", "F18P3", "F18P4", _
                                                "F20P1", "F20P2", _
                                                "F22P1", _
                                                "F24P1", "F24P2", "F24P3", "F24P4", _
                                                "F26P1", _
                                                "F2P1", "F2P2", "F2P3", _
                                                "F30P1", "F30P2", _
                                                "F4P1", "F4P2", "F4P3", _
                                                "F6P1", "F6P2", "F6P3", "F6P4", _
                                                "F8P1", "F8P2", "F8P3", "F8P4", "F8P5"}

    ''' <summary>
    ''' Exposed read-only through TheIsPrintJobComplete; it starts as False for every new instance.
    ''' </summary>
    Private myIsPrintJobComplete As Boolean = False

    Private myRLECompress As New RLECOMPRESSLib.Compress
    ''' <summary>
    ''' Stays InValidPrintJobType until a caller assigns ThePrintJobType.
    ''' </summary>
    Private myPrintJobType As ePrintJobType = ePrintJobType.InValidPrintJobType
    Private myPD As New Printing.PrintDocument

    Private myStatusIsUpdated As Boolean = False
    Private myPrintSeparatorPage As Boolean = False
    Private myPrintSeparatorPageComplete As Boolean = False
    Private myEIN As String
    Private myPlanNumber As String
    Private myPlanName As String
    Private myPrintJobIsReleased As Boolean = False
    Private myCompressImage As Boolean
    Private myDisposed As Boolean

    ''' <summary>
    ''' Assigned only through TheEFASTrm, and Nothing until a caller sets it.
    ''' </summary>
    Private EFASTrm As SpoolerResource
    Private _Pages As Pages
    Private _Attachments As Attachments
    Private _Schedules As Schedules
    Private _Barcode As New TalBar.clsTalBarClass()

    Private _VendorID As String
    Private PRINT_PAGEINDEX As Short
    Private PRINT_IMAGE As System.Drawing.Image
    Private gblnAppend As Boolean
    Private gblnSaveImages As Boolean
    ''' <summary>
    ''' Preallocates 4194304 bytes (4 × 1024 × 1024) per instance, so writes of up to 4 MB do not
    ''' make the buffer grow.
    ''' </summary>
    Private myMemoryStream As New IO.MemoryStream(4194304)
    Private myImgGraphicPrintFast As Graphics
    Private myPrintJobNumber As Integer
    Private myPrintJobName As String = ""
    Private myPrinter As String = ""
    ''' <summary>
    ''' Starts at NoELFOption, so ELF output is off unless TheELFOption is set.
    ''' </summary>
    Private myELFOption As eELF = eELF.NoELFOption '0=No Elf option, 1 = ELF option
    Private myPrintWithOptionsJobTypeSaveImages As Boolean
    Private myPrintWithOptionsJobTypePrintImages As Boolean
    Private myFolder As String
    Private myDOLEncrypt As Boolean

    Const VALID_YEAR As Integer = 2005
    Const mciFormCount As Integer = 15

    Const mcTestingLineBreak As String = ""

    ''' <summary>
    ''' VB array bounds name the upper index, so this holds mciFormCount + 1 = 16 flags, at indexes
    ''' 0 through 15.
    ''' </summary>
    Private maryFormLock(mciFormCount) As Boolean

    ''' <summary>
    ''' With the unit given in the trailing note, 25 is a quarter inch and 60 is six tenths of an
    ''' inch.
    ''' </summary>
    Const CONST_DESIRED_LEFT_MARGIN As Integer = 25 '' Margin in 1/100 of inches
    Const CONST_DESIRED_TOP_MARGIN As Integer = 60

    Dim PRINTER_TopMargin As Short
    Dim PRINTER_LeftMargin As Short

    Const HSP_PROCESSED_OK As Integer = 1
    Const HSP_ERROR As Integer = -1
    Const HSP_NOT_PROCESSED As Integer = 2
    Const HSP_PROCESSED_FINISHED As Integer = 3

    ''' <summary>
    ''' These are the Win32 DeviceCapabilities index values for bin numbers and bin names.
    ''' CCHFORMNAME and CCHDEVICENAME are the 32-character name limits used in a DEVMODE.
    ''' </summary>
    Const DC_BINS As Integer = 6      ' get valid bins for printer
    Const DC_BINNAMES As Integer = 12
    Const CCHFORMNAME As Integer = 32
    Const CCHDEVICENAME As Integer = 32
    Const DMDUP_SIMPLEX As Integer = 1


    ''' <summary>
    ''' Uses the ANSI entry point. With DC_BINS, the Short array receives one bin number per tray.
    ''' The devmode argument is an Integer, so callers pass 0 to query the driver's defaults.
    ''' </summary>
    Private Declare Ansi Function DeviceCapabilitiesBin Lib "winspool.drv" Alias "DeviceCapabilitiesA" (ByVal lpDeviceName As String, ByVal lpPort As String, ByVal iIndex As Integer, ByVal lpOutput() As Short, ByVal lpDevMode As Integer) As Integer

    ''' <summary>
    ''' The same export declared with a String output buffer, which suits DC_BINNAMES, where the
    ''' driver writes fixed-width names back into the string.
    ''' </summary>
    Private Declare Ansi Function DeviceCapabilities Lib "winspool.drv" Alias "DeviceCapabilitiesA" (ByVal lpDeviceName As String, ByVal lpPort As String, ByVal iIndex As Integer, ByVal lpOutput As String, ByVal dev As Integer) As Integer

    ' Under Mono gdi32 is libgdiplus and the handle GetHbitmap gives is a GDI+ image, which
    ' GdipDisposeImage frees.
    Public Declare Function DeleteObject Lib "gdi32.dll" Alias "GdipDisposeImage" (ByVal hObject As IntPtr) As Boolean


    ''' <summary>
    ''' Holds 31 entries. Indexes 0 and 1 and every odd index hold an empty string. Each even index
    ''' from 2 to 30 holds a code padded to exactly three characters, ending with "SSA" at index 30.
    ''' </summary>
    Private msForms() As String = New String() {"", "", "5  ", "", "Z  ", "", "A  ", "", "B  ", "", "C  ", "", "D  ", "", "E  ", "", "F  ", "", "H  ", "", "I  ", "", "R  ", "", "G  ", "", "P  ", "", "T  ", "", "SSA"}

    Dim msTransTypes() As String = New String() {"D", "M", "T", "C"}

    ''' <summary>
    ''' "Z  " sits at both index 2 and index 3, so those two positions give the same code.
    ''' </summary>
    Dim msAtt_Types() As String = New String() {"B  ", "A  ", "Z  ", "Z  "}

    ''' <summary>
    ''' The seven formats occupy indexes 0 through 6; TEXT_ATT below is 7, one past the last index
    ''' of this array.
    ''' </summary>
    Dim msAtt_Formats() As String = New String() {"DOC", "TXT", "XLS", "WPD", "PDF", "HTM", "WKx"}

    ''' <summary>
    ''' Each record-type code is five characters wide, including its trailing space.
    ''' </summary>
    Dim msRecordTypes() As String = New String() {"TEST ", "LIVE "}

    Const TEXT_ATT As Integer = 7 'for transaction detail file, Attach specified text
    Const AttachTo_Field As Integer = 3
    Const AttachTo_Page As Integer = 2
    Const AttachTo_Schedule As Integer = 1
    Const AttachTo_Filing As Integer = 0

    'AttachTo Values  0 -Filing, 1-Schedules, 2-Pages, 3-Fields 

    Private gstrSpecialField() As String
    Private gstrSpecialFieldValue As String
    Dim FormsInMemoryx As New ArrayList
    Private mintSchedule_Page_Count, mint5500_Page_Count As Integer
    Private mintCount_5500, mintCount_5500EZ, mintCount_SCHA, mintCount_SCHB, mintCount_SCHC, mintCount_SCHD, mintCount_SCHE, mintCount_SCHF, mintCount_SCHG, mintCount_SCHH, mintCount_SCHI As Integer
    Private mintCount_SCHR, mintCount_SCHP, mintCount_SCHT, mintCount_SCHSSA, mintCount_UAT, mintCount_UAI As Integer
    Private mstrEFIN, mstrEIN As String
    Private mintRecordTypeIND As RecordType
    Private mintTransType As TransType
    Private mintRecordCount As Integer
    Private mint5500FilingCount, mint5500EZFilingCount As Integer
    Private mstrELFFilingType As String
    Private mint5500EZ_Page_Count As Integer
    Private mintFilings_Count As Integer

    Const m_def_PrinterHDC As Integer = 0
    Const m_def_DraftAlignment As Boolean = False
    Const m_def_DraftMessage As String = ""
    Const m_def_EnableLogging As Boolean = False
    Const m_def_PrinterName As String = ""
    Const m_def_PrinterTray As String = ""
    Const m_def_OutputFilename As String = ""
    Const m_def_MsgNum As Integer = 0
    Const m_def_MsgDesc As String = ""
    Const m_def_Pages As Integer = 0
    Const m_def_VendorKey As String = ""
    Const m_def_Year As Integer = 1
    Const m_def_DraftFontName As String = "Arial"
    Const m_def_DraftFontSize As Integer = 10
    Const m_def_DraftFontBold As Boolean = False
    Const m_def_DraftFontColor As Integer = 0
    Dim m_PrinterHDC As Long
    Dim m_DraftAlignment As DraftAlignmentValues
    Dim m_DraftMessage As String
    Dim m_EnableLogging As Boolean
    Dim m_PrinterName As String
    Dim m_PrinterTray As String
    Dim m_OutputFilename As String
    Dim m_MsgNum As Integer
    Dim m_MsgDesc As String
    Dim m_VendorKey As String
    Dim m_Year As Integer
    Dim m_DoneLoading As Boolean
    Dim m_bPreview As Boolean
    Dim m_intLastPageViewed As Integer
    Dim m_bIgnorePaint As Boolean

    Dim m_ELFCreateLocation As String

    Dim m_ELFTempCreateLocation As String

    Dim m_FilingName As String
    Dim m_strSignerID1 As String
    Dim m_strSignerID2 As String
    Dim m_strPin1 As String
    Dim m_strPin2 As String
    Dim m_strSDID As String
    Dim m_strEncryptionKey As String
    Dim m_bCreateDOL As Boolean
    Dim m_strImageLocation As String
    Dim m_strSysInfo As String
    Dim m_strCustomField As String  ' The name of the eFast text file this object represents.

    Dim m_intDraftAlign As DraftAlignmentValues
    Dim m_blnDraftFontBold As Boolean
    Dim m_intDraftFontColor As Integer
    Dim m_strDraftFontName As String
    Dim m_intDraftFontSize As Short
    Dim m_strDraftMessage As String


#Region " Static Methods "

    ''' <summary>
    ''' Runs once, before the first instance is created or any shared member is used. A failed image
    ''' load only trips an assertion in debug builds, so release builds carry on with whatever
    ''' images were loaded.
    ''' </summary>
    Shared Sub New()
        If Not CreatedImageDictionary() Then
            Debug.Assert(False)
        End If
    End Sub

    ''' <summary>
    ''' Shared form of the status-update timeout. A negative value such as -5 is stored as 0; any
    ''' other value is stored as given.
    ''' </summary>
    Public Shared Property TheWaitForStatusUpdateTimeOutInterval() As Integer
        Get
            Return myWaitForStatusUpdateTimeOutInterval
        End Get
        Set(ByVal Value As Integer)
            If Value < 0 Then
                myWaitForStatusUpdateTimeOutInterval = 0
            Else
                myWaitForStatusUpdateTimeOutInterval = Value
            End If
        End Set
    End Property

#If MODE <> "CSHARP" Then
    ''' <summary>
    ''' Instance twin of the shared property, compiled only when MODE is not "CSHARP". It reads and
    ''' writes the same shared field, giving COM clients, which work through instances, access to
    ''' the value.
    ''' </summary>
    Public Property TheWaitForStatusUpdateTimeOutInterval_() As Integer
        Get
            Return myWaitForStatusUpdateTimeOutInterval
        End Get
        Set(ByVal Value As Integer)
            If Value < 0 Then
                myWaitForStatusUpdateTimeOutInterval = 0
            Else
                myWaitForStatusUpdateTimeOutInterval = Value
            End If
        End Set
    End Property
#End If

    ''' <summary>
    ''' Shared switch; while it is False, reading ThePrintJobIsReleased on any instance forces that
    ''' instance's released flag to True.
    ''' </summary>
    Public Shared Property TheWaitForStatusUpdateIndicator() As Boolean
        Get
            Return myWaitForStatusUpdateIndicator
        End Get
        Set(ByVal Value As Boolean)
            myWaitForStatusUpdateIndicator = Value
        End Set
    End Property

#If MODE <> "CSHARP" Then
    ''' <summary>
    ''' Instance access to the same shared switch, under the same MODE condition as the other
    ''' underscore members.
    ''' </summary>
    Public Property TheWaitForStatusUpdateIndicator_() As Boolean
        Get
            Return myWaitForStatusUpdateIndicator
        End Get
        Set(ByVal Value As Boolean)
            myWaitForStatusUpdateIndicator = Value
        End Set
    End Property
#End If


    ''' <summary>
    ''' Returns the bitmap of the first FormImage whose key equals aBitmapKey, compared as plain
    ''' text. It returns Nothing, with an assertion, when the key is Nothing, when no images were
    ''' loaded, or when no key matches, so callers must handle a Nothing result.
    ''' </summary>
    Private Shared Function GetBitmap(ByVal aBitmapKey As String) As System.Drawing.Bitmap
        Dim anImage As FormImage
        If aBitmapKey Is Nothing Or myFormImages Is Nothing Then
            Debug.Assert(False)
            Return Nothing
        End If
        For Each anImage In myFormImages
            If anImage.TheKey = aBitmapKey Then
                Return anImage.TheBitmap
            End If
        Next
        Debug.Assert(False)
        Return Nothing
    End Function

#If MODE <> "CSHARP" Then
    Public Function DisposeAllFormImages_() As Boolean
        Return DisposeAllFormImages()
    End Function
#End If


    ''' <summary>
    ''' Returns False when no images were loaded; otherwise it disposes each bitmap it finds and
    ''' returns True. Because the images are shared, this affects every instance. myFormImages still
    ''' holds the disposed bitmaps afterwards, so GetBitmap will hand them out if called later.
    ''' </summary>
    Public Shared Function DisposeAllFormImages() As Boolean
        Dim anImage As FormImage
        If myFormImages Is Nothing OrElse myFormImages.GetLength(0) = 0 Then
            Return False
        End If
        For Each anImage In myFormImages
            If anImage.TheBitmap Is Nothing Then
                Debug.Assert(False)
            Else
                anImage.TheBitmap.Dispose()
                anImage = Nothing
            End If
        Next anImage
        Return True
    End Function

    ''' <summary>
    ''' Opens the file-based resource set EFAST_RES in the application's startup folder and reads
    ''' each name in myImageKeys as a Bitmap. It grows myFormImages by one slot per key, so both
    ''' arrays line up by index. Any exception ends the load and returns False, leaving myFormImages
    ''' with only the images read before the failure.
    ''' </summary>
    Private Shared Function CreatedImageDictionary() As Boolean
        Dim key As String, i As Integer
        Dim myResourceManager As System.Resources.ResourceManager
        Dim bitmap As System.Drawing.Bitmap
        Dim fImage As FormImage
        Try
            myResourceManager = ResourceManager.CreateFileBasedResourceManager("EFAST_RES", Application.StartupPath, Nothing)
            For Each key In myImageKeys
                ' A name absent from the resource set comes back as Nothing and is stored as is;
                ' an object of another type makes CType throw, which lands in the Catch.
                bitmap = CType(myResourceManager.GetObject(key), System.Drawing.Bitmap)
                fImage = New FormImage(key, bitmap)
                ' ReDim Preserve reallocates and copies the array on every key, so the 38 keys
                ' cost 38 reallocations, paid once per process.
                ReDim Preserve myFormImages(i)
                myFormImages(i) = fImage
                i = i + 1
            Next
            ' Resources are released only after every bitmap has been placed in myFormImages.
            myResourceManager.ReleaseAllResources()
            Return True
        Catch anException As Exception
            Debug.Fail("Unable to retrieve form bitmaps from resource file: " & anException.Message)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Links the data set and the default image location, where failures are only asserted. It then
    ''' applies fixed settings to this instance's barcode object and caches the system information
    ''' string. Any exception raised along the way goes back to the caller.
    ''' </summary>
    Public Sub New()
        Try
            If Not SetTheDataSet(Me) Then
                Debug.Assert(False)
            End If
            If Not SetDefaultImageLocation() Then
                Debug.Assert(False)
            End If
            ' These barcode settings are the same for every instance; only the font name and size
            ' come from the draft defaults, Arial at 10.
            With _Barcode
                .BarWidthReduction = 20
                .PDFMaxRows = 42
                .PDFMaxCols = 29
                .PDFPctOverhead = 11
                .PDFSecurityLevel = 9
                .BGColor = 16777215
                .PDFModuleWidth = 38
                .OutputFilename = ""
                .OutputOption = 3
                .BarCodeHeight = 1270
                .Fontname = m_def_DraftFontName
                .FontSize = m_def_DraftFontSize
                .NarrowBarWidth = 50
                .NarrowToWideRatio = 25
            End With
            ' Computed once here and reused, so it describes the machine as it was when the object
            ' was constructed.
            m_strSysInfo = SysInfo()
        Catch anException As Exception
            Throw anException
        End Try
    End Sub

    Public ReadOnly Property TheIsPrintJobComplete() As Boolean
        Get
            Return myIsPrintJobComplete
        End Get
    End Property



    Public Property TheDOLEncrypt() As Boolean
        Get
            Return myDOLEncrypt
        End Get
        Set(ByVal Value As Boolean)
            myDOLEncrypt = Value
        End Set
    End Property

    ''' <summary>
    ''' Backed by an Object field holding a boxed Boolean; Option Strict Off lets the getter convert
    ''' it back to Boolean implicitly.
    ''' </summary>
    Public Property TheAppendELF() As Boolean
        Get
            Return myAppendELF
        End Get
        Set(ByVal Value As Boolean)
            myAppendELF = Value
        End Set
    End Property
    Public Property TheFolder() As String
        Get
            Return myFolder
        End Get
        Set(ByVal Value As String)
            myFolder = Value
        End Set
    End Property

    Public Property ThePrintWithOptionsJobTypeSaveImages() As Boolean
        ' ///////////////////////////////////////////////////////////////
        ' // Name:    set_ThePrintWithOptionsJobTypeSaveImages.
        ' // Purpose: Set/Get  EFASTPrint2005 property flag.
        ' // Parms:   .
        ' // Results: .
        ' // Date:    09/20/2001
        ' ///////////////////////////////////////////////////////////////

        Get
            Return myPrintWithOptionsJobTypeSaveImages
        End Get
        Set(ByVal Value As Boolean)
            myPrintWithOptionsJobTypeSaveImages = Value
        End Set
    End Property

    Public Property ThePrintWithOptionsJobTypePrintImages() As Boolean
        ' ///////////////////////////////////////////////////////////////
        ' // Name:    set_ThePrintWithOptionsJobTypePrintImages.
        ' // Purpose: Set/Get  EFASTPrint2005 property flag.
        ' // Parms:   .
        ' // Results: .
        ' // Date:    09/20/2001
        ' ///////////////////////////////////////////////////////////////

        Get
            Return myPrintWithOptionsJobTypePrintImages
        End Get
        Set(ByVal Value As Boolean)
            myPrintWithOptionsJobTypePrintImages = Value
        End Set
    End Property


    Public Property TheELFOption() As eELF
        ' ///////////////////////////////////////////////////////////////
        ' // Name:    set_TheELFOption.
        ' // Purpose: Set/Get EFASTPrint2005 ELFOption property.
        ' // Parms:   eELF
        ' // Results: .
        ' // Date:    12/20/2000
        ' ///////////////////////////////////////////////////////////////

        '' 0 = No ELF Option 
        '' 1 = ELF option
        Get
            Return myELFOption
        End Get
        Set(ByVal Value As eELF)
            myELFOption = Value
        End Set
    End Property

    Public Property ThePrintJobType() As ePrintJobType
        ' ///////////////////////////////////////////////////////////////
        ' // Name:    set_ThePrintJobType.
        ' // Purpose: Set/Get EFASTPrint2005 PrintJobType property.
        ' // Parms:   ePrintJobType
        ' // Results: .
        ' // Date:    12/20/2000
        ' ///////////////////////////////////////////////////////////////

        Get
            Return myPrintJobType
        End Get
        Set(ByVal Value As ePrintJobType)
            myPrintJobType = Value
        End Set
    End Property

    Public ReadOnly Property ThePrinter() As String
        ' ///////////////////////////////////////////////////////////////
        ' // Name:    get_ThePrinter.
        ' // Purpose: Get EFASTPrint2005 Printer property.
        ' // Results: ..
        ' // Date:    Jan2001.
        ' ///////////////////////////////////////////////////////////////


        '' get the name of the printer bound to this EFASTPrint object
        Get
            Return myPrinter
        End Get
    End Property

    Public Property ThePlanName() As String
        ' ///////////////////////////////////////////////////////////////
        ' // Name:    get_ThePlanName.
        ' // Purpose: Set/Get Plan Name property.
        ' // Parms:   String
        ' // Results: .
        ' // Date:    1/8/2001.
        ' ///////////////////////////////////////////////////////////////

        Get
            Return myPlanName
        End Get
        Set(ByVal Value As String)
            myPlanName = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter has a side effect: when the shared wait indicator is False, it sets the flag to
    ''' True before returning it. A False assigned earlier is therefore lost on the next read while
    ''' waiting is off.
    ''' </summary>
    Public Property ThePrintJobIsReleased() As Boolean
        Get
            If Not myWaitForStatusUpdateIndicator Then
                myPrintJobIsReleased = True
            End If
            Return myPrintJobIsReleased
        End Get
        Set(ByVal Value As Boolean)
            myPrintJobIsReleased = Value
        End Set
    End Property

    Public Property ThePlanNumber() As String
        ' ///////////////////////////////////////////////////////////////
        ' // Name:    set_ThePlanNumber.
        ' // Purpose: Set/get EFASTPrint2005 PlanNumber property.
        ' // Parms:   String  (Plan Number)
        ' // Results: .
        ' // Date:    12/20/2000
        ' ///////////////////////////////////////////////////////////////
        Get
            Return myPlanNumber
        End Get
        Set(ByVal Value As String)
            myPlanNumber = Value
        End Set
    End Property

    Public Property TheEIN() As String
        Get
            Return myEIN
        End Get
        Set(ByVal Value As String)
            myEIN = Value
        End Set
    End Property

    Public Property ThePrintSeparatorPage() As Boolean
        ' ///////////////////////////////////////////////////////////////
        ' // Name:    set_ThePrintSeparatorPage.
        ' // Purpose: Set/Get EFASTPrint2005 PrintSeparatorPage property.
        ' // Parms:   Boolean
        ' //
        ' // Date:    Jan2001
        ' ///////////////////////////////////////////////////////////////

        Get
            Return myPrintSeparatorPage
        End Get
        Set(ByVal Value As Boolean)
            myPrintSeparatorPage = Value
        End Set
    End Property

    Public Property ThePrintJobName() As String
        ' ///////////////////////////////////////////////////////////////
        ' // Name:    set_ThePrintJobName.
        ' // Purpose: Set/get EFASTPrint2005 PrintJobName property.
        ' // Parms:   string.  (Print Job Name)
        ' // Results: .
        ' // Date:    12/20/2000
        ' ///////////////////////////////////////////////////////////////

        Get
            Return myPrintJobName
        End Get
        Set(ByVal Value As String)
            myPrintJobName = Value
        End Set
    End Property


    Public Property ThePrintJobNumber() As Integer
        ' ///////////////////////////////////////////////////////////////
        ' // Name:    set_ThePrintJobNumber.
        ' // Purpose: Set/get EFASTPrint2005 PrintJobNumber property.
        ' // Parms:   Integer
        ' // Results: .
        ' // Date:    12/20/2000
        ' ///////////////////////////////////////////////////////////////

        Get
            Return myPrintJobNumber
        End Get
        Set(ByVal Value As Integer)
            myPrintJobNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Write-only; the stored value is read by other members of the class.
    ''' </summary>
    Public WriteOnly Property TheStatusIsUpdated() As Boolean
        ' ///////////////////////////////////////////////////////////////
        ' // Name:    set_TheStatusIsUpdated.
        ' // Purpose: Set EFASTPrint2005 StatusIsUpdated property.
        ' // Parms:   Boolean
        ' // Results: .
        ' ///////////////////////////////////////////////////////////////

        Set(ByVal Value As Boolean)
            myStatusIsUpdated = Value
        End Set
    End Property

    Public ReadOnly Property TheEFAST_DS() As System.Data.DataSet
        ' ///////////////////////////////////////////////////////////////
        ' // Name:    get_TheEFAST_DS.
        ' // Purpose: Get Dataset object
        ' // Parms:   .
        ' // Results: DATASET object.
        ' // Date:    Sep 28 2000
        ' //
        ' ///////////////////////////////////////////////////////////////
        ' //
        Get
            Return myEFAST_DS
        End Get
    End Property

    ''' <summary>
    ''' The setter asserts in debug builds that a resource object is supplied; release builds store
    ''' Nothing without complaint.
    ''' </summary>
    Public Property TheEFASTrm() As SpoolerResource
        ' ///////////////////////////////////////////////////////////////
        ' // Name:    get_TheEFASTrm.
        ' // Purpose: Get  EFASTrm object for EFAST resource information.
        ' // Parms:   .
        ' // Results: resource manager object.
        ' // Date:    Sep 28 2000
        ' // Aug 16 2001.
        ' ///////////////////////////////////////////////////////////////
        ' //
        Get
            Return EFASTrm
        End Get
        Set(ByVal Value As SpoolerResource)
            '' save resource manager object
            Debug.Assert(Not (Value Is Nothing))
            EFASTrm = Value
        End Set
    End Property


    ''' <summary>
    ''' Created on first read with this instance as its owner; every later read returns that same
    ''' Pages object.
    ''' </summary>
    Public ReadOnly Property Pages() As Pages
        ' ///////////////////////////////////////////////////////////////
        ' // Name:    get_Pages.
        ' // Purpose: Get  Pages object for forms.
        ' // Results: Pages object.
        ' // Date:    Sep 28 2000
        ' //
        ' ///////////////////////////////////////////////////////////////
        Get
            If _Pages Is Nothing Then
                _Pages = New Pages(Me)
            End If
            ''Pages object is used to store instances of forms
            Return _Pages
        End Get
    End Property

    Public Property VendorKey() As String

        Get
            Return m_VendorKey
        End Get
        Set(ByVal Value As String)

            m_VendorKey = Value

        End Set
    End Property

    Public ReadOnly Property MsgNum() As Integer
        Get
            MsgNum = m_MsgNum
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
        End Set
    End Property

    Public Property PrinterTray() As String
        Get
            PrinterTray = m_PrinterTray
        End Get
        Set(ByVal Value As String)
            m_PrinterTray = Value
        End Set
    End Property

    Public Property EnableLogging() As Boolean

        Get
            EnableLogging = m_EnableLogging
        End Get
        Set(ByVal Value As Boolean)
            m_EnableLogging = Value
        End Set
    End Property

    Public Property ImageLocation() As String

        Get
            Return m_strImageLocation
        End Get
        Set(ByVal Value As String)
            m_strImageLocation = Value


        End Set
    End Property

    ''' <summary>
    ''' A value longer than 50 characters raises error 10010 and is not stored. A value that fails
    ''' Check_ASCII is ignored silently and the previous value stays. Assigning Nothing throws when
    ''' Length is read.
    ''' </summary>
    Public Property CustomField() As String
        Get
            Return m_strCustomField
        End Get
        Set(ByVal Value As String)
            If Value.Length > 50 Then
                Err.Raise(10010, "CustomField", "Maximum field length for custom field is 50.", Nothing, Nothing)
            End If
            If Check_ASCII(Value) Then
                m_strCustomField = Value
            End If
        End Set
    End Property

    Public Property DraftAlignment() As DraftAlignmentValues
        Get
            DraftAlignment = m_intDraftAlign
        End Get
        Set(ByVal Value As DraftAlignmentValues)
            m_intDraftAlign = Value
        End Set
    End Property

    Public Property DraftFontBold() As Boolean
        Get
            DraftFontBold = m_blnDraftFontBold
        End Get
        Set(ByVal Value As Boolean)
            m_blnDraftFontBold = Value
        End Set
    End Property

    Public Property DraftFontColor() As Integer
        Get
            DraftFontColor = m_intDraftFontColor
        End Get
        Set(ByVal Value As Integer)
            m_intDraftFontColor = Value
        End Set
    End Property

    Public Property DraftFontName() As String
        Get
            DraftFontName = m_strDraftFontName
        End Get
        Set(ByVal Value As String)
            m_strDraftFontName = Value
        End Set
    End Property

    Public Property DraftFontSize() As Short
        Get
            DraftFontSize = m_intDraftFontSize
        End Get
        Set(ByVal Value As Short)
            m_intDraftFontSize = Value
        End Set
    End Property

    Public Property DraftMessage() As String
        Get
            DraftMessage = m_strDraftMessage
        End Get
        Set(ByVal Value As String)
            m_strDraftMessage = Value

        End Set
    End Property

    ''' <summary>
    ''' Follows the same lazy pattern as Pages: one Attachments object per instance, created on
    ''' first read and owned by this instance.
    ''' </summary>
    Public ReadOnly Property Attachments() As Attachments
        Get
            If _Attachments Is Nothing Then
                _Attachments = New Attachments(Me)
            End If

            Return _Attachments
        End Get
    End Property

    ''' <summary>
    ''' A value is stored only when Check_ASCII passes and it has at most 30 characters. A
    ''' 31-character name raises message CONST_ERROR_20007 and keeps the old name. Len treats
    ''' Nothing as length 0.
    ''' </summary>
    Public Property FilingName() As String
        Get
            Return m_FilingName
        End Get
        Set(ByVal Value As String)
            If Check_ASCII(Value) Then
                If Len(Value) < 31 Then
                    m_FilingName = Value
                Else
                    RaiseMessage(CONST_ERROR_20007)
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Values of up to 16 characters are stored. A 17-character value raises message 1010 with the
    ''' text "Pin 1 has a length of 17 where 16 or less is expected." and leaves the previous PIN.
    ''' Nothing counts as length 0 and is stored, and no ASCII check is applied here.
    ''' </summary>
    Public Property Pin1() As String
        Get
            Return m_strPin1

        End Get
        Set(ByVal Value As String)
            If Len(Value) <= 16 Then
                m_strPin1 = Value
            Else
                RaiseMessage(1010, "Pin 1 has a length of " & Len(Value) & " where 16 or less is expected.")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Declared As Object, so TheAppendELF's setter boxes each Boolean it receives, and the field
    ''' starts as a boxed False.
    ''' </summary>
    Dim myAppendELF As Object = False
End Class
