Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Printing

''' <summary>
''' Page rendering (DrawPage, the separator page) and DOL encryption are not part of this build
''' yet: each one ends its job with an exception, which the callers report as an outcome event.
''' </summary>
Partial Public NotInheritable Class EFASTPrint2005

    Private Function DrawPage(ByVal theJobNumber As Integer, ByVal CompressImage As Boolean, ByVal PageIndex As Integer, _
            ByVal PrintPaper As Boolean, ByVal SaveImage As Boolean, ByVal g As Graphics) As Boolean
        Throw New NotImplementedException("Page rendering is not available in this build.")
    End Function

    Private Sub PrintSeparator(ByVal Sender As Object, ByVal e As PrintPageEventArgs)
        Throw New NotImplementedException("The separator page is not available in this build.")
    End Sub

    Private Sub PrintSeparatorPage(ByVal theJobNumber As Integer)
        Throw New NotImplementedException("The separator page is not available in this build.")
    End Sub

    Private Function EncryptDOL(ByVal theJobNumber As Integer) As Boolean
        Throw New NotImplementedException("DOL encryption is not available in this build.")
    End Function

End Class
