' Stand-in for RLECOMPRESSLib.Compress, the outside library that EFASTPrint2005 uses to send
' compressed page images to the printer. Only the members EFASTPrint2005 calls are here; it holds
' the state of one print document: its name, whether it is open, and whether a page image was
' taken from its handle.
Namespace RLECOMPRESSLib

    Public Class Compress

        Private myPrintJobName As String = ""
        Private myDocumentOpen As Boolean
        Private myFromHandleSucceeded As Boolean

        ' The name the print document is spooled under.
        Public Property PrintJobName() As String
            Get
                Return myPrintJobName
            End Get
            Set(ByVal Value As String)
                myPrintJobName = Value
            End Set
        End Property

        ' Opens a new print document; no page has been taken from a handle yet.
        Public Sub StartPrintDocument()
            myDocumentOpen = True
            myFromHandleSucceeded = False
        End Sub

        ' Closes the print document opened by StartPrintDocument.
        Public Sub EndDocumentPrinting()
            myDocumentOpen = False
        End Sub

        ' True once a page image has been taken from the bitmap handle it was given.
        Public ReadOnly Property FromHandleSucceeded() As Boolean
            Get
                Return myFromHandleSucceeded
            End Get
        End Property

    End Class

End Namespace
