<ComClass(Fields.ClassId, Fields.InterfaceId, Fields.EventsId)> _
Partial Public Class Fields
    Inherits System.Collections.Specialized.NameObjectCollectionBase
    Implements IDisposable
    Implements System.Collections.IList

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs are the COM identity of the collection; changing them breaks clients already
    ''' registered against them.
    ''' </summary>
    Public Const ClassId As String = "FBB6BE5A-74EB-4bb0-9E3C-C116EC35011D"
    Public Const InterfaceId As String = "7E5EBEDD-E48A-494f-A17D-BF3EE7C3A75F"
    Public Const EventsId As String = "67AE4F7E-F0FD-49f9-A8B3-12D47C408D29"
#End Region

    ' local variable to hold the AutoIncrement Seed
    Private _intNewIndex As Integer

    ' local parent object variable
    Private _Parent As Object

    ' public  constructor (in case you want to make this class directly creatable)
    Public Sub New()
        MyBase.new()
    End Sub

    Public ReadOnly Property Parent() As Object
        Get
            Return _Parent
        End Get
    End Property

    ' public construct. Stores a reference to the actual parent object (in case you need to do any validation)
    Public Sub New(ByVal parentObj As Object)
        MyBase.new()
        _Parent = parentObj
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' clean up
        Me._Parent = Nothing
        ' Drops the parent reference and removes every entry.
        MyBase.BaseClear()
    End Sub

    Public Sub Remove(ByVal key As String)
        MyBase.BaseRemove((key))
    End Sub

    Public Sub Remove(ByVal index As Integer)
        MyBase.BaseRemoveAt(index)
    End Sub

    Public Sub Clear()
        MyBase.BaseClear()
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return MyBase.BaseGetAllValues.GetEnumerator
    End Function

    ' a way to expose existence of keys (only way to check)
    Public Function KeyExists(ByVal Key As String) As Boolean
        ' A key stored with a Nothing value also reads as absent.
        Return Not (MyBase.BaseGet(Key) Is Nothing)
    End Function

    Public Property IsReadOnly() As Boolean
        Get
            Return MyBase.IsReadOnly
        End Get
        Set(ByVal Value As Boolean)
            ' When True, the base add, remove and set operations throw NotSupportedException.
            MyBase.IsReadOnly = Value
        End Set
    End Property


    Public Function Contains(ByVal value As Object) As Boolean
        ' Nothing is answered False here, before IndexOf is reached.
        Return (Not value Is Nothing AndAlso (Me.IndexOf(value) <> -1))
    End Function


    ' Look for value by type-naive iteration. Non-trivial size collections could impose performance penalty
    Public Function IndexOf(ByVal value As Object) As Integer
        Dim intIndex As New Int32
        intIndex = -1
        Try
            ' Matching is by reference (Is), so a distinct Field with equal contents is not found.
            ' A null or non-Field argument makes ISValidType throw, and the Catch turns that into
            ' -1.
            If Me.ISValidType(value) Then
                Dim j As Integer
                For j = 0 To Me.BaseGetAllValues.Length - 1
                    If Me.BaseGetAllValues.GetValue(j) Is value Then
                        intIndex = j
                    End If
                Next
            End If
        Catch ex As Exception
            intIndex = -1
        End Try
        Return intIndex
    End Function

    Private Function IList_Add(ByVal value As Object) As Integer Implements IList.Add
        If Me.ISValidType(value) Then
            Return Me.Add(Me.GetStrongType(value))
        End If
    End Function

    ' implement IList Contains for completeness
    ' protected so it's not public and you it's only exposed via the interface
    Private Function IList_Contains(ByVal value As Object) As Boolean Implements IList.Contains
        Try
            If Me.ISValidType(value) Then
                Return Me.Contains(Me.GetStrongType(value))
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function IList_IndexOf(ByVal value As Object) As Integer Implements IList.IndexOf
        Try
            If Me.ISValidType(value) Then
                Return Me.IndexOf(Me.GetStrongType(value))
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function


    ' implement the key as object for binding purposes
    ' protected so it's not public and you it's only exposed via the interface
    Private Property IList_Item(ByVal index As Integer) As Object Implements IList.Item
        Get
            Return Me.ItemByIndex(index)
        End Get
        Set(ByVal Value As Object)
            If Me.ISValidType(Value) Then
                Me.ItemByIndex(index) = Me.GetStrongType(Value)
            End If
        End Set
    End Property

    Private Sub IList_Clear() Implements IList.Clear
        Me.Clear()
    End Sub

    Private Sub IList_Insert(ByVal index As Integer, ByVal value As Object) Implements IList.Insert
        If Me.ISValidType(value) Then
            Me.Add(Me.GetStrongType(value))
            ' Add appends; moving each field from index to the end, in turn, brings the new one
            ' to index.
            For i As Integer = index To Me.Count - 2
                Dim key As String = Me.BaseGetKey(index), item As Object = Me.BaseGet(index)
                Me.BaseRemoveAt(index)
                Me.BaseAdd(key, item)
            Next
            _intNewIndex = Me.IndexOf(value)
        End If
    End Sub

    Private ReadOnly Property IList_IsFixedSize() As Boolean Implements IList.IsFixedSize
        Get
            Return Me.BaseGetAllValues.IsFixedSize
        End Get
    End Property

    Private ReadOnly Property IList_IsReadOnly() As Boolean Implements IList.IsReadOnly
        Get
            Return Me.IsReadOnly
        End Get
    End Property

    Private Sub IList_Remove(ByVal value As Object) Implements IList.Remove
        If Me.ISValidType(value) Then
            Dim index As Integer
            index = Me.IndexOf(value)
            If index <> -1 Then
                _RemoveAt(index)
            End If
            Return
        End If
    End Sub

    Private Sub IList_RemoveAt(ByVal index As Integer) Implements IList.RemoveAt
        Me.BaseRemoveAt(index)
    End Sub

    Private Sub _RemoveAt(ByVal index As Integer)
        Me.BaseRemoveAt(index)
    End Sub

    Default Public _
    Property ItemByKey(ByVal key As String) _
        As Field
        Get
            Try
                ' A missing key yields Nothing. Any other failure is also returned as Nothing
                ' instead of being thrown.
                ItemByKey = Me.GetStrongType(Me.BaseGet(key))
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Field)
            Try
                ' BaseSet adds a new entry when the key is absent, so this setter also inserts. A
                ' read-only collection makes it throw, and that is reported as an invalid key.
                Me.BaseSet(key, Value)
            Catch ex As Exception
                Throw New Exception("The key " & key & " is invalid in the current collection!")
            End Try
        End Set
    End Property

    Public _
    Property ItemByIndex(ByVal index As Integer) _
        As Field
        Get
            Try
                ' An index outside 0 to Count - 1 returns Nothing rather than throwing.
                ItemByIndex = Me.GetStrongType(Me.BaseGet(index))
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Field)
            Try
                Me.BaseSet(index, Value)
            Catch ex As Exception
                Throw New Exception("The index " & index & " is invalid in the current collection!")
            End Try
        End Set
    End Property

    ' add the object to the list. Generate an invalid argument exception is the object's Key is invalid 
    Public Function Add(ByVal value As Field) As Integer
        ' The parent is set before the duplicate check, so a rejected field still carries it. It
        ' must be a Page, because Field.Value casts it to one to report problems.
        value.Parent = Me.Parent
        ' Keys stay unique only through this method. A Field's Key is its FieldName.
        If Me.BaseGet(value.Key) Is Nothing Then
            Me.BaseAdd(value.Key, value)
            ' NewIndex holds the position of the field just added, which is the last position.
            _intNewIndex = Me.Count - 1
            Return _intNewIndex
        Else
            Throw New ArgumentException("The Key you are attempting to insert already exists in this collection")
        End If
    End Function

    'Ensure Arguments passed in are the right type of object
    Private Function ISValidType(ByVal value As Object) As Boolean
        If value Is Nothing Then
            ' Invalid input throws instead of returning False, so the callers' If checks only ever
            ' see True.
            Throw New ArgumentNullException("value", "Collection does not accept null members")
        ElseIf Not TypeOf (value) Is Field Then
            Throw New ArgumentException("Collection member must be of type Field", "value")
        Else
            Return True
        End If
    End Function

  ' Returns the strongly typed value.
    Private Function GetStrongType(ByVal value As Object) As Field
        GetStrongType = CType(value, Field)
    End Function

    Public ReadOnly Property NewIndex() As Integer
        Get
            Return _intNewIndex
        End Get
    End Property

    Public ReadOnly Overrides Property Count() As Integer
        Get
            Return MyBase.Count
        End Get
    End Property

End Class
