' Base for a worker that owns one thread, created in the constructor. RunThread wraps the
' subclass's DoTheThreadWork between setting the TheIAmDone flag False and True, and
' StartTheThread launches the thread.
Option Strict On
Option Explicit On 

Imports System.Threading

Public MustInherit Class ThreadWrapperClass
#Region "Private Varibales"
    ''' <summary>
    ''' Shared by every subclass and instance, with an initial capacity of 100 and a growth factor
    ''' of 1.5.
    ''' </summary>
    Protected Shared myPrintJobQueue As New Queue(100, 1.5F)
    Private myIAmDone As Boolean
    Public ReadOnly TheThread As Thread
#End Region

    Public ReadOnly Property TheIAmDone() As Boolean
        Get
            Return myIAmDone
        End Get
    End Property

#Region "Sub New"
    Protected Sub New()
        MyBase.New()
        Me.TheThread = New Thread(AddressOf Me.RunThread)
    End Sub
#End Region

    Private Sub RunThread()
        myIAmDone = False
        DoTheThreadWork()
        myIAmDone = True
    End Sub

#Region "Public SUB & FUNCTIONS"
    Protected MustOverride Sub DoTheThreadWork()

    Public Overridable Sub StartTheThread()
        TheThread.Start()
    End Sub
#End Region

End Class
