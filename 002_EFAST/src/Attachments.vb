' Keeps attachments in a keyed collection built on NameObjectCollectionBase and exposes it both
' through strongly typed members and through IList for COM and late-bound callers. The IList
' members check their argument with ISValidType, cast it with GetStrongType and hand off to the
' typed Add, Contains, IndexOf, Item or _RemoveAt. Entries are addressed by position, and keys are
' generated in Add and carried along when Insert reorders entries. The parent object given to the
' constructor is copied onto each attachment as it is added or assigned by index.
<ComClass("E3CED786-CB06-4313-AE68-8436F2BD1CB4", "6912E66C-C835-4585-BCE0-04C41EC8DB0C", "54A35432-5CA4-4d40-85E2-82187BC2C23C")> Partial Public Class Attachments
    Inherits Specialized.NameObjectCollectionBase
    Implements IDisposable
    Implements IList

    Public Const ClassId As String = "E3CED786-CB06-4313-AE68-8436F2BD1CB4"
    Public Const InterfaceId As String = "6912E66C-C835-4585-BCE0-04C41EC8DB0C"
    Public Const EventsId As String = "54A35432-5CA4-4d40-85E2-82187BC2C23C"

    Private _Parent As Object

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal parentObj As Object)
        MyBase.New()
        _Parent = parentObj
    End Sub
    ''' <summary>
    ''' Releases the parent reference and removes every entry.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _Parent = Nothing
        MyBase.BaseClear()
    End Sub
    Public ReadOnly Property Parent() As Object
        Get
            Return _Parent
        End Get
    End Property
    Public Sub Remove(ByVal index As Integer)
        MyBase.BaseRemoveAt(index)
    End Sub
    Public Overloads Sub Clear()
        MyBase.BaseClear()
    End Sub
    ''' <summary>
    ''' Enumerates a snapshot array of the values, so For Each yields Attachment objects instead of
    ''' the keys the base enumerator gives, and changes made during the loop do not affect it.
    ''' </summary>
    Public Overloads Overrides Function GetEnumerator() As System.Collections.IEnumerator

        Return MyBase.BaseGetAllValues().GetEnumerator
    End Function
    ''' <summary>
    ''' True when an entry is stored under Key, since BaseGet returns Nothing for an unknown key.
    ''' </summary>
    Public Function KeyExists(ByVal Key As String) As Boolean
        Return IIf(MyBase.BaseGet(Key) Is Nothing, False, True)
    End Function
    ''' <summary>
    ''' When set to True, the base class rejects further add, set and remove calls with
    ''' NotSupportedException.
    ''' </summary>
    Public Overloads Property IsReadOnly() As Boolean
        Get
            Return MyBase.IsReadOnly
        End Get
        Set(ByVal Value As Boolean)
            MyBase.IsReadOnly = Value
        End Set
    End Property
    ''' <summary>
    ''' Nothing or an unmatched value falls through to the default return of False.
    ''' </summary>
    Public Function Contains(ByVal value As Object) As Boolean
        If Not value Is Nothing AndAlso Me.IndexOf(value) <> -1 Then
            Return True
        End If
    End Function
    ''' <summary>
    ''' Compares by reference, not by value, and keeps scanning after a match, so the last matching
    ''' position wins. A null or non-Attachment value makes ISValidType throw, which is caught here
    ''' and gives -1.
    ''' </summary>
    Public Function IndexOf(ByVal value As Object) As Integer
        Dim intIndex As Integer = -1
        Try
            If Me.ISValidType(value) Then
                For i As Integer = 0 To MyBase.BaseGetAllValues.Length - 1
                    If MyBase.BaseGetAllValues.GetValue(i) Is value Then
                        intIndex = i
                    End If
                Next
            End If
        Catch ex As Exception
            intIndex = -1
        End Try
        Return intIndex
    End Function
    Private Function IList_Add(ByVal value As Object) As Integer Implements IList.Add
        If ISValidType(value) Then
            Return Add(GetStrongType(value))
        End If
    End Function
    Private Function IList_Contains(ByVal value As Object) As Boolean Implements IList.Contains
        Try
            If (Me.ISValidType(value)) Then
                Return Contains(Me.GetStrongType(value))
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Function IList_IndexOf(ByVal value As Object) As Integer Implements IList.IndexOf
        Try
            If (Me.ISValidType(value)) Then
                Return IndexOf(Me.GetStrongType(value))
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Property IList_Item(ByVal index As Integer) As Object Implements IList.Item
        Get
            Return Me.Item(index)
        End Get
        Set(ByVal value As Object)
            If ISValidType(value) Then
                Me.Item(index) = GetStrongType(value)
            End If
        End Set
    End Property
    Private Sub IList_Clear() Implements IList.Clear
        Clear()
    End Sub
    Private Sub IList_Insert(ByVal index As Integer, ByVal value As Object) Implements IList.Insert
        If ISValidType(value) Then
            Add(GetStrongType(value))
            ' Add appends; the entries from index on then move behind it, each keeping its key.
            For i As Integer = index To MyBase.Count - 2
                ' Always works at the same index, because each removal shifts the next original
                ' entry into that slot. Example: with A, B, C and X inserted at 1, Add gives A, B,
                ' C, X. The loop then runs twice, giving A, C, X, B and then A, X, B, C.
                Dim key As String = MyBase.BaseGetKey(index)
                Dim entry As Object = MyBase.BaseGet(index)
                MyBase.BaseRemoveAt(index)
                MyBase.BaseAdd(key, entry)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Reads IsFixedSize from the array BaseGetAllValues returns rather than from the collection
    ''' itself, and an array reports True.
    ''' </summary>
    Private ReadOnly Property IList_IsFixedSize() As Boolean Implements IList.IsFixedSize
        Get
            Return MyBase.BaseGetAllValues.IsFixedSize
        End Get
    End Property
    Private ReadOnly Property IList_IsReadOnly() As Boolean Implements IList.IsReadOnly
        Get
            Return Me.IsReadOnly
        End Get
    End Property
    Private Sub IList_Remove(ByVal value As Object) Implements IList.Remove
        If Me.ISValidType(value) Then
            Dim index As Integer = Me.IndexOf(value)
            If index <> -1 Then
                Me._RemoveAt(index)
            End If
        End If
    End Sub
    Private Sub IList_RemoveAt(ByVal index As Integer) Implements IList.RemoveAt
        Me._RemoveAt(index)
    End Sub
    Private Sub _RemoveAt(ByVal index As Integer)
        MyBase.BaseRemoveAt(index)
    End Sub
    ''' <summary>
    ''' Builds the key from FileName, a hyphen, PageIndex and the current count. Example: FileName
    ''' report.pdf, PageIndex 2 and three existing entries give report.pdf-23 at position 3. The
    ''' existence check looks up value.Key, not the key built below.
    ''' </summary>
    Public Overloads Function Add(ByVal value As Attachment) As Integer
        value.Parent = Me.Parent
        Dim Result As Integer
        Dim Key As String
        Dim ConnectChar As String
        If MyBase.BaseGet(value.Key) Is Nothing Then
            Key = value.FileName
            ConnectChar = "-"
            Key &= ConnectChar & value.PageIndex.ToString
            Key &= MyBase.Count.ToString
            MyBase.BaseAdd(Key, value)
            Result = MyBase.Count - 1
        Else
            Throw New ArgumentException("The Key you are attempting to insert already exists in this collection")
        End If
        Return Result
    End Function
    Private Function ISValidType(ByVal value As Object) As Boolean
        If value Is Nothing Then
            Throw New ArgumentNullException("value", "Collection does not accept null members")
        End If
        If Not TypeOf value Is Attachment Then
            Throw New ArgumentException("Collection member must be of type Attachment", "value")
        End If
        Return True
    End Function
    Private Function GetStrongType(ByVal value As Object) As Attachment
        Return CType(value, Attachment)
    End Function
    Default Public Overloads Property Item(ByVal index As Integer) As Attachment
        Get
            Try
                ' Any failure, such as an out-of-range index, returns Nothing instead of throwing.
                Return GetStrongType(MyBase.BaseGet(index))
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Attachment)
            ' BaseSet keeps the key already at that position, and any failure is reported as an
            ' invalid index.
            Try
                Value.Parent = Me.Parent
                MyBase.BaseSet(index, Value)
            Catch ex As Exception
                Throw New Exception("The index " & index.ToString & " is invalid in the current collection!")
            End Try
        End Set
    End Property
    Public Overloads Overrides ReadOnly Property Count() As Integer
        Get
            Return MyBase.Count
        End Get
    End Property
End Class
