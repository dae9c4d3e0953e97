''' <summary>
''' Holds one form field: its name, type, format, maximum length, layout coordinates, font and
''' barcode settings, plus the value to print. The Value setter normalizes input. It uppercases,
''' ignores writes to fixed-data fields, trims, blanks out non-printable and reserved characters,
''' enforces the length limit and reformats signed numbers. Failures are not thrown; they are
''' reported through the Parent of the Page held in Parent, and the previously stored value is kept.
''' Fields.Add assigns Parent, so a Field must be added to a collection whose parent is a Page
''' before a rejected value can be reported.
''' </summary>
<ComClass(Field.ClassId, Field.InterfaceId, Field.EventsId)> _
Public Class Field

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "6837A58A-53DF-4ed2-821D-44169186FB66"
    Public Const InterfaceId As String = "E6F5C4E5-30C5-45d4-B8D4-BF4FD8F7E3E4"
    Public Const EventsId As String = "D7846418-3323-4377-9625-D5B4CE95DC58"
#End Region

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters. Otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    Public Sub New()
        ' This path leaves every field at its default, so the length is zero, the length check is
        ' skipped, and Parent is Nothing.
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Set to the field name by the full constructor; Fields.Add uses it as the collection key and
    ''' rejects duplicates.
    ''' </summary>
    Private _Key As String
    ''' <summary>
    ''' The Value setter casts this to Page, so it must be a Page whenever a value is rejected or an
    ''' error is handled.
    ''' </summary>
    Private _Parent As Object
    Private _strFieldName As String
    Private _strValue As String
    ''' <summary>
    ''' Maximum number of characters for the value; zero or less disables the length check in the
    ''' Value setter.
    ''' </summary>
    Private _intFieldLength As Int16
    Private _strFieldType As String
    Private _strFieldFormat As String
    ''' <summary>
    ''' When True, the Value setter returns before storing anything.
    ''' </summary>
    Private _blnFixedData As Boolean
    Private _intFieldELFNumber As Int16
    Private _X1 As Long
    Private _Y1 As Long
    Private _X2 As Long
    Private _Y2 As Long
    Private _FontFace As String
    Private _FontSize As String
    Private _FieldIndex As Integer
    Private _InBarcode As Boolean
    Private _CanBeBlank As Boolean
    Private _DisplayLength As Int16
    Private _DisplayFormat As String


    Public Property Value() As String
        Get
            Value = _strValue
        End Get
        Set(ByVal pstrValue As String)
            ' Any runtime error in the setter jumps to HandleErrors, which reports it and leaves
            ' the stored value unchanged.
            On Error GoTo HandleErrors

            Dim intIDX As Integer
            Dim lngAsc As Integer
            Dim iCnt As Int32
            Dim strMsg As String

            ' Uppercase all the data
            pstrValue = UCase$(pstrValue)

            ' Don't do anything with this field if it contains FIXED DATA
            If _blnFixedData Then Exit Property

            ' Trim runs after uppercasing, and VB Trim removes only spaces; a leading tab later
            ' becomes a space that stays in the value.
            pstrValue = Trim(pstrValue)
            ' The loop bound is taken once, which holds because every replacement swaps one
            ' character for one space. When a bad character is found, the whole string is cleaned,
            ' so later hits only repeat the work.
            For intIDX = 1 To pstrValue.Length
                lngAsc = Asc(Mid(pstrValue, intIDX, 1))
                ' Anything outside printable ASCII, 32 to 126, triggers the cleanup.
                If lngAsc < 32 Or lngAsc > 126 Then
                    ' invalid character detected
                    For iCnt = 0 To 31
                        ' Codes 0 to 31 become spaces, so "A" & vbTab & "B" becomes "A B".
                        pstrValue = Replace(pstrValue, Chr(iCnt), " ")
                    Next
                    ' Codes 127 to 255 are blanked the same way.
                    For iCnt = 127 To 255
                        pstrValue = Replace(pstrValue, Chr(iCnt), " ")
                    Next
                ElseIf lngAsc = 42 Or lngAsc = 35 Or lngAsc = 91 Or lngAsc = 93 Then
                    'star, bracket, hash sign
                    pstrValue = Replace(pstrValue, "*", " ")
                    ' The four reserved characters are always blanked together, so "AB*C#" becomes
                    ' "AB C ".
                    pstrValue = Replace(pstrValue, "#", " ")
                    pstrValue = Replace(pstrValue, "[", " ")
                    pstrValue = Replace(pstrValue, "]", " ")
                End If
            Next 'IDX

            ' Make sure that the value will fit in the output form

            If UCase(pstrValue) <> "N/A" Then
                ' Only a positive FieldLength limits the length.
                If _intFieldLength > 0 Then
                    ' And binds tighter than Or, so an overlong value is rejected unless the field
                    ' name contains "EIN" and the value is exactly "APPLIED FOR". For example,
                    ' with length 9 that 11-character value passes, but any other 10-character
                    ' value fails. InStr here is case-sensitive.
                    If Len(pstrValue) > _intFieldLength AndAlso (InStr(_strFieldName, "EIN") > 0 And UCase(pstrValue) <> "APPLIED FOR" _
                                                     Or InStr(_strFieldName, "EIN") = 0) Then
                        ' Errors go to the Page's own Parent, which carries the print job number
                        ' and name for the status event.
                        With CType(_Parent, Page).Parent
                            strMsg = "Length of value, " & Len(pstrValue) & ", exceeds maximum allowed length of " & _intFieldLength.ToString & " for field " & _strFieldName
                            .RaiseMessage(10010, strMsg)
                            .RaiseProcessStatusEvent(.ThePrintJobNumber, .ThePrintJobName, strMsg, Now.ToString, EFASTPrint2005.ePrintJobOutcome.MaxFieldLengthExceeded)
                        End With
                        ' Exits without storing, so the field keeps its earlier value.
                        Exit Property
                    End If
                End If
                ' Now if the value isn't a valid type for it's associated datatype, display an error message.
                Select Case LCase(_strFieldType)
                    ' Alphanumeric values get no further checks.
                    Case "alphanumeric"
                        ' Any character is valid
                    Case "numeric"
                        ' In signed format a trailing minus moves to the front, so "123-" becomes
                        ' "-123". Values without a trailing minus are unchanged.
                        If LCase(_strFieldFormat) = "signed" Then
                            If Right(pstrValue, 1) = "-" Then
                                pstrValue = "-" + Left(pstrValue, Len(pstrValue) - 1)

                            End If
                        End If
                    Case "date"
                        ' An empty date passes; a non-empty value must satisfy IsNumeric, or the
                        ' setter reports code 10001 and keeps the old value.
                        If Not IsNumeric(pstrValue) And Len(pstrValue) <> 0 Then
                            With CType(_Parent, Page).Parent
                                strMsg = "Numeric value expected for field " & _strFieldName
                                .RaiseMessage(10001, strMsg)
                                .RaiseProcessStatusEvent(.ThePrintJobNumber, .ThePrintJobName, strMsg, Now.ToString, EFASTPrint2005.ePrintJobOutcome.NumericValueExpectedForField)
                            End With
                            Exit Property
                        End If
                        Select Case LCase(_strFieldFormat)
                            Case "YYYYMMDD"
                            Case "MM"
                            Case "DD"
                            Case "YYYYMMDD"
                        End Select
                    ' Yes/no, yes/no/na and multichoice values are stored as cleaned, with no
                    ' check against allowed answers.
                    Case "yes/no"

                    Case "yes/no/na"

                    Case "multichoice"

                End Select
            Else
                'handle "N/A"
                pstrValue = UCase$(pstrValue)
            End If

            ' Only reached when every check passed, so this is the sole place the setter changes
            ' the stored value.
            _strValue = pstrValue
            Exit Property
HandleErrors:
            ' Reports the runtime error's number and description through the same parent path as
            ' validation failures.
            CType(_Parent, Page).Parent.RaiseMessage(Err.Number, Err.Description)
            Exit Property

        End Set
    End Property

    Public ReadOnly Property FieldName() As String
        Get
            FieldName = _strFieldName
        End Get
    End Property

    ''' <summary>
    ''' Zero means no length limit is enforced by the Value setter.
    ''' </summary>
    Public ReadOnly Property FieldLength() As Int16
        Get
            FieldLength = _intFieldLength
        End Get
    End Property

    Public ReadOnly Property FieldType() As String
        Get
            FieldType = _strFieldType
        End Get
    End Property

    Public ReadOnly Property FieldFormat() As String
        Get
            FieldFormat = _strFieldFormat
        End Get
    End Property

    ' Lets us associate a field with it's offset in the ELF file
    Friend Property FieldELFNumber() As Int16
        Get
            FieldELFNumber = _intFieldELFNumber
        End Get
        Set(ByVal Value As Int16)
            _intFieldELFNumber = Value
        End Set
    End Property

    ' Returns the object's key
    Friend Function Key() As String
        ' Always the field name given to the full constructor; there is no setter, so the key
        ' cannot drift from what the collection holds.
        Key = _Key
    End Function

    ' Stores a reference to the actual parent object (in case you need to do any validation)
    Friend Property Parent() As Object
        Get
            Parent = _Parent
        End Get
        Set(ByVal Value As Object)
            _Parent = Value
        End Set
    End Property

    ''' <summary>
    ''' X1, Y1, X2 and Y2 are the layout coordinates passed to the constructor as Int64.
    ''' </summary>
    Friend Property X1() As Long
        Get
            X1 = _X1
        End Get
        Set(ByVal value As Long)
            _X1 = value
        End Set
    End Property

    Friend Property Y1() As Long
        Get
            Y1 = _Y1
        End Get
        Set(ByVal value As Long)
            _Y1 = value
        End Set
    End Property

    Friend Property X2() As Long
        Get
            X2 = _X2
        End Get
        Set(ByVal value As Long)
            _X2 = value
        End Set
    End Property

    Friend Property Y2() As Long
        Get
            Y2 = _Y2
        End Get
        Set(ByVal value As Long)
            _Y2 = value
        End Set
    End Property

    Friend Property FontFace() As String
        Get
            FontFace = _FontFace
        End Get
        Set(ByVal Value As String)
            _FontFace = Value
        End Set
    End Property

    ''' <summary>
    ''' The backing field is a String, so Get converts its text back to Int32 and Set stores the
    ''' number as text.
    ''' </summary>
    Friend Property FontSize() As Int32
        Get
            FontSize = _FontSize
        End Get
        Set(ByVal Value As Int32)
            _FontSize = Value
        End Set
    End Property

    Friend Property FieldIndex() As Int32
        Get
            FieldIndex = _FieldIndex
        End Get
        Set(ByVal Value As Int32)
            _FieldIndex = Value
        End Set
    End Property

    Friend Property InBarcode() As Boolean
        Get
            InBarcode = _InBarcode
        End Get
        Set(ByVal Value As Boolean)
            _InBarcode = Value
        End Set
    End Property

    ''' <summary>
    ''' The constructor does not set this, so it stays False until assigned.
    ''' </summary>
    Friend Property CanBeBlank() As Boolean
        Get
            CanBeBlank = _CanBeBlank
        End Get
        Set(ByVal Value As Boolean)
            _CanBeBlank = Value
        End Set
    End Property

    Friend Property DisplayLength() As Int16
        Get
            DisplayLength = _DisplayLength
        End Get
        Set(ByVal Value As Int16)
            _DisplayLength = Value
        End Set
    End Property

    Friend Property DisplayFormat() As String
        Get
            DisplayFormat = _DisplayFormat
        End Get
        Set(ByVal Value As String)
            _DisplayFormat = Value
        End Set
    End Property

    ' Private property to determine if fields are fixed data (read-only)
    Friend Property FixedData() As Boolean
        Get
            FixedData = _blnFixedData
        End Get
        Set(ByVal Value As Boolean)
            ' Setting True makes every later Value assignment a no-op, while the value already
            ' stored stays.
            _blnFixedData = Value
        End Set
    End Property

    ' Constructor to initialize field object

    Public Sub New(ByVal FieldName As String, ByVal FieldLength As Int16, ByVal FieldType As String, ByVal FieldFormat As String, ByVal FixedData As Boolean, ByVal ELFNumber As Int16, ByVal X1 As Int64, ByVal Y1 As Int64, ByVal X2 As Int64, ByVal Y2 As Int64, ByVal FontFace As String, ByVal FontSize As Int32, ByVal FieldIdx As Int32, ByVal InBarcode As Boolean, ByVal DisplayLength As Int16, ByVal DisplayFormat As String, ByVal Value As String)

        _strFieldName = FieldName
        ' The constructor stores Value directly, bypassing the setter's uppercasing, cleaning and
        ' length checks.
        _strValue = Value
        _intFieldLength = FieldLength
        _strFieldType = FieldType
        _strFieldFormat = FieldFormat
        _blnFixedData = FixedData
        _intFieldELFNumber = ELFNumber
        _X1 = X1
        _Y1 = Y1
        _X2 = X2
        _Y2 = Y2
        _FontFace = FontFace
        _FontSize = FontSize
        _FieldIndex = FieldIdx
        _InBarcode = InBarcode
        _DisplayLength = DisplayLength
        _DisplayFormat = DisplayFormat
        ' The key is the field name, so two fields with the same name cannot share one Fields
        ' collection.
        _Key = FieldName
    End Sub

End Class
