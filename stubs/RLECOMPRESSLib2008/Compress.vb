' Stand-in for RLECOMPRESSLib2008.Compress, the outside library that EFASTPrint2008 uses to
' send run-length compressed page images to a named printer or to a file. It holds the state of
' one print document (its name, its printer, the device context pages are drawn on); the
' compressing and printing itself is not here yet, and its members say so when called.
Namespace RLECOMPRESSLib2008

    Public Class Compress

        Private myPrintJobName As String = ""
        Private myPrinterName As String = ""
        Private myHDC As IntPtr = IntPtr.Zero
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

        ' The device context of the page being printed.
        Public ReadOnly Property HDC() As IntPtr
            Get
                Return myHDC
            End Get
        End Property

        ' True once a page image was taken from the bitmap handle it was given.
        Public ReadOnly Property FromHandleSucceeded() As Boolean
            Get
                Return myFromHandleSucceeded
            End Get
        End Property

        ' Opens a print document on the named printer.
        Public Sub StartPrintDocumentNonDefault(ByVal PrinterName As String, ByVal Orientation As Integer, ByVal Tray As Integer)
            myPrinterName = PrinterName
            myFromHandleSucceeded = False
            Throw New NotSupportedException("Compressed printing to " & PrinterName & " is not available.")
        End Sub

        Public Sub RLECompressAndPrint(ByVal hBitmap As IntPtr, ByVal Orientation As Integer, ByVal Tray As Integer)
            Throw New NotSupportedException("Compressed printing is not available.")
        End Sub

        Public Sub RLECompressOnly(ByVal hBitmap As IntPtr, ByVal FileName As String)
            Throw New NotSupportedException("Compression to " & FileName & " is not available.")
        End Sub

        Public Sub EndPage()
        End Sub

        ' Closes the print document opened by StartPrintDocumentNonDefault.
        Public Sub EndDocumentPrinting()
            myHDC = IntPtr.Zero
        End Sub

    End Class

End Namespace
