' Holds one form field's layout and formatting settings along with its value, and cleans and
' checks that value before it is used. The Value setter cleans text as it arrives: it uppercases
' and trims it, turns control characters, non-ASCII characters and the #, [ and ] characters into
' spaces, collapses runs of spaces and rewrites signed numbers. IsFieldDataValid repeats that
' cleanup on the stored value, then applies the maximum length and the numeric and date rules, and
' reports failures through the print job object found as the owning Page's Parent. On system forms
' the setter stores text unchanged and validation passes at once, and a fixed-data field keeps
' whatever value it already holds.
Imports EFAST.DataValidation
''' <summary>
''' ComClass exposes the Public members (Value, FieldName, FieldLength, FieldType, FieldFormat) to
''' COM clients, while the Friend members stay usable only inside this assembly.
''' </summary>
<ComClass(Field.ClassId, Field.InterfaceId, Field.EventsId)> _
Public Class Field

#Region "COM GUIDs"
    ' These GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "6837A58A-2008-4ed2-821D-44169186FB66"
    Public Const InterfaceId As String = "E6F5C4E5-2008-45d4-B8D4-BF4FD8F7E3E4"
    Public Const EventsId As String = "D7846418-2008-4377-9625-D5B4CE95DC58"
#End Region

    ''' <summary>
    ''' Lookup key, which the full constructor sets to the field name and which is read back through
    ''' Key().
    ''' </summary>
    Private _Key As String
    ''' <summary>
    ''' Typed as Object, but IsSystemForm, validation and error reporting all cast it to Page and
    ''' then use that page's Parent as the print job that receives messages and status events.
    ''' </summary>
    Private _Parent As Object
    Private _strFieldName As String
    ''' <summary>
    ''' Holds the cleaned text after the setter or IsFieldDataValid has run, but the full
    ''' constructor stores its Value argument here without any cleanup.
    ''' </summary>
    Private _strValue As String 'Field value
    ''' <summary>
    ''' Maximum allowed length of the value; a value of zero or below turns the length check in
    ''' IsFieldDataValid off.
    ''' </summary>
    Private _intFieldLength As Short
    ''' <summary>
    ''' Compared case-insensitively with alphanumeric, numeric, date, yes/no, yes/no/na and
    ''' multichoice; any other text falls through to space collapsing only.
    ''' </summary>
    Private _strFieldType As String
    ''' <summary>
    ''' Only "signed" (for numeric fields) and "YYYYMMDD" (for date fields) change behavior, and
    ''' both are compared case-insensitively.
    ''' </summary>
    Private _strFieldFormat As String
    ''' <summary>
    ''' When True, the setter ignores every assignment and IsFieldDataValid returns True without
    ''' touching the value.
    ''' </summary>
    Private _blnFixedData As Boolean
    Private _intFieldELFNumber As Short
    Private _X1 As Long
    Private _Y1 As Long
    Private _X2 As Long
    Private _Y2 As Long
    Private _FontFace As String
    ''' <summary>
    ''' Stored as a String, yet the FontSize property and the constructor pass it as an Integer, so
    ''' each get and set converts it implicitly.
    ''' </summary>
    Private _FontSize As String
    Private _FieldIndex As Integer



    Private _InBarcode As Boolean
    ''' <summary>
    ''' Set only through the CanBeBlank property; nothing in this class reads it.
    ''' </summary>
    Private _CanBeBlank As Boolean
    Private _DisplayLength As Short
    Private _DisplayFormat As String

    ''' <summary>
    ''' A parameterless Public constructor lets COM clients create the object; every field then
    ''' stays at its default until it is assigned.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns False when there is no parent, and also when any exception occurs, for example when
    ''' the parent is not a Page. Either way the field is treated as an ordinary field and gets full
    ''' cleanup and validation.
    ''' </summary>
    Private Function IsSystemForm() As Boolean
        Try
            If _Parent Is Nothing Then
                Return False
            Else
                ' Implicit narrowing from Object to Page; a parent of any other type throws here
                ' and is caught below.
                Dim tmpPage As Page = _Parent
                Return (tmpPage.FormID = Pages.FormTypes.SystemForms)
            End If
        Catch ex As Exception
            If DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom("Unable to determine if is system form.", TraceLevel.Error, sf.GetMethod().Name)
            End If
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Works on a local copy and writes it back to _strValue only on success or truncation. A
    ''' failing check returns False and leaves the stored value as it was, so reading Value after a
    ''' True result gives the cleaned text.
    ''' </summary>
    Friend Function IsFieldDataValid() As Boolean
        'Purpose: Performs basic validation of one field within the ExcelData type
        'Outputs: True for valid data, false otherwise
        '       : Invalid characters are substituted with a " ".  This function
        '       : can modify strFieldValue, the field to be validated.
        '*****************************************************************************

        On Error GoTo LocalError

        ' System-form fields pass without any change to their value.
        If Me.IsSystemForm() Then Return True

        'Make local copies of values
        Dim strLocalValue As String
        Dim intAsciiValue As Integer
        Dim intLoop As Integer
        Dim MyParent As EFASTPrint2008
        Dim blnCheckDateFormat As Boolean = True

        strLocalValue = _strValue 'strFieldValue
        ' The result starts as True, so every Exit Function below reports success unless a branch
        ' has set it to False first.
        IsFieldDataValid = True

        'Change to uppercase
        strLocalValue = UCase(strLocalValue)

        ' Fixed data returns True here, and the uppercased copy is discarded, so the stored value
        ' keeps its original case.
        If _blnFixedData Then
            Exit Function
        End If

        strLocalValue = Trim(strLocalValue)

        ' The loop bound is taken once at the start; every replacement swaps one character for one
        ' space, so the length and positions never shift while Mid walks the string.
        For intLoop = 1 To Len(strLocalValue)
            intAsciiValue = Asc(Mid(strLocalValue, intLoop, 1))

            ' The first out-of-range character triggers a global pass. For "AB" followed by a tab
            ' and "C", the tab (code 9) makes every character with codes 0–31 and 127–255 become a
            ' space, which gives "AB C".
            If intAsciiValue < 32 Or intAsciiValue > 126 Then
                For intLocalLoop As Integer = 0 To 31
                    strLocalValue = Replace(strLocalValue, Chr(intLocalLoop), " ")
                Next

                For intLocalLoop As Integer = 127 To 255
                    strLocalValue = Replace(strLocalValue, Chr(intLocalLoop), " ")
                Next
            Else
                ' These are the ASCII codes for *, #, [ and ]. Finding any one of them replaces
                ' every #, [ and ] in the whole string with a space.
                If intAsciiValue = 42 Or intAsciiValue = 35 Or intAsciiValue = 91 Or intAsciiValue = 93 Then
                    strLocalValue = Replace(strLocalValue, "#", " ")
                    strLocalValue = Replace(strLocalValue, "[", " ")
                    strLocalValue = Replace(strLocalValue, "]", " ")
                End If
            End If
        Next

        ' A value of exactly N/A skips the length and type checks and is stored as it stands.
        If UCase(strLocalValue) <> "N/A" Then

            'Check maximum length
            If _intFieldLength > 0 Then

                'Strip out multiple spaces from Alphanumeric fields BEFORE checking length.
                If LCase(_strFieldType) = "alphanumeric" Then
                    ' Collapsing spaces first means "A    B" counts as 3 characters, not 6,
                    ' against the maximum.
                    strLocalValue = Me.RecursivelyStripDoubleSpaces(strLocalValue)
                End If

                If Len(strLocalValue) > _intFieldLength Then
                    ' The check is skipped only when the field name contains EIN and the value is
                    ' APPLIED FOR, so that text may be longer than the field. Every other
                    ' over-long value goes on to the type-specific handling.
                    If (InStr(_strFieldName, "EIN") > 0 And Not UCase(strLocalValue) = "APPLIED FOR") Or InStr(_strFieldName, "EIN") = 0 Then

                        Select Case (LCase(_strFieldType))
                            Case "alphanumeric"
                                'truncate
                                Dim intOriginalLength As Integer = Len(strLocalValue)
                                ' Alphanumeric values are cut rather than rejected. With a maximum
                                ' of 40 and a 45-character value, the first 40 are kept and the
                                ' status message reports 45.
                                strLocalValue = Left(strLocalValue, _intFieldLength)
                                MyParent = CType(_Parent, Page).Parent
                                Dim sMessage As String = "Length of value, " & CStr(intOriginalLength) & ", exceeds maximum allowed length of " & _intFieldLength.ToString() & " for field " & Me._strFieldName & ". Field truncated to maximum length."
                                MyParent.RaiseProcessStatusEvent(MyParent.ThePrintJobNumber, MyParent.ThePrintJobName, sMessage, Now().ToString(), EFASTPrint2008.ePrintJobOutcome.AlphanumericFieldTruncated)
                                If DoTrace(TraceLevel.Info) Then
                                    Dim st As New StackTrace(True)
                                    Dim sf As StackFrame = st.GetFrame(0)
                                    TracePrintCom(sMessage, TraceLevel.Info, sf.GetMethod().Name)
                                End If
                                ' The truncated text is stored and the function exits with True,
                                ' so the type checks below never run for a truncated value.
                                _strValue = strLocalValue
                                Exit Function

                            Case Else
                                MyParent = CType(_Parent, Page).Parent
                                Dim sMessage As String = "Length of value, " & CStr(Len(strLocalValue)) & ", exceeds maximum allowed length of " & _intFieldLength.ToString() & " for field " & Me._strFieldName
                                ' Any other field type that is over length fails: message 10010
                                ' plus a MaxFieldLengthExceeded status event, and _strValue is
                                ' left unchanged.
                                MyParent.RaiseMessage(10010, sMessage)
                                MyParent.RaiseProcessStatusEvent(MyParent.ThePrintJobNumber, MyParent.ThePrintJobName, sMessage, Now().ToString(), EFASTPrint2008.ePrintJobOutcome.MaxFieldLengthExceeded)

                                If DoTrace(TraceLevel.Error) Then
                                    Dim st As New StackTrace(True)
                                    Dim sf As StackFrame = st.GetFrame(0)
                                    TracePrintCom(sMessage, TraceLevel.Error, sf.GetMethod().Name)
                                End If
                                IsFieldDataValid = False
                                Exit Function
                        End Select
                    End If
                End If
            End If

            Select Case LCase(_strFieldType)

                Case "alphanumeric"
                    'This is a valid field.

                Case "numeric"
                    'Check for custom field type so that EIN is allowed to contain multiple values.
                    'This would be better done in the DS (making EIN a text field) for EFAST2, but in EFAST, can't.
                    If InStr(_strFieldName, "EIN") = 0 Or (InStr(_strFieldName, "EIN") > 0 And Not UCase(strLocalValue) = "APPLIED FOR") Then

                        'Check for negative numbers
                        If LCase(_strFieldFormat) = "signed" Then
                            ' A trailing minus moves to the front, so "250-" becomes "-250" before
                            ' the IsNumeric test. Parentheses are not handled here; only the
                            ' setter rewrites them.
                            If Right(strLocalValue, 1) = "-" Then strLocalValue = "-" & Left(strLocalValue, Len(strLocalValue) - 1)
                        End If

                        'Check to see if a numeric value
                        If Not IsNumeric(strLocalValue) And Len(strLocalValue) <> 0 Then
                            MyParent = CType(_Parent, Page).Parent
                            Dim sMessage As String = "Numeric value expected for field " & Me._strFieldName
                            MyParent.RaiseMessage(10001, sMessage)
                            MyParent.RaiseProcessStatusEvent(MyParent.ThePrintJobNumber, MyParent.ThePrintJobName, sMessage, Now().ToString(), EFASTPrint2008.ePrintJobOutcome.NumericValueExpectedForField)
                            IsFieldDataValid = False
                            Exit Function
                        End If
                        'Checks for the position of the numeric decimal point
                        If Len(strLocalValue) <> 0 AndAlso IsNumeric(strLocalValue) Then
                            ' IsNumeric accepts forms such as "1.5", "1,000" and "$5", so these
                            ' extra checks reject a decimal point, a comma, a dollar sign or a
                            ' space even in text that parses as a number.
                            If InStr(strLocalValue, ".") Then
                                MyParent = CType(_Parent, Page).Parent
                                Dim sMessage As String = "Numeric value expected for field" & " AND decimal point is not allowed in field - " & Me._strFieldName
                                MyParent.RaiseMessage(10001, sMessage)
                                MyParent.RaiseProcessStatusEvent(MyParent.ThePrintJobNumber, MyParent.ThePrintJobName, sMessage, Now().ToString(), EFASTPrint2008.ePrintJobOutcome.NumericValueExpectedForField)
                                IsFieldDataValid = False
                                Exit Function
                            End If
                        End If
                        'Checks for the position of the numeric comma
                        If Len(strLocalValue) <> 0 AndAlso IsNumeric(strLocalValue) Then
                            If InStr(strLocalValue, ",") Then
                                MyParent = CType(_Parent, Page).Parent
                                Dim sMessage As String = "Numeric value expected for field" & " AND comma is not allowed in field - " & Me._strFieldName
                                MyParent.RaiseMessage(10001, sMessage)
                                MyParent.RaiseProcessStatusEvent(MyParent.ThePrintJobNumber, MyParent.ThePrintJobName, sMessage, Now().ToString(), EFASTPrint2008.ePrintJobOutcome.NumericValueExpectedForField)
                                ' Return False has the same effect as setting the result to False
                                ' and exiting, as the earlier checks do.
                                Return False
                            End If
                        End If
                        'Checks for the position of the numeric dollar sign
                        If Len(strLocalValue) <> 0 AndAlso IsNumeric(strLocalValue) Then
                            If InStr(strLocalValue, "$") Then
                                MyParent = CType(_Parent, Page).Parent
                                Dim sMessage As String = "Numeric value expected for field" & " AND dollar sign is not allowed in field - " & Me._strFieldName
                                MyParent.RaiseMessage(10001, sMessage)
                                MyParent.RaiseProcessStatusEvent(MyParent.ThePrintJobNumber, MyParent.ThePrintJobName, sMessage, Now().ToString(), EFASTPrint2008.ePrintJobOutcome.NumericValueExpectedForField)
                                Return False
                            End If
                        End If
                        'Checks for the position of the numeric space
                        If Len(strLocalValue) <> 0 AndAlso IsNumeric(strLocalValue) Then
                            If InStr(strLocalValue, " ") Then
                                MyParent = CType(_Parent, Page).Parent
                                Dim sMessage As String = "Numeric value expected for field" & " AND space is not allowed in field - " & Me._strFieldName
                                MyParent.RaiseMessage(10001, sMessage)
                                MyParent.RaiseProcessStatusEvent(MyParent.ThePrintJobNumber, MyParent.ThePrintJobName, sMessage, Now().ToString(), EFASTPrint2008.ePrintJobOutcome.NumericValueExpectedForField)
                                Return False
                            End If
                        End If
                    End If 'Check for custom field type so that EIN is allowed to contain multiple values.

                Case "date"

                    ' For these two policy date fields, NA or N/A turns off the format check
                    ' below.
                    If UCase(_strFieldName) = "INS-POLICY-FROM-DATE" Or UCase(_strFieldName) = "INS-POLICY-TO-DATE" Then
                        If UCase(strLocalValue) = "NA" Then
                            blnCheckDateFormat = False
                        End If
                        If UCase(strLocalValue) = "N/A" Then
                            blnCheckDateFormat = False
                        End If
                    End If

                    If blnCheckDateFormat Then
                        If LCase(_strFieldFormat) = LCase("YYYYMMDD") Then
                            'check PYB
                            Dim MyPage As Page = CType(_Parent, Page)
                            ' Validation actions are chosen by the owning page's FormID and
                            ' PageNumber; a Nothing or empty result means the date passes without
                            ' checks.
                            Dim Actions() As ValidationAction = GetValidationActions(MyPage.FormID, MyPage.PageNumber)
                            If Not Actions Is Nothing AndAlso Actions.GetLength(0) > 0 Then
                                For Each action As ValidationAction In Actions
                                    Dim Message As String
                                    Dim ActionFired As Boolean
                                    'set out parameters
                                    Dim Outcome As EFASTPrint2008.ePrintJobOutcome
                                    ' Message, ActionFired and Outcome are filled in by the action
                                    ' through the by-reference arguments.
                                    action.ValidateDataField(strLocalValue, Message, ActionFired, Outcome)
                                    If ActionFired Then
                                        ' Only actions at the AnError level fail the field, and
                                        ' the status event always uses InvalidPYB_PYEYear. Actions
                                        ' at any other level that fire are ignored.
                                        Select Case action.TheActionLevel
                                            Case ValidationAction.ActionLevel.AnError
                                                MyParent = CType(_Parent, Page).Parent
                                                MyParent.RaiseProcessStatusEvent(MyParent.ThePrintJobNumber, MyParent.ThePrintJobName, Message, Now().ToString(), EFASTPrint2008.ePrintJobOutcome.InvalidPYB_PYEYear)
                                                If DoTrace(TraceLevel.Error) Then
                                                    Dim st As New StackTrace(True)
                                                    Dim sf As StackFrame = st.GetFrame(0)
                                                    TracePrintCom(Message, TraceLevel.Error, sf.GetMethod().Name)
                                                End If
                                                Return False
                                        End Select
                                    End If
                                Next
                            End If
                        End If
                    End If

                Case "yes/no"
                    'this is a valid field
                Case "yes/no/na"
                    'This is a valid field.
                Case "multichoice"

                ' Unrecognized field types get only space collapsing; yes/no, yes/no/na and
                ' multichoice values are accepted as they stand.
                Case Else
                    ' Reset strFieldValue to the new and improved strLocalValue
                    strLocalValue = RecursivelyStripDoubleSpaces(strLocalValue)
            End Select

        Else
            strLocalValue = UCase(strLocalValue)
        End If
        ' Stores the cleaned value for every path that reaches this point, which includes the N/A
        ' path.
        _strValue = strLocalValue
        Exit Function

' Any runtime error lands here, is reported through RaiseMessage and an
' UnknownFieldValidationError status event, and still returns True, so an unexpected error never
' marks the field invalid.
LocalError:
        If DoTrace(TraceLevel.Error) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            TracePrintCom("Unknow field validation error.", TraceLevel.Error, sf.GetMethod().Name)
        End If
        CType(Me._Parent, Page).Parent.RaiseMessage(Err.Number, Err.Description)
        MyParent = CType(Me._Parent, Page).Parent
        MyParent.RaiseProcessStatusEvent(MyParent.ThePrintJobNumber, MyParent.ThePrintJobName, Err.Description, Now().ToString(), EFASTPrint2008.ePrintJobOutcome.UnknownFieldValidationError)
        Return True
    End Function


    ''' <summary>
    ''' The getter returns whatever is stored. The setter cleans the incoming text by the same steps
    ''' as IsFieldDataValid, but it never enforces length or rejects a value.
    ''' </summary>
    Public Property Value() As String
        Get
            Return _strValue
        End Get
        Set(ByVal Value As String)
            'Sets the value for the field in the field class If statement added,
            'if valid value then add data to collection with some error checking

            On Error GoTo LocalError

            ' System-form values are stored exactly as given, with no uppercasing or trimming.
            If Me.IsSystemForm Then
                _strValue = Value
                Exit Property
            End If

            'Same local vars as in IsPageDataValid
            Dim intAsciiValue As Integer
            Dim intLoop As Integer


            'Change to uppercase
            Value = UCase(Value)

            ' Assignments to a fixed-data field are dropped, so the value keeps what the
            ' constructor or an earlier assignment gave it.
            If _blnFixedData Then
                Exit Property
            End If

            Value = Trim(Value)

            ' The same character cleanup as in IsFieldDataValid, so validation later finds these
            ' characters already replaced.
            For intLoop = 1 To Len(Value)
                intAsciiValue = Asc(Mid(Value, intLoop, 1))

                If intAsciiValue < 32 Or intAsciiValue > 126 Then
                    For intLocalLoop As Integer = 0 To 31
                        Value = Replace(Value, Chr(intLocalLoop), " ")
                    Next

                    For intLocalLoop As Integer = 127 To 255
                        Value = Replace(Value, Chr(intLocalLoop), " ")
                    Next
                Else
                    If intAsciiValue = 42 Or intAsciiValue = 35 Or intAsciiValue = 91 Or intAsciiValue = 93 Then
                        Value = Replace(Value, "#", " ")
                        Value = Replace(Value, "[", " ")
                        Value = Replace(Value, "]", " ")
                    End If
                End If
            Next


            If UCase(Value) <> "N/A" Then

                'Check maximum length
                If _intFieldLength > 0 Then
                    If Len(Value) > _intFieldLength Then
                        If (InStr(_strFieldName, "EIN") > 0 And Not UCase(Value) = "APPLIED FOR") Or InStr(_strFieldName, "EIN") = 0 Then
                        End If
                    End If
                End If

                Select Case (LCase(_strFieldType))

                    Case "alphanumeric"
                        ' Alphanumeric text has its spaces collapsed whatever its length;
                        ' over-long text is stored as it is and is truncated only by
                        ' IsFieldDataValid.
                        Value = RecursivelyStripDoubleSpaces(Value)

                    Case "numeric"
                        'Check for custom field type so that EIN is allowed to contain multiple values.
                        'This would be better done in the DS (making EIN a text field) for EFAST2, but in EFAST, can't.
                        If InStr(_strFieldName, "EIN") = 0 Or (InStr(_strFieldName, "EIN") > 0 And Not UCase(Value) = "APPLIED FOR") Then

                            'Make a consideration for numerical values stored with parenthesis
                            If LCase(_strFieldFormat) = "signed" Then
                                ' Signed numbers written in parentheses become negative: "(250)"
                                ' becomes "-250". After that, a trailing minus moves to the front,
                                ' so "250-" also becomes "-250".
                                If Left((Value), 1) = "(" And Right((Value), 1) = ")" Then
                                    Value = "-" & Mid(Value, 2, Len(Value) - 2)
                                End If

                                'Check for negative numbers
                                If Right(Value, 1) = "-" Then Value = "-" & Left(Value, Len(Value) - 1)
                            End If

                        End If

                    Case "date"
                        If LCase(_strFieldFormat) = LCase("YYYYMMDD") Then

                        End If

                    Case "yes/no"
                        'this is a valid field
                    Case "yes/no/na"
                        'This is a valid field.

                    Case "multichoice"
                    ' Unrecognized field types get their spaces collapsed, as in IsFieldDataValid.
                    Case Else

                        ' Reset strFieldValue to the new and improved strLocalValue
                        Value = RecursivelyStripDoubleSpaces(Value)

                End Select

            Else
                Value = UCase(Value)
            End If
            ' Numeric, date, yes/no and multichoice values are stored without space collapsing,
            ' after the signed-number rewrite where it applies.
            _strValue = Value


            Exit Property

' On an error the new value is never stored, and the message goes to the parent page's print job
' through RaiseMessage.
LocalError:
            If DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom("Unknown field validation error.", TraceLevel.Warning, sf.GetMethod().Name)
            End If
            CType(Me._Parent, Page).Parent.RaiseMessage(Err.Number, Err.Description)


        End Set
    End Property

    ''' <summary>
    ''' Repeats a single pass of replacing two spaces with one until the length stops changing. For
    ''' "A    B", the 4 spaces become 2, then 1, and the third pass changes nothing, so the result
    ''' is "A B". Nothing or an empty string returns an empty string.
    ''' </summary>
    Friend Function RecursivelyStripDoubleSpaces(ByVal value As String) As String
        'Purpose: Removes double spacing (recursively) as needed
        '*****************************************************************************

        If value Is Nothing OrElse value = "" Then
            Return ""
        End If

        Dim strTemp As String
        Dim blnTryAgain As Boolean
        Dim iLengthBefore As Integer = -1
        Dim iLengthAfter As Integer = -1
        strTemp = value 'init this variable with value

        blnTryAgain = True
        While blnTryAgain

            iLengthBefore = strTemp.Length
            ' Replace works on non-overlapping pairs, so one pass can leave runs of two or more
            ' spaces; the loop repeats until none remain.
            strTemp = strTemp.Replace("  ", " ")
            iLengthAfter = strTemp.Length

            If iLengthBefore = iLengthAfter Then
                blnTryAgain = False
            End If

        End While

        Return strTemp

    End Function

    Public ReadOnly Property FieldName() As String
        Get
            'Gets the field name from the field class
            Return _strFieldName
        End Get
    End Property

    Public ReadOnly Property FieldLength() As Short
        Get
            'Gets the field length from the field class
            Return _intFieldLength
        End Get
    End Property

    Public ReadOnly Property FieldType() As String
        Get
            'Gets the field type from field class
            Return _strFieldType
        End Get
    End Property

    Public ReadOnly Property FieldFormat() As String
        Get
            'Gets the field format from field class
            Return _strFieldFormat
        End Get
    End Property

    ''' <summary>
    ''' Unlike the Public read-only properties, the ELF number can still be changed after
    ''' construction by code in this assembly.
    ''' </summary>
    Friend Property FieldELFNumber() As Short
        Get
            'Gets the field ELFNumber 
            Return _intFieldELFNumber
        End Get
        Set(ByVal value As Short)
            _intFieldELFNumber = value
        End Set
    End Property

    Friend Function Key() As String
        Return _Key
    End Function

    ''' <summary>
    ''' Must hold a Page whose Parent is the print job before validation can report anything. A
    ''' Nothing parent makes IsSystemForm return False.
    ''' </summary>
    Friend Property Parent() As Object
        Get
            Return _Parent
        End Get
        Set(ByVal value As Object)
            _Parent = value
        End Set
    End Property

    ''' <summary>
    ''' X1, Y1, X2 and Y2 are stored and returned as given; no code in this class reads them.
    ''' </summary>
    Friend Property X1() As Long
        Get
            Return _X1
        End Get
        Set(ByVal value As Long)
            _X1 = value
        End Set
    End Property

    Friend Property Y1() As Long
        Get
            Return _Y1
        End Get
        Set(ByVal value As Long)
            _Y1 = value
        End Set
    End Property

    Friend Property X2() As Long
        Get
            Return _X2
        End Get
        Set(ByVal value As Long)
            _X2 = value
        End Set
    End Property

    Friend Property Y2() As Long
        Get
            Return _Y2
        End Get
        Set(ByVal value As Long)
            _Y2 = value
        End Set
    End Property

    Friend Property FontFace() As String
        Get
            Return _FontFace
        End Get
        Set(ByVal value As String)
            _FontFace = value
        End Set
    End Property

    ''' <summary>
    ''' Converts between the Integer property and the String backing field on each get and set.
    ''' </summary>
    Friend Property FontSize() As Integer
        Get
            Return _FontSize
        End Get
        Set(ByVal value As Integer)
            _FontSize = value
        End Set
    End Property

    Friend Property FieldIndex() As Integer
        Get
            Return _FieldIndex
        End Get
        Set(ByVal value As Integer)
            _FieldIndex = value
        End Set
    End Property

    Friend Property InBarcode() As Boolean
        Get
            Return _InBarcode
        End Get
        Set(ByVal value As Boolean)
            _InBarcode = value
        End Set
    End Property

    Friend Property CanBeBlank() As Boolean
        Get
            Return _CanBeBlank
        End Get
        Set(ByVal value As Boolean)
            _CanBeBlank = value
        End Set
    End Property

    Friend Property DisplayLength() As Short
        Get
            Return _DisplayLength
        End Get
        Set(ByVal value As Short)
            _DisplayLength = value
        End Set
    End Property

    Friend Property DisplayFormat() As String
        Get
            Return _DisplayFormat
        End Get
        Set(ByVal value As String)
            _DisplayFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Changing this after a value is set affects only later assignments and validations; the
    ''' stored value itself is not changed.
    ''' </summary>
    Friend Property FixedData() As Boolean
        Get
            Return _blnFixedData
        End Get
        Set(ByVal value As Boolean)
            _blnFixedData = value
        End Set
    End Property

    ''' <summary>
    ''' Copies every argument into its backing field. CanBeBlank and Parent are not among them and
    ''' must be set separately.
    ''' </summary>
    Public Sub New(ByVal FieldName As String, ByVal FieldLength As Short, ByVal FieldType As String,
                    ByVal FieldFormat As String,
                    ByVal FixedData As Boolean, ByVal ELFNumber As Short,
                    ByVal X1 As Long, ByVal Y1 As Long, ByVal X2 As Long, ByVal Y2 As Long,
                    ByVal FontFace As String, ByVal FontSize As Integer, ByVal FieldIdx As Integer, ByVal InBarcode As Boolean,
                    ByVal DisplayLength As Short, ByVal DisplayFormat As String,
                    ByVal Value As String
                    )
        Me._strFieldName = FieldName
        ' Stored as given, without cleanup; the text is cleaned only when it is assigned through
        ' Value or when IsFieldDataValid runs.
        Me._strValue = Value
        Me._intFieldLength = FieldLength
        Me._strFieldType = FieldType
        Me._strFieldFormat = FieldFormat
        Me._blnFixedData = FixedData
        Me._intFieldELFNumber = ELFNumber
        Me._X1 = X1
        Me._Y1 = Y1
        Me._X2 = X2
        Me._Y2 = Y2
        Me._FontFace = FontFace
        Me._FontSize = FontSize
        Me._FieldIndex = FieldIdx
        Me._InBarcode = InBarcode
        Me._DisplayLength = DisplayLength
        Me._DisplayFormat = DisplayFormat
        ' The key always equals the field name given here.
        Me._Key = FieldName
    End Sub

End Class
