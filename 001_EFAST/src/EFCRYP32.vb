' Declares the status enumerations nested in EFASTPrint2008 and a module that binds two native
' encryption entry points in the efcryp32 library. The enumerations carry no behavior: each is a
' plain Integer set of codes that other code stores, returns or compares. The two Declare
' functions take a key, two file paths and a batch-file path, and return an Int32 that callers
' compare against the giCRYPTO constants, where 0 is success.
Option Explicit On

Imports System.Runtime.InteropServices


Partial Public NotInheritable Class EFASTPrint2008

    ''' <summary>
    ''' NoELFOption is 100, well apart from the 0 to 2 run, so it cannot be mistaken for, or reached
    ''' by stepping past, one of the three real ELF actions.
    ''' </summary>
    Public Enum eELF As Integer
        NoELFOption = 100
        NoELF = 0
        CreateELF = 1
        AppendELF = 2
    End Enum

    ''' <summary>
    ''' Values run from 0 to 64 without gaps. Because the number is what gets stored or compared,
    ''' new outcomes should be appended at the end rather than inserted, so that existing values
    ''' keep their meaning.
    ''' </summary>
    Public Enum ePrintJobOutcome As Integer
        UnsubmittedForProcessing = 0
        ZeroPageCountInPrintJob = 1
        InvalidPrinterSettings = 2
        HorizontalPrinterResolutionTooLow = 3
        VerticalPrinterResolutionTooLow = 4
        PaperSourceNotFound = 5
        SpooledToPrinter = 6
        UnableToPrintFiling = 7
        PrintingStarted = 8
        InEFASTQueue = 9
        PrintJobCancelled = 10
        PrintingSeparaterPage = 11
        FilingSaved = 12
        ELFCreated = 13
        UnableToProcessFiling = 14
        FilingProcessed = 15
        UnableToOpenELFFile = 16
        UnableToCreateOrAppendELF = 17
        UnableToEncryptFiling = 18
        EncryptionComplete = 19
        SpooledNowSaving = 20
        UnableToRender1DBarcode = 21
        UnableToRender2DBarcode = 22
        UnableToCompressImage = 23
        MaxFieldLengthExceeded = 24
        NumericValueExpectedForField = 25
        UnabletoLoadFieldsClass = 26
        InValidParentForFieldsClass = 27
        InvalidpagenumberinForm5500 = 28
        InvalidpagenumberinForm5500EZ = 29
        InvalidpagenumberinScheduleA = 30
        InvalidpagenumberinScheduleB = 31
        InvalidpagenumberinScheduleC = 32
        InvalidpagenumberinScheduleD = 33
        InvalidpagenumberinScheduleE = 34
        InvalidpagenumberinScheduleG = 35
        InvalidpagenumberinScheduleH = 36
        InvalidpagenumberinScheduleI = 37
        InvalidpagenumberinScheduleP = 38
        InvalidpagenumberinScheduleR = 39
        InvalidpagenumberinScheduleSSA = 40
        InvalidpagenumberinScheduleT = 41
        InvalidpagenumberinSystemForms = 42
        Invalidformidentificationnumber = 43
        UnableToSaveImage = 44
        UnableToRender1DBarcodeSave = 45
        UnableToRender2DBarcodeSave = 46
        InvalidOrMissingCreationTypeForDOL = 47
        CreatedFolderForDOLFile = 48
        FailedToCreatedFolderForDOLFile = 49
        FailedToWriteToELFFile = 50
        ELFFilingSaved = 51
        SpooledNowELF = 52
        FilingSavedNowELF = 53
        UnableToReadFileForELFAppend = 54
        PrinterIsNotValid = 55
        InvalidEFXTextLine = 56
        PrintJobCancelledByUser = 57
        UnknownFieldValidationError = 58
        ParsingFilingInEFXFile = 59
        InvalidFormID = 60
        InvalidPYB_PYELength = 61
        InvalidPYB_PYEYear = 62
        ELFFieldNotOnPage = 63
        AlphanumericFieldTruncated = 64
    End Enum

    ''' <summary>
    ''' InValidPrintJobType is -1 and sits below the zero-based valid types, so a simple check of
    ''' value &gt;= 0 separates real job types from the invalid marker.
    ''' </summary>
    Public Enum ePrintJobType As Integer
        InValidPrintJobType = -1
        PrintOnly = 0
        PrintWithOptions = 1
        CreateElfJobType = 2
    End Enum

    Public Enum eTalBarErrCode As Integer
        TALErr_UnknownError = 1
        ''' <summary>
        ''' TALErr_UnknownError and TALErr_InvalidMessage both equal 1. A returned code of 1 matches
        ''' either name, and converting 1 back to text yields only one of them.
        ''' </summary>
        TALErr_InvalidMessage = 1
        TALErr_InvalidMsgLen = 2
        TALErr_InvalidCommentLen = 3
        TALErr_InvalidSupplement = 4
        TALErr_InvalidSupplementLen = 5
        TALErr_InvalidBarWidth = 6
        TALErr_InvalidBarWidthReduction = 7
        TALErr_InvalidHeight = 8
        TALErr_InvalidColor = 9
        TALErr_InvalidOrientation = 10
        TALErr_InvalidNarrowToWideRatio = 12
        TALErr_InvalidFontSize = 13
        TALErr_BarCodeTooLarge = 14
        TALErr_InvalidPrinterResolution = 15
        TALErr_MissingFileName = 16
        TALErr_UnableToCreateMetafile = 17
        TALErr_InvalidDeviceContext = 18
        TALErr_InvalidOutputOption = 19
    End Enum

End Class

#Region "EFCRYP32 Declarations"
    ''' <summary>
    ''' Constants 0 through 8 have no As clause, so their type is taken from the integer literal
    ''' (Integer). The last two state Int32 explicitly, which is the same type.
    ''' </summary>
    Friend Module EFCryp32
        'encryption return values
        Public Const giCRYPTO_SUCCESS = 0
        Public Const giCRYPTO_UNKNOWN_FAILURE = 1
        Public Const giCRYPTO_INVALID_KEY = 2
        Public Const giCRYPTO_INVALID_DOL_FILE = 3
        Public Const giCRYPTO_DOL_OPEN_FAILURE = 4
        Public Const giCRYPTO_DOL_CREATE_FAILURE = 5
        Public Const giCRYPTO_ATTACHMENT_OPEN_FAILURE = 6
        Public Const giCRYPTO_ATTACHMENT_CREATE_FAILURE = 7
        Public Const giCRYPTO_INVALID_ATTACHMENT = 8
        Public Const giCRYPTO_UNSUPPORTED_CRYPTO_ALGORITHM As Int32 = 9
        Public Const giCRYPTO_FAILED_TO_LOAD_BOKLER_DLL As Int32 = 10

        ''' <summary>
        ''' Without an Ansi or Unicode modifier, a VB Declare marshals each String as ANSI. The
        ''' library is located on first call, not at load, so a missing DLL surfaces as an exception
        ''' at that point.
        ''' </summary>
        Declare Function EFAST_EncryptDOL Lib "efcryp32" _
                (ByVal KEY As String, _
                 ByVal PlainTextPath As String, _
                 ByVal CipherTextPath As String, _
                 ByVal DOLBatchFile As String) _
            As Int32

        ''' <summary>
        ''' The path order is swapped relative to EFAST_EncryptDOL: the ciphertext path comes before
        ''' the plaintext path. In both functions the source file comes first and the output file
        ''' second.
        ''' </summary>
        Declare Function EFAST_DecryptDOL Lib "efcryp32" _
               (ByVal KEY As String, _
                ByVal CipherTextPath As String, _
                ByVal PlainTextPath As String, _
                ByVal DOLBatchFile As String) _
           As Int32

    End Module

#End Region
