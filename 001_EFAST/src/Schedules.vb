Imports System.Collections.Specialized

Partial Public Class Schedules
    Inherits NameObjectCollectionBase
    Implements IDisposable, IList

    Private _intNewIndex As Integer
    Private _Parent As Object

    Public ReadOnly Property Parent() As Object
        Get
            Return _Parent
        End Get
    End Property

    ''' <summary>
    ''' The parent is given to every Schedule passed to Add.
    ''' </summary>
    Public Sub New(ByVal parentObj As Object)

        'Initialises the Schedules Collection and sets the parent
        'parentObj: Forms object that contains this collection

        _Parent = parentObj
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose

        'Sets the reference to the parent object and the
        'Collection to nothing

        _Parent = Nothing
        Call MyBase.BaseClear()

    End Sub


    Public Sub Remove(ByVal key As String)

        'Removes the specified schedule from the schedule collection
        Call MyBase.BaseRemove(key)
    End Sub


    Public Sub Remove(ByVal index As Integer)

        'Removes the specified schedule from the schedule collection
        Call MyBase.BaseRemoveAt(index)
    End Sub

    Public Sub Clear()

        'Removes all items in the collection

        Call MyBase.BaseClear()
    End Sub


    ''' <summary>
    ''' Enumerates the values, not the keys, in the order they were added.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator

        'Get an enumerator to the Collection

        Return MyBase.BaseGetAllValues().GetEnumerator()
    End Function

    Public Function KeyExists(ByVal Key As String) As Boolean
        'Checks if a schedule with the key exists in the collection
        Return Not (MyBase.BaseGet(Key) Is Nothing)
    End Function

    Public Shadows Property IsReadOnly() As Boolean

        'Get whether or not this collection is read only
        Get
            Return MyBase.IsReadOnly
        End Get
        'Set flag indicating whether or not this collection is read only
        Set(ByVal Value As Boolean)
            MyBase.IsReadOnly = Value
        End Set

    End Property

    ''' <summary>
    ''' A null value returns the Boolean default, False.
    ''' </summary>
    Public Function Contains(ByVal value As Object) As Boolean
        'Checks if the schedule exists in the collection

        If Not (value Is Nothing) Then

            If (Me.IndexOf(value) <> -1) Then
                Contains = True
            Else
                Contains = False
            End If

        End If

    End Function


    ''' <summary>
    ''' Matches by reference. The last matching index is returned because the loop does not stop
    ''' early.
    ''' </summary>
    Public Function IndexOf(ByVal value As Object) As Integer
        'Returns the index of the schedule in the collection
        'based on its stored value.
        'In case of errors, -1 is returned

        Dim intIndex As Integer

        IndexOf = -1

        Try
            If (ISValidType(value)) Then

                For intIndex = 0 To MyBase.BaseGetAllValues().Length - 1

                    If (MyBase.BaseGetAllValues().GetValue(intIndex) Is value) Then
                        IndexOf = intIndex
                    End If

                Next
            End If

        Catch e As Exception
            ' ignore exceptions
            Return -1
        End Try

    End Function


    Private Function IList_Add(ByVal value As Object) As Integer Implements IList.Add
        'Adds a schedule to the collection using the IList interface
        'and returns the value of the strongly typed Add

        If (ISValidType(value)) Then

            'Add the schedule to the collection
            IList_Add = Add(GetStrongType(value))

        End If

    End Function

    Private Function IList_Contains(ByVal value As Object) As Boolean Implements IList.Contains
        'Returns true if the schedule exists in the collection, else false

        Try
            If (ISValidType(value)) Then
                IList_Contains = Contains(GetStrongType(value))
            End If
        Catch e As Exception
            'ignore exceptions
            IList_Contains = False
        End Try

    End Function

    Private Function IList_IndexOf(ByVal value As Object) As Integer Implements IList.IndexOf
        'Returns the index of the schedule in the collection
        'In case of errors, -1 is returned

        Try
            If (ISValidType(value)) Then
                IList_IndexOf = IndexOf(GetStrongType(value))
            End If
        Catch e As Exception
            'ignore exceptions
            Return -1
        End Try

    End Function

    Private Property IList_Item(ByVal index As Integer) As Object Implements IList.Item

        Get
            Return Item(index)
        End Get

        Set(ByVal Value As Object)

            If (ISValidType(value)) Then
                Item(index) = GetStrongType(value)
            End If

        End Set

    End Property

    Private Sub IList_Clear() Implements IList.Clear

        Clear()

    End Sub

    ''' <summary>
    ''' The index is ignored. The value is appended through Add, which numbers its occurrences.
    ''' </summary>
    Private Sub IList_Insert(ByVal index As Integer, ByVal value As Object) Implements IList.Insert

        If (ISValidType(value)) Then
            Add(GetStrongType(value))
        End If

    End Sub

    Private ReadOnly Property IList_IsFixedSize() As Boolean Implements IList.IsFixedSize
        Get
            IList_IsFixedSize = MyBase.BaseGetAllValues().IsFixedSize
        End Get
    End Property

    Private ReadOnly Property IList_IsReadOnly() As Boolean Implements IList.IsReadOnly
        Get
            IList_IsReadOnly = Me.IsReadOnly
        End Get
    End Property

    Private Sub IList_Remove(ByVal value As Object) Implements IList.Remove

        Dim intIndex As Integer
        If (ISValidType(value)) Then

            intIndex = IndexOf(value)
            If (intIndex <> -1) Then
                IList_RemoveAt(intIndex)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Out-of-range indexes are ignored silently, while Remove(index) throws.
    ''' </summary>
    Private Sub IList_RemoveAt(ByVal index As Integer) Implements IList.RemoveAt

        If index >= 0 AndAlso index < MyBase.Count Then
            MyBase.BaseRemoveAt(index)
        End If

    End Sub


    ''' <summary>
    ''' The schedule occurrence must be assigned before the page-occurrence lookup, because that
    ''' lookup filters on it. Both values come only from schedules already held, so adding in a
    ''' different order numbers pages differently.
    ''' </summary>
    Public Function Add(ByVal value As Schedule) As Integer
        'Adds a schedule to the collection, sets its parent and its
        'schedule and page occurrences, and returns the index of the
        'schedule object within the collection

        Dim schOcc As System.Int64
        Dim pageOcc As System.Int64
        Dim strKey As String

        value.Parent = Parent

        If (MyBase.BaseGet(value.Key()) Is Nothing) Then

            ' Page 1 opens a new occurrence. For example, if form 7 already has occurrences 1
            ' and 2, a new page 1 gets 3.
            If value.PageNumber = 1 Then 'this schedule occurrence is the last schedule occurrence that is being opened
                schOcc = GetMaxSchOccur(value.FormID) + 1
            Else
                'Get the sch occurrence of the last form occurrence with the same formID
                schOcc = GetMaxSchOccur(value.FormID)
                ' A later page with no earlier occurrence of its form starts at occurrence 1.
                If schOcc = 0 Then
                    schOcc = 1
                End If
            End If
            value.Schedule_Occurrence = schOcc
            'Get the page occurrence of the last schedule occurrence of the same page number for this form
            pageOcc = GetMaxPageOccur(value.FormID, schOcc, value.PageNumber) + 1
            value.Page_Occurrence = pageOcc
            ' The stored key is built from FormID, PageNumber and the two occurrences, which no
            ' held entry shares. For example, FormID 5, page 2, occurrences 1 and 3 give "5-2-1-3".
            strKey = value.FormID.ToString & "-" & value.PageNumber.ToString & "-" & schOcc.ToString & "-" & pageOcc.ToString

            'Add in the schedule occurence
            MyBase.BaseAdd(strKey, value)
            ' The entry was just appended, so its index is the last one.
            _intNewIndex = MyBase.Count - 1

            Return _intNewIndex
        Else
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("The Key you are attempting to insert already exists in this collection", TraceLevel.Error, frame.GetMethod.Name)
            End If
            Throw New System.ArgumentException("The Key you are attempting to insert already exists in this collection")


        End If


    End Function

    Default Public Property Item(ByVal index As Integer) As Schedule
        'Retrieves a schedule based on an index

        Get
            'Get an item from the collection based on the index
            Try
                ' An out-of-range index throws inside BaseGet and is returned as Nothing.
                Item = GetStrongType(MyBase.BaseGet(index))
            Catch e As Exception
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim trace As New StackTrace(True)
                    Dim frame As StackFrame = trace.GetFrame(0)
                    TraceWrapper.TracePrintCom("The Key you are attempting to insert already exists in this collection", TraceLevel.Error, frame.GetMethod.Name)
                End If
                Return Nothing
            End Try

        End Get

        Set(ByVal Value As Schedule)
            'Set an item within the collection based on the index
            Try
                Call MyBase.BaseSet(index, Value)
            Catch e As Exception
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim trace As New StackTrace(True)
                    Dim frame As StackFrame = trace.GetFrame(0)
                    TraceWrapper.TracePrintCom("The index " + CStr(index) + " is invalid in the current collection: " + e.Message, TraceLevel.Error, frame.GetMethod.Name)
                End If
                ' The original exception type is replaced by a plain Exception.
                Throw New System.Exception("The index " + CStr(index) + " is invalid in the current collection!")
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Never returns False: it returns True or throws.
    ''' </summary>
    Private Function ISValidType(ByVal value As Object) As Boolean
        'Checks the type of the object being passed.
        'If it is not valid, the relevant errors are traced and thrown,
        'else returns true

        If (value Is Nothing) Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("Value is nothing in ISValidType.", TraceLevel.Error, frame.GetMethod.Name)
            End If
            Throw New ArgumentNullException("value", "Collection does not accept null members")


        ElseIf Not (TypeOf (value) Is Schedule) Then

            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("Value is not type of schedule in ISValidType.", TraceLevel.Error, frame.GetMethod.Name)
            End If
            Throw New ArgumentException("Collection member must be of type Schedule", "value")

        End If
        Return True

    End Function

    Private Function GetStrongType(ByVal value As Object) As Schedule
        'Returns a casted Schedule object

        GetStrongType = value
    End Function

    Public ReadOnly Property NewIndex() As Integer
        'Contains the value of the index of the newly created Schedule in the collection

        Get
            Return _intNewIndex
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when no schedule with this FormID is held. Add relies on that value for the
    ''' first page 1, which gets 1, and for other pages, which map 0 to 1.
    ''' </summary>
    Private Function GetMaxSchOccur(ByVal intFormID As Integer) As Long

        'Get the max sch occurrence of a particular form

        Dim intMax As Long
        Dim intCount As Long

        intMax = 0
        For intCount = 0 To Me.Count - 1
            If Me.Item(intCount).FormID = intFormID Then
                If Me.Item(intCount).Schedule_Occurrence() > intMax Then
                    intMax = Me.Item(intCount).Schedule_Occurrence()
                End If
            End If
        Next intCount

        GetMaxSchOccur = intMax

    End Function

    ''' <summary>
    ''' Only entries with the same form, schedule occurrence and page number count. Returns 0
    ''' when none match, so the first such page gets page occurrence 1.
    ''' </summary>
    Private Function GetMaxPageOccur(ByVal intFormID As Integer, ByVal lngSchOccur As Long, ByVal lngPageNum As String) As Long
        Dim intMax As Long
        Dim intCount As Long

        intMax = 0
        For intCount = 0 To Me.Count - 1
            If Me.Item(intCount).FormID = intFormID And Me.Item(intCount).Schedule_Occurrence = lngSchOccur Then
                If Me.Item(intCount).PageNumber = lngPageNum Then
                    If Me.Item(intCount).Page_Occurrence() > intMax Then
                        intMax = Me.Item(intCount).Page_Occurrence()
                    End If
                End If
            End If
        Next intCount

        GetMaxPageOccur = intMax
    End Function
End Class
