' Keeps Attachment objects in a name-keyed collection that can also be used as an IList, so both
' COM clients and .NET callers can fill it. Values coming in through the typed Add or the IList
' members go through ISValidType and GetStrongType. The parent object given to the constructor is
' stamped onto each attachment as it is added. Lookups by value compare references rather than
' contents, and positions follow the order in which entries were added. Errors are reported
' through TraceWrapper, and its DoTrace check runs before a stack frame is built, so no trace work
' is done while tracing is off.
Option Strict Off
Option Explicit On


<ComClass("E3CED786-2008-4313-AE68-8436F2BD1CB4", "6912E66C-2008-4585-BCE0-04C41EC8DB0C", "54A35432-2008-4d40-85E2-82187BC2C23C")> _
Partial Public Class Attachments
    Inherits System.Collections.Specialized.NameObjectCollectionBase
    Implements IDisposable, System.Collections.IList

    Private _Parent As Object

    ''' <summary>
    ''' Gets the object which this collection of attachments belongs to.
    ''' </summary>
    Public ReadOnly Property Parent() As Object
        Get
            Return _Parent
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Parent is held until Dispose and is copied onto every attachment passed to Add; the
    ''' parameterless constructor leaves it Nothing, so attachments added to such a collection get a
    ''' Nothing parent.
    ''' </summary>
    Public Sub New(ByVal parentObj As Object)
        MyBase.New()
        Me._Parent = parentObj
    End Sub

    ''' <summary>
    ''' Dispose only drops the parent reference and empties the entries; the collection can still be
    ''' filled afterwards, though later adds hand a Nothing parent to each attachment.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Me._Parent = Nothing
        MyBase.BaseClear()
    End Sub

    Public Sub Remove(ByVal index As Integer)
        MyBase.BaseRemoveAt(index)
    End Sub


    Public Overloads Sub Clear()
        MyBase.BaseClear()
    End Sub

    ''' <summary>
    ''' Enumerates the values array from BaseGetAllValues in index order, rather than the keys that
    ''' the base class enumerator would yield.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return MyBase.BaseGetAllValues.GetEnumerator
    End Function


    ''' <summary>
    ''' The keys stored by Add are built from FileName, PageIndex and Count, so a key must be in
    ''' that form to be found; a key whose stored value is Nothing also reads as absent.
    ''' </summary>
    Public Function KeyExists(ByVal Key As String) As Boolean
        Return Not (MyBase.BaseGet(Key) Is Nothing)
    End Function


#Region " IList implement "

    ''' <summary>
    ''' Exposes the protected base read-only flag for writing; once it is True, the base add and
    ''' remove calls used in this class refuse changes.
    ''' </summary>
    Public Shadows Property IsReadOnly() As Boolean
        Get
            Return MyBase.IsReadOnly
        End Get
        Set(ByVal Value As Boolean)
            MyBase.IsReadOnly = Value
        End Set
    End Property

    Public Shadows Function Contains(ByVal value As Object) As Boolean
        ' Nothing is answered here with False, without reaching IndexOf, where ISValidType would
        ' raise and the catch would swallow an ArgumentNullException.
        If value Is Nothing Then Return False
        Return IndexOf(value) <> -1
    End Function

    Public Shadows Function IndexOf(ByVal value As Object) As Integer
        Dim foundIndex As Integer = -1
        Try
            If ISValidType(value) Then
                Dim i As Integer
                ' The loop does not stop at a match, so when the same instance is stored twice the
                ' later index is returned; matching uses Is, so an equal but separate Attachment
                ' is not found.
                For i = 0 To Me.BaseGetAllValues.Length - 1
                    If Me.BaseGetAllValues.GetValue(i) Is value Then
                        foundIndex = i
                    End If
                Next
            End If
        Catch ex As Exception
            ' ISValidType throws for Nothing or a non-Attachment, and this catch turns that into
            ' -1, so IndexOf itself does not raise for a bad argument.
            foundIndex = -1
        End Try
        Return foundIndex
    End Function

    Private Function IList_Add(ByVal value As Object) As Integer Implements IList.Add
        ' ISValidType either throws or returns True, so invalid values reach the caller as
        ' exceptions and valid ones return the new index from Add.
        If ISValidType(value) Then
            Return Add(GetStrongType(value))
        End If
    End Function

    Private Function IList_Contains(ByVal value As Object) As Boolean Implements IList.Contains
        ' Unlike IList.Add, the exceptions raised by ISValidType are caught here and read as
        ' False.
        Try
            If ISValidType(value) Then
                Return Contains(GetStrongType(value))
            End If
        Catch
            Return False
        End Try
    End Function

    Private Function IList_IndexOf(ByVal value As Object) As Integer Implements IList.IndexOf
        Try
            If ISValidType(value) Then
                Return IndexOf(GetStrongType(value))
            End If
        Catch
            Return -1
        End Try
    End Function

    Private Property IList_Item(ByVal index As Integer) As Object Implements IList.Item
        Get
            Return Me.Item(index)
        End Get
        Set(ByVal value As Object)
            ' GetStrongType raises InvalidCastException for a non-Attachment; Nothing passes
            ' through the cast and is stored in that slot.
            Me.Item(index) = GetStrongType(value)
        End Set
    End Property

    Private Sub Ilist_Clear() Implements IList.Clear
        Clear()
    End Sub

    Private Sub Ilist_Insert(ByVal index As Integer, ByVal value As Object) Implements IList.Insert
        If ISValidType(value) Then
            ' The index is ignored, and the value is appended through Add.
            Add(GetStrongType(value))
        End If
    End Sub

    Private ReadOnly Property Ilist_IsFixedSize() As Boolean Implements IList.IsFixedSize
        Get
            Return MyBase.BaseGetAllValues.IsFixedSize
        End Get
    End Property

    Private ReadOnly Property Ilist_IsReadOnly() As Boolean Implements IList.IsReadOnly
        Get
            Return IsReadOnly
        End Get
    End Property

  
    Private Sub Ilist_Remove(ByVal value As Object) Implements IList.Remove
        ' The exceptions from ISValidType are not caught here, so Nothing or a wrong type raises;
        ' an Attachment not held in the list is quietly ignored.
        If ISValidType(value) Then
            Dim index As Integer = IndexOf(value)
            If index <> -1 Then
                Ilist_RemoveAt(index)
            End If
        End If
    End Sub

    Private Sub Ilist_RemoveAt(ByVal index As Integer) Implements IList.RemoveAt
        MyBase.BaseRemoveAt(index)
    End Sub
#End Region


#Region " Strongly typed collection routines go below here. "


    Public Overloads Function Add(ByVal value As Attachment) As Integer
        Dim strKey As String
        ' The attachment is given the collection's parent before the duplicate test, so it is
        ' reparented even when the add is then refused; passing Nothing raises
        ' NullReferenceException at this step.
        value.Parent = Parent
        ' If the key already exists in the list, don't add a duplicate
        If (Me.BaseGet(value.Key) Is Nothing) Then
            ' The duplicate test looks up value.Key, but the entry is stored under FileName, a
            ' dash, PageIndex and the current Count run together: FileName "scan.pdf", PageIndex 2
            ' and Count 3 give "scan.pdf-23". The returned Count - 1 is the new entry's index.
            strKey = value.FileName & "-" & value.PageIndex.ToString & MyBase.Count.ToString
            Me.BaseAdd(strKey, value)
            Return MyBase.Count - 1
        Else
            ' The stack frame is built only when error tracing is on; frame 0 is this method,
            ' whose name is written beside the message.
            If TraceWrapper.DoTrace(TraceLevel.Error) Then Dim st As New System.Diagnostics.StackTrace(True), sf As System.Diagnostics.StackFrame = st.GetFrame(0) : TraceWrapper.TracePrintCom("The Key you are attempting to insert already exists in this collection.", TraceLevel.Error, sf.GetMethod.Name)
            Throw New System.ArgumentException("The Key you are attempting to insert already exists in this collection")
        End If
    End Function

    ''' <summary>
    ''' Never returns False. It throws ArgumentNullException for Nothing and ArgumentException for
    ''' anything other than Attachment, so callers' If tests pass whenever they return.
    ''' </summary>
    Private Function ISValidType(ByVal value As Object) As Boolean
        If value Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then Dim st As New System.Diagnostics.StackTrace(True), sf As System.Diagnostics.StackFrame = st.GetFrame(0) : TraceWrapper.TracePrintCom("Null argument for field in attachement collection.", TraceLevel.Error, sf.GetMethod.Name)
            Throw New System.ArgumentNullException("value", "Collection does not accept null members")
        ElseIf Not (TypeOf value Is Attachment) Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then Dim st As New System.Diagnostics.StackTrace(True), sf As System.Diagnostics.StackFrame = st.GetFrame(0) : TraceWrapper.TracePrintCom("Argument is not type of attachment in  attachement collection.", TraceLevel.Error, sf.GetMethod.Name)
            Throw New System.ArgumentException("Collection member must be of type Attachment", "value")
        Else : Return True
        End If
    End Function

    Private Function GetStrongType(ByVal value As Object) As Attachment
        Return CType(value, Attachment)
    End Function

    Default Public Shadows Property Item(ByVal index As Integer) As Attachment
        Get
            Try
                ' An index out of range makes BaseGet throw, and this getter then returns Nothing
                ' instead of raising.
                Return GetStrongType(Me.BaseGet(index))
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Attachment)
            Try
                Me.BaseSet(index, Value)
            Catch ex As Exception
                If TraceWrapper.DoTrace(TraceLevel.Error) Then Dim st As New System.Diagnostics.StackTrace(True), sf As System.Diagnostics.StackFrame = st.GetFrame(0) : TraceWrapper.TracePrintCom("Unable to Get attachment - bad index" & ex.Message, TraceLevel.Error, sf.GetMethod.Name)
                ' The underlying exception's message goes only to the trace; callers get a plain
                ' Exception that names the bad index.
                Throw New System.Exception("The index " & CStr(index) & " is invalid in the current collection!")
            End Try
        End Set
    End Property


    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return MyBase.Count
        End Get
    End Property

#End Region


End Class
