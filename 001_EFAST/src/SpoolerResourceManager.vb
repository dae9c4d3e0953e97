' Hands out SpoolerResource records that pair a name with a number taken from a shared counter in
' SpoolerResourceManager. The first named request gets 0, the next gets 1, and so on. A null name
' is traced and yields Nothing without using up a number. SpoolerResource itself is a read-only
' COM-visible holder, and its public constructor accepts a null name after tracing it.
Imports System.Runtime.InteropServices

<ComClass(SpoolerResource.ClassId, SpoolerResource.InterfaceId, SpoolerResource.EventsId)> _
Public NotInheritable Class SpoolerResource

#Region "COM GUIDs"
    Public Const ClassId As String = "D69AF02A-2008-4772-9E49-0E3519C8D92C"
    Public Const InterfaceId As String = "9ED74A82-2008-4032-A582-40F167CD7839"
    Public Const EventsId As String = "F45EA4A5-2008-4f44-9EF0-47269D462252"
#End Region

    Dim myNumber As Integer
    Dim myName As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A null name is traced but still stored, so TheName may return Nothing.
    ''' </summary>
    Public Sub New(ByVal aName As String, ByVal aNumber As Integer)
        If aName Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("aName is nothing in SpoolerResource.", TraceLevel.Error, sf.GetMethod.Name)
            End If
        End If
        myName = aName
        myNumber = aNumber
    End Sub

    Public ReadOnly Property TheNumber() As Integer
        Get
            Return myNumber
        End Get
    End Property

    Public ReadOnly Property TheName() As String
        Get
            Return myName
        End Get
    End Property
End Class

Friend NotInheritable Class SpoolerResourceManager
    ''' <summary>
    ''' Counts the resources issued for the whole process, so the next number handed out equals how
    ''' many have been issued.
    ''' </summary>
    Private Shared myCount As Integer = 0

    Friend Shared Function GetResourceManager(ByVal aName As String) As SpoolerResource
        Dim aResource As SpoolerResource

        If aName Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("No name for the spooler resource manager.", TraceLevel.Error, sf.GetMethod.Name)
            End If
            Return Nothing
        Else
            aResource = New SpoolerResource(aName, myCount)
            myCount += 1
            Return aResource
        End If
    End Function
End Class
