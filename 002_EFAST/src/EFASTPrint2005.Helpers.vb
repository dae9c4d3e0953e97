' Helper routines for the EFAST print component: they build a pipe-delimited system description
' for the log heading, append lines to a log file, reformat raw field text for printing, validate
' a licence key and turn it into per-form unlock flags, append a Code 39 checksum character, raise
' Message events, and draw a "Not Certified" watermark. The key path runs ValidateKey, then
' ValidateVendorKey, then UnlockForms, which fills maryFormLock; DrawWatermark later reads those
' flags to decide which pages get the watermark. Most error paths report through RaiseMessage.
' LogThis writes only while m_EnableLogging is set.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Math
Imports System.IO
Imports System.Drawing.Drawing2D

Partial Public NotInheritable Class EFASTPrint2005



    

    ''' <summary>
    ''' Returns four text lines. The first holds OS caption and version, service pack, today's date,
    ''' CPU name, memory capacity and screen size. The second holds default printer name, resolution
    ''' and default bin index. The third holds the product version and the fourth holds
    ''' m_strCustomField. Each section has its own Try, so a failure appends "Error" and still ends
    ''' that line.
    ''' </summary>
    Private Function SysInfo() As String
        ' Returned when the whole routine fails. It has six empty fields on the system line and
        ' three on the printer line, followed by two empty lines, so the result still splits into
        ' the same lines and fields.
        Dim sFallback As String = "|||||" & vbNewLine & "||" & vbNewLine & vbNewLine & vbNewLine
        Dim ulngMemory As UInt64

        Try


            Dim strSysInfo As String
            Dim objPrintDoc As New System.Drawing.Printing.PrintDocument

            With objPrintDoc
                Dim objPaperSource As System.Drawing.Printing.PaperSource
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
                    ' When several instances are returned, only the last one's values are kept.
                    For Each objMO In objMOS.Get()
                        strCaption = objMO.GetPropertyValue("Caption")
                        strCSD = objMO.GetPropertyValue("CSDVersion")
                    Next

                    strSysInfo = Trim(strCaption) & " " & System.Environment.OSVersion.Version.ToString & "|"
                    strSysInfo = strSysInfo & strCSD & "|"

                    ' Date stamp in month, day, four-digit year order, e.g. 03152005.
                    strSysInfo = strSysInfo & Format(Now, "MMddyyyy") & "|"

                    objMOS = New System.Management.ManagementObjectSearcher( _
                            "Select Name From Win32_Processor")
                    For Each objMO In objMOS.Get()
                        strCPU = objMO.GetPropertyValue("Name")
                    Next
                    strSysInfo = strSysInfo & Trim(strCPU) & "|"

                    objMOS = New System.Management.ManagementObjectSearcher( _
                            "Select Capacity From Win32_PhysicalMemory")
                    ' Each module overwrites the previous value, so the reported capacity is that
                    ' of the last module returned, not a total.
                    For Each objMO In objMOS.Get()
                        ulngMemory = objMO.GetPropertyValue("Capacity")
                    Next
                    strSysInfo = strSysInfo & ulngMemory.ToString & "|"

                    strSysInfo = strSysInfo & CStr(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width) & " x " & _
                    CStr(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height) & "|"
                Catch ex As Exception
                    strSysInfo = strSysInfo & "Error"
                Finally
                    strSysInfo = strSysInfo & vbNewLine
                End Try

                Try
                    strSysInfo = strSysInfo & .PrinterSettings.PrinterName & "|"
                    strSysInfo = strSysInfo & .DefaultPageSettings.PrinterResolution.X.ToString & " x " & _
                        .DefaultPageSettings.PrinterResolution.Y.ToString & " DPI|"

                    'Search the available paper sources for 1st instance of default
                    shtBin = -1
                    ' shtBin starts at -1 so the first source yields 0. If no name matches, the
                    ' loop ends on the last source's index, and with no sources the value stays
                    ' -1.
                    For Each objPaperSource In .PrinterSettings.PaperSources
                        shtBin = shtBin + 1
                        If objPaperSource.SourceName = .DefaultPageSettings.PaperSource.SourceName Then Exit For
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

                ' Releases the WMI objects and the PrintDocument after all sections have read from
                ' them.
                objEnvironment = Nothing
                objMOS.Dispose()
                objMO.Dispose()
                objPrintDoc.Dispose()
                objPaperSource = Nothing
            End With

            Return strSysInfo
        Catch ex As Exception
            'Cannot log this at this time as this routine is needed to generate log file heading
            Return sFallback
        End Try

    End Function

    ''' <summary>
    ''' Appends sData as one line to Log\EFAST.Log under the application's startup folder and
    ''' creates the folder first if needed. FreeFile supplies an unused file number, and the file is
    ''' opened and closed on every call. Failures are reported through RaiseMessage instead of being
    ''' thrown.
    ''' </summary>
    Private Sub LogThis(ByVal sData As String)
        Dim iFileName As Integer

        Try
            If m_EnableLogging = False Then Exit Sub
            If Directory.Exists(Application.StartupPath & "\Log") = False Then _
                Directory.CreateDirectory(Application.StartupPath & "\Log")
            iFileName = FreeFile()
            FileOpen(iFileName, Application.StartupPath & "\Log\" & "EFAST.Log", OpenMode.Append, OpenAccess.Default)
            PrintLine(iFileName, sData)
            FileClose(iFileName)
        Catch ex As Exception
            RaiseMessage(Err.Number, Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Converts raw field text into printable text according to sFieldDisplayFormat. For several
    ''' formats it also sets myFormat.Alignment, so the caller's StringFormat is changed as a side
    ''' effect. Formats without a case of their own fall to the generic numeric or truncation
    ''' handling at the end.
    ''' </summary>
    Private Function EPFormat(ByVal sFieldText As String, ByVal sFieldDisplayFormat As String, _
        ByVal iFieldDisplayLength As Integer, ByVal iFieldLength As Integer, _
        ByRef myFormat As System.Drawing.StringFormat, ByVal sFieldFormat As String) As String
        On Error GoTo LocalError

        Dim iIndex As Short
        Dim sValue, sNewValue As String
        Dim iZipLen As Short

        Select Case sFieldDisplayFormat
            ' Raw dates arrive as YYYYMMDD, e.g. "20051231" becomes "12/31/2005". N/A in either
            ' slash direction is printed as is.
            Case "MM/DD/YYYY"
                myFormat.Alignment = StringAlignment.Far
                If UCase(sFieldText) <> "N/A" And UCase(sFieldText) <> "N\A" Then
                    sFieldText = Mid(sFieldText, 5, 2) & "/" & Right(sFieldText, 2) & "/" & Left(sFieldText, 4)
                End If

            ' Right-pads with zeros and splits 5-4, e.g. "12345" becomes "123450000" and then
            ' "12345-0000". Empty text or text longer than nine characters is left untouched.
            Case "ZIP" 'Pad to nine digits
                If Len(sFieldText) > 0 And Len(sFieldText) <= 9 Then
                    For iIndex = 1 To 9 - sFieldText.Length
                        sFieldText = sFieldText & "0"
                    Next
                    sNewValue = VB.Left(sFieldText, 5) & "-" _
                        & VB.Right(sFieldText, 4)
                    sFieldText = sNewValue
                End If

            ' Only 1, X or x print a mark; every other value prints blank.
            Case "X" 'Used for checkbox
                myFormat.Alignment = StringAlignment.Center
                If sFieldText = "1" Or sFieldText = "X" Or sFieldText = "x" Then
                    sFieldText = "X"
                Else
                    sFieldText = ""
                End If

            ' Non-empty values other than C or P in either case are blanked, and accepted values
            ' keep their original case.
            Case "C/P" 'Used for combobox
                myFormat.Alignment = StringAlignment.Center
                If Len(sFieldText) > 0 Then
                    If UCase(sFieldText) <> "C" And UCase(sFieldText) <> "P" Then
                        sFieldText = ""
                    End If
                End If

            ' Maps 1 or Y to Y and 2 or N to N, blanks other non-empty values, and leaves empty
            ' text empty.
            Case "Y/N" 'Used for combobox
                myFormat.Alignment = StringAlignment.Center
                If Len(sFieldText) > 0 Then
                    If sFieldText = "1" Or sFieldText = "Y" Then
                        sFieldText = "Y"
                    ElseIf sFieldText = "2" Or sFieldText = "N" Then
                        sFieldText = "N"
                    Else
                        sFieldText = ""
                    End If
                End If

            ' Val then "00" turns "7" into "07". A four-digit year such as "2005" passes through
            ' unchanged because the pattern only sets a minimum width.
            Case "MM", "DD", "YYYY"
                myFormat.Alignment = StringAlignment.Center
                If Len(sFieldText) > 0 Then
                    'Pad month, day or year if less than two digits.
                    sFieldText = Format(VB.Val(sFieldText), "00")
                End If

            ' The stored value carries implied decimals. "##0.0" divides by 10, so "123" becomes
            ' "12.3". The two-decimal formats divide by 100, so "12345" becomes "123.45", and the
            ' five-decimal format divides by 100000. Both size branches use the same plain
            ' pattern, so no thousands separators are printed.
            Case "##0.0", "#0.00", "#,###,###,##0.00", "#,###,###,##0.00000"
                If Len(sFieldText) > 0 Then
                    'Strip decimal point
                    myFormat.Alignment = StringAlignment.Far
                    If IsNumeric(sFieldText) Then
                        Select Case sFieldDisplayFormat
                            Case "##0.0"
                                sFieldText = Format(Val(sFieldText) / 10, sFieldDisplayFormat)

                            Case "#0.00", "#,###,###,##0.00"
                                If Val(sFieldText) / 100 < 1000000 Then
                                    sFieldText = Format(Val(sFieldText) / 100, "#####0.00")
                                Else
                                    sFieldText = Format(Val(sFieldText) / 100, "#####0.00")
                                End If

                            Case "#,###,###,##0.00000"
                                If Val(sFieldText) / 100000 < 1000000 Then
                                    sFieldText = Format(Val(sFieldText) / 100000, "#####0.00000")
                                Else
                                    sFieldText = Format(Val(sFieldText) / 100000, "#####0.00000")
                                End If

                        End Select
                    End If
                End If

            ' Wrapped text is returned unchanged.
            Case "WRAP"

            ' For any other non-empty format, "0" and non-numeric text pass unchanged. Numeric
            ' text is printed as a plain integer when the format contains a comma and through the
            ' format itself otherwise. With no format, text is cut to iFieldDisplayLength when
            ' that is non-zero, e.g. a length of 3 turns "ABCDE" into "ABC".
            Case Else
                If sFieldDisplayFormat <> "" Then
                    If IsDBNull(sFieldText) Then
                        sFieldText = ""
                    ElseIf sFieldText = "0" Then

                    Else
                        If IsNumeric(sFieldText) Then
                            If InStr(sFieldDisplayFormat, ",") > 0 Then
                                If Val(sFieldText) < 1000000 And Val(sFieldText) > -1000000 Then
                                    sFieldText = Format(sFieldText, "#####0")
                                Else
                                    sFieldText = Format(sFieldText, "#####0")
                                End If
                            Else
                                sFieldText = Format(sFieldText, sFieldDisplayFormat)
                            End If
                        Else
                            Debug.WriteLine("")
                        End If
                    End If
                Else
                    If iFieldDisplayLength <> 0 And Len(sFieldText) > iFieldDisplayLength Then
                        sFieldText = VB.Left(sFieldText, iFieldDisplayLength)
                    End If
                End If
        End Select

        Return sFieldText
' Any runtime error in the formatting is reported through RaiseMessage.
LocalError:
        RaiseMessage(Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Doubles every ampersand that is not already followed by a second one, e.g. "A&amp;B" becomes
    ''' "A&amp;&amp;B" while "A&amp;&amp;B" stays the same.
    ''' </summary>
    Private Function FixAmpersand(ByVal sFieldText As String) As String
        Dim iPos, iIndex As Integer

        iIndex = 1
        Do
            iPos = InStr(iIndex, sFieldText, "&")
            If iPos > 0 Then
                If Mid(sFieldText, iPos + 1, 1) <> "&" Then
                    sFieldText = Left(sFieldText, iPos) & "&" & Mid(sFieldText, iPos + 1)
                End If
                ' Skips past the pair so the inserted or existing second ampersand is not examined
                ' again. For "A&B", iPos is 2, the text becomes "A&&B", the search resumes at 4,
                ' finds nothing and the loop ends.
                iIndex = iPos + 2
            End If
        Loop While iPos > 0

        FixAmpersand = sFieldText

    End Function

    
    ''' <summary>
    ''' Returns the two-character solution year from ValidateVendorKey and sets the form unlock
    ''' flags from the extracted form key. When no form key is extracted, Val yields 0 and
    ''' UnlockForms clears every flag.
    ''' </summary>
    Private Function ValidateKey(ByVal sKey As String) As String
        Dim sFormKey As String
        Dim sReturnKey As String

        sReturnKey = ValidateVendorKey(sKey, sFormKey)   'Check for valid key and get form key
        ValidateKey = sReturnKey

        UnlockForms(Val(sFormKey)) 'Convert form key to form access flags

    End Function

    ''' <summary>
    ''' Reads the key as E, a hex vendor part, Z, a hex form part and one solution-year character,
    ''' followed by the marker 11EFAST22. On success it returns the vendor part's decimal value as
    ''' two digits and sets sFormKey, and on any failure it returns "XX".
    ''' </summary>
    Private Function ValidateVendorKey(ByVal sKey As String, ByRef sFormKey As String) As String
        Dim dblHex As Double
        Dim iNewPos As Integer
        Dim sVendorID As String
        Dim sKeyYear As String
        Dim sSolutionYear As String
        Dim sHexKey As String

        'Default returns
        sHexKey = sKey
        sSolutionYear = "XX"
        'Key length should be more than 12.
        If Len(sKey) > DC_BINNAMES Then
            'First character of key must be E.
            If Left(sKey, 1) = "E" Then
                ' Everything from the marker onward is discarded, and the marker must appear
                ' somewhere in the key.
                iNewPos = InStr(1, sKey, "11EFAST22")
                'Key must have my vendor id within it.
                If iNewPos > 0 Then
                    sHexKey = Left(sKey, iNewPos - 1) 'Strip vendor id out of key
                    sHexKey = Right(sHexKey, Len(sHexKey) - 1) 'Strip key name (E) from key
                    sHexKey = Left(sHexKey, Len(sHexKey) - 1) 'Strip Solution year from key
                    ' Both parts are taken with the same length: the number of characters after
                    ' the first Z.
                    sVendorID = Left(sHexKey, Len(sHexKey) - InStr(1, sHexKey, "Z"))
                    sFormKey = Right(sHexKey, Len(sHexKey) - InStr(1, sHexKey, "Z"))

                    ' The trailing & makes Val read the text as a Long hexadecimal literal and
                    ' return its decimal value.
                    dblHex = Val("&H" & sVendorID & "&")
                    sVendorID = CStr(dblHex)
                    sSolutionYear = Format(CInt(sVendorID), "0#")

                    ' Get form key and convert from hex
                    dblHex = Val("&H" & sFormKey & "&")
                    ' The decoded form part is a four-digit year followed by the form bits. For
                    ' example, a decoded value of 20053 gives year 2005 and form key "3".
                    sFormKey = Mid(CStr(dblHex), 5)
                    ' These keys expire every year so remove from key when extracting
                    sKeyYear = Left(CStr(dblHex), 4)
                    ' Check for solution year, if invalid, return invalid key to trap 
                    ' expired or foul key file.
                    If CDbl(sKeyYear) <> 2005 Then
                        sSolutionYear = "XX"
                        sFormKey = ""
                    End If
                End If
            End If
        End If

        ValidateVendorKey = sSolutionYear
    End Function

    
    ''' <summary>
    ''' Treats the integer as a bit mask with one bit per form, where form i is unlocked when bit
    ''' i-1 is set. The first loop doubles 0.5 mciFormCount times to reach the weight of the highest
    ''' form. The second loop walks down the weights and subtracts each one that fits. For example,
    ''' with three forms and key 5, the weights 4, 2 and 1 give form 3 True, form 2 False and form 1
    ''' True.
    ''' </summary>
    Private Sub UnlockForms(ByVal iInputFormKey As Integer)
        Dim i As Integer
        Dim dblFormKey As Single

        dblFormKey = 0.5
        For i = 1 To mciFormCount
            dblFormKey = dblFormKey + dblFormKey
        Next

        For i = mciFormCount To 1 Step -1

            If Int(iInputFormKey / dblFormKey) > 0 Then
                maryFormLock(i) = True
                iInputFormKey = CInt(iInputFormKey - dblFormKey)
            Else
                maryFormLock(i) = False
            End If
            dblFormKey = dblFormKey - (dblFormKey * 0.5)
        Next

    End Sub

    
    ''' <summary>
    ''' Appends a Code 39 modulo 43 check character. It adds the table position of each character,
    ''' skips characters not in the table, and appends the character at the total modulo 43. For
    ''' example, "AB" sums 10 and 11 to 21 and gains "L".
    ''' </summary>
    Private Function GenerateChecksum(ByVal sBarcode As String) As String
        Dim iCtr1, iCtr2 As Integer
        Dim aryCharacter
        ' must be Zero based because Code39 includes the Checksum character in
        ' the character position array.  Code3of9 starts at 0
        aryCharacter = New String() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", _
                                     "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", _
                                     "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z", "-", ".", " ", _
                                     "$", "/", "+", "%"} ' If this string needs to be changed, the CutString proc will also need changes to account for the length of the longest
        On Error GoTo LocalError
        Dim iTotal As Integer

        For iCtr2 = 1 To Len(sBarcode)
            For iCtr1 = 0 To 42
                If Mid(sBarcode, iCtr2, 1) = aryCharacter(iCtr1) Then
                    iTotal = iTotal + iCtr1
                    Exit For
                End If
            Next
        Next
        ' For a non-negative total this matches a plain Mod, e.g. 50 becomes 7 and the appended
        ' character is "7".
        If iTotal > 42 Then iTotal = iTotal Mod 43
        sBarcode = sBarcode & aryCharacter(iTotal)
        Return sBarcode
LocalError:
        RaiseMessage(Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Stores the number and description in m_MsgNum and m_MsgDesc before raising Message. Any
    ''' exception from a handler is swallowed, so reporting an error never throws back into the
    ''' caller.
    ''' </summary>
    Friend Sub RaiseMessage(ByVal iMsgNum As Integer, ByVal sMsgDesc As String)

        Try
            m_MsgDesc = sMsgDesc
            m_MsgNum = iMsgNum
            RaiseEvent Message(MsgNum, MsgDesc)
        Catch ex As Exception
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Expects a two-element array holding the number text at index 0 and the description at index
    ''' 1, and silently ignores arrays of any other size. This overload leaves m_MsgNum and
    ''' m_MsgDesc unchanged, and a non-numeric number text throws an exception that is swallowed.
    ''' </summary>
    Friend Sub RaiseMessage(ByVal ErrorConst() As String)
        Dim iMsgNum As Short
        Dim sDesc As String

        Try
            If UBound(ErrorConst) = 1 Then
                iMsgNum = ErrorConst(0)
                sDesc = ErrorConst(1)
                RaiseEvent Message(iMsgNum, sDesc)
            End If
        Catch ex As Exception
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Returns, as text, the value of the longest leading prefix that IsNumeric accepts. For
    ''' "12AB", the prefix "12A" fails, so the result is "12". A first character that is not numeric
    ''' gives "0", and empty input leaves the result unassigned.
    ''' </summary>
    Private Function GetVal(ByVal sString As String) As String
        Dim lPosition As Long
        Dim sValue As String
        Dim bInString As Boolean

        bInString = False
        If Len(sString) > 0 Then
            For lPosition = 1 To Len(sString)
                If Not IsNumeric(Left(sString, lPosition)) Then
                    sValue = Val(Left(sString, lPosition - 1))
                    GoTo Exit_Function
                End If
            Next
            sValue = Val(sString)
        End If
Exit_Function:
        GetVal = sValue
    End Function

    ''' <summary>
    ''' When the page's FormID is 30 or less and the lock flag at FormID / 2 is False, it draws "Not
    ''' Certified" three times in hatched light gray and replaces the page header and footer. For
    ''' example, FormID 4 checks flag 2. It returns True only when the watermark was drawn, and a
    ''' missing Graphics object fails a debug assertion and returns False.
    ''' </summary>
    Private Function DrawWatermark(ByRef e As System.Drawing.Graphics, _
        ByVal PageIndex As Integer) As Boolean

        If e Is Nothing Then
            Debug.Assert(False)
            Return False
        End If

        Dim fntDraft As Font
        Dim brush As New HatchBrush(HatchStyle.Percent30, Color.LightGray, Color.Transparent)

        'Only draw watermark if the form is not certified, but this functionality relies
        'entirely on the print formid. If the print formid's don't match the watermark font
        'won't show
        If _Pages.Item(PageIndex).FormID <= 30 AndAlso _
           Not maryFormLock(_Pages.Item(PageIndex).FormID / 2) Then
          
            fntDraft = New Font("Courier New", 60)

            ' The three copies sit at the same x position and are spaced 800 units apart down the
            ' page in the Graphics object's current units.
            e.DrawString("Not Certified", fntDraft, brush, 200, 400)
            e.DrawString("Not Certified", fntDraft, brush, 200, 1200)
            e.DrawString("Not Certified", fntDraft, brush, 200, 2000)

            _Pages.Item(PageIndex).PageHeader = "THIS IS NOT A VALID EFAST FORM"
            _Pages.Item(PageIndex).PageFooter = "THIS IS NOT A VALID EFAST FORM"

            Return True

        Else

            Return False

        End If


    End Function


End Class
