' Holds the state of a COM-visible print component, together with a cache of form page bitmaps
' that every instance in the process shares. GetBitmapJIT searches the cached FormImage array by
' key. On a miss, CreateImageEntryInDictionary loads the image from a file-based resource set,
' whose folder GetResourcePath resolves, and appends it to the cache. Once the cache holds as many
' entries as myImageKeys has keys, the resource manager's open resources are released.
' DisposeAllFormImages disposes the cached bitmaps and empties the cache. Shared status-wait
' settings are exposed twice: as shared properties and as underscore-suffixed instance properties
' over the same fields.
Imports System.Drawing.Printing                         ' Printer Stuff
Imports System.Reflection
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Resources
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.ComponentModel
Imports System.IO

<ComClass(EFASTPrint2008.ClassId, EFASTPrint2008.InterfaceId, EFASTPrint2008.EventsId)> _
Partial Public NotInheritable Class EFASTPrint2008
    Implements IDisposable


#Region " Variables"

    Private Const VALID_YEAR As Integer = 2008
    ''' <summary>
    ''' These three GUIDs are the values the ComClass attribute uses as the COM identities of the
    ''' class, its interface and its events interface, so changing any of them changes what
    ''' registered COM clients bind to.
    ''' </summary>
    Public Const ClassId As String = "1A86D542-2008-2001-B2C8-A05B5162A499"
    Public Const InterfaceId As String = "9AC88A5F-2008-2001-9637-166CE8255867"
    Public Const EventsId As String = "D514DB08-2008-2001-A1CB-017507E9D525"


    Private Const myUsePageByPagePaperSource As String = "UsePageByPagePaperSource"
    Private myIsUsePageByPagePaperSource As Boolean = False

    Private myIsValidFormID As Boolean
    Private myImageCodecInfo As ImageCodecInfo
    Private myEncoder As System.Drawing.Imaging.Encoder
    Private myEncoderParameters As EncoderParameters
    Private myIsLandscapeOrientation As Boolean = False
    Private myPrintToFile As Boolean = False
    Private myImageFileName As String = ""
    Private multiPageTIFBitmap As Bitmap
    Private multiPageTIF As BitMiracle.LibTiff.Classic.Tiff
    'Drafting variables
    Private myLoggingPath As String = System.Windows.Forms.Application.StartupPath + "\Log"
    Private myIsPrintJobComplete As Boolean
    Private myRLECompress As New RLECOMPRESSLib2008.Compress
    Private myPrintJobType As ePrintJobType = ePrintJobType.InValidPrintJobType

    Private myDOLEncrypt As Boolean
    Private myPD As New PrintDocument
    Private myStatusIsUpdated As Boolean = False
    Private myPrintSeparatorPage As Boolean = False
    Private myPrintSeparatorPageComplete As Boolean = False
    Private myEIN As String
    Private myPlanNumber As String
    Private myPlanName As String
    Private myPrintJobIsReleased As Boolean = False
    Private myCompressImage As Boolean
    Private myDisposed As Boolean
    Private EFASTrm As SpoolerResource
    ' XFA form variables
    Private _Pages As Pages
    Private _VendorID As String
    Private PRINT_PAGEINDEX As Short
    Private PRINT_IMAGE As Image
    Private gblnAppend As Boolean
    Private gblnSaveImages As Boolean
    Private myFolder As String
    ''' <summary>
    ''' The stream starts with a capacity of 4194304 bytes (4 MiB), so buffers up to that size are
    ''' written without the stream reallocating.
    ''' </summary>
    Private myMemoryStream As New System.IO.MemoryStream(4194304)
    Private myImgGraphicPrintFast As System.Drawing.Graphics
    Private myPrintJobNumber As Integer
    Private myPrintJobName As String = ""
    Private myPrinter As String = ""
    Private myELFOption As eELF = eELF.NoELFOption

    Private myPrintWithOptionsJobTypeSaveImages As Boolean
    Private myPrintWithOptionsJobTypePrintImages As Boolean
    ''' <summary>
    ''' Shared, so a value set through one instance applies to every instance in the process.
    ''' </summary>
    Private Shared myDoPrintCopyOnlyWaterMark As Boolean = True
    'Separator page variables
    Private mySeparatorPageTray As String = ""
    Private mySeparatorPageIsLandscape As Boolean = False

    Private Const mcTestingLineBreak As String = ""

    ''' <summary>
    ''' A VB array bound is the upper index, so this array has mciFormCount + 1 elements, indexed 0
    ''' to mciFormCount.
    ''' </summary>
    Private maryFormLock(mciFormCount) As Boolean

    Private PRINTER_TopMargin As Short
    Private PRINTER_LeftMargin As Short

    'Processed status of statusType
    Private Const HSP_PROCESSED_OK = 1
    Private Const HSP_ERROR = -1
    Private Const HSP_NOT_PROCESSED = 2
    Private Const HSP_PROCESSED_FINISHED = 3
    ' Form Constants
    Private Const CCHFORMNAME As Integer = 32
    Private Const CCHDEVICENAME As Integer = 32


    ''' <summary>
    ''' The 31 entries are indexed 0 to 30. Codes sit only at even indices from 2 upward, and every
    ''' odd index holds an empty string. Each non-empty code is exactly three characters wide, with
    ''' one- and two-letter codes padded with spaces.
    ''' </summary>
    Private msForms() As String = {"", "", "5  ", "", "Z  ", "", "A  ", "", "B  ", "", "C  ", "", "D  ", "", "E  ", "", "F  ", "", "H  ", "", "I  ", "", "R  ", "", "G  ", "", "P  ", "", "T  ", "", "SSA"}
    Private msTransTypes() As String = {"D", "M", "T", "C"}
    Private msAtt_Types() As String = {"B  ", "A  ", "Z  ", "Z  "}
    Private msAtt_Formats() As String = {"DOC", "TXT", "XLS", "WPD", "PDF", "HTM", "WKx", "XXX"}
    Private msRecordTypes() As String = {"TEST ", "LIVE "}
    Private Const TEXT_ATT As Integer = 7
    Private Const AttachTo_Field As Integer = 3
    Private Const AttachTo_Page As Integer = 2
    Private Const AttachTo_Schedule As Integer = 1
    Private Const AttachTo_Filing As Integer = 0
    Private gstrSpecialField() As String
    Private gstrSpecialFieldValue As String
    ' Variables used by clsCas to amend the clstal forms collection
    Private FormsInMemoryx As New ArrayList

    Private mintSchedule_Page_Count As Integer
    Private mint5500_Page_Count As Integer
    Private mintCount_5500 As Integer
    Private mintCount_5500EZ As Integer
    Private mintCount_SCHA As Integer
    Private mintCount_SCHB As Integer
    Private mintCount_SCHC As Integer
    Private mintCount_SCHD As Integer
    Private mintCount_SCHE As Integer
    Private mintCount_SCHF As Integer
    Private mintCount_SCHG As Integer
    Private mintCount_SCHH As Integer
    Private mintCount_SCHI As Integer
    Private mintCount_SCHR As Integer
    Private mintCount_SCHP As Integer
    Private mintCount_SCHT As Integer
    Private mintCount_SCHSSA As Integer
    Private mintCount_SCHMB As Integer
    Private mintCount_SCHSB As Integer
    Private mintCount_UAT As Integer
    Private mintCount_UAI As Integer
    'Elf Variables
    Private mstrEFIN As String
    Private mstrEIN As String
    Private mintRecordTypeIND As RecordType   'Specifies test or live - TEST = 0 LIVE = 1
    Private mintTransType As TransType        'specifies D, C, M, T 
    Private mintRecordCount As Integer        'Specifies the record count
    Private mint5500FilingCount As Integer    'Specifies number of times the schedules are referred to
    Private mint5500EZFilingCount As Integer  'Specifies number of times the schedules are referred to
    Private mstrELFFilingType As String       'Specifies EFAST, TSP, SREP, ASPPA, EZ
    Private mint5500EZ_Page_Count As Integer
    Private mintFilings_Count As Integer    'Specifies number of times 5500 are found
    'Draft TAG
    Private Const m_def_DraftAlignment = False
    Private Const m_def_DraftMessage = ""
    Private Const m_def_EnableLogging = False
    'Printer properties
    Private Const m_def_PrinterName = ""
    Private Const m_def_PrinterTray = ""
    Private Const m_def_OutputFilename = ""
    'Error Properites
    Private Const m_def_MsgNum = 0
    Private Const m_def_MsgDesc = ""
    Private Const m_def_VendorKey = ""
    Private Const m_def_DraftFontBold = False
    Private Const m_def_DraftFontColor = 0

    Private m_PrinterHDC As Long
    Private m_DraftAlignment As DraftAlignmentValues
    Private m_DraftMessage As String
    Private m_EnableLogging As Boolean
    'Property variable declarations
    Private m_PrinterName As String
    Private m_PrinterTray As String
    Private m_OutputFilename As String
    Private m_MsgNum As Integer
    Private m_MsgDesc As String
    Private m_VendorKey As String
    Private m_Year As Integer
    'Variable to control paint events for control array and main class
    Private m_DoneLoading As Boolean
    Private m_bPreview As Boolean
    ' Store page index to eliminate duplicate calls to Draw()
    Private m_intLastPageViewed As Integer
    ' Set to 'Ignore' to minimize screen flicker situations.
    Private m_bIgnorePaint As Boolean
    Private m_ELFCreateLocation As String
    Private m_ELFTempCreateLocation As String
    Private m_FilingName As String
    Private m_strSignerID1 As String
    Private m_strSignerID2 As String
    Private m_strPin1 As String
    Private m_strPin2 As String
    Private m_strSDID As String
    Private m_strEncryptionKey As String
    Private m_bCreateDOL As Boolean
    Private m_strImageLocation As String
    Private m_strSysInfo As String

    Private m_strCustomField As String

    Private m_intDraftAlign As DraftAlignmentValues
    Private m_blnDraftFontBold As Boolean
    Private m_intDraftFontColor As Integer
    Private m_strDraftFontName As String
    Private m_intDraftFontSize As Short
    Private m_strDraftMessage As String
    Private myAppendELF As Boolean = False

    Private m_RowSizeBytes As Integer
    Private m_PixBytes() As Byte
    Private m_BitmapData As BitmapData

    ''' <summary>
    ''' Both declarations bind to the same ANSI winspool export and differ only in how lpOutput is
    ''' marshaled. This one receives an array of Short, and the next one receives a String buffer,
    ''' so a caller picks the overload by the shape of the capability data it requests.
    ''' </summary>
    Private Declare Ansi Function DeviceCapabilitiesBin Lib "winspool.drv" Alias "DeviceCapabilitiesA" (ByVal lpDeviceName As String, ByVal lpPort As String, ByVal iIndex As Integer, ByVal lpOutput() As Short, ByVal lpDevMode As Integer) As Integer
    Private Declare Ansi Function DeviceCapabilities Lib "winspool.drv" Alias "DeviceCapabilitiesA" (ByVal lpDeviceName As String, ByVal lpPort As String, ByVal iIndex As Integer, ByVal lpOutput As String, ByVal dev As Integer) As Integer
    ' A bitmap handle from GetHbitmap is a GDI+ image under libgdiplus (which gdi32.dll maps to),
    ' which GdipDisposeImage frees.
    Public Declare Function DeleteObject Lib "gdi32.dll" Alias "GdipDisposeImage" (ByVal hObject As IntPtr) As Boolean

#End Region
    ''' <summary>
    ''' Created once when the type is initialized and shared by all instances, so field validation
    ''' data loaded through one instance is visible to all of them.
    ''' </summary>
    Private Shared myValidationDS As New System.Data.DataSet("FieldValidation")
#Region "Properties"


    ''' <summary>
    ''' Returns the shared DataSet reference itself, so changes a caller makes to its tables affect
    ''' every instance.
    ''' </summary>
    Public Shared ReadOnly Property TheValidationDS() As System.Data.DataSet
        Get
            Return myValidationDS
        End Get
    End Property


    ''' <summary>
    ''' Returns "" for Nothing or empty input. Otherwise each character is copied, or replaced by a
    ''' single space when IsControlCharacterToBeStripped says so, which keeps the output the same
    ''' length as the input. Example: "A|B" &amp; vbTab &amp; "C" becomes "A B C".
    ''' </summary>
    Private Shared Function ParseTextLineStrippingControlChars(ByVal TextLine As String) As String
        If TextLine Is Nothing Then Return ""
        If TextLine.Length = 0 Then Return ""

        Dim c() As Char = TextLine.ToCharArray
        Dim TextLineToReturn As String = ""
        For i As Integer = 0 To TextLine.Length - 1
            If EFASTPrint2008.IsControlCharacterToBeStripped(c(i)) Then
                TextLineToReturn &= " "
            Else
                TextLineToReturn &= c(i)
            End If
        Next
        Return (TextLineToReturn)
    End Function
    ''' <summary>
    ''' Character codes 0 to 31 and the "|" character are stripped. Everything else is kept,
    ''' including code 127 and the space itself.
    ''' </summary>
    Private Shared Function IsControlCharacterToBeStripped(ByVal c As Char) As Boolean
        Dim iAscii As Integer = Asc(c)
        Select Case iAscii
            Case Is < &H20  'any control char
                Return True
            Case Else
                If c = "|"c Then
                    Return True
                Else
                    Return False
                End If
        End Select
    End Function

    ''' <summary>
    ''' Defaults to 0. The setters below clamp negative values to 0, so -5 is stored as 0.
    ''' </summary>
    Private Shared myWaitForStatusUpdateTimeOutInterval As Integer = 0
    Public Shared Property TheWaitForStatusUpdateTimeOutInterval() As Integer
        Get
            Return (myWaitForStatusUpdateTimeOutInterval)
        End Get
        Set(ByVal Value As Integer)
            If Value < 0 Then
                myWaitForStatusUpdateTimeOutInterval = 0
            Else
                myWaitForStatusUpdateTimeOutInterval = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Shared members are not part of a COM class interface. This instance property lets a COM
    ''' client read and write the same shared field, so a write through any instance changes the
    ''' value for all instances.
    ''' </summary>
    Public Property TheWaitForStatusUpdateTimeOutInterval_() As Integer
        Get
            Return (myWaitForStatusUpdateTimeOutInterval)
        End Get
        Set(ByVal Value As Integer)
            If Value < 0 Then
                myWaitForStatusUpdateTimeOutInterval = 0
            Else
                myWaitForStatusUpdateTimeOutInterval = Value
            End If
        End Set
    End Property
    Private Shared myWaitForStatusUpdateIndicator As Boolean = False
    Public Shared Property TheWaitForStatusUpdateIndicator() As Boolean
        Get
            Return (myWaitForStatusUpdateIndicator)
        End Get
        Set(ByVal Value As Boolean)
            myWaitForStatusUpdateIndicator = Value
        End Set
    End Property
    ''' <summary>
    ''' Same shared field as TheWaitForStatusUpdateIndicator. Unlike the shared setter, this
    ''' instance setter also writes a verbose trace line.
    ''' </summary>
    Public Property TheWaitForStatusUpdateIndicator_() As Boolean
        Get
            Return (myWaitForStatusUpdateIndicator)
        End Get
        Set(ByVal Value As Boolean)
            myWaitForStatusUpdateIndicator = Value
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim aStackTrace = New StackTrace(True)
                ' Frame 0 is the currently executing method, so the trace entry is tagged with
                ' this setter's own name. The same pattern is used by every trace call in this
                ' class.
                Dim aStackFrame = aStackTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("The TheWaitForStatusUpdateIndicator_ is " & myWaitForStatusUpdateIndicator, TraceLevel.Verbose, aStackFrame.GetMethod.Name)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing and traces an error for a Nothing key. Otherwise it linearly scans the cache
    ''' for a matching key and, on a miss or an empty cache, loads and appends the image. The bitmap
    ''' returned is the cached instance itself, so disposing it would break later lookups of the
    ''' same key.
    ''' </summary>
    Private Shared Function GetBitmapJIT(ByVal aBitmapKey As String) As Bitmap
        If aBitmapKey Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim aStackTrace = New StackTrace(True)
                Dim aStackFrame = aStackTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("The bitmap key is nothing.", TraceLevel.Error, aStackFrame.GetMethod.Name)
            End If
            Return Nothing
        Else
            ' The cache is Nothing before the first load and again after DisposeAllFormImages.
            If myFormImages Is Nothing Then
                Return CreateImageEntryInDictionary(aBitmapKey)
            Else
                For Each aFormImage As FormImage In myFormImages
                    If aFormImage.TheKey = aBitmapKey Then
                        Return aFormImage.TheBitmap
                    End If
                Next
                Return CreateImageEntryInDictionary(aBitmapKey)
            End If
        End If
    End Function

    ''' <summary>
    ''' Lookup only: it never loads from resources. It returns Nothing, with an error trace, for a
    ''' Nothing key, an empty cache or an unknown key. The first two cases write the same trace
    ''' message.
    ''' </summary>
    Private Shared Function GetBitmap(ByVal aBitmapKey As String) As Bitmap
        If aBitmapKey Is Nothing Or myFormImages Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim aStackTrace = New StackTrace(True)
                Dim aStackFrame = aStackTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("The bitmap key is nothing.", TraceLevel.Error, aStackFrame.GetMethod.Name)
            End If
            Return Nothing
        Else
            For Each aFormImage As FormImage In myFormImages
                If aFormImage.TheKey = aBitmapKey Then
                    Return aFormImage.TheBitmap
                End If
            Next
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim aStackTrace = New StackTrace(True)
                Dim aStackFrame = aStackTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("The bitmap key was not found.", TraceLevel.Error, aStackFrame.GetMethod.Name)
            End If
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Instance wrapper that gives COM clients access to the shared DisposeAllFormImages.
    ''' </summary>
    Public Function DisposeAllFormImages_() As Boolean
        Return DisposeAllFormImages()
    End Function

    ''' <summary>
    ''' Returns False when nothing is cached. Otherwise it disposes every non-Nothing cached bitmap,
    ''' clears the cache and returns True. Bitmaps previously handed out by GetBitmapJIT or
    ''' GetBitmap are disposed along with the cache.
    ''' </summary>
    Public Shared Function DisposeAllFormImages() As Boolean
        If myFormImages Is Nothing OrElse myFormImages.GetLength(0) = 0 Then
            Return False
        Else
            For Each aFormImage As FormImage In myFormImages
                If Not aFormImage.TheBitmap Is Nothing Then
                    aFormImage.TheBitmap.Dispose()
                    aFormImage = Nothing
                End If
            Next
            ' The disposed bitmaps leave the cache, so a later page loads its image again.
            myFormImages = Nothing
            Return True
        End If
    End Function

    ''' <summary>
    ''' Loads every key in myImageKeys in order, using PrintSpooler.TheImageResourcePath directly
    ''' without the fallback folders of GetResourcePath. aCount starts at 0, so existing cache
    ''' entries are overwritten from index 0. Any exception returns False and can leave the cache
    ''' partly filled. ResourceManager.GetObject returns Nothing for a missing key, so such a key is
    ''' stored with a Nothing bitmap instead of failing.
    ''' </summary>
    Private Shared Function CreatedImageDictionaryx() As Boolean
        Dim aCount As Integer
        Try
            Dim aResourceManager As ResourceManager = ResourceManager.CreateFileBasedResourceManager("EFAST_RES_2008", PrintSpooler.TheImageResourcePath, Nothing)
            For Each aKey As String In myImageKeys
                Dim aBitmap As Bitmap = CType(aResourceManager.GetObject(aKey), Bitmap)
                Dim aFormImage As New FormImage(aKey, aBitmap)
                ReDim Preserve myFormImages(aCount)
                myFormImages(aCount) = aFormImage
                aCount += 1
            Next
            ' The bitmaps are already held by their FormImage entries, so the manager's resource
            ' sets can be closed here.
            aResourceManager.ReleaseAllResources()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends a trailing backslash to the configured folder, then checks whether
    ''' "&lt;inFileName&gt;.resources" exists there. If it does not, the assembly folder is tried,
    ''' then the AppDomain base directory. If neither has the file, the configured folder with the
    ''' backslash is returned. The fallback folders are concatenated without adding a separator. On
    ''' an exception, the configured folder is returned without the added backslash.
    ''' </summary>
    Private Shared Function GetResourcePath(ByVal inFileName As String) As String
        Dim aImageResourcePath As String
        Try
            aImageResourcePath = PrintSpooler.TheImageResourcePath
            If Right(aImageResourcePath, 1) <> "\" Then
                aImageResourcePath &= "\"
            End If
            If Not File.Exists((aImageResourcePath & inFileName & ".resources")) Then
                Dim aImagePath As String = GetAssemblyPath()
                If File.Exists((aImagePath & inFileName & ".resources")) Then
                    aImageResourcePath = aImagePath
                ElseIf File.Exists((AppDomain.CurrentDomain.BaseDirectory & inFileName & ".resources")) Then
                    aImageResourcePath = AppDomain.CurrentDomain.BaseDirectory
                End If
            End If
        Catch ex As Exception
            aImageResourcePath = PrintSpooler.TheImageResourcePath
        End Try
        Return aImageResourcePath
    End Function

    ''' <summary>
    ''' Counts cache entries rather than distinct listed keys. Any loaded key, listed or not, moves
    ''' the count toward the 37 entries in myImageKeys, and 37 or more entries counts as full.
    ''' </summary>
    Private Shared Function IsImageDictionaryFull() As Boolean
        If myFormImages Is Nothing Then
            Return False
        Else
            Return myImageKeys.GetLength(0) <= myFormImages.GetLength(0)
        End If
    End Function

    ''' <summary>
    ''' Appends at index = current length, so one page load grows the array by one element. The
    ''' resource manager is created on the first miss and kept afterward. If GetObject throws,
    ''' nothing is appended and Nothing is returned. A key missing from the resources is stored with
    ''' a Nothing bitmap, so later lookups of that key return Nothing from the cache without trying
    ''' the resources again.
    ''' </summary>
    Private Shared Function CreateImageEntryInDictionary(ByVal aBitmapKey As String) As Bitmap
        Dim aCount As Integer
        If myFormImages Is Nothing Then
            aCount = 0
        Else
            aCount = myFormImages.GetLength(0)
        End If
        Try
            If myResourceManager Is Nothing Then
                myResourceManager = ResourceManager.CreateFileBasedResourceManager("EFAST_RES_2008", GetResourcePath("EFAST_RES_2008"), Nothing)
            End If
            Dim aBitmap As Bitmap = CType(myResourceManager.GetObject(aBitmapKey), Bitmap)
            Dim aFormImage As New FormImage(aBitmapKey, aBitmap)
            ReDim Preserve myFormImages(aCount)
            myFormImages(aCount) = aFormImage
            If IsImageDictionaryFull() Then
                ' Only the manager's open resources are released. The manager object stays
                ' assigned, so later misses, such as after DisposeAllFormImages, go through the
                ' same manager without building a new one.
                myResourceManager.ReleaseAllResources()
            End If
            Return myFormImages(aCount).TheBitmap
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' Member variables for ImageFormset
    Private Shared myResourceManager As ResourceManager
    Private Shared myEFAST_DS As DataSet
    Private Shared myFormImages() As FormImage
    Private Shared myEFASTrm As ResourceManager
    ' 08/30/2008 Make this in sync with the image file
    Private Shared myImageKeys() As String = New String() {"F10P1", "F10P2", "F10P3", _
                "F12P1", "F12P2", "F12P3", _
                "F14P1", "F14P2", "F14P3", _
                "F18P1", "F18P2", "F18P3", "F18P4", _
                "F20P1", "F20P2", "F22P1", _
                "F24P1", "F24P2", "F24P3", "F24P4", _
                "F2P1", "F2P2", "F2P3", _
                "F30P1", "F30P2", _
                "F4P1", "F4P2", "F4P3", _
                "F6P1", "F6P2", "F6P3", "F6P4", _
                "F8P1", "F8P2", "F8P3", "F8P4", "F8P5"}

    ''' <summary>
    ''' Failures of SetTheDataSet or SetDefaultImageLocation are only traced, and construction
    ''' continues. Any exception thrown in these steps is traced and rethrown, so the COM client
    ''' sees the object creation fail.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        myIsPrintJobComplete = False
        Try
            If Not SetTheDataSet(Me) Then
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim aStackTrace = New StackTrace(True)
                    Dim aStackFrame = aStackTrace.GetFrame(0)
                    TraceWrapper.TracePrintCom("Unable to creat main print com object. Unable to set the data set.", TraceLevel.Error, aStackFrame.GetMethod.Name)
                End If
            End If
            If Not SetDefaultImageLocation() Then
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim aStackTrace = New StackTrace(True)
                    Dim aStackFrame = aStackTrace.GetFrame(0)
                    TraceWrapper.TracePrintCom("Unable to creat main print com object. Unable to set the default image location.", TraceLevel.Error, aStackFrame.GetMethod.Name)
                End If
            End If
            ' System information is captured once at construction and is not refreshed later.
            m_strSysInfo = SysInfo()
        Catch ex As Exception
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim aStackTrace = New StackTrace(True)
                Dim aStackFrame = aStackTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("Unable to creat main print com object: " & ex.Message, TraceLevel.Error, aStackFrame.GetMethod.Name)
            End If
            Throw ex
        End Try
    End Sub

    Public Event EFASTProcessJobOutcome As EFASTProcessJobOutcomeEventHandler
    Public Event Message As MessageEventHandler
    Public Event PagePrinted As PagePrintedEventHandler
    Public Event ELFCreated As ELFCreatedEventHandler
    Public Event EncryptionComplete As EncryptionCompleteEventHandler

    Public Property OutputFilename() As String
        Get
            Return m_OutputFilename
        End Get
        Set(ByVal Value As String)
            m_OutputFilename = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only to clients. The constructor sets it to False.
    ''' </summary>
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

    Public Property TheAppendELF() As Boolean
        Get
            Return myAppendELF
        End Get
        Set(ByVal Value As Boolean)
            myAppendELF = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter writes a verbose trace line with the new folder value.
    ''' </summary>
    Public Property TheFolder() As String
        Get
            Return myFolder
        End Get
        Set(ByVal Value As String)
            myFolder = Value
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim aStackTrace = New StackTrace(True)
                Dim aStackFrame = aStackTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("The TheFolder property is " & myFolder, TraceLevel.Verbose, aStackFrame.GetMethod.Name)
            End If
        End Set
    End Property

    Public Property ThePrintWithOptionsJobTypeSaveImages() As Boolean
        Get
            Return myPrintWithOptionsJobTypeSaveImages
        End Get
        Set(ByVal Value As Boolean)
            myPrintWithOptionsJobTypeSaveImages = Value
        End Set
    End Property

    Public Property ThePrintWithOptionsJobTypePrintImages() As Boolean
        Get
            Return myPrintWithOptionsJobTypePrintImages
        End Get
        Set(ByVal Value As Boolean)
            myPrintWithOptionsJobTypePrintImages = Value
        End Set
    End Property

    Public Property TheELFOption() As eELF
        Get
            Return myELFOption
        End Get
        Set(ByVal Value As eELF)
            myELFOption = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts as ePrintJobType.InValidPrintJobType until a client sets a job type.
    ''' </summary>
    Public Property ThePrintJobType() As ePrintJobType
        Get
            Return myPrintJobType
        End Get
        Set(ByVal Value As ePrintJobType)
            myPrintJobType = Value
        End Set
    End Property


#End Region
End Class
