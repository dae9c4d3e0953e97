''' <summary>
''' Holds the ordered list of Page objects for a print job and builds them from a form type and a
''' page number. AddItem is the main entry point. It checks the page number against a fixed range
''' for each form type and reports any rejection to the parent EFASTPrint2008 through its message
''' and process-status events. It then looks up a template index in the data set's tblTemplates
''' table and appends a new Page. The data set from the most recent AddItem call is kept and reused
''' by ValidateFieldData, which walks the pages' fields and caches a fully successful pass.
''' ISValidType and GetStrongType back the private underscore wrappers around the base list, which
''' throw on null or non-Page values, and the Page-typed Item property.
''' </summary>
<ComClass(Pages.ClassId, Pages.InterfaceId, Pages.EventsId)> _
Public Class Pages
    Inherits System.Collections.ArrayList
    Implements System.IDisposable

#Region "ENUMERATIONS"
    ''' <summary>
    ''' Each value is even and is written into the template lookup key by AddItem as its number, so
    ''' Form5500 gives "F2..." and ScheduleMB gives "F50..."; changing a value changes which
    ''' tblTemplates rows are found. ScheduleF, Form_5500_Attachment and Form_5500_SF have no case
    ''' of their own in AddItem and end in its unknown-form branch.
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
        ScheduleMB = 50
        ScheduleSB = 52
        Form_5500_Attachment = 54
        Form_5500_SF = 56
    End Enum
#End Region

#Region "COM GUIDs"
    ''' <summary>
    ''' The ComClass attribute on the class reads these three constants as its COM class, interface
    ''' and event identities, so COM clients depend on them staying as they are.
    ''' </summary>
    Public Const ClassId As String = "8DAE5838-2008-4c6f-AF20-950AE7255C48"
    Public Const InterfaceId As String = "81607F97-2008-4a6d-A6C1-9AD2F577650F"
    Public Const EventsId As String = "045D2688-2008-4936-A35A-B9C5A0A58386"
#End Region

#Region "MEMBER VARIABLES"
    ''' <summary>
    ''' Position of the page appended by the most recent successful AddItem; InsertPage and removals
    ''' leave it untouched, so after those it may no longer point at that page.
    ''' </summary>
    Private _intNewIndex As Integer
    ''' <summary>
    ''' Replaced on every AddItem call before the form and page are checked, so even a rejected call
    ''' changes the data set that ValidateFieldData later reads; stays Nothing until the first
    ''' AddItem.
    ''' </summary>
    Private myEFAST_DS As DataSet
    ''' <summary>
    ''' Target of every error report in AddItem and the owner handed to each new Page; the
    ''' parameterless constructor leaves it Nothing, and Dispose clears it.
    ''' </summary>
    Private myParent As EFASTPrint2008
    ''' <summary>
    ''' Caches a completed successful pass of ValidateFieldData; nothing in this class sets it back
    ''' to False, so once it is True later calls skip the field checks.
    ''' </summary>
    Private myHasFieldDataBeenValidated As Boolean = False
#End Region

#Region "PROPERTIES"
    Public ReadOnly Property Parent() As EFASTPrint2008
        Get
            Parent = myParent
        End Get
    End Property
#End Region

#Region "CONSTRUCTORS"
    ''' <summary>
    ''' Leaves the parent unset, which ValidateFieldData treats as nothing to validate and answers
    ''' True.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal parentObj As EFASTPrint2008)
        myParent = parentObj
    End Sub
#End Region

#Region "DOCUMENTED METHODS"
    ''' <summary>
    ''' Only drops the parent reference and empties the list; the Page objects themselves are not
    ''' disposed here.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        myParent = Nothing
        Clear()
    End Sub

    ''' <summary>
    ''' Shadows hides every ArrayList.Remove overload by name, so through a Pages reference Remove
    ''' takes a position, and removal by page object goes through _Remove. An index outside 0 to
    ''' Count-1 makes ArrayList.RemoveAt throw ArgumentOutOfRangeException.
    ''' </summary>
    Public Shadows Sub Remove(ByVal index As Integer)
        MyBase.RemoveAt(index)
    End Sub

    ''' <summary>
    ''' Linear scan using VB string equality, so matching follows the file's Option Compare setting,
    ''' and an empty collection gives False. Keys built by AddItem look like "Form5500-1-0", so the
    ''' same form and page added twice still get distinct keys through the trailing count.
    ''' </summary>
    Public Function KeyExists(ByVal Key As String) As Boolean
        For Each aPage As Page In Me
            If aPage.Key = Key Then Return True
        Next
        Return False
    End Function
#End Region

#Region "COM RESTRICTED BASE COLLECTION IMPLEMENTATION"

    ''' <summary>
    ''' ISValidType throws rather than returning False, so a null or non-Page value escapes here as
    ''' an exception; when the check passes, the value is appended and its new position is the
    ''' result.
    ''' </summary>
    Private Function _Add(ByVal value As Object) As Integer
        If ISValidType(value) Then
            _Add = Add(GetStrongType(value))
        End If
    End Function

    ''' <summary>
    ''' A null or non-Page value makes ISValidType throw, and the Catch turns that into False
    ''' instead of letting it escape.
    ''' </summary>
    Private Function _Contains(ByVal value As Object) As Boolean
        Try
            If ISValidType(value) Then
                _Contains = Contains(GetStrongType(value))
                Exit Function
            End If
        Catch e As Exception
            _Contains = False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as _Contains: a rejected value is reported as -1, the same result
    ''' ArrayList.IndexOf gives when a Page is absent.
    ''' </summary>
    Private Function _IndexOf(ByVal value As Object) As Integer
        Try
            If ISValidType(value) Then
                _IndexOf = IndexOf(GetStrongType(value))
                Exit Function
            End If
        Catch e As Exception
            _IndexOf = -1
        End Try
    End Function

    ''' <summary>
    ''' The getter goes through the typed Item, so an out-of-range index yields Nothing rather than
    ''' an exception; the setter throws for a null or non-Page value before the typed setter runs.
    ''' </summary>
    Private Shadows Property _Item(ByVal index As Integer) As Object
        Get
            Return Item(index)
        End Get
        Set(ByVal Value As Object)
            If ISValidType(Value) Then
                Item(index) = GetStrongType(Value)
            End If
        End Set
    End Property

    Private Sub _Clear()
        Clear()
    End Sub

    ''' <summary>
    ''' Goes straight to ArrayList.Insert once the type check passes, so an index above Count throws
    ''' ArgumentOutOfRangeException from the base list.
    ''' </summary>
    Private Sub _Insert(ByVal index As Integer, ByVal value As Object)
        If ISValidType(value) Then
            MyBase.Insert(index, value)
        End If
    End Sub

    Private ReadOnly Property _IsFixedSize() As Boolean
        Get
            Return MyBase.IsFixedSize
        End Get
    End Property

    Private ReadOnly Property _IsReadOnly() As Boolean
        Get
            Return IsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' An absent page is ignored rather than reported, since IndexOf returns -1 and no removal
    ''' happens.
    ''' </summary>
    Private Sub _Remove(ByVal value As Object)
        If ISValidType(value) Then
            Dim index As Integer = IndexOf(value)
            If Not index = -1 Then _RemoveAt(index)
        End If
    End Sub

    Private Sub _RemoveAt(ByVal index As Integer)
        MyBase.RemoveAt(index)
    End Sub

    ''' <summary>
    ''' Returns the new Page, or Nothing when the form or page number is rejected; rejection raises
    ''' events on the parent instead of throwing. Example: with two pages already present,
    ''' AddItem(ScheduleA, 2, ds) looks up "F6P2" and appends a page keyed "ScheduleA-2-2" at
    ''' position 2.
    ''' </summary>
    Public Function AddItem(ByVal FormID As Pages.FormTypes, ByVal PageNumber As Short, ByVal aEFAST_DS_ As System.Data.DataSet) As Page
        Dim rowFound As DataRow

        ' A missing data set is only traced; execution continues, and the later tblTemplates
        ' lookup reads this same reference.
        If aEFAST_DS_ Is Nothing = True Then
            ' The stack frame is captured only when tracing at that level is on, since
            ' StackTrace(True) is costly; frame 0 is the running method, so its name is what gets
            ' logged. The same pattern repeats throughout the class.
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim st_ As New StackTrace(True)
                Dim sf_ As StackFrame = st_.GetFrame(0)
                Call TraceWrapper.TracePrintCom("The data set being passed to AddItem is nothing (null)", TraceLevel.Error, sf_.GetMethod.Name)
            End If

        End If

        ' Stored before any check, so ValidateFieldData works against whatever data set the last
        ' call passed, whether the call was accepted or not.
        myEFAST_DS = aEFAST_DS_
        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st_ As New StackTrace(True)
            Dim sf_ As StackFrame = st_.GetFrame(0)
            Call TraceWrapper.TracePrintCom("Set the data set in AddItem", TraceLevel.Verbose, sf_.GetMethod.Name)
        End If
        ' Each case allows pages 1 up to the page count of that form. For Form 5500, page 4 is
        ' rejected: it is reported to the parent with message 10002 and a form-specific outcome,
        ' traced, and the function exits returning Nothing without adding a page.
        Select Case FormID
            Case FormTypes.Form5500
                ' VB Or evaluates both sides, which changes nothing here because both are plain
                ' comparisons on a Short.
                If PageNumber < 1 Or PageNumber > 3 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Form 5500")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in Form 5500", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinForm5500)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for Form 5500 in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.Form5500EZ
                If PageNumber < 1 Or PageNumber > 3 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Form 5500 EZ")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in Form 5500 EZ", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinForm5500EZ)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for Form 5500 EZ in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleA
                If PageNumber < 1 Or PageNumber > 4 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Schedule A")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in Schedule A", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinScheduleA)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for Schedule A in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleB
                ' Schedule B is the only form here that allows five pages.
                If PageNumber < 1 Or PageNumber > 5 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Schedule B")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in Schedule B", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinScheduleB)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for Schedule B in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleC
                If PageNumber < 1 Or PageNumber > 3 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Schedule C")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in Schedule C", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinScheduleC)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for Schedule C in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleD
                If PageNumber < 1 Or PageNumber > 3 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Schedule D")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in Schedule D", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinScheduleD)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for Schedule D in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleE
                If PageNumber < 1 Or PageNumber > 3 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Schedule E")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in Schedule E", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinScheduleE)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for Schedule E in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleG
                If PageNumber < 1 Or PageNumber > 4 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Schedule G")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in Schedule G", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinScheduleG)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for Schedule G in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleH
                If PageNumber < 1 Or PageNumber > 4 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Schedule H")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in Schedule H", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinScheduleH)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for Schedule H in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleI
                If PageNumber < 1 Or PageNumber > 2 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Schedule I")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in Schedule I", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinScheduleI)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for Schedule I in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleP
                ' Schedules P and R accept only page 1.
                If PageNumber <> 1 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Schedule P")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in Schedule P", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinScheduleP)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for Schedule P in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleR
                If PageNumber <> 1 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Schedule R")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in Schedule R", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinScheduleR)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for Schedule R in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleSSA
                If PageNumber < 1 Or PageNumber > 2 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Schedule SSA")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in Schedule SSA", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinScheduleSSA)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for Schedule SSA in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If

            Case FormTypes.ScheduleT
                If PageNumber < 1 Or PageNumber > 2 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleT")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in Schedule T", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinScheduleT)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for Schedule T in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.SystemForms
                If PageNumber < 1 Or PageNumber > 2 Then
                    Parent.RaiseMessage(10002, "Invalid page number in System Forms")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in System Forms", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinSystemForms)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for System Forms in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleMB
                If PageNumber < 1 Or PageNumber > 4 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Schedule MB")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in Schedule MB", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinScheduleT)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for Schedule MB in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleSB
                If PageNumber < 1 Or PageNumber > 3 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Schedule SB")
                    Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid page number in Schedule SB", Now.ToString, EFASTPrint2008.ePrintJobOutcome.InvalidpagenumberinScheduleT)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st_ As New StackTrace(True)
                        Dim sf_ As StackFrame = st_.GetFrame(0)
                        Call TraceWrapper.TracePrintCom("Invalid page number for Schedule SB in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                    End If
                    Exit Function
                End If
            ' Reached by any FormTypes value without its own case and by numbers outside the
            ' enumeration; this path reports 10003 instead of 10002 and traces before raising the
            ' status event.
            Case Else
                Parent.RaiseMessage(10003, "Invalid form identification number")
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim st_ As New StackTrace(True)
                    Dim sf_ As StackFrame = st_.GetFrame(0)
                    Call TraceWrapper.TracePrintCom("Invalid form identification number in Pages.AddItem", TraceLevel.Error, sf_.GetMethod.Name)
                End If
                Parent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, "Invalid form identification number", Now.ToString, EFASTPrint2008.ePrintJobOutcome.Invalidformidentificationnumber)
                Exit Function
        End Select

        ' checking for the form ID txt value in the DB.
        Dim form_Page As Object
        ' CType of an enumeration to String gives its numeric value, not its name, so Form5500
        ' page 1 becomes "F2P1" and Schedule SB page 3 becomes "F52P3".
        form_Page = "F" & CType(FormID, String) + "P" + PageNumber.ToString
        ' DataRowCollection.Find needs tblTemplates to have a primary key and throws
        ' MissingPrimaryKeyException without one; with a key, it returns Nothing when no row
        ' matches.
        rowFound = myEFAST_DS.Tables("tblTemplates").Rows.Find(form_Page)
        ' Stays at the Short default of 0 when no template row is found, so the page is still
        ' added, with template index 0.
        Dim templateID As Short
        If rowFound Is Nothing = False Then
            ' The column value is converted implicitly to Short; a value outside the Short range
            ' would throw OverflowException here.
            templateID = rowFound.Item("TemplateIndex")
        Else
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim st_ As New StackTrace(True)
                Dim sf_ As StackFrame = st_.GetFrame(0)
                Call TraceWrapper.TracePrintCom("Did not find row in data set tables", TraceLevel.Verbose, sf_.GetMethod.Name)
            End If
        End If

        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st_ As New StackTrace(True)
            Dim sf_ As StackFrame = st_.GetFrame(0)
            Call TraceWrapper.TracePrintCom("About to add page", TraceLevel.Verbose, sf_.GetMethod.Name)
        End If
        ' Count is read before Add, so the page receives its own future position, and
        ' FormID.ToString gives the enumeration name; with no pages present, ScheduleH page 3 is
        ' keyed "ScheduleH-3-0". The page goes to the base list without the ISValidType check.
        Add(New Page(FormID, PageNumber, Parent, Count, FormID.ToString + "-" + PageNumber.ToString + "-" + CStr(Count), templateID))
        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st_ As New StackTrace(True)
            Dim sf_ As StackFrame = st_.GetFrame(0)
            Call TraceWrapper.TracePrintCom("Successfully added page", TraceLevel.Verbose, sf_.GetMethod.Name)
        End If
        ' Equals the index passed to the Page above, since exactly one item was appended.
        _intNewIndex = MyBase.Count - 1
        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st_ As New StackTrace(True)
            Dim sf_ As StackFrame = st_.GetFrame(0)
            Call TraceWrapper.TracePrintCom("Set the page index", TraceLevel.Verbose, sf_.GetMethod.Name)
        End If
        ' Goes through the typed Item getter, so the caller receives a Page rather than an Object.
        Return Item(Count - 1)
    End Function

    ''' <summary>
    ''' A positive index inserts at that position, and a zero index inserts at the front or appends
    ''' when the list is empty; a negative index adds nothing. NewIndex is not updated on this path.
    ''' </summary>
    Friend Function InsertPage( _
                            ByVal NewPage As Page, _
                            ByVal AtIndex As Integer) As Object
        If AtIndex > 0 Then
            _Insert(AtIndex, NewPage)
        ElseIf AtIndex = 0 And Me.Count > 0 Then
            _Insert(AtIndex, NewPage)
        ElseIf AtIndex = 0 And Me.Count = 0 Then
            Add(NewPage)
        End If
    End Function

#End Region

#Region "BASE COLLECTION METHODS WITH TYPE SAFETY"
    ''' <summary>
    ''' Shadows replaces ArrayList's Object-typed indexer with a Page-typed default property. The
    ''' getter swallows every exception, so a bad index or a non-Page element gives Nothing; the
    ''' setter does no type check and rethrows any failure as a plain Exception naming the index.
    ''' </summary>
    Default Public Shadows Property Item(ByVal index As Integer) As Page
        Get
            Try
                Return GetStrongType(MyBase.Item(index))
            Catch e As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Page)
            Try
                MyBase.Item(index) = Value
            Catch e As Exception
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim st_ As New StackTrace(True)
                    Dim sf_ As StackFrame = st_.GetFrame(0)
                    Call TraceWrapper.TracePrintCom("The index is invalid in the current collection.", TraceLevel.Error, sf_.GetMethod.Name)
                End If
                Throw New Exception("The index " & index & " is invalid in the current collection!")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Never returns False: null raises ArgumentNullException and any non-Page value raises
    ''' ArgumentException, each logged first when error tracing is on, so callers' If checks only
    ''' decide whether execution got past a throw.
    ''' </summary>
    Private Function ISValidType(ByVal value As Object) As Boolean
        If value Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim st_ As New StackTrace(True)
                Dim sf_ As StackFrame = st_.GetFrame(0)
                Call TraceWrapper.TracePrintCom("Value is nothing in ISValidType.", TraceLevel.Error, sf_.GetMethod.Name)
            End If
            Throw New ArgumentNullException("value", "Collection does not accept null members")
        End If

        If TypeOf value IsNot Page Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim st_ As New StackTrace(True)
                Dim sf_ As StackFrame = st_.GetFrame(0)
                Call TraceWrapper.TracePrintCom("Type of value is not page.", TraceLevel.Error, sf_.GetMethod.Name)
            End If
            Throw New ArgumentException("Collection member must be of type Page", "value")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Relies on implicit narrowing from Object to Page; a value that is not a Page raises
    ''' InvalidCastException, which the typed Item getter catches.
    ''' </summary>
    Private Function GetStrongType(ByVal value As Object) As Page
        Return value
    End Function
#End Region

#Region "CALCULATED FIELD METHODS AND PROPERTIES"
    ''' <summary>
    ''' Meaningful only after a successful AddItem; before any such call it is 0, which names a real
    ''' position only once a page exists.
    ''' </summary>
    Public ReadOnly Property NewIndex() As Integer
        Get
            NewIndex = _intNewIndex
        End Get
    End Property

    ''' <summary>
    ''' Overridden only to pass through the base count; AddItem relies on it to number new pages.
    ''' </summary>
    Public Overrides ReadOnly Property Count() As Integer
        Get
            Count = MyBase.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns True without checking when there is no data set or parent, when an earlier pass
    ''' succeeded, or when a page or field is Nothing, and returns False at the first field whose
    ''' IsFieldDataValid is False. Only a full pass with every field valid sets the cache flag, so
    ''' after a False or early True result the next call checks again.
    ''' </summary>
    Friend Function ValidateFieldData() As Boolean
        If myEFAST_DS Is Nothing Then Return True
        If myParent Is Nothing Then Return True
        If myHasFieldDataBeenValidated = True Then Return True
        Dim fieldInPage As Field
        Dim currentPage As Page
        Dim i As Integer
        For i = 0 To MyBase.Count - 1
            Try
                ' Read through MyBase to get the raw element; an element that cannot be assigned
                ' to Page throws, and the Catch treats that as a pass.
                currentPage = MyBase.Item(i)
                If currentPage Is Nothing Then
                    Return True
                End If
            Catch ex As Exception
                Return True
            End Try

            ' Fields takes the stored data set, so the fields checked come from the data set of
            ' the latest AddItem call.
            For Each fieldInPage In currentPage.Fields(myEFAST_DS)
                If fieldInPage Is Nothing = True Then Return True
                If fieldInPage.IsFieldDataValid() = False Then Return False
            Next
        Next
        ' Reached only after every page and field was checked without a failure.
        myHasFieldDataBeenValidated = True
        Return True
    End Function


#End Region

End Class
