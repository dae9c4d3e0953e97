Option Strict On
Option Explicit On 

''' <summary>
''' Holds a form id, a page number and two occurrence counts for one schedule entry. There is no
''' parameterless constructor, so a form id and page number must always be given. Both occurrence
''' counts start at 0.
''' </summary>
Public Class Schedule

#Region "Methods & Properties - mvarSchedule_Occurance"
    ''' <summary>
    ''' The backing field names keep the Occurance spelling; only the public property names use
    ''' Occurrence.
    ''' </summary>
    Public Property Schedule_Occurrence() As Long
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.SomeProperty 
            Return mvarSchedule_Occurance

        End Get
        Set(ByVal Value As Long)
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.SomeProperty = 5
            mvarSchedule_Occurance = Value

        End Set
    End Property
#End Region

#Region "Methods & Properties - mvarPage_Occurance"
    Public Property Page_Occurrence() As Long
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.SomeProperty 
            Return mvarPage_Occurance

        End Get
        Set(ByVal Value As Long)
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.SomeProperty = 5
            mvarPage_Occurance = Value
        End Set
    End Property

#End Region

#Region "Methods & Properties - mvarPageNumber"
    ''' <summary>
    ''' The page number is kept as a String, and nothing here checks its format.
    ''' </summary>
    Public Property PageNumber() As String
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.SomeProperty 
            Return mvarPageNumber

        End Get
        Set(ByVal Value As String)
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.SomeProperty = 5
            mvarPageNumber = Value

        End Set
    End Property

#End Region

#Region "Methods & Properties - mvarFormID"
    Public Property FormID() As Integer
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.SomeProperty 
            Return mvarFormID

        End Get
        Set(ByVal Value As Integer)
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.SomeProperty = 5
            mvarFormID = Value

        End Set
    End Property

#End Region

    Private mvarFormID As Integer   'local copy
    Private mvarPageNumber As String    'local copy
    Private mvarPage_Occurance As Long   'local copy
    Private mvarSchedule_Occurance As Long   'local copy
    Private _Key As String
    Private _Parent As Object '    local copy

    Public Function Key() As String
        Return _Key
    End Function

    ''' <summary>
    ''' Typed Object and never checked, so any value is accepted. Nothing in this class reads it.
    ''' </summary>
    Public Property Parent() As Object
        Get
            Parent = _Parent
        End Get
        Set(ByVal Value As Object)
            _Parent = Value
        End Set
    End Property
    Public Sub New(ByVal NewFormID As Integer, ByVal NewPageNumber As String)
        'use this sub if you want to specify form id and/or PageNumber when adding to a collection
        mvarFormID = NewFormID
        mvarPageNumber = NewPageNumber

    End Sub

End Class
