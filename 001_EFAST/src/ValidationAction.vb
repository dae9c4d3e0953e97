' Holds one validation action parsed from a name, description and level string, along with the
' DataRow it came from. The constructor maps these strings to enum values through the shared
' lookup arrays, which are indexed by enum value, so each array's order must follow its enum.
' ValidateDataField branches on the action name, and only PYB_PYE runs a check. Its results come
' back through the ByRef message, failure flag and outcome arguments, and the method returns the
' action itself. The read-only properties expose the parsed values and read Format and FieldSeq
' from the row.
Option Strict On
Option Explicit On

Friend Class ValidationAction
#Region "Enumerations"
    'these must match the DB stored values exactly
    Public Enum ActionName
        Unknown = 0
        PYB_PYE = 1
        DisplayFormat = 2
    End Enum 'ActionName
    'these need not match the DB stored values exactly (leaving as follows) but they must support the proper processing of the user specified action
    Enum ActionDescription
        X = 0
        e0PP = 1
        e0P_PPPPPP = 2
    End Enum 'ActionDescription
    'these need not match the DB stored values exactly (leaving as follows) but they must support the proper processing of the user specified action
    Public Enum ActionLevel
        Unknown = 0
        Caution = 1
        Warning = 2
        AnError = 3
    End Enum 'ActionLevel
    'these must match the DB stored values exactly
    Public Enum DateFormat
        Unknown = 0
        YYYYMMDD = 1
        MM = 2
        DD = 3
        YYYY = 4
    End Enum 'DateFormat

#End Region


#Region "Constants and Shared, read-only variables"

    Const InvalidEFXParamCount As String = "Invalid number of parameters on EFX Line"
    Private Shared dateFormats As String() = {"YYYYMMDD", "MM", "DD", "YYYY"}

    Private Shared validationActionDescriptions As String() = {"X", "0##", "0#-#######"}
    Private Shared validationActionLevels As String() = {"Unknown", "Caution", "Warning", "Error"}
    Private Shared validationActionNames As String() = {"Unknown", "PYB_PYE", "DisplayFormat"}

#End Region

#Region "ReadOnly Properties"
    Public ReadOnly Property TheName() As ActionName
        Get
            Return myName
        End Get
    End Property
    Public ReadOnly Property TheActionLevel() As ActionLevel
        Get
            Return myActionLevel
        End Get
    End Property
    Public ReadOnly Property TheDescription() As ActionDescription
        Get
            Return myActionDescription
        End Get
    End Property
    Public ReadOnly Property TheDataRow() As DataRow
        Get
            Return myDataRow
        End Get
    End Property
    Public ReadOnly Property ThePYB_PYEFormat() As String
        Get
        End Get
    End Property
    ''' <summary>
    ''' The row's Format text must equal one of the dateFormats entries; any other text, and a
    ''' missing or non-convertible column, gives Unknown.
    ''' </summary>
    Public ReadOnly Property TheDateFormat() As DateFormat
        Get
            Dim s As String
            Try
                s = CStr(myDataRow("Format"))
                Select Case s
                    Case dateFormats(0)
                        Return DateFormat.YYYYMMDD
                    Case dateFormats(1)
                        Return DateFormat.MM
                    Case dateFormats(2)
                        Return DateFormat.DD
                    Case dateFormats(3)
                        Return DateFormat.YYYY
                    Case Else
                        Return DateFormat.Unknown
                End Select
            Catch ex As Exception
                Return DateFormat.Unknown
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Gives -1 when FieldSeq is missing or can't be converted to an Integer.
    ''' </summary>
    Public ReadOnly Property TheFieldSeq() As Integer
        Get
            Try
                Return CInt(myDataRow("FieldSeq"))
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property

#End Region

#Region "Properties"
#End Region

#Region "Public Methods"
    Public Sub New(ByVal aName As String, _
    ByVal aDescription As String, _
    ByVal aLevel As String, _
    ByVal aDataRow As DataRow)
        myDataRow = aDataRow
        SetTheValidationActionNameDescription(aName, aDescription)
        SetTheActionLevel(aLevel)
    End Sub
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' An empty or Nothing name leaves myActionDescription at its default of X. The description is
    ''' checked only for DisplayFormat, so ("DisplayFormat", "0##") gives e0PP while
    ''' ("DisplayFormat", "99") gives X.
    ''' </summary>
    Private Sub SetTheValidationActionNameDescription(ByVal aName As String, ByVal aDescription As String)
        If aName Is Nothing OrElse aName.Length = 0 Then
            myName = ActionName.Unknown
        Else
            If aDescription Is Nothing Then
                aDescription = ""
            End If
            Select Case aName
                Case validationActionNames(ActionName.Unknown)
                    myName = ActionName.Unknown
                    myActionDescription = ActionDescription.X

                Case validationActionNames(ActionName.PYB_PYE)
                    myName = ActionName.PYB_PYE
                    myActionDescription = ActionDescription.X

                Case validationActionNames(ActionName.DisplayFormat)
                    myName = ActionName.DisplayFormat
                    Select Case aDescription
                        Case validationActionDescriptions(1)
                            myActionDescription = ActionDescription.e0PP
                        Case validationActionDescriptions(2)
                            myActionDescription = ActionDescription.e0P_PPPPPP
                        Case Else
                            myActionDescription = ActionDescription.X
                    End Select
                Case Else
                    myName = ActionName.Unknown
                    myActionDescription = ActionDescription.X
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Matching is by exact text, and anything other than "Error", "Warning" or "Caution" ends up
    ''' as Unknown.
    ''' </summary>
    Private Sub SetTheActionLevel(ByVal aLevel As String)
        If aLevel Is Nothing OrElse aLevel.Length = 0 Then
            myActionLevel = ActionLevel.Unknown
        End If
        Select Case aLevel
            Case validationActionLevels(ActionLevel.AnError)
                myActionLevel = ActionLevel.AnError
            Case validationActionLevels(ActionLevel.Warning)
                myActionLevel = ActionLevel.Warning
            Case validationActionLevels(ActionLevel.Caution)
                myActionLevel = ActionLevel.Caution
            Case validationActionLevels(ActionLevel.Unknown)
                myActionLevel = ActionLevel.Unknown
            Case Else
                myActionLevel = ActionLevel.Unknown
        End Select
    End Sub

    Public Function ValidateDataField( _
    ByVal sPYB_PYE As String, _
    ByRef sMessage As String, _
    ByRef didValidationFail As Boolean, _
    ByRef anOutcome As EFASTPrint2008.ePrintJobOutcome) _
     As ValidationAction

        ' The flag starts as True, so only the branches that explicitly clear it report success.
        didValidationFail = True
        If sMessage Is Nothing Then sMessage = ""

        Select Case myName
            Case ActionName.Unknown
                didValidationFail = False
            Case ActionName.PYB_PYE
                ' ValidatePYB_PYE signals failure through didValidationFail, sMessage and
                ' anOutcome rather than through its return value.
                If Not ValidatePYB_PYE(sPYB_PYE, sMessage, didValidationFail, anOutcome) Then
                    Return Nothing
                End If
            Case Else
                didValidationFail = False
        End Select

        ' Returning the action lets the caller read its level and source row alongside the result.
        Return Me

    End Function

    ''' <summary>
    ''' Every path returns True. For example, " 20080115 " trims to "20080115", its year 2008 is at
    ''' least 1800 and the date parses, so the flag is cleared; "17991231" instead sets the year
    ''' message and leaves the flag True.
    ''' </summary>
    Private Function ValidatePYB_PYE( _
         ByVal sPYB_PYE As String, _
         ByRef sMessage As String, _
         ByRef didValidationFail As Boolean, _
         ByRef anOutcome As EFASTPrint2008.ePrintJobOutcome _
    ) As Boolean
        Dim aDateFormat As DateFormat = TheDateFormat
        aDateFormat = DateFormat.YYYYMMDD
        Dim aYear As Integer

        '   If the PYB/PYE field is missing, then we allow that.
        '   Other Validations test for mandatory PYB/PYE.
        '   If the PYB/PYE is not missing, then we test for it to
        '   be a valid Date.
        If sPYB_PYE IsNot Nothing Then
            sPYB_PYE = Trim(sPYB_PYE)
        End If
        ' An absent or blank value counts as passing here.
        If sPYB_PYE Is Nothing OrElse sPYB_PYE.Length = 0 Then
            didValidationFail = False
            Return True
        End If

        ' The length is checked before Substring(0, 4), so shorter strings never reach that call;
        ' "2008-1-1" passes this check and fails later at TryParseExact.
        If sPYB_PYE.Length <> 8 Then
            sMessage = "Validated dates must be eight characters in length if they are present"
            ' Every failure in this method reports the same InvalidPYB_PYEYear outcome, and only
            ' sMessage tells the failures apart.
            anOutcome = EFASTPrint2008.ePrintJobOutcome.InvalidPYB_PYEYear
            didValidationFail = True
            Return True
        End If

        Dim sYear As String = sPYB_PYE.Substring(0, 4)
        Try
            aYear = Integer.Parse(sYear)
            If aYear < 1800 Then

                '   We would like to be able to say the year is negative, but
                '   if the year has unparsable characters like "19X5", then
                '   the Integer.Parse fails with an not-an-integer exception,
                '   instead of returning the parsed value in aYear.
                '   Example, "-1957" parses to an integer, but so does "19X5".
                sMessage = "Validated dates must indicate a year greater than or equal to 1800"
                anOutcome = EFASTPrint2008.ePrintJobOutcome.InvalidPYB_PYEYear
                Return True
            ElseIf Not Date.TryParseExact(sPYB_PYE, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Nothing) Then
                ' The month and day must make a real date, so "20081301" fails.
                sMessage = "Validated dates must be valid dates in the form YYYYMMDD"
                anOutcome = EFASTPrint2008.ePrintJobOutcome.InvalidPYB_PYEYear
                Return True
            Else
                didValidationFail = False
                Return True
            End If
        Catch ex As Exception
            ' Unparsable year text such as "19X5" ends here, and didValidationFail stays True.
            sMessage = "Validated dates must begin with a numeric year"
            anOutcome = EFASTPrint2008.ePrintJobOutcome.InvalidPYB_PYEYear
            Return True
        End Try

    End Function

#End Region

#Region "PrivateMembers"
    ''' <summary>
    ''' Set only through the constructor's helper methods; the default Unknown and X values apply
    ''' when nothing is assigned.
    ''' </summary>
    Dim myName As ActionName
    Dim myActionLevel As ActionLevel
    Dim myActionDescription As ActionDescription
    Private myDataRow As DataRow
#End Region

End Class
