' Wraps one submitted EFASTPrint2008 request as a queue entry for the spooler. It holds a
' reference to the request, the compression flag and a cancellation mark. Job number, name and
' pages are read live through that reference, so changes to the wrapped request show up in the
' job. The spooler's cancel path sets the mark while the job is still queued, and the worker
' checks it before processing.
Imports System.Runtime.InteropServices

<ComClass(PrintJob.ClassId, PrintJob.InterfaceId, PrintJob.EventsId)> _
Public NotInheritable Class PrintJob
#Region "COM GUIDs"
    Public Const ClassId As String = "B95B35E3-2008-4687-B7D2-96837751F979"
    Public Const InterfaceId As String = "546B400E-2008-4bc5-8793-AA5262513AE2"
    Public Const EventsId As String = "78F0CC82-2008-4fde-BF90-996035B198D4"
#End Region

    Dim myEFASTPrint2008 As EFASTPrint2008
    Dim myCompressImage As Boolean
    Dim myIsCancelled As Boolean

    ''' <summary>
    ''' Leaves the wrapped reference Nothing, so TheJobNumber, TheName and ThePages throw
    ''' NullReferenceException until TheEFASTPrint2008 is set.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal anEFASTPrint2008 As EFASTPrint2008, ByVal CompressImage As Boolean)
        Try
            If anEFASTPrint2008 Is Nothing Then
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("anEFASTPrint2008 is nothing.", TraceLevel.Error, sf.GetMethod.Name)
                End If
                ' The Catch filter lets this exception reach the caller, while any other exception
                ' raised in the constructor is caught and not passed on.
                Throw New ArgumentNullException("anEFASTPrint2008")
            End If

            ' A missing Pages collection is only traced, and construction still succeeds.
            If anEFASTPrint2008.Pages Is Nothing Then
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("anEFASTPrint2008.Pages is nothing.", TraceLevel.Error, sf.GetMethod.Name)
                End If
            End If

            myCompressImage = CompressImage
            myEFASTPrint2008 = anEFASTPrint2008  'Dont copy because the print call should keep the EFASTPrint.printJobNumber
            myIsCancelled = False

        Catch ex As Exception When Not TypeOf ex Is ArgumentNullException

        End Try
    End Sub

    ''' <summary>
    ''' When this is True, the spooler worker dequeues the job but skips all processing for it.
    ''' </summary>
    Public Property TheIsCancelled() As Boolean
        Get
            Return myIsCancelled
        End Get
        Set(ByVal value As Boolean)
            myIsCancelled = value
        End Set
    End Property

    Public ReadOnly Property TheJobNumber() As Integer
        Get
            Return myEFASTPrint2008.ThePrintJobNumber
        End Get
    End Property

    Public ReadOnly Property TheCompressImage() As Boolean
        Get
            Return myCompressImage
        End Get
    End Property

    Public ReadOnly Property TheName() As String
        Get
            Return myEFASTPrint2008.ThePrintJobName
        End Get
    End Property

    Public Property TheEFASTPrint2008() As EFASTPrint2008
        Get
            Return myEFASTPrint2008
        End Get
        Set(ByVal value As EFASTPrint2008)
            myEFASTPrint2008 = value
        End Set
    End Property

    Public ReadOnly Property ThePages() As Pages
        Get
            Return myEFASTPrint2008.Pages
        End Get
    End Property

End Class
