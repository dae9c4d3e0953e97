Imports System.Xml
Imports Microsoft.Win32
Imports System.Management
Imports System.IO


Partial Public NotInheritable Class EFASTPrint2005

    '****
    ' The myEFAST_DS dataset includes the fields metadata from the XML fields templates 
    ' of all the forms and schedules. When a value is selected on a form's page, this 
    ' dataset is used to get the ELF number for the selected field.
    '****

    '***
    'Collection of Pages within this batch
    '***

#Region "Private Constants"

    '****
    ' Constant for the form version year.
    '****

    ' Constant for the number of forms handled by OCX


#End Region

    '**********************************************************
    '
    ' Declaration for Form Command Member Names and Constants
    '
    '**********************************************************

    '***
    'This array holds Str equivalents of enumeration EFAST.Form_Types
    'These strings will populate the ELF file format
    '***

    '***
    'This array holds Str equivalents of enumeration EFAST.TransType
    'These strings will populate the ELF file format
    '***

    '***
    'This array holds Str equivalents of enumeration EFAST.Att_Types
    'These strings will populate the ELF file format
    '***

    '***
    'This array holds Str equivalents of enumeration EFAST.Att_Format
    'These strings will populate the ELF file format
    '***

    '***
    'This array holds Str equivalents of enumeration EFAST.Record_Types
    'These strings will populate the ELF file format
    '***

    '***
    ' Special Data Field values from existing fields
    ' previously generated on a page.
    '****

    '***
    ' SUMMARY RECORD VARIABLES
    '****
    'Used for creation of Schedule part of the Summary Record

    'Used for creation of 5500 part of the Summary Record

    'Used for creation of Schedule part of the Summary Record

    'Used for creation of Attachment text and image record part of the Summary record

    '***
    'PUBLIC PROPERTY VARIABLES
    '***

    '***
    'holds the EFIN value needed for the trans record of the ELF file
    '***

    '***
    'holds the EIN value needed for the trans record of the ELF file
    '***

    '***
    'holds the type of record
    '***

    '***
    'holds the type of transmission
    '***

    '****
    ' Stores the total number of records in the ELF
    ' File to be submitted to the IRS.
    '****

    '****
    'Holds Large or Small for the Header Record
    '****

    ' Used for Summary Record

#Region "Printing Begin"

    '****
    ' Constant for the default font size for printing 
    ' the Draft stamp on the preview screen.
    '****

    'local variable to hold file name for generating export file with attachments

    'local variables to hold digital signature related properties

#End Region

#Region "Internal Methods"

    '****
    ' Handle_Special_Fields. API activestatus
    ' This function handles the special fields
    ' encountered while generating the ELF
    ' field data for an attachment after a
    ' page is printed. It then returns a value
    ' which is used to decide what to do with the
    ' field.
    '****
    Private Function Handle_Special_Fields(ByVal MyField As Field, ByRef strPreviousFieldData As String) As Integer

        ' Returns 1 when the field was taken into a special group, 3 when a yes\no or date group
        ' is closed by its member ending in "2", 2 for an ordinary field, -1 on any error, and 0
        ' when a date member other than "0" or "2" is empty. Whenever the stripped name differs
        ' from the last special group, the data gathered so far is handed back in
        ' strPreviousFieldData, so the caller must read it after every call.
        On Error GoTo On_Error

        ' These statics keep their values between calls on the same instance, so group members
        ' must arrive in order, beginning with the member whose name ends in "1".
        Static mblnWasCheckboxChecked As Boolean
        Static mstrAttSpecial As String
        Static mblnWasYesNoChecked As Boolean

        Dim strFieldName As String

        '****
        ' Strip field sequence number.
        '****
        If IsNumeric(Right(MyField.FieldName, 1)) Then
            ' Two trailing digits are stripped when present, otherwise one: "ABC-IND12" and
            ' "ABC-IND1" both become "ABC-IND".
            If IsNumeric(Right(MyField.FieldName, 2)) Then
                strFieldName = Mid(MyField.FieldName, 1, Len(MyField.FieldName) - 2)
            Else
                strFieldName = Mid(MyField.FieldName, 1, Len(MyField.FieldName) - 1)
            End If
        Else
            strFieldName = MyField.FieldName
        End If

        '****
        ' Is this a new field? If so there
        ' is no need to save data from the
        ' previous field group.
        '****
        If strFieldName <> mstrAttSpecial Then

            '****
            '' If the strSpecialVarValue variable
            '' is empty then strip the ")||" from the 
            '' strPreviousFieldData variable. This is
            '' due to the fact that it contains a place
            '' holder character not an entry.
            '****
            If InStr(gstrSpecialFieldValue, "]") = Len(gstrSpecialFieldValue) Then

                ' A value whose only "]" is its last character is a bare placeholder such as
                ' "[0123]" with nothing chosen, so it is dropped rather than passed on. An empty
                ' value also passes this test.
                gstrSpecialFieldValue = ""

            End If

            '****
            '' Store the previous data
            '****
            strPreviousFieldData = gstrSpecialFieldValue

            '****
            '' Reset the global data.
            '****
            gstrSpecialFieldValue = ""

        End If

        '****
        ' We need to look if the field is a complex type field.
        '****
        Select Case LCase(MyField.FieldType)

            ' yes\no group: the first member starts a placeholder, only the first non-empty value
            ' is kept, and the member ending in "2" closes the group.
            Case "yes\no"
                If Right(MyField.FieldName, 1) = "1" Then
                    'Reset the flag (mblnWasYesNoChecked) that says the checkbox was checked
                    'so that the next field findings will be reset.
                    mblnWasYesNoChecked = False
                    'This sets it up so that it will escape, ie, blank value with a place holder....
                    gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
                End If
                If Not (MyField.Value = "") And Not mblnWasYesNoChecked Then
                    'Set that the checkbox was checked so that the value will be addded to gstrSpecialFieldValue
                    'only once for that field.
                    mblnWasYesNoChecked = True
                    If Trim(MyField.Value) <> "" Then
                        gstrSpecialFieldValue = gstrSpecialFieldValue & GetFieldValue(MyField)
                    End If
                End If

                Handle_Special_Fields = 1
                ' A group with no answer is cleared here, and 3 tells the caller not to store this
                ' member.
                If Right(MyField.FieldName, 1) = "2" Then
                    If InStr(gstrSpecialFieldValue, "]") = Len(gstrSpecialFieldValue) Then
                        gstrSpecialFieldValue = ""
                    End If
                    Handle_Special_Fields = 3 'The calling function should not store this
                    'complex field.
                End If
                mstrAttSpecial = strFieldName

            ' selectone keeps only the first non-empty value as well, but the group is never
            ' closed here. A bare placeholder is dropped only when the next group begins.
            Case "selectone"
                If Right(MyField.FieldName, 1) = "1" Then
                    'Reset the flag (mblnWasCheckboxChecked) that says the checkbox was checked
                    'so that the next field findings will be reset.
                    mblnWasCheckboxChecked = False
                    'This sets it up so that it will escape, ie, blank value with a place holder....
                    gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
                End If
                If Not (MyField.Value = "") And Not mblnWasCheckboxChecked Then
                    'Set that the checkbox was checked so that the value will be addded to gstrSpecialFieldValue
                    'only once for that field.
                    mblnWasCheckboxChecked = True
                    If Trim(MyField.Value) <> "" Then
                        gstrSpecialFieldValue = gstrSpecialFieldValue & GetFieldValue(MyField)
                    End If
                End If
                Handle_Special_Fields = 1 'The calling function should not store this
                'complex field.
                mstrAttSpecial = strFieldName

            Case "selectmulti"

                If strFieldName = "TYPE-PLAN-ENTITY-IND" Then
                    '****
                    'Handling the TYPE-PLAN-ENTITY-IND field which is a uniquiue "selectmulti" or
                    'radio button type field. TYPE-PLAN-ENTITY-IND is the only  multi select type field which implements
                    'Radio button.
                    'A 8 digit field.  The lowermost 2 digits are populated with the actual field values
                    ' The other 6 digits always start with 2 blank spaces followed by the filler values in the digits 3 and 4.
                    'When a form is created fresh, the field is flushed with 6 blank spaces followed by the filler values.
                    ' Ex: "      35" indicate that the TYPE-PLAN-ENTITY-IND has not been selected and the actual field value is 35.
                    'As the user selects a radio button, OCX will populate the leftmost 6 digits with blank spaces and
                    ' the rightmost 3 digits with just the field value - a practice as maintained in the VB version of this software.
                    '****

                    ' Reset the value if it is a first textbox of the group
                    If Right(MyField.FieldName, 1) = "1" Then
                        'Reset the flag (mblnWasCheckboxChecked) that says the checkbox was checked
                        'so that the next field findings will be reset.
                        mblnWasCheckboxChecked = False
                        'This sets it up so that it will escape, ie, blank value with a place holder....
                        gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
                    End If

                    If Not (MyField.Value = "") And Not mblnWasCheckboxChecked Then
                        'Set that the radio button was checked so that the value will be addded to gstrSpecialFieldValue
                        'only once for that field.
                        mblnWasCheckboxChecked = True
                        If Trim(MyField.Value) <> "" Then
                            gstrSpecialFieldValue = gstrSpecialFieldValue & GetFieldValue(MyField)
                        End If

                    ElseIf Not (MyField.Value = "") And mblnWasCheckboxChecked Then
                        ' A second checked choice cuts the value back to the placeholder and
                        ' writes "9": "[0123]1" becomes "[0123]9". A third choice cuts it again,
                        ' so it stays "9".
                        gstrSpecialFieldValue = Mid(gstrSpecialFieldValue, 1, InStr(1, gstrSpecialFieldValue, "]")) & "9"
                    End If
                    Handle_Special_Fields = 1 'The calling function should not store this
                    'complex field.
                    mstrAttSpecial = strFieldName

                ElseIf strFieldName = "WLFR-REFUND-IND" Then
                    ' Reset the value if it is a first textbox of the group
                    If Right(MyField.FieldName, 1) = "1" Then
                        'Reset the flag (mblnWasCheckboxChecked) that says the checkbox was checked
                        'so that the next field findings will be reset.
                        mblnWasCheckboxChecked = False
                        'This sets it up so that it will escape, ie, blank value with a place holder....
                        gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
                    End If
                    If Not (MyField.Value = "") And Not mblnWasCheckboxChecked Then
                        'Set that the checkbox was checked so that the value will be addded to gstrSpecialFieldValue
                        'only once for that field.
                        mblnWasCheckboxChecked = True
                        If Trim(MyField.Value) <> "" Then
                            gstrSpecialFieldValue = gstrSpecialFieldValue & GetFieldValue(MyField)
                        End If
                    ElseIf Not (MyField.Value = "") And mblnWasCheckboxChecked Then
                        ' Same rule as above but the multiple-choice value is "3": "[0123]1"
                        ' becomes "[0123]3".
                        gstrSpecialFieldValue = Mid(gstrSpecialFieldValue, 1, InStr(1, gstrSpecialFieldValue, "]")) & "3"
                    End If
                    '****
                    'Handling the WLFR-REFUND-IND field which is a uniquiue "selectmulti" or
                    'radio button type field. WLFR-REFUND-IND is the only  multi select type field which implements
                    'Radio button.
                    'A 8 digit field.  The lowermost 2 digits are populated with the actual field values
                    ' The other 6 digits always start with 2 blank spaces followed by the filler values in the digits 3 and 4.
                    'When a form is created fresh, the field is flushed with 6 blank spaces followed by the filler values.
                    ' Ex: "      35" indicate that the TYPE-PLAN-ENTITY-IND has not been selected and the actual field value is 35.
                    'As the user selects a radio button, OCX will populate the leftmost 6 digits with blank spaces and
                    ' the rightmost 3 digits with just the field value - a practice as maintained in the VB version of this software.
                    '****
                    Handle_Special_Fields = 1
                    mstrAttSpecial = strFieldName

                ElseIf strFieldName = "QUAL-SATISFY-COVER-BASIS-IND" Then
                    ' Reset the value if it is a first textbox of the group

                    If Right(MyField.FieldName, 1) = "1" Then
                        'Reset the flag (mblnWasCheckboxChecked) that says the checkbox was checked
                        'so that the next field findings will be reset.
                        mblnWasCheckboxChecked = False
                        'This sets it up so that it will escape, ie, blank value with a place holder....
                        gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
                    End If

                    If Not (MyField.Value = "") And Not mblnWasCheckboxChecked Then
                        'Set that the checkbox was checked so that the value will be addded to gstrSpecialFieldValue
                        'only once for that field.
                        mblnWasCheckboxChecked = True
                        If Trim(MyField.Value) <> "" Then
                            gstrSpecialFieldValue = gstrSpecialFieldValue & GetFieldValue(MyField)
                        End If

                    ElseIf Not (MyField.Value = "") And mblnWasCheckboxChecked Then
                        ' Same rule as above: a second checked choice turns "[0123]1" into
                        ' "[0123]9".
                        gstrSpecialFieldValue = Mid(gstrSpecialFieldValue, 1, InStr(1, gstrSpecialFieldValue, "]")) & "9"
                    End If
                    '****
                    'Handling the QUAL-SATISFY-COVER-BASIS-IND field which is a uniquiue "selectmulti" or
                    'radio button type field. QUAL-SATISFY-COVER-BASIS-IND is the only  multi select type field which implements
                    'Radio button.
                    'A 8 digit field.  The lowermost 2 digits are populated with the actual field values
                    ' The other 6 digits always start with 2 blank spaces followed by the filler values in the digits 3 and 4.
                    'When a form is created fresh, the field is flushed with 6 blank spaces followed by the filler values.
                    ' Ex: "      35" indicate that the QUAL-SATISFY-COVER-BASIS-IND has not been selected and the actual field value is 35.
                    'As the user selects a checkbox/radio button the field, OCX will validate the field data
                    '****
                    Handle_Special_Fields = 1
                    mstrAttSpecial = strFieldName

                Else
                    ' Reset the value if it is a first textbox of the group
                    If Right(MyField.FieldName, 1) = "1" Then
                        gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
                    End If
                    ' With no flag here, every non-empty member is added in order, so two choices
                    ' give "[0123]" followed by both values.
                    If Not (MyField.Value = "") Then
                        gstrSpecialFieldValue = gstrSpecialFieldValue & GetFieldValue(MyField)
                    End If
                    Handle_Special_Fields = 1
                    mstrAttSpecial = strFieldName
                End If

            Case Else
                '****
                ' Set these variables
                ' to their defaults.
                '***-
                Select Case True

                    ' The date members are gathered in reverse: "0" and the middle member add
                    ' two-digit parts, and "2" puts the placeholder and its own value in front of
                    ' them.
                    Case strFieldName = "ACTRL-VALUE-DATE", strFieldName = "ACTRL-CHG-FNDNG-MTHD-DATE", _
                        strFieldName = "ACTRL-FNDNG-DEFN-WVR-DATE", strFieldName = "PEN-FNDNG-WVRS-DATE", _
                        strFieldName = "QUAL-TYPE-SUBSTANTIATION-DATE"

                        If Right(MyField.FieldName, 1) = "2" Then
                            ' If the members arrive as "0" = "3", "1" = "15", "2" = "2005" for ELF
                            ' number 123, the result is "[0123]20050315". If nothing was entered,
                            ' only the placeholder is left and it is cleared.
                            gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]" & Trim(MyField.Value) & gstrSpecialFieldValue
                            If InStr(gstrSpecialFieldValue, "]") = Len(gstrSpecialFieldValue) Then
                                gstrSpecialFieldValue = ""
                            End If
                            Handle_Special_Fields = 3 'The calling function should not store this
                            'complex field but store the strFieldName and move on to the next field for processing.
                        ElseIf Right(MyField.FieldName, 1) = "0" Then
                            ' CShort fails on an empty or non-numeric value, which ends in the
                            ' error result of -1. "3" is written as "03".
                            gstrSpecialFieldValue = gstrSpecialFieldValue & _
                            Format(CShort(Trim(MyField.Value)), "00")
                            Handle_Special_Fields = 1
                        Else
                            ' An empty member returns without setting a result, so the caller gets
                            ' 0 rather than 1.
                            If MyField.Value <> "" Then
                                gstrSpecialFieldValue = gstrSpecialFieldValue & _
                                Format(CShort(Trim(MyField.Value)), "00")

                                Handle_Special_Fields = 1
                            End If
                        End If
                        mstrAttSpecial = strFieldName
                    Case Else
                        ' mstrAttSpecial is left as it was, so the next call with any other name
                        ' also flushes the current group data.
                        Handle_Special_Fields = 2
                End Select
        End Select

        Exit Function

On_Error:
        ' The static state is not reset here, so a partly built group may still be held for the
        ' next call.
        Handle_Special_Fields = -1

    End Function

    '************************************************************
    '
    'NAME       : GetAttachmentTypeLetter
    '
    'PARAMETERS : aType - attachment type
    '
    '
    'RETURNS    : attachment type letter
    '
    'PURPOSE    : 
    '*************************************************************

    Private Function GetAttachmentTypeLetter(ByVal aType As Att_Types) As String

        Select Case aType
            Case Att_Types.AccountantsOpinion
                Return ("A")
            Case Att_Types.ActuarialAttachment
                Return ("B")
            Case Att_Types.Other
                Return ("Z")
            Case Else
                ' Any other type adds nothing to the heading. Debug builds stop here.
                Debug.Assert(False)
        End Select

    End Function

    '************************************************************
    '
    'NAME       : GetFormScheduleAttachedTo
    '
    'PARAMETERS : FormID - Unique identifier of a form or schedule
    '
    '
    'RETURNS    : string representing the form or schedule to which the attachment belongs
    '
    'PURPOSE    : To get the Acronym for the form/schedule.
    '*************************************************************
    Private Function GetFormScheduleAttachedTo(ByVal FormID As EFAST.FormTypes) As String

        ' Codes are padded to three characters so the UAT heading keeps its columns. SystemForms
        ' shares the code of Form5500.
        Select Case FormID

            Case FormTypes.Form5500
                Return "5  "
            Case FormTypes.Form5500EZ
                Return "Z  "
            Case FormTypes.ScheduleA
                Return "A  "
            Case FormTypes.ScheduleB
                Return "B  "
            Case FormTypes.ScheduleC
                Return "C  "
            Case FormTypes.ScheduleD
                Return "D  "
            Case FormTypes.ScheduleE
                Return "E  "
            Case FormTypes.ScheduleG
                Return "G  "
            Case FormTypes.ScheduleH
                Return "H  "
            Case FormTypes.ScheduleI
                Return "I  "
            Case FormTypes.ScheduleP
                Return "P  "
            Case FormTypes.ScheduleR
                Return "R  "
            Case FormTypes.ScheduleSSA
                Return "SSA"
            Case FormTypes.ScheduleT
                ' Release builds still write "T  " after the assertion.
                Debug.Assert(False)
                Return "T  "
            Case FormTypes.SystemForms
                Return "5  "
            Case Else
                Return "  "
        End Select

    End Function

    '************************************************************
    '
    'NAME       : ExportATT
    '
    'PARAMETERS : lngStartIndex - The Index used in the naming of the attachment(usefull in the generation of GUID)
    '
    '
    'RETURNS    : a string needed to generate the ELF file(additions include: UAT,UAI records)
    '
    'PURPOSE    : 
    '*************************************************************
    Private Function ExportATT(Optional ByVal lngStartIndex As Long = 0) As String

        ' Builds one record per attachment and returns them joined together. With no attachments
        ' it returns Nothing. Each call adds to mintCount_UAT, mintCount_UAI and mintRecordCount,
        ' so running it again counts again.
        On Error GoTo Err_Export

        Dim strAttachmentHeading As String
        Dim strTempFilingID As String
        Dim strTempAttFileName As String
        Dim strTempAttachText As String
        Dim lngLoopCounter As Long
        Dim tLength As Integer
        Dim intLine As Integer

        Const BLnSTART_SQ_BRACE As String = "["


        ' Initialise
        strAttachmentHeading = ""

        '****
        ' Loop through the attachments
        ' and create the heading
        ' for the attachment.
        '***
        For lngLoopCounter = 0 To Me.Attachments.Count - 1

            ' Every format other than TEXT_ATTACHMENT is written as a UAI record.
            If Me.Attachments.Item(lngLoopCounter).Attachment_Format = Att_Format.TEXT_ATTACHMENT Then
                '****  Used for Summary UAT count
                mintCount_UAT = mintCount_UAT + 1

                If Me.Attachments.Item(lngLoopCounter).AttachTo = EFAST.Att_To.Field Then

                    '****
                    'FILING ID key will be blank for TEXT attachments
                    strAttachmentHeading = strAttachmentHeading & "****"
                    strAttachmentHeading = strAttachmentHeading & "[UAT  "

                    '****
                    'Add 60 spaces before ATT-TYPE-CODE-TEXT
                    strAttachmentHeading = strAttachmentHeading & Space(60)

                    '****
                    ' now add attachment type
                    ' the function will return a letter based 
                    '  on the enumeration passed in by the user.
                    '   A = Accountants Opinion
                    '   B = Actuarial Attachment
                    '   Z = Other
                    strAttachmentHeading = strAttachmentHeading & GetAttachmentTypeLetter(Me.Attachments.Item(lngLoopCounter).Attachment_Type)

                    strAttachmentHeading = strAttachmentHeading & "  "

                    ' now add schedule number, form id, page occurrence number,
                    ' field occurance number
                    '   schedule code
                    '   form id is three letters
                    '   page occurance number is 4 digit
                    ' field occurance number is 4 digit
                    strAttachmentHeading = strAttachmentHeading & Format(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).Schedule_Occurrence, "000") & _
                        GetFormScheduleAttachedTo(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).FormID) & _
                        Format(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).Page_Occurrence, "0000") & "PG" & _
                        Format(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).PageNumber, "000") & "FD" & _
                        Format(GetField(Me.Attachments.Item(lngLoopCounter).Field, Me.Attachments.Item(lngLoopCounter).PageIndex), "0000") & " "

                    strAttachmentHeading = strAttachmentHeading & "]"

                ElseIf Me.Attachments.Item(lngLoopCounter).AttachTo = EFAST.Att_To.Page Then

                    '****
                    'FILING ID key will be blank for TEXT attachments
                    strAttachmentHeading = strAttachmentHeading & "****"
                    strAttachmentHeading = strAttachmentHeading & "[UAT  "

                    '****
                    'Add 60 spaces before ATT-TYPE-CODE-TEXT
                    strAttachmentHeading = strAttachmentHeading & Space(60)

                    '****
                    ' now add attachment type
                    ' the function will return a letter based 
                    '  on the enumeration passed in by the user.
                    '   A = Accountants Opinion
                    '   B = Actuarial Attachment
                    '   Z = Other
                    strAttachmentHeading = strAttachmentHeading & GetAttachmentTypeLetter(Me.Attachments.Item(lngLoopCounter).Attachment_Type)

                    strAttachmentHeading = strAttachmentHeading & "  "

                    '****
                    ' now add schedule number, form id, page occurrence number,
                    ' field occurance number
                    '   schedule code
                    '   form id is three letters
                    '   page occurance number is 4 digit
                    ' field occurance number is 4 digit
                    ' Field is blank so hardcoding 0000.
                    strAttachmentHeading = strAttachmentHeading & Format(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).Schedule_Occurrence, "000") & _
                        GetFormScheduleAttachedTo(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).FormID) & _
                        Format(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).Page_Occurrence, "0000") & _
                        "PG" & Format(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).PageNumber, "000") & "FD" & _
                        "0000" & " "
                    strAttachmentHeading = strAttachmentHeading & "]"

                ElseIf Me.Attachments.Item(lngLoopCounter).AttachTo = EFAST.Att_To.Schedule Then

                    '****
                    'FILING ID key will be blank for TEXT attachments
                    strAttachmentHeading = strAttachmentHeading & "****"
                    strAttachmentHeading = strAttachmentHeading & "[UAT  "

                    '****
                    'Add 60 spaces before ATT-TYPE-CODE-TEXT
                    strAttachmentHeading = strAttachmentHeading & Space(60)

                    '****
                    ' now add attachment type
                    ' the function will return a letter based 
                    '  on the enumeration passed in by the user.
                    '   A = Accountants Opinion
                    '   B = Actuarial Attachment
                    '   Z = Other
                    strAttachmentHeading = strAttachmentHeading & GetAttachmentTypeLetter(Me.Attachments.Item(lngLoopCounter).Attachment_Type)
                    strAttachmentHeading = strAttachmentHeading & "  "

                    '****
                    ' now add schedule number, form id, page occurrence number,
                    ' field occurance number
                    '   schedule code (Filled)
                    '   form id (Filled)
                    '   page occurance number is empty
                    ' field occurance number is empty
                    ' Page and Field are blank so hardcoding 0000.
                    strAttachmentHeading = strAttachmentHeading & Format(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).Schedule_Occurrence, "000") & _
                                           GetFormScheduleAttachedTo(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).FormID) & "0000" & _
                                           "PG" & "000" & "FD" & "0000" & " "
                    strAttachmentHeading = strAttachmentHeading & "]"

                ElseIf Me.Attachments.Item(lngLoopCounter).AttachTo = EFAST.Att_To.Filing Then

                    '****
                    'FILING ID key will be blank for TEXT attachments
                    strAttachmentHeading = strAttachmentHeading & "****"
                    strAttachmentHeading = strAttachmentHeading & "[UAT  "

                    '****
                    'Add 60 spaces before ATT-TYPE-CODE-TEXT
                    strAttachmentHeading = strAttachmentHeading & Space(60)

                    '****
                    ' now add attachment type
                    ' the function will return a letter based 
                    '  on the enumeration passed in by the user.
                    '   A = Accountants Opinion
                    '   B = Actuarial Attachment
                    '   Z = Other
                    strAttachmentHeading = strAttachmentHeading & GetAttachmentTypeLetter(Me.Attachments.Item(lngLoopCounter).Attachment_Type)
                    strAttachmentHeading = strAttachmentHeading & "  "

                    '****
                    ' now add schedule number, form id, page occurrence number,
                    ' field occurance number
                    '   schedule code (Empty)
                    '   form id is empty
                    '   page occurance number is empty
                    ' field occurance number is empty
                    ' Page and Field are blank so hardcoding 0000.
                    strAttachmentHeading = strAttachmentHeading & "000" & "   " & "0000" & "PG" & "000" & "FD" & "0000" & " "
                    strAttachmentHeading = strAttachmentHeading & "]"

                End If

                ' The text is written as 80-character lines, each with a "[nnn]" tag. At most 40
                ' lines are written (3200 characters), and anything beyond that is left out.
                strTempAttachText = Me.Attachments.Item(lngLoopCounter).AttText
                intLine = 1
                ' add the current 80 character line of the attachment to form a row on the ELF file
                Do While Len(strTempAttachText) > 80 And intLine <> 41
                    strAttachmentHeading = strAttachmentHeading & BLnSTART_SQ_BRACE & ((intLine - 1) * 10 + 100) & "]"
                    strAttachmentHeading = strAttachmentHeading & Mid(strTempAttachText, 1, 80)
                    strTempAttachText = Mid(strTempAttachText, 81)
                    intLine = intLine + 1
                Loop

                ' Text of exactly 80 characters skips the loop and is written here as line
                ' "[100]". Empty text writes no lines, only the "#".
                If Len(strTempAttachText) > 0 And intLine <> 41 Then
                    strAttachmentHeading = strAttachmentHeading & BLnSTART_SQ_BRACE & ((intLine - 1) * 10 + 100) & "]"
                    strAttachmentHeading = strAttachmentHeading & strTempAttachText
                End If
                strAttachmentHeading = strAttachmentHeading & "#"
                ' Generate the total line lenght information that needs to be padded to form the begining of the line
                tLength = Len(strAttachmentHeading) + 4
                strAttachmentHeading = tLength.ToString().PadLeft(4, CType("0", Char)) & strAttachmentHeading

            Else
                '****  Used for Summary UAI count
                mintCount_UAI = mintCount_UAI + 1

                ' now we need to add the 4 byte filed to populate record size
                strAttachmentHeading = "0100" & strAttachmentHeading

                '****
                ' FIRST write the reference ID. the user passes in the
                ' file name. Just add an increasing number to the end of 
                ' the file name. NOTE: the file name must be always expressed
                ' using 3 byte numbers. for example, 0001, 0014
                '****
                strAttachmentHeading = strAttachmentHeading & "****UAI  "

                ' Next, add the key for indicating that the attachment goes to a page
                ' (and NOT to a schedule)
                strAttachmentHeading = strAttachmentHeading & "  "

                ' Now add the reference id for the attachment. the ref id comes from the user
                ' file name. now use variable array to add increasing numbers to end of file name

                strTempFilingID = Hex(lngLoopCounter + 1 + lngStartIndex)
                ' Ids are hexadecimal and count every attachment, text ones included: with
                ' lngStartIndex 0 the 10th attachment gets "00A". Above FFF the padding length
                ' goes negative and Mid raises an error.
                strTempFilingID = Mid("000", 1, 3 - Len(strTempFilingID)) & strTempFilingID

                ' For a filing name "PLAN" and the third attachment this gives "PLAN.003". Names
                ' longer than 34 characters make Space fail.
                strTempAttFileName = m_FilingName & "." & strTempFilingID

                strAttachmentHeading = strAttachmentHeading & strTempAttFileName & _
                    Space(34 - Len(strTempAttFileName))
                '****
                ' NOW Write the Attachment Format CODE
                ' (the attachment format value can be
                '   T = Text
                '   B = TIFF Binary
                '   M = Microfilm
                ' the array will return a valid
                ' value depending on the enumeration passed
                ' in by the user.
                ' (  3 = Text (PDF), 4 = TIFF Binary, 5 = Microfilm or MICR)
                '****

                strAttachmentHeading = strAttachmentHeading & msAtt_Formats(Me.Attachments.Item(lngLoopCounter).Attachment_Format)
                strAttachmentHeading = strAttachmentHeading & " "

                '****
                ' NOW Write the Attachment Type CODE 
                ' (the default is B for Binary
                '  the other possible attachments can
                '  include:
                '   A = Accountants Opinion
                '   B = Actuarial Attachment
                '   Z = Other
                ' the array will return a valid
                ' value depending on the enumeration passed
                ' in by the user.
                '****
                strAttachmentHeading = strAttachmentHeading & msAtt_Types(Me.Attachments.Item(lngLoopCounter).Attachment_Type)


                If Me.Attachments.Item(lngLoopCounter).AttachTo = EFAST.Att_To.Field Then

                    strAttachmentHeading = strAttachmentHeading & Format(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).Schedule_Occurrence, "000")

                    ' Choose is 1-based, so FormID 0 selects msForms(0). An index outside the
                    ' array adds Nothing.
                    strAttachmentHeading = strAttachmentHeading & Choose(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).FormID + 1, msForms)

                    strAttachmentHeading = strAttachmentHeading & Format(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).Page_Occurrence, "0000") & _
                                           "PG" & Format(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).PageNumber, "000") & "FD"

                    '****
                    ' Need the field number for v.1.1 OCX Printing
                    '****
                    strAttachmentHeading = strAttachmentHeading & GetField(Me.Attachments.Item(lngLoopCounter).Field, Me.Attachments.Item(lngLoopCounter).PageIndex).ToString().PadLeft(4, "0"c)

                    ' Padding to 99 puts "#" in column 100, which matches the fixed "0100" prefix.
                    ' A longer heading makes Space fail and raises the export error.
                    strAttachmentHeading = strAttachmentHeading & Space(99 - strAttachmentHeading.Length)
                    strAttachmentHeading = strAttachmentHeading & "#"

                ElseIf (Me.Attachments.Item(lngLoopCounter).AttachTo = EFAST.Att_To.Page) Then

                    strAttachmentHeading = strAttachmentHeading & Format(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).Schedule_Occurrence, "000")

                    strAttachmentHeading = strAttachmentHeading & Choose(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).FormID + 1, msForms)

                    strAttachmentHeading = strAttachmentHeading & _
                        Format(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).Page_Occurrence, "0000") & _
                        "PG" & Format(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).PageNumber, "000") & "FD" & "0000"
                    strAttachmentHeading = strAttachmentHeading & Space(99 - strAttachmentHeading.Length)
                    strAttachmentHeading = strAttachmentHeading & "#"

                ElseIf Me.Attachments.Item(lngLoopCounter).AttachTo = EFAST.Att_To.Schedule Then

                    strAttachmentHeading = strAttachmentHeading & Format(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).Schedule_Occurrence, "000")

                    strAttachmentHeading = strAttachmentHeading & Choose(Me.Pages.Item(Me.Attachments.Item(lngLoopCounter).PageIndex).FormID + 1, msForms)
                    strAttachmentHeading = strAttachmentHeading & "0000" & _
                                           "PG" & "000" & "FD" & "0000"
                    strAttachmentHeading = strAttachmentHeading & Space(99 - strAttachmentHeading.Length)
                    strAttachmentHeading = strAttachmentHeading & "#"

                ElseIf Me.Attachments.Item(lngLoopCounter).AttachTo = EFAST.Att_To.Filing Then

                    ' A filing-level attachment has no schedule, page or field, so zeros and a
                    ' blank form code fill those columns.
                    strAttachmentHeading = strAttachmentHeading & "000" & "   " & "0000" & "PG" & "000" & "FD" & "0000"
                    strAttachmentHeading = strAttachmentHeading & Space(99 - strAttachmentHeading.Length)
                    strAttachmentHeading = strAttachmentHeading & "#"
                End If

            End If

            ' Every attachment, text or image, counts as one record.
            mintRecordCount = mintRecordCount + 1

            ' add the current heading to the string
            ExportATT = ExportATT & strAttachmentHeading

            ' reset the attachment heading
            strAttachmentHeading = ""

        Next lngLoopCounter

        Exit Function

Err_Export:
        ' Raise Error
        RaiseMessage(CONST_ERROR_90002)
        ' The failure is raised again with the same number and description after the message.
        Err.Raise(Err.Number, , Err.Description)

    End Function

    '****
    ' Description: Getfield gets the ELFNumber from FieldsDictionary in xx.xml
    ' Arguments: strFieldId - Field Id
    '            lngPageIndex - Ordinal Page for which the field needs to be fetched.
    ' Return value: The ELFNumber from Fields Dictionary.
    '****
    Private Function GetField(ByVal strFieldID As String, ByVal lngPageIndex As Long) As Long
        ' lngPageIndex is the same index used with Pages in ExportATT. It must fit in an Integer.
        Return (_Pages.Item(CType(lngPageIndex, Integer)).Fields(myEFAST_DS).ItemByKey(strFieldID).FieldELFNumber)
    End Function

    '************************************************************
    '
    'NAME       : CreateELFHeader
    '
    'PARAMETERS : None
    '
    '
    'RETURNS    : a string needed to generate the ELF file
    '
    'PURPOSE    : 
    '*************************************************************

    Private Function CreateELFHeader() As String

        On Error GoTo Err_Create
        '***
        'DECLARE LOCAL VARAIBLES
        '****
        Dim strELFHeading As String

        strELFHeading = ""
        ' The fixed length holds only when mstrELFFilingType is two characters: 4 + 9 + 1 + 3 + 6
        ' + 2 + 4 + 6 + 1 = 36.
        strELFHeading = strELFHeading & "0036"
        strELFHeading = strELFHeading & "****HDR  "
        strELFHeading = strELFHeading & "V"
        ' An ID longer than 3 characters makes Space fail, and Nothing gives three spaces.
        strELFHeading = strELFHeading & m_strSDID & Space(3 - Len(m_strSDID))
        strELFHeading = strELFHeading & "000000"
        strELFHeading = strELFHeading & mstrELFFilingType
        strELFHeading = strELFHeading & CType(VALID_YEAR, String)
        strELFHeading = strELFHeading & Space(6)
        strELFHeading = strELFHeading & "#"

        mintRecordCount = mintRecordCount + 1

        ' return the string
        CreateELFHeader = strELFHeading

        Exit Function

Err_Create:
        '****
        ' Error
        '******
        ' Raise Error

        RaiseMessage(CONST_ERROR_90003)
        Err.Raise(Err.Number, , Err.Description)

    End Function

    '************************************************************
    '
    'NAME       : CreateELFSummary
    '
    'PARAMETERS : None
    '
    '
    'RETURNS    : a string needed to generate the ELF file
    '
    'PURPOSE    : 
    '*************************************************************
    Private Function CreateELFSummary() As String

        On Error GoTo Err_Create

        Dim strELFSummary As String

        strELFSummary = ""
        ' 112 = 4 + 9 + 2 page count + 19 schedule counts + 7 + 4 + 4 + 3 filings + 2 spaces + 16
        ' + 9 + 1 + 16 + 9 + 6 + "#".
        strELFSummary = strELFSummary & "0112"
        strELFSummary = strELFSummary & "****SUM  "
        ' The combined page count takes two digits, so it must stay under 100 to keep the record
        ' at 112.
        strELFSummary = strELFSummary & Format(mint5500_Page_Count + mint5500EZ_Page_Count, "00")
        ' A, P and T take three digits. B through I, R and SSA take one character each, so those
        ' counts must stay between 0 and 9.
        strELFSummary = strELFSummary & Format(mintCount_SCHA, "000") & _
                            CStr(mintCount_SCHB) & _
                            CStr(mintCount_SCHC) & _
                            CStr(mintCount_SCHD) & _
                            CStr(mintCount_SCHE) & _
                            CStr(mintCount_SCHF) & _
                            CStr(mintCount_SCHG) & _
                            CStr(mintCount_SCHH) & _
                            CStr(mintCount_SCHI) & _
                            Format(mintCount_SCHP, "000") & _
                            CStr(mintCount_SCHR) & _
                            CStr(mintCount_SCHSSA) & _
                            Format(mintCount_SCHT, "000")

        ' mintCount_UAI and mintCount_UAT are raised by ExportATT, so this record reports
        ' attachments only after that has run.
        strELFSummary = strELFSummary & Format(mintSchedule_Page_Count, "0000000") & _
                        Format(mintCount_UAI, "0000") & Format(mintCount_UAT, "0000")

        ' adding mintFilings_Count + 1 to reflect current filing inorder for createELR to work.
        ' v1.4 EFAST2 OCX revisions
        ' this is also applied to counting in the createELR function
        If mintFilings_Count + 1 < 1000 Then
            ' With 2 earlier filings this writes "003". Counts of 999 or more write "000".
            strELFSummary = strELFSummary & Format(mintFilings_Count + 1, "000")
        Else
            strELFSummary = strELFSummary & "000"
        End If

        strELFSummary = strELFSummary & " "
        strELFSummary = strELFSummary & " "

        ' write the paper Signer PIN
        ' position 68 is the starting position for the signer pin
        ' the pin is 16 characters
        strELFSummary = strELFSummary & m_strPin1 & Space(16 - Len(m_strPin1))

        ' write the paper signer's id
        ' the signer id is 9 characters
        strELFSummary = strELFSummary & m_strSignerID1 & Space(9 - Len(m_strSignerID1))

        ' leave a space between paper signer's id
        ' and electronic signer's pin
        strELFSummary = strELFSummary & " "

        ' write the electronic Signer PIN
        ' position 51 is the starting position for the signer pin
        ' the pin is 16 characters
        strELFSummary = strELFSummary & m_strPin2 & Space(16 - Len(m_strPin2))

        ' write the electronic signer's id
        ' the signer id is 9 characters
        strELFSummary = strELFSummary & m_strSignerID2 & Space(9 - Len(m_strSignerID2))
        strELFSummary = strELFSummary & Space(6)
        strELFSummary = strELFSummary & "#"

        ' return the string
        CreateELFSummary = strELFSummary

        mintRecordCount = mintRecordCount + 1

        Exit Function

Err_Create:
        '****
        ' Error
        '******
        ' Raise Error

        RaiseMessage(CONST_ERROR_90004)
        Err.Raise(Err.Number, , Err.Description)

    End Function

    '************************************************************
    '
    'NAME       : Create_Trans_Record
    '
    'PARAMETERS : None
    '
    'RETURNS    : a string needed to generate the ELF file
    '
    'PURPOSE    : 
    '*************************************************************

    Private Function Create_Trans_Record() As String

        On Error GoTo Err_Create

        Dim strTransRecord As String

        strTransRecord = ""
        ' The 64 holds only when the record type and transmission type strings together take 6
        ' characters: 58 fixed plus those two.
        strTransRecord = strTransRecord & "0064"
        strTransRecord = strTransRecord & "****TRANS"
        strTransRecord = strTransRecord & msRecordTypes(mintRecordTypeIND)
        ' CInt accepts digits only, so a value with a hyphen or letters raises the error below.
        ' Format restores leading zeros, and a nine-digit EIN fits an Integer.
        strTransRecord = strTransRecord & Format(CInt(mstrEFIN), "000000")
        strTransRecord = strTransRecord & Format(CInt(mstrEIN), "000000000")
        strTransRecord = strTransRecord & " "
        strTransRecord = strTransRecord & msTransTypes(mintTransType)
        strTransRecord = strTransRecord & "OCX 2005" & Space(12)
        strTransRecord = strTransRecord & Space(8) 'STATE
        strTransRecord = strTransRecord & "#"

        Create_Trans_Record = strTransRecord

        Exit Function

Err_Create:
        '****
        ' Error
        '****
        ' Raise message for print failure.

        RaiseMessage(CONST_ERROR_90005)
        Err.Raise(Err.Number, , Err.Description)

    End Function

#End Region

End Class
