' SysInfo gathers the operating system, date, processor, memory and screen size through WMI
' queries, then the default printer's name, resolution and tray, the application version and
' m_strCustomField. It writes each group as one line of pipe-separated fields. Each group has its
' own Try, so a failing group writes "Error" and the number of lines stays the same. Option Strict
' Off lets the Object values that WMI returns be assigned to String and UInt64 variables.
Option Strict Off
Option Explicit On

' The attachments field, the message numbers of eError and SysInfo, the system information
' that heads each page's 2D barcode.
Partial Public NotInheritable Class EFASTPrint2008

    Private _Attachments As Attachments

    ''' <summary>
    ''' Message numbers raised while copying attachments for a DOL; each is the number of the
    ''' CONST_ERROR message raised with it.
    ''' </summary>
    Public Enum eError As Integer
        NoErrorFound_MissingAtthedDOL = 20008
        ErrorFound_CheckingAttachmentsDOL = 90501
        ErrorFound_CopyingFileDOL = 90503
    End Enum

    Private Function SysInfo() As String
        ' The fallback keeps the four lines of a full result, each ended by vbNewLine, with empty
        ' fields. Its second line keeps the printer line's two separators.
        Dim strFallback As String = "|||||" & vbNewLine & "||" & vbNewLine & vbNewLine & vbNewLine
        ' This is declared outside the queries, so the memory loop leaves the capacity of the last
        ' module enumerated, not a total. With no rows it stays 0.
        Dim ulngMemory As UInt64

        Try


            Dim strSysInfo As String
            Dim objPrintDoc As New System.Drawing.Printing.PrintDocument

            With objPrintDoc
                Dim ptrPaperSource As System.Drawing.Printing.PaperSource
                Dim shtBin As Short

                Dim objEnvironment As System.Environment
                Dim objMOS As System.Management.ManagementObjectSearcher
                Dim objMO As System.Management.ManagementObject
                Dim strCaption As String
                Dim strCSD As String
                Dim strCPU As String


                Try
                    objMOS = New System.Management.ManagementObjectSearcher( _
                    "Select Caption, CSDVersion From Win32_OperatingSystem")
                    ' Each loop keeps only the last row's values. A query that returns no row
                    ' leaves the variable Nothing, which & turns into an empty field.
                    For Each objMO In objMOS.Get()
                        strCaption = objMO.GetPropertyValue("Caption")
                        strCSD = objMO.GetPropertyValue("CSDVersion")
                    Next

                    strSysInfo = Trim(strCaption) & " " & System.Environment.OSVersion.Version.ToString & "|"
                    strSysInfo = strSysInfo & strCSD & "|"

                    strSysInfo = strSysInfo & Format(Now, "MMddyyyy") & "|"

                    objMOS = New System.Management.ManagementObjectSearcher( _
                            "Select Name From Win32_Processor")
                    For Each objMO In objMOS.Get()
                        strCPU = objMO.GetPropertyValue("Name")
                    Next
                    strSysInfo = strSysInfo & Trim(strCPU) & "|"

                    objMOS = New System.Management.ManagementObjectSearcher( _
                            "Select Capacity From Win32_PhysicalMemory")
                    For Each objMO In objMOS.Get()
                        ulngMemory = objMO.GetPropertyValue("Capacity")
                    Next
                    strSysInfo = strSysInfo & ulngMemory.ToString & "|"

                    strSysInfo = strSysInfo & CStr(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width) & " x " & _
                    CStr(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height) & "|"
                Catch ex As Exception
                    ' "Error" is appended after whatever fields were already written, and the
                    ' Finally still ends the line so later lines keep their place.
                    strSysInfo = strSysInfo & "Error"
                Finally
                    strSysInfo = strSysInfo & vbNewLine
                End Try

                Try
                    ' The PrintDocument names no printer, so these settings are the default
                    ' printer's.
                    strSysInfo = strSysInfo & .PrinterSettings.PrinterName & "|"
                    strSysInfo = strSysInfo & .DefaultPageSettings.PrinterResolution.X.ToString & " x " & _
                        .DefaultPageSettings.PrinterResolution.Y.ToString & " DPI|"

                    'Search the available paper sources for 1st instance of default
                    shtBin = -1
                    ' shtBin starts at -1 so that the first source counts as 0. With sources Auto,
                    ' Tray 1 and Tray 2, and Tray 1 the default, it ends at 1. With no match it
                    ' ends at the last index, and with no sources it stays -1.
                    For Each ptrPaperSource In .PrinterSettings.PaperSources
                        shtBin = shtBin + 1
                        If ptrPaperSource.SourceName = .DefaultPageSettings.PaperSource.SourceName Then Exit For
                    Next

                    strSysInfo = strSysInfo & shtBin.ToString
                Catch ex As Exception
                    strSysInfo = strSysInfo & "Error"
                Finally
                    strSysInfo = strSysInfo & vbNewLine
                End Try

                Try
                    strSysInfo = strSysInfo & Application.ProductVersion
                Catch ex As Exception
                    strSysInfo = strSysInfo & "Error"
                Finally
                    strSysInfo = strSysInfo & vbNewLine
                End Try

                Try
                    strSysInfo = strSysInfo & m_strCustomField
                Catch ex As Exception
                    strSysInfo = strSysInfo & "Error"
                Finally
                    strSysInfo = strSysInfo & vbNewLine
                End Try

                objEnvironment = Nothing
                ' objMOS and objMO are the last searcher and row used. If WMI failed before any
                ' row came, one of them is Nothing, Dispose throws, and the outer Catch returns
                ' strFallback in place of the lines already built.
                objMOS.Dispose()
                objMO.Dispose()
                objPrintDoc.Dispose()
                ptrPaperSource = Nothing
            End With

            Return strSysInfo
        Catch ex As Exception
            'Cannot log this at this time as this routine is needed to generate log file heading
            Return strFallback
        End Try

    End Function

End Class
