' Defines the shared enumerations, messages and global settings used across the library.
' EFASTPrint2005 carries the print-job kinds, the outcomes a print or ELF job can report, and
' barcode error codes. The EFAST module holds the template indexes, the temporary-file location,
' error texts and the enums for attachments, transmission, record type and form identity. Being a
' module, its members can be named without qualification anywhere in the project, and its fields
' are shared mutable state with no locking.
Imports System.io

Partial Public NotInheritable Class EFASTPrint2005

#Region " Public Enumerations "

#Region " PrintJob Enumerations "
    ''' <summary>
    ''' InValidPrintJobType at -1 sits outside the valid range, which starts at 0.
    ''' </summary>
    Public Enum ePrintJobType
        InValidPrintJobType = -1
        PrintOnly = 0
        PrintWithOptions = 1
        CreateElfJobType = 2
    End Enum
    Public Enum ePrintJobOutcome
        ''' <summary>
        ''' Only this member has an explicit value, and each later one is the previous plus one, so
        ''' ZeroPageCountInPrintJob is 1 and InvalidPrinterSettings is 2. Inserting or reordering a
        ''' member renumbers everything after it, which changes any outcome already stored or
        ''' compared as a number.
        ''' </summary>
        UnsubmittedForProcessing = 0
        ZeroPageCountInPrintJob
        InvalidPrinterSettings
        HorizontalPrinterResolutionTooLow
        VerticalPrinterResolutionTooLow
        PaperSourceNotFound
        SpooledToPrinter
        UnableToPrintFiling
        PrintingStarted
        InPrintQueue
        PrintJobCancelled
        PrintingSeparaterPage
        FilingSaved
        ELFCreated
        UnableToProcessFiling
        FilingProcessed
        UnableToOpenELFFile
        UnableToCreateOrAppendELF
        UnableToEncryptFiling
        EncryptionComplete
        SpooledNowSaving
        UnableToRender1DBarcode
        UnableToRender2DBarcode
        UnableToCompressImage
        MaxFieldLengthExceeded
        NumericValueExpectedForField
        UnabletoLoadFieldsClass
        InValidParentForFieldsClass
        InvalidpagenumberinForm5500
        InvalidpagenumberinForm5500EZ
        InvalidpagenumberinScheduleA
        InvalidpagenumberinScheduleB
        InvalidpagenumberinScheduleC
        InvalidpagenumberinScheduleD
        InvalidpagenumberinScheduleE
        InvalidpagenumberinScheduleG
        InvalidpagenumberinScheduleH
        InvalidpagenumberinScheduleI
        InvalidpagenumberinScheduleP
        InvalidpagenumberinScheduleR
        InvalidpagenumberinScheduleSSA
        InvalidpagenumberinScheduleT
        InvalidpagenumberinSystemForms
        Invalidformidentificationnumber
        UnableToSaveImage
        UnableToRender1DBarcodeSave
        UnableToRender2DBarcodeSave
        InvalidOrMissingCreationTypeForDOL
        CreatedFolderForDOLFile
        FailedToCreatedFolderForDOLFile
        FailedToWriteToELFFile
        ELFFilingSaved
        SpooledNowELF
        FilingSavedNowELF
        UnableToReadFileForELFAppend
        PrinterIsNotValid
        InvalidEFXTextLine
    End Enum

#End Region
#Region " TalBarErrs "
    Public Enum eTalBarErrCode
        ''' <summary>
        ''' UnknownError and InvalidMessage both equal 1, so a code of 1 cannot tell them apart and
        ''' Enum.ToString may give either name. The implicit members then count up from 2, reaching
        ''' InvalidOrientation at 10.
        ''' </summary>
        TALErr_UnknownError = 1
        TALErr_InvalidMessage = 1
        TALErr_InvalidMsgLen
        TALErr_InvalidCommentLen
        TALErr_InvalidSupplement
        TALErr_InvalidSupplementLen
        TALErr_InvalidBarWidth
        TALErr_InvalidBarWidthReduction
        TALErr_InvalidHeight
        TALErr_InvalidColor
        TALErr_InvalidOrientation
        ''' <summary>
        ''' Set explicitly to 12, so 11 has no name; the following members continue from 13 through
        ''' 19, and the explicit 19 on InvalidOutputOption matches that count.
        ''' </summary>
        TALErr_InvalidNarrowToWideRatio = 12
        TALErr_InvalidFontSize = 13
        TALErr_BarCodeTooLarge = 14
        TALErr_InvalidPrinterResolution
        TALErr_MissingFileName
        TALErr_UnableToCreateMetafile
        TALErr_InvalidDeviceContext
        TALErr_InvalidOutputOption = 19
    End Enum
#End Region

#End Region

End Class

Public Module EFAST

    ''' <summary>
    ''' Plain public fields rather than constants: they start at 0 and Nothing and hold whatever the
    ''' last assignment anywhere in the project left in them.
    ''' </summary>
    Public _BLANK_TEMPLATE_INDEX As Integer
    Public _LG_BLANK_TEMPLATE_INDEX As Integer
    Public TEMPFILELOCATION As String

#Region " Constants "

    ''' <summary>
    ''' Messages come in two shapes. Some are single strings, a few ending in a colon and space so a
    ''' value can be appended. Others are two-element arrays with the error number as text at index
    ''' 0 and the message at index 1. All of them are variables, so any code may overwrite them.
    ''' </summary>
    Public CONST_ERROR_10001 As String = "Numeric Type Expected"
    Public CONST_ERROR_10002 As String = "Invalid page number while adding a page."
    Public CONST_ERROR_10003 As String = "Invalid Form ID while adding page."
    Public CONST_ERROR_10006() As String = {"10006", "Invalid Printer"}
    Public CONST_ERROR_10007() As String = {"10007", "Printer doesn't support the minumum required DPI of 300"}
    Public CONST_ERROR_10008() As String = {"10008", "Invalid paper tray specified"}
    Public CONST_ERROR_10010 As String = ""
    Public CONST_ERROR_10011 As String = "Value contains a Non-Printable ASCII Character or Reserved Character.  ASCII value: "
    Public CONST_ERROR_10012() As String = {"10012", "Pages must be added before print filing can be invoked"}
    Public CONST_ERROR_10013() As String = {"10013", "Unable to retrieve image"}
    Public CONST_ERROR_10014() As String = {"10014", "Unable to load resources"}
    Public CONST_ERROR_10015() As String = {"10015", "Unable to load Fields Collection"}

    'Encryption Errors
    Public CONST_ERROR_20001() As String = {"20001", "Can not append to an Encrypted DOL file."}

    'For use with Appending
    Public CONST_ERROR_20002() As String = {"20002", "EFINs do not match for appending Files"}
    Public CONST_ERROR_20003() As String = {"20003", "EINs do not match for appending Files"}
    Public CONST_ERROR_20004() As String = {"20004", "Transmission Types do not match for appending Files"}
    Public CONST_ERROR_20005() As String = {"20005", "Record Type Indicators do not match for appending Files"}
    Public CONST_ERROR_20006() As String = {"20006", "Cannot exceed 1000 filings in a Batch"}
    Public CONST_ERROR_20007() As String = {"20007", "Maximum field length for Filing Name is 30."}
    Public CONST_ERROR_20008 As String = "Can not find attachment file: "
    Public CONST_ERROR_20009() As String = {"20009", "Encryption Failed on filing"}
    Public CONST_ERROR_20010() As String = {"20010", "EncrptDOL method failed with - Description: Failed to move the DOL or Attachment Files to the TEMP folder"}
    Public CONST_ERROR_20011() As String = {"20011", _
"EncrptDOL method failed with - Description: DOL file to encrypt not found or is unreadable"}
    Public CONST_ERROR_20012() As String = {"20012", _
"EncrptDOL method failed with - Description: Encryption Error Transmission Type is not of Modem"}

    'ELF Errors
    Public CONST_ERROR_90000() As String = {"90000", "Encountered a problem while exporting Filing Data."}
    Public CONST_ERROR_90001() As String = {"90001", "Encountered a problem while exporting Schedule Data."}
    Public CONST_ERROR_90002() As String = {"90002", "Encountered a problem while exporting Attachment Data."}
    Public CONST_ERROR_90003() As String = {"90003", "Encountered a problem while creating ELF Header."}
    Public CONST_ERROR_90004() As String = {"90004", "Encountered a problem while creating ELF Summary."}
    Public CONST_ERROR_90005() As String = {"90005", "Encountered a problem while creating ELF Transaction Record."}
    Public CONST_ERROR_90006() As String = {"90006", "Encountered a problem while creating ELF Recap Record."}

    'DOL Errors
    Public CONST_ERROR_90500() As String = {"90500", "Encountered a problem while while Writing DOL File."}

    Public CONST_ERROR_90501 As String = "Error while trying to validate existence of attachment file: "
    Public CONST_ERROR_90503 As String = "Could not copy attachment file: "

    ''' <summary>
    ''' Values are explicit, so the numbers stay fixed if members are reordered.
    ''' </summary>
    Public Enum TransType
        FloppyDisk = 0
        Modem = 1
        MagneticTape = 2
        CDROM = 3
    End Enum

    Public Enum DraftAlignmentValues
        LeftJustify = 0
        RightJustify = 1
        Center = 2
    End Enum


    Public Enum RecordType
        Test = 0
        Live = 1
    End Enum
    ''' <summary>
    ''' No member is 0, so an unassigned Direction variable holds a value with no name.
    ''' </summary>
    Public Enum Direction
        Up = 1
        Down = 2
    End Enum

    ''' <summary>
    ''' Value 2 has no member, so converting 2 to this type gives an unnamed value.
    ''' </summary>
    Public Enum Att_Types 'Attachment Types
        ActuarialAttachment = 0
        AccountantsOpinion = 1
        Other = 3

    End Enum
    Public Enum Att_Format   'Attachment formats
        DOC = 0
        txt = 1
        XLS = 2
        WPD = 3
        PDF = 4
        HTM = 5
        WKx = 6
        TEXT_ATTACHMENT = 7
    End Enum
    Public Enum Att_To 'what the attachmnt is attached too
        Filing = 0
        Schedule = 1
        Page = 2
        Field = 3
    End Enum
#Region " Enumerations to House available Forms "
    ''' <summary>
    ''' Every value is even, from 2 to 32 in steps of 2, following declaration order rather than
    ''' letter order, so ScheduleR is 22 and ScheduleG is 24.
    ''' </summary>
    Public Enum FormTypes
        Form5500 = 2
        Form5500EZ = 4
        ScheduleA = 6
        ScheduleB = 8
        ScheduleC = 10
        ScheduleD = 12
        ScheduleE = 14
        ScheduleF = 16
        ScheduleH = 18
        ScheduleI = 20
        ScheduleR = 22
        ScheduleG = 24
        ScheduleP = 26
        ScheduleT = 28
        ScheduleSSA = 30
        SystemForms = 32
    End Enum
#End Region

#End Region

End Module
