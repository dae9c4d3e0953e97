''' <summary>
''' Holds the pages of a print job in order, as an ArrayList that accepts only Page objects, and
''' builds new pages after checking each page number against a range for its form. AddItem is the
''' main entry point. It validates the form ID and page number and reports bad input through the
''' parent print object's message and status events, returning Nothing. Otherwise it looks up a
''' template index in tblTemplates and appends a Page whose index and key are based on the current
''' count. The typed Item property, KeyExists and NewIndex let callers find pages by position, and
''' InsertPage places a prepared page at a given position. Dispose drops the parent reference and
''' empties the list.
''' </summary>
<ComClass(Pages.ClassId, Pages.InterfaceId, Pages.EventsId)> _
Public Class Pages
    Inherits ArrayList
    Implements System.IDisposable

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "8DAE5838-E4F6-4c6f-AF20-950AE7255C48"
    Public Const InterfaceId As String = "81607F97-3701-4a6d-A6C1-9AD2F577650F"
    Public Const EventsId As String = "045D2688-4791-4936-A35A-B9C5A0A58386"
#End Region

    ''' <summary>
    ''' Position of the page most recently appended by AddItem; InsertPage and other adds do not
    ''' update it.
    ''' </summary>
    Private _intNewIndex As Integer
    ''' <summary>
    ''' DataSet from the latest AddItem call; it is used there only for the tblTemplates lookup.
    ''' </summary>
    Private myEFAST_DS As DataSet

    Private myParent As EFASTPrint2005

#Region "Enums"

    ''' <summary>
    ''' The numeric values matter. AddItem converts them with CStr into the template lookup key and
    ''' passes them to Page as the form ID, while ToString gives the member name used in the page
    ''' key.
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
    Public ReadOnly Property Parent() As EFASTPrint2005
        Get
            Parent = myParent
        End Get
    End Property

    ''' <summary>
    ''' COM needs this parameterless constructor. AddItem reports through Parent, so a list that
    ''' will build pages needs the constructor that takes a parent.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal parentObj As EFASTPrint2005)
        myParent = parentObj
    End Sub

    Private Sub IDisposable_Dispose() Implements System.IDisposable.Dispose
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Only releases references held by the list; the Page objects themselves are not disposed, and
    ''' the list can be refilled afterwards.
    ''' </summary>
    Public Sub Dispose()
        myParent = Nothing
        Me.Clear()
    End Sub

    ''' <summary>
    ''' Removes the specified object from the collection.
    ''' </summary>
    ''' <param name="index">The position of the element in the collection.</param>
    Public Sub Remove(ByVal index As Int32)
        ' Removes by position. Later pages shift down, but their stored PageIndex and Key values
        ' are not renumbered.
        MyBase.RemoveAt(index)
    End Sub
    ''' <summary>
    ''' Returns TRUE if the specified object is a member of the collection; otherwise, returns FALSE.
    ''' </summary>
    ''' <param name="Key">A String holding the position of the element in the collection.</param>
    Public Function KeyExists(ByVal Key As String) As Boolean
        Dim index As Int32
        KeyExists = Int32.TryParse(Key, index) AndAlso index >= 0 AndAlso index < MyBase.Count AndAlso Not MyBase.Item(index) Is Nothing
    End Function

    ''' <summary>
    ''' ISValidType throws instead of returning False, so a null or non-Page value raises an
    ''' exception instead of being skipped.
    ''' </summary>
    Private Function _Add(ByVal value As Object) As Int32
        If ISValidType(value) Then
            Return Add(GetStrongType(value))
        End If
    End Function

    ''' <summary>
    ''' Any exception, including one from a null or wrongly typed argument, becomes False.
    ''' </summary>
    Private Function _Contains(ByVal value As Object) As Boolean
        Try
            If ISValidType(value) Then
                Return Contains(GetStrongType(value))
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Errors from the type check become -1, the same value IndexOf gives for an item it cannot
    ''' find.
    ''' </summary>
    Private Function _IndexOf(ByVal value As Object) As Int32
        Try
            If ISValidType(value) Then
                Return IndexOf(GetStrongType(value))
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Property _Item(ByVal index As Int32) As Object
        Get
            Return Item(index)
        End Get
        Set(ByVal value As Object)
            If ISValidType(value) Then
                Item(index) = GetStrongType(value)
            End If
        End Set
    End Property

    Private Sub _Clear()
        Clear()
    End Sub

    ''' <summary>
    ''' Inserts at index after the type check; ArrayList throws if index is beyond Count.
    ''' </summary>
    Private Sub _Insert(ByVal index As Int32, ByVal value As Object)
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

    Private Sub _Remove(ByVal value As Object)
        If ISValidType(value) Then
            ' IndexOf compares with Equals, so only the first matching entry is removed, and
            ' nothing happens when the page is absent.
            Dim index As Int32 = Me.IndexOf(value)
            If index <> -1 Then
                _RemoveAt(index)
            End If
        End If
    End Sub

    Private Sub _RemoveAt(ByVal index As Int32)
        MyBase.RemoveAt(index)
    End Sub

    ''' <summary>
    ''' Returns Nothing, without adding anything, when the form ID or page number is rejected;
    ''' otherwise it returns the newly appended page.
    ''' </summary>
    Public Function AddItem(ByVal FormID As FormTypes, ByVal PageNumber As Short, ByVal aEFAST_DS_ As DataSet) As Page
        Dim intTemplateIndex As Short
        Dim oRow As DataRow

        myEFAST_DS = aEFAST_DS_

        ' Allowed pages per form: 1-3 for Form5500, Form5500EZ, ScheduleC, D and E; 1-4 for A, G
        ' and H; 1-5 for B; 1-2 for I, SSA, T and SystemForms; only 1 for P and R. For example,
        ' ScheduleB page 6 fails the check. ScheduleF has no case, so it falls to Case Else like
        ' an unknown ID.
        Select Case FormID
            Case FormTypes.Form5500
                If PageNumber < 1 Or PageNumber > 3 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Form5500")
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Invalid page number in Form5500", Now.ToString, EFASTPrint2005.ePrintJobOutcome.InvalidpagenumberinForm5500)
                    Exit Function
                End If
            Case FormTypes.Form5500EZ
                If PageNumber < 1 Or PageNumber > 3 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Form5500EZ")
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Invalid page number in Form5500EZ", Now.ToString, EFASTPrint2005.ePrintJobOutcome.InvalidpagenumberinForm5500EZ)
                    Exit Function
                End If
            Case FormTypes.ScheduleA
                If PageNumber < 1 Or PageNumber > 4 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleA")
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Invalid page number in ScheduleA", Now.ToString, EFASTPrint2005.ePrintJobOutcome.InvalidpagenumberinScheduleA)
                    Exit Function
                End If
            Case FormTypes.ScheduleB
                If PageNumber < 1 Or PageNumber > 5 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleB")
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Invalid page number in ScheduleB", Now.ToString, EFASTPrint2005.ePrintJobOutcome.InvalidpagenumberinScheduleB)
                    Exit Function
                End If
            Case FormTypes.ScheduleC
                If PageNumber < 1 Or PageNumber > 3 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleC")
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Invalid page number in ScheduleC", Now.ToString, EFASTPrint2005.ePrintJobOutcome.InvalidpagenumberinScheduleC)
                    Exit Function
                End If
            Case FormTypes.ScheduleD
                If PageNumber < 1 Or PageNumber > 3 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleD")
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Invalid page number in ScheduleD", Now.ToString, EFASTPrint2005.ePrintJobOutcome.InvalidpagenumberinScheduleD)
                    Exit Function
                End If
            Case FormTypes.ScheduleE
                If PageNumber < 1 Or PageNumber > 3 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleE")
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Invalid page number in ScheduleE", Now.ToString, EFASTPrint2005.ePrintJobOutcome.InvalidpagenumberinScheduleE)
                    Exit Function
                End If
            Case FormTypes.ScheduleG
                If PageNumber < 1 Or PageNumber > 4 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleG")
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Invalid page number in ScheduleG", Now.ToString, EFASTPrint2005.ePrintJobOutcome.InvalidpagenumberinScheduleG)
                    Exit Function
                End If
            Case FormTypes.ScheduleH
                If PageNumber < 1 Or PageNumber > 4 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleH")
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Invalid page number in ScheduleH", Now.ToString, EFASTPrint2005.ePrintJobOutcome.InvalidpagenumberinScheduleH)
                    Exit Function
                End If
            Case FormTypes.ScheduleI
                If PageNumber < 1 Or PageNumber > 2 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleI")
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Invalid page number in ScheduleI", Now.ToString, EFASTPrint2005.ePrintJobOutcome.InvalidpagenumberinScheduleI)
                    Exit Function
                End If
            Case FormTypes.ScheduleP
                If PageNumber <> 1 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleP")
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Invalid page number in ScheduleP", Now.ToString, EFASTPrint2005.ePrintJobOutcome.InvalidpagenumberinScheduleP)
                    Exit Function
                End If
            Case FormTypes.ScheduleR
                If PageNumber <> 1 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleR")
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Invalid page number in ScheduleR", Now.ToString, EFASTPrint2005.ePrintJobOutcome.InvalidpagenumberinScheduleR)
                    Exit Function
                End If
            Case FormTypes.ScheduleSSA
                If PageNumber < 1 Or PageNumber > 2 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleSSA")
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Invalid page number in ScheduleSSA", Now.ToString, EFASTPrint2005.ePrintJobOutcome.InvalidpagenumberinScheduleSSA)
                    Exit Function
                End If
            Case FormTypes.ScheduleT
                If PageNumber < 1 Or PageNumber > 2 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleT")
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Invalid page number in ScheduleT", Now.ToString, EFASTPrint2005.ePrintJobOutcome.InvalidpagenumberinScheduleT)
                    Exit Function
                End If
            Case FormTypes.SystemForms
                If PageNumber < 1 Or PageNumber > 2 Then
                    Parent.RaiseMessage(10002, "Invalid page number in System Forms")
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Invalid page number in System Forms", Now.ToString, EFASTPrint2005.ePrintJobOutcome.InvalidpagenumberinSystemForms)
                    Exit Function
                End If
            Case Else
                Parent.RaiseMessage(10003, "Invalid form identification number")
                Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Invalid form identification number", Now.ToString, EFASTPrint2005.ePrintJobOutcome.Invalidformidentificationnumber)
                Exit Function
        End Select

        'lets get the tempatelateindex here incase we need it back when we create the page
        '   as part of the key
        oRow = myEFAST_DS.Tables("tblTemplates").Rows.Find("F" & CStr(FormID) & "P" & PageNumber.ToString)
        If Not oRow Is Nothing Then
            intTemplateIndex = CShort(oRow.Item("TemplateIndex"))
        End If

        ' Count is read before the Add, so it equals the new page's position. With three pages
        ' already present, the new page gets PageIndex 3 and Key "ScheduleA-2-3".
        Add(New Page(CType(FormID, Short), PageNumber, Parent, CType(Count, Short), FormID.ToString & "-" & PageNumber.ToString & "-" & Count, intTemplateIndex))
        _intNewIndex = (MyBase.Count - 1)
        ' Goes through the typed Item property, which casts the last entry back to Page.
        Return Item((Count - 1))

    End Function
    ''' <summary>
    ''' A positive index goes to _Insert. Index 0 inserts in front of existing pages, or appends to
    ''' an empty list. A negative index adds nothing. The function returns Nothing.
    ''' </summary>
    Friend Function InsertPage(ByVal NewPage As Page, ByVal AtIndex As Int32)
        If AtIndex > 0 Then
            _Insert(AtIndex, NewPage)
        ElseIf AtIndex = 0 And MyBase.Count > 0 Then
            _Insert(AtIndex, NewPage)
        ElseIf AtIndex = 0 And MyBase.Count = 0 Then
            Add(NewPage)
        End If
    End Function
    ''' <summary>
    ''' Reading an out-of-range position returns Nothing instead of throwing, for example Item(5)
    ''' with three pages. Writing to one throws an Exception that names the index.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Page
        Get
            Try
                Return GetStrongType(MyBase.Item(index))
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal value As Page)
            Try
                MyBase.Item(index) = value
            Catch ex As Exception
                Throw New Exception("The index " & index & " is invalid in the current collection!")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Either returns True or throws, so the callers' If checks only guard the True path. Null
    ''' gives ArgumentNullException, and any other non-Page value gives ArgumentException.
    ''' </summary>
    Private Function ISValidType(ByVal value As Object) As Boolean
        If value Is Nothing Then
            Throw New ArgumentNullException("value", "Collection does not accept null members")
        ElseIf Not TypeOf value Is Page Then
            Throw New ArgumentException("Collection member must be of type Page", "value")
        End If
        Return True
    End Function

    Private Function GetStrongType(ByVal value As Object) As Page
        Return CType(value, Page)
    End Function

    ''' <summary>
    ''' Set only by AddItem, so after Remove, InsertPage or Dispose it may no longer point at the
    ''' last page added.
    ''' </summary>
    ReadOnly Property NewIndex() As Int32
        Get
            Return _intNewIndex
        End Get
    End Property

    ''' <summary>
    ''' Overrides ArrayList.Count but returns the same base count; AddItem relies on it for the new
    ''' page's index and key.
    ''' </summary>
    Overrides ReadOnly Property Count() As Int32
        Get
            Count = MyBase.Count
        End Get
    End Property

End Class
