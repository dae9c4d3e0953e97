' The module of constants and enumerations that EFASTPrint2008 and its classes share: the 2008
' copy of the one EFASTPrint2005 holds (002_EFAST/src/EFAST.vb). The form list is Pages.FormTypes.
''' <summary>
''' Module members are Shared, so these fields exist once for the whole process. Being public
''' fields, any code in the assembly can reassign them.
''' </summary>
Public Module EFAST

    Public _BLANK_TEMPLATE_INDEX As Integer
    Public _LG_BLANK_TEMPLATE_INDEX As Integer
    ''' <summary>
    ''' TEMPFILELOCATION is Nothing until some code assigns it, and one assignment changes it for
    ''' every filing in the process.
    ''' </summary>
    Public TEMPFILELOCATION As String

#Region " Constants "

    ''' <summary>
    ''' Messages come in two shapes. A plain String has a detail, such as a value or a file path,
    ''' appended by the code that raises it. A two-element array holds the number as text at index 0
    ''' and the description at index 1.
    ''' </summary>
    Public CONST_ERROR_10001 As String = "Numeric Type Expected"
    Public CONST_ERROR_10002 As String = "Invalid page number while adding a page."
    Public CONST_ERROR_10003 As String = "Invalid Form ID while adding page."
    Public CONST_ERROR_10006() As String = {"10006", "Invalid Printer"}
    Public CONST_ERROR_10007() As String = {"10007", "Printer doesn't support the minumum required DPI of 300"}
    Public CONST_ERROR_10008() As String = {"10008", "Invalid paper tray specified"}
    Public CONST_ERROR_10010 As String = ""
    ''' <summary>
    ''' The text ends in "ASCII value: " so that the offending character's code can follow it
    ''' directly.
    ''' </summary>
    Public CONST_ERROR_10011 As String = "Value contains a Non-Printable ASCII Character or Reserved Character.  ASCII value: "
    Public CONST_ERROR_10012() As String = {"10012", "Pages must be added before print filing can be invoked"}
    Public CONST_ERROR_10013() As String = {"10013", "Unable to retrieve image"}
    Public CONST_ERROR_10014() As String = {"10014", "Unable to load resources"}
    Public CONST_ERROR_10015() As String = {"10015", "Unable to load Fields Collection"}

    'Encryption Errors
    Public CONST_ERROR_20001() As String = {"20001", "Can not append to an Encrypted DOL file."}

    'For use with Appending
    Public CONST_ERROR_20002() As String = {"20002", "EFINs do not match for appending Files"}
    ''' <summary>
    ''' 20002 to 20005 each name one header value (EFIN, EIN, transmission type, record type
    ''' indicator) that must be equal in the new filing and in the file it is appended to.
    ''' </summary>
    Public CONST_ERROR_20003() As String = {"20003", "EINs do not match for appending Files"}
    Public CONST_ERROR_20004() As String = {"20004", "Transmission Types do not match for appending Files"}
    Public CONST_ERROR_20005() As String = {"20005", "Record Type Indicators do not match for appending Files"}
    Public CONST_ERROR_20006() As String = {"20006", "Cannot exceed 1000 filings in a Batch"}
    Public CONST_ERROR_20007() As String = {"20007", "Maximum field length for Filing Name is 30."}
    ''' <summary>
    ''' This is a plain string followed by the attachment's path, and
    ''' eError.NoErrorFound_MissingAtthedDOL carries the same number. For a modem DOL whose
    ''' attachment is gone, the tests see message 20008 and then CreateELF returning 20009.
    ''' </summary>
    Public CONST_ERROR_20008 As String = "Can not find attachment file: "
    Public CONST_ERROR_20009() As String = {"20009", "Encryption Failed on filing"}
    Public CONST_ERROR_20010() As String = {"20010", "EncrptDOL method failed with - Description: Failed to move the DOL or Attachment Files to the TEMP folder"}
    Public CONST_ERROR_20011() As String = {"20011", _
"EncrptDOL method failed with - Description: DOL file to encrypt not found or is unreadable"}
    ''' <summary>
    ''' EncryptDOL raises 20011 when the DOL file is missing and 20012 when the written DOL's
    ''' transmission type is not modem. In that file the type is one character at offset 34: the
    ''' tests pass with "M" and get 20012 with "D".
    ''' </summary>
    Public CONST_ERROR_20012() As String = {"20012", _
"EncrptDOL method failed with - Description: Encryption Error Transmission Type is not of Modem"}

    'ELF Errors
    Public CONST_ERROR_90000() As String = {"90000", "Encountered a problem while exporting Filing Data."}
    ''' <summary>
    ''' 90000 to 90006 each name the stage of ELF output that failed: filing, schedule and
    ''' attachment data, then the header, summary, transaction and recap records.
    ''' </summary>
    Public CONST_ERROR_90001() As String = {"90001", "Encountered a problem while exporting Schedule Data."}
    Public CONST_ERROR_90002() As String = {"90002", "Encountered a problem while exporting Attachment Data."}
    Public CONST_ERROR_90003() As String = {"90003", "Encountered a problem while creating ELF Header."}
    Public CONST_ERROR_90004() As String = {"90004", "Encountered a problem while creating ELF Summary."}
    Public CONST_ERROR_90005() As String = {"90005", "Encountered a problem while creating ELF Transaction Record."}
    Public CONST_ERROR_90006() As String = {"90006", "Encountered a problem while creating ELF Recap Record."}

    'DOL Errors
    Public CONST_ERROR_90500() As String = {"90500", "Encountered a problem while while Writing DOL File."}

    ''' <summary>
    ''' 90501 and 90503 are plain strings followed by the attachment path, and eError has values
    ''' with the same numbers.
    ''' </summary>
    Public CONST_ERROR_90501 As String = "Error while trying to validate existence of attachment file: "
    Public CONST_ERROR_90503 As String = "Could not copy attachment file: "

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
    Public Enum Direction
        Up = 1
        Down = 2
    End Enum

    ''' <summary>
    ''' In the order of msAtt_Types: original "B", amended "A", unknown and other "Z".
    ''' </summary>
    Public Enum Att_Types 'Attachment Types
        Orig = 0
        Amend = 1
        Unknown = 2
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

#End Region

End Module
