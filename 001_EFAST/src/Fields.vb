Imports System.Collections.Specialized

<ComClass("FBB6BE5A-2008-4bb0-9E3C-C116EC35011D", "7E5EBEDD-2008-494f-A17D-BF3EE7C3A75F", "67AE4F7E-2008-49f9-A8B3-12D47C408D29")> _
Partial Public Class Fields
    Inherits NameObjectCollectionBase
    Implements IDisposable, IList

    ''' <summary>
    ''' Set by Add to the index of the field just added.
    ''' </summary>
    Private _intNewIndex As Integer
    Private _Parent As Object

    Public ReadOnly Property Parent() As Object
        Get
            Return _Parent
        End Get
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The parent is handed to every Field passed to Add, so fields can reach the Forms object that
    ''' holds them.
    ''' </summary>
    Public Sub New(ByVal parentObj As Object)

        'Initialises the Fields Collection and sets the parent
        'parentObj: Forms object that contains this collection

        _Parent = parentObj
    End Sub

    ''' <summary>
    ''' Drops the parent reference and every entry, so a disposed collection holds nothing and has
    ''' no parent.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        'Sets the reference to the parent object and the
        'Collection to nothing

        _Parent = Nothing
        MyBase.BaseClear()
    End Sub

    Public Sub Remove(ByVal key As String)

        'Removes the specified field from the field collection

        Call MyBase.BaseRemove(key)
    End Sub

    Public Sub Remove(ByVal index As Integer)
        ' An out-of-range index throws here, unlike the IList path, which ignores it.
        Call MyBase.BaseRemoveAt(index)
    End Sub

    Public Sub Clear()

        'Removes all items in the collection

        Call MyBase.BaseClear()
    End Sub

    ''' <summary>
    ''' Enumerates the values in stored order, not the keys, over an array taken at the time of the
    ''' call.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator

        'Get an enumerator to the Collection

        Return MyBase.BaseGetAllValues().GetEnumerator()
    End Function

    ''' <summary>
    ''' Also returns False when the key is present but its stored value is Nothing.
    ''' </summary>
    Public Function KeyExists(ByVal Key As String) As Boolean
        'Checks if a field with the key exists in the collection
        Return Not (MyBase.BaseGet(Key) Is Nothing)
    End Function

    ''' <summary>
    ''' While this is True the base class rejects add, set, remove and clear with
    ''' NotSupportedException.
    ''' </summary>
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
    ''' A null value skips both branches, so the function returns the Boolean default, False.
    ''' </summary>
    Public Function Contains(ByVal value As Object) As Boolean

        'Determine if a specific field value exists in the collection

        If Not (value Is Nothing) Then

            If (Me.IndexOf(value) <> -1) Then
                Return True
            Else
                Return False
            End If

        End If

    End Function

    ''' <summary>
    ''' Matches by reference, not by field content. The loop does not stop at a match, so the last
    ''' matching index wins. A null or non-Field value makes ISValidType throw, which the Catch
    ''' turns into -1.
    ''' </summary>
    Public Function IndexOf(ByVal value As Object) As Integer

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

    ''' <summary>
    ''' ISValidType throws rather than returning False, so a null or non-Field value raises an
    ''' exception here instead of returning a default.
    ''' </summary>
    Private Function IList_Add(ByVal value As Object) As Integer Implements IList.Add

        'Adds a field to the collection using the IList interface
        'and returns the value of the strongly typed Add

        If (ISValidType(value)) Then

            'Add the field to the collection
            IList_Add = Add(GetStrongType(value))

        End If

    End Function

    ''' <summary>
    ''' Exceptions from ISValidType are caught here, so a null or wrong-typed value gives False.
    ''' </summary>
    Private Function IList_Contains(ByVal value As Object) As Boolean Implements IList.Contains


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


        Try
            If (ISValidType(value)) Then
                IList_IndexOf = IndexOf(GetStrongType(value))
            End If
        Catch e As Exception
            'ignore exceptions
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' The getter returns Nothing for a bad index, because ItemByIndex traps that error.
    ''' </summary>
    Private Property IList_Item(ByVal index As Integer) As Object Implements IList.Item

        Get
            Return ItemByIndex(index)
        End Get

        Set(ByVal Value As Object)

            If (ISValidType(value)) Then
                ItemByIndex(index) = GetStrongType(value)
            End If

        End Set

    End Property

    Private Sub IList_Clear() Implements IList.Clear

        Clear()

    End Sub

    ''' <summary>
    ''' Add appends the field, with its parent and duplicate check, and the entries from index on
    ''' are then moved behind it, so the field ends up at index.
    ''' </summary>
    Private Sub IList_Insert(ByVal index As Integer, ByVal value As Object) Implements IList.Insert

        If (ISValidType(value)) Then
            Add(GetStrongType(value))
            For intMoved As Integer = index To MyBase.Count - 2
                Dim strKey As String = MyBase.BaseGetKey(index)
                Dim objMoved As Object = MyBase.BaseGet(index)
                MyBase.BaseRemoveAt(index)
                MyBase.BaseAdd(strKey, objMoved)
            Next
        End If

    End Sub

    Private ReadOnly Property IList_IsFixedSize() As Boolean Implements IList.IsFixedSize
        Get
            IList_IsFixedSize = Me.IsReadOnly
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
    ''' Out-of-range indexes are ignored silently instead of throwing.
    ''' </summary>
    Private Sub IList_RemoveAt(ByVal index As Integer) Implements IList.RemoveAt

        If index >= 0 AndAlso index < MyBase.Count Then
            MyBase.BaseRemoveAt(index)
        End If

    End Sub

    Public Property ItemByKey(ByVal Key As String) As Field
        Get
            'Get an item from the collection based on the Key

            Try
                ' A missing key gives Nothing from BaseGet and so Nothing here. The Catch covers
                ' only cast failures.
                ItemByKey = GetStrongType(MyBase.BaseGet(Key))
            Catch e As Exception
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim trace As New StackTrace(True)
                    Dim frame As StackFrame = trace.GetFrame(0)
                    TraceWrapper.TracePrintCom("ItemByKey unable to get strong type: " + e.Message, TraceLevel.Error, frame.GetMethod.Name)
                End If
                Return Nothing
            End Try

        End Get

        Set(ByVal Value As Field)
            'Set an item within the collection based on the Key
            Try
                ' BaseSet adds a new entry when the key is not present, so this setter can insert
                ' as well as replace.
                Call MyBase.BaseSet(Key, Value)
            Catch e As Exception
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim trace As New StackTrace(True)
                    Dim frame As StackFrame = trace.GetFrame(0)
                    TraceWrapper.TracePrintCom("The key " + Key + " is invalid in the current collection: " + e.Message, TraceLevel.Error, frame.GetMethod.Name)
                End If
                Throw New System.Exception("The key " + Key + " is invalid in the current collection!")
            End Try
        End Set
    End Property

    Public Property ItemByIndex(ByVal index As Integer) As Field
        'Retrieves a field based on an index

        Get
            'Get an item from the collection based on the index
            Try
                ' An out-of-range index throws inside BaseGet and is turned into Nothing.
                ItemByIndex = GetStrongType(MyBase.BaseGet(index))
            Catch e As Exception
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim trace As New StackTrace(True)
                    Dim frame As StackFrame = trace.GetFrame(0)
                    TraceWrapper.TracePrintCom("Unable to get strong type: " + e.Message, TraceLevel.Error, frame.GetMethod.Name)
                End If
                Return Nothing
            End Try

        End Get

        Set(ByVal Value As Field)
            'Set an item within the collection based on the index
            Try
                Call MyBase.BaseSet(index, Value)
            Catch e As Exception
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim trace As New StackTrace(True)
                    Dim frame As StackFrame = trace.GetFrame(0)
                    TraceWrapper.TracePrintCom("The index " + CStr(index) + " is invalid in the current collection: " + e.Message, TraceLevel.Error, frame.GetMethod.Name)
                End If
                ' The original exception type is replaced by a plain Exception, so callers cannot
                ' tell a read-only collection from a bad index.
                Throw New System.Exception("The index " + CStr(index) + " is invalid in the current collection!")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The parent is assigned before the duplicate check, so a field rejected as a duplicate still
    ''' has its Parent changed.
    ''' </summary>
    Public Function Add(ByVal value As Field) As Integer

        'Add a Field value to the collection
        value.Parent = Parent

        ' Keys must be unique. The first add of a key succeeds and a second add of the same key
        ' throws ArgumentException.
        If (MyBase.BaseGet(value.Key()) Is Nothing) Then
            MyBase.BaseAdd(value.Key, value)
            ' The entry was just appended, so its index is the last one.
            _intNewIndex = MyBase.Count - 1
            Add = _intNewIndex
        Else
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("The Key you are attempting to insert already exists in this collection.", TraceLevel.Error, frame.GetMethod.Name)
            End If
            Throw New System.ArgumentException("The Key you are attempting to insert already exists in this collection")
        End If

    End Function

    ''' <summary>
    ''' Never returns False: it either returns True or throws. Callers that test the result always
    ''' take the True branch.
    ''' </summary>
    Private Function ISValidType(ByVal value As Object) As Boolean

        'Check if the passed in value is a Field object.
        'If not throws a Type mismatch exception, else returns true

        If (value Is Nothing) Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("Value is nothing in ISValidType", TraceLevel.Error, frame.GetMethod.Name)
            End If
            Throw New ArgumentNullException("value", "Collection does not accept null members")

        ElseIf Not (TypeOf (value) Is Field) Then

            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("Type is not field in ISValidType", TraceLevel.Error, frame.GetMethod.Name)
            End If
            Throw New ArgumentException("Collection member must be of type Field", "value")

        End If

        ISValidType = True
    End Function

    ''' <summary>
    ''' This is an implicit late-bound conversion, so a non-Field value fails at this point with a
    ''' cast error.
    ''' </summary>
    Private Function GetStrongType(ByVal value As Object) As Field

        'Cast the object to the Field object
        GetStrongType = value
    End Function

    Public ReadOnly Property NewIndex() As Integer
        'Contains the value of the index of the newly created Field in the collection

        Get
            'Read only property*** can only be set internally

            Return _intNewIndex
        End Get
    End Property

    Public Overrides ReadOnly Property Count() As Integer
        Get
            Count = MyBase.Count
        End Get
    End Property

End Class
