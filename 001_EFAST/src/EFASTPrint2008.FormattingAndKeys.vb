Option Strict Off
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Reflection
Imports System.Management
Imports System.Diagnostics
Imports System.ComponentModel
Imports System.Security
Imports Microsoft.Win32
Imports System.Resources


Partial Public Class EFASTPrint2008


#Region " Members "

    Private Const m_def_DraftFontSize As Integer = 10

#End Region


    ''' <summary>
    ''' Rewrites a raw field value into its printed form according to the display format code. It
    ''' also sets the alignment in the caller's StringFormat for dates, check marks, C/P, Y/N, date
    ''' parts and the decimal formats; every other code leaves the caller's alignment as it was.
    ''' Formats not listed fall to Case Else. An error raises a Message event and returns Nothing,
    ''' and an empty result is traced at warning level.
    ''' </summary>
    Private Function EPFormat(ByVal sFieldText As String, ByVal sFieldDisplayFormat As String, ByVal iFieldDisplayLength As Integer, ByVal iFieldLength As Integer, ByRef myFormat As StringFormat, ByVal sFieldFormat As String) As String

        ' Keeps the untouched input so the empty-result trace at the end can show what came in.
        Dim sInputFieldText As String = sFieldText

        On Error GoTo EPFormatError

        Select Case sFieldDisplayFormat
            Case "MM/DD/YYYY"
                myFormat.Alignment = StringAlignment.Far
                If UCase(sFieldText) <> "N/A" And UCase(sFieldText) <> "N\A" And UCase(sFieldText) <> "NA" Then
                    ' Reorders an eight-character year-first date, so "20080315" becomes
                    ' "03/15/2008". The three spellings of "not applicable" pass through
                    ' unchanged.
                    sFieldText = Mid(sFieldText, 5, 2) & "/" & Right(sFieldText, 2) & "/" & Left(sFieldText, 4)
                End If
            Case "ENROLLMENT"
                If Len(sFieldText) > 2 Then
                    ' Puts a dash after the first two characters, so "ABCD" becomes "AB-CD". Text
                    ' of two characters or fewer is left alone.
                    sFieldText = Left(sFieldText, 2) & "-" & Right(sFieldText, Len(sFieldText) - 2)
                End If
            Case "ZIP"
                If Len(sFieldText) > 0 Then
                    If Len(sFieldText) > 5 Then
                        ' Splits a nine-digit ZIP after the fifth character, so "123456789"
                        ' becomes "12345-6789"; five or fewer characters stay as they are.
                        sFieldText = Mid(sFieldText, 1, 5) & "-" & Mid(sFieldText, 6, Len(sFieldText) - 5)
                    End If
                End If
            Case "X"
                myFormat.Alignment = StringAlignment.Center
                ' Only "1", "X" or "x" print a mark; every other value, including empty text,
                ' prints blank.
                If sFieldText = "1" Or sFieldText = "X" Or sFieldText = "x" Then
                    sFieldText = "X"
                Else
                    sFieldText = ""
                End If
            Case "C/P"
                myFormat.Alignment = StringAlignment.Center
                If Len(sFieldText) > 0 Then
                    ' The test ignores case, but the original case is kept, so "c" stays "c" while
                    ' any other letter is blanked.
                    If UCase(sFieldText) <> "C" And UCase(sFieldText) <> "P" Then
                        sFieldText = ""
                    End If
                End If
            Case "Y/N"
                myFormat.Alignment = StringAlignment.Center
                If Len(sFieldText) > 0 Then
                    ' Only the exact values "1"/"Y" and "2"/"N" are accepted; lowercase "y" or "n"
                    ' is blanked.
                    If sFieldText = "1" Or sFieldText = "Y" Then
                        sFieldText = "Y"
                    ElseIf sFieldText = "2" Or sFieldText = "N" Then
                        sFieldText = "N"
                    Else
                        sFieldText = ""
                    End If
                End If
            Case "MM", "DD", "YYYY"
                myFormat.Alignment = StringAlignment.Center
                If Len(sFieldText) > 0 Then
                    If IsNumeric(sFieldText) Then
                        ' Pads to at least two digits, so "3" becomes "03" and "2008" stays
                        ' "2008".
                        sFieldText = String.Format("{0:00}", Val(sFieldText))
                    End If
                End If
            Case "#0.0", "##0.00", "##0.0", "#0.00", _
                 "#,###,###,##0.00", "#,###,###,##0.00000"
                If Len(sFieldText) > 0 Then
                    myFormat.Alignment = StringAlignment.Far
                    If IsNumeric(sFieldText) Then
                        ' Accounting negatives such as "(500)" are rewritten as "-500". Without
                        ' this, Val would stop at the parenthesis and return 0.
                        If Mid(sFieldText, 1, 1) = "(" And Mid(sFieldText, Len(sFieldText), 1) = ")" Then
                            sFieldText = Replace(sFieldText, "(", "")
                            sFieldText = Replace(sFieldText, ")", "")
                            sFieldText = Replace(sFieldText, "-", "")
                            sFieldText = "-" & sFieldText
                        End If
                        Select Case sFieldDisplayFormat
                            Case "#0.0", "##0.0"
                                ' The raw value carries an implied single decimal place, so "125"
                                ' with "#0.0" prints "12.5".
                                sFieldText = String.Format("{0:" & sFieldDisplayFormat & "}", Val(sFieldText) / 10)
                            Case "##0.00", "#0.00", "#,###,###,##0.00"
                                ' Two implied decimals, so "12345" prints "123.45". The grouped
                                ' format is printed through "#####0.00", so no thousands
                                ' separators appear.
                                sFieldText = String.Format("{0:#####0.00}", Val(sFieldText) / 100)
                            Case "#,###,###,##0.00000"
                                ' Five implied decimals, so "1234567" prints "12.34567".
                                sFieldText = String.Format("{0:#####0.00000}", Val(sFieldText) / 100000)
                        End Select
                    Else
                    End If
                End If
            ' These codes leave the text exactly as it came in.
            Case Is = "WRAP"
            Case Is = "0##"
            Case Is = "#"
                If Len(sFieldText) = 1 Then
                    ' Only single-character input is reformatted; a non-numeric character makes
                    ' Val return 0, so "a" prints "0".
                    sFieldText = String.Format("{0:0}", Val(sFieldText))
                End If
            Case Is = "##"
                If Len(sFieldText) > 0 And Len(sFieldText) <= 2 Then
                    ' Drops a leading zero from one or two characters, so "07" prints "7".
                    sFieldText = String.Format("{0:#0}", Val(sFieldText))
                End If
            Case Is = "###"
                If Len(sFieldText) > 0 And Len(sFieldText) <= 3 Then
                    sFieldText = String.Format("{0:##0}", Val(sFieldText))
                End If
            Case Is = "####0"
            Case Is = "#########", "000000000"
            Case Is = "##-#######", "0#-#######"
                If Len(sFieldText) > 0 And Len(sFieldText) <= 9 Then
                    If Len(sFieldText) > 2 Then
                        ' Inserts a dash after the second character of up to nine characters, so
                        ' "123456789" becomes "12-3456789".
                        sFieldText = Mid(sFieldText, 1, 2) & "-" & Mid(sFieldText, 3, Len(sFieldText) - 2)
                    End If
                End If
            Case Is = "###-###-####", "0##-###-####"
                If Len(sFieldText) > 0 And Len(sFieldText) <= 10 Then
                    If Len(sFieldText) > 4 Then
                        If Len(sFieldText) > 7 Then
                            ' Splits from the right into 3-3-4 groups, so "5551234567" becomes
                            ' "555-123-4567". Text longer than ten characters is left unchanged.
                            sFieldText = Mid(sFieldText, 1, Len(sFieldText) - 7) & "-" & _
                                Mid(sFieldText, Len(sFieldText) - 6, 3) & "-" & _
                                Mid(sFieldText, Len(sFieldText) - 3, 4)
                        Else
                            ' With five to seven characters only the last four are split off, so
                            ' "1234567" becomes "123-4567".
                            sFieldText = Mid(sFieldText, 1, Len(sFieldText) - 4) & "-" & _
                                Mid(sFieldText, Len(sFieldText) - 3, 4)
                        End If
                    End If
                End If
            Case Is = "##-#######-###", "0#-#######-###"
                If Len(sFieldText) > 0 And Len(sFieldText) <= 12 Then
                    If Len(sFieldText) > 2 Then
                        If Len(sFieldText) > 9 Then
                            ' For ten to twelve characters the groups are 2, 7 and the rest, so
                            ' "123456789012" becomes "12-3456789-012".
                            sFieldText = Mid(sFieldText, 1, 2) & "-" & _
                                Mid(sFieldText, 3, 7) & "-" & _
                                Mid(sFieldText, 10, Len(sFieldText) - 9)
                        Else
                            ' For three to nine characters only the first dash is inserted.
                            sFieldText = Mid(sFieldText, 1, 2) & "-" & _
                                Mid(sFieldText, 3, Len(sFieldText) - 2)
                        End If
                    End If
                End If
            Case Else
                If sFieldDisplayFormat <> "" Then
                    If IsDBNull(sFieldText) Then
                        sFieldText = ""
                    Else
                        ' A literal "0" and any non-numeric text are printed as given.
                        If sFieldText <> "0" Then
                            If IsNumeric(sFieldText) Then
                                If Mid(sFieldText, 1, 1) = "(" And Mid(sFieldText, Len(sFieldText), 1) = ")" Then
                                    sFieldText = Replace(sFieldText, "(", "")
                                    sFieldText = Replace(sFieldText, ")", "")
                                    sFieldText = Replace(sFieldText, "-", "")
                                    sFieldText = "-" & sFieldText
                                End If
                                ' Any format containing a comma is reduced to a plain whole number
                                ' without separators.
                                If InStr(sFieldDisplayFormat, ",") > 0 Then
                                    sFieldText = String.Format("{0:#####0}", Val(sFieldText))
                                Else
                                    ' Otherwise the display code is used directly as a .NET custom
                                    ' numeric format.
                                    sFieldText = String.Format("{0:" & sFieldDisplayFormat & "}", Val(sFieldText))
                                End If
                            Else
                            End If
                        End If
                    End If
                Else
                    ' With no display format, text is only cut to the display length, and a
                    ' display length of 0 means no limit.
                    If iFieldDisplayLength <> 0 And Len(sFieldText) > iFieldDisplayLength Then
                        sFieldText = Left(sFieldText, iFieldDisplayLength)
                    End If
                End If
        End Select

        EPFormat = sFieldText

        ' Blank output is traced with both format lengths and the original input, which helps find
        ' values that a format rejected.
        If sFieldText Is Nothing OrElse sFieldText = "" Then
            If DoTrace(TraceLevel.Warning) Then
                With New StackTrace(True)
                    With .GetFrame(0)
                        TracePrintCom("Empty field text. Display format: '" & sFieldDisplayFormat & "'. Input field text: " & sInputFieldText & _
                            ". Display field length: " & CStr(iFieldDisplayLength) & ". Field Length: " & CStr(iFieldLength), TraceLevel.Warning, .GetMethod.Name)
                    End With
                End With
            End If
        End If
        ' Leaves before the error label so a normal run does not fall into the handler.
        Exit Function

EPFormatError:
        ' Reports the failure through the Message event instead of throwing to the caller.
        RaiseMessage(Err.Number, Err.Description)
        If DoTrace(TraceLevel.Warning) Then
            With New StackTrace(True)
                With .GetFrame(0)
                    TracePrintCom("Error in formatting field text: " & Err.Description, TraceLevel.Warning, .GetMethod.Name)
                End With
            End With
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Doubles each lone ampersand and keeps existing pairs, so "A&amp;B" becomes "A&amp;&amp;B",
    ''' "A&amp;&amp;B" is unchanged, and "&amp;&amp;&amp;" becomes "&amp;&amp;&amp;&amp;".
    ''' </summary>
    Private Function FixAmpersand(ByVal sFieldText As String) As String

        Dim iAmphersand As Integer
        Dim iStart As Integer = 1

        Do
            iAmphersand = InStr(iStart, sFieldText, "&")
            If iAmphersand > 0 Then
                If Mid(sFieldText, iAmphersand + 1, 1) <> "&" Then
                    sFieldText = Left(sFieldText, iAmphersand) & "&" & Mid(sFieldText, iAmphersand + 1)
                End If
                ' Skips past the pair just found or made, so the same ampersand is never doubled
                ' twice.
                iStart = iAmphersand + 2
            End If
        Loop While iAmphersand > 0

        If DoTrace(TraceLevel.Verbose) Then
            With New StackTrace(True)
                With .GetFrame(0)
                    TracePrintCom("Fixing ampersand.", TraceLevel.Verbose, .GetMethod.Name)
                End With
            End With
        End If

        FixAmpersand = sFieldText
    End Function

    ''' <summary>
    ''' Returns the vendor code from the key and updates the form lock table from the form key that
    ''' the call hands back by reference. An invalid key leaves the form key empty, which Val turns
    ''' into 0, clearing every entry.
    ''' </summary>
    Private Function ValidateKey(ByVal sKey As String) As String
        Dim sFormKey As String

        ValidateKey = ValidateVendorKey(sKey, sFormKey)

        'unlock the forms authorized by the form key
        UnlockForms(Val(sFormKey))

        If DoTrace(TraceLevel.Verbose) Then
            With New StackTrace(True)
                With .GetFrame(0)
                    TracePrintCom("Validating key.", TraceLevel.Verbose, .GetMethod.Name)
                End With
            End With
        End If

    End Function

    '===========================================================================
    ' Name:         ValidateVendorKey
    ' Type:         Function
    ' Arguments:    key - registration number
    '               sFormKey - decoded form key
    ' Returns:      vendor code, "XX" if the key is not valid
    ' Purpose:      Decode print key and return the vendor code
    '===========================================================================
    Private Function ValidateVendorKey(ByVal sKey As String, ByRef sFormKey As String) As String
        ' Scratch values that hold each stage of the key as it is decoded.
        Dim sYear As String
        Dim sVendorCode As String
        Dim sPos As String
        Dim sBase As String        ' decoded key
        Dim iSPos As Integer
        Dim dDec As Double          ' decimal registration number
        ' Any key failing a check below returns this default.
        sVendorCode = "XX"

        sBase = sKey

        ' check the prefix
        If Len(sKey) > 12 Then

            ' Decoding only happens for keys longer than twelve characters that start with "E" and
            ' contain the "11EFAST22" marker.
            If Left(sKey, 1) = "E" Then
                ' find "11EFAST22"
                iSPos = InStr(1, sKey, "11EFAST22")

                ' if found, decode key
                If iSPos > 0 Then
                    ' remove marks
                    sBase = Left(sKey, iSPos - 1)
                    ' strip 'E'
                    sBase = Right(sBase, Len(sBase) - 1)
                    ' remove the last character of the key
                    sBase = Left(sBase, Len(sBase) - 1)
                    ' strip off year
                    sYear = Left(sBase, Len(sBase) - InStr(1, sBase, "Z"))
                    ' get form key
                    sFormKey = Right(sBase, Len(sBase) - InStr(1, sBase, "Z"))
                    ' convert vendor code from Hex to decimal
                    dDec = Val("&H" & sYear & "&")
                    ' convert the number to string and strip leading zeros
                    sYear = CStr(dDec)
                    ' get the vendor postion
                    sVendorCode = Format(CInt(sYear), "0#")

                    ' convert form from Hex to decimal
                    dDec = Val("&H" & sFormKey & "&")
                    ' remove year from the form key
                    sFormKey = Mid(CStr(dDec), 5)
                    '' get the year
                    sPos = Left(CStr(dDec), 4)

                    ' do not allow for anything else but 2008 print key
                    If Double.Parse(sPos) <> 2008 Then
                        ' The decimal form of the hex form key must begin with the digits 2008.
                        ' The digits after those four become the form key, so 200813 yields "13".
                        sVendorCode = "XX"
                        sFormKey = ""
                    End If
                End If
            End If
        End If

        ' Tracing happens whether or not the key decoded.
        If DoTrace(TraceLevel.Verbose) Then
            With New StackTrace(True)
                With .GetFrame(0)
                    TracePrintCom("Validate vendor key.", TraceLevel.Verbose, .GetMethod.Name)
                End With
            End With
        End If

        ' The vendor code is always two digits, or "XX" when the key is rejected.
        Return sVendorCode

    End Function

    ''' <summary>
    ''' Treats the number as a bit mask and sets each form lock entry, from 1 to mciFormCount, to
    ''' True when its bit is present.
    ''' </summary>
    Private Sub UnlockForms(ByVal iInputFormKey As Integer)
        Dim iBitPos As Integer
        ' Starts at 0.5 so that doubling it mciFormCount times gives the value of the highest bit,
        ' 2 to the power mciFormCount minus 1.
        Dim iFormKey As Single = 0.5

        For iBitPos = 1 To mciFormCount
            iFormKey = iFormKey + iFormKey
        Next iBitPos
        For iBitPos = mciFormCount To 1 Step -1
            ' Walks bits from high to low, subtracting each bit it finds. With three forms and
            ' input 5, entries 3 and 1 become True and entry 2 becomes False.
            If Int(iInputFormKey / iFormKey) > 0 Then
                maryFormLock(iBitPos) = True
                iInputFormKey = CInt(iInputFormKey - iFormKey)
            Else
                maryFormLock(iBitPos) = False
            End If
            ' Halves the bit value for the next lower position.
            iFormKey = CInt(iFormKey - iFormKey * 0.5)
        Next iBitPos

        If DoTrace(TraceLevel.Verbose) Then
            With New StackTrace(True)
                With .GetFrame(0)
                    TracePrintCom("Unlock forms.", TraceLevel.Verbose, .GetMethod.Name)
                End With
            End With
        End If

    End Sub

    ''' <summary>
    ''' Appends one check character using a modulo-43 sum over a 43-symbol table. Each character
    ''' adds its table index, and characters not in the table add nothing. For example, "AB" sums 10
    ''' + 11 = 21 and gets "L" appended.
    ''' </summary>
    Private Function GenerateChecksum(ByVal sBarcode As String) As String
        Dim iChkSum As Integer
        Dim iPosit As Integer
        ' The index of each entry is its value in the checksum sum.
        Dim aBarID(42) As String

        On Error GoTo GenerateChecksumError

        aBarID(0) = "0"
        aBarID(1) = "1"
        aBarID(2) = "2"
        aBarID(3) = "3"
        aBarID(4) = "4"
        aBarID(5) = "5"
        aBarID(6) = "6"
        aBarID(7) = "7"
        aBarID(8) = "8"
        aBarID(9) = "9"
        aBarID(10) = "A"
        aBarID(11) = "B"
        aBarID(12) = "C"
        aBarID(13) = "D"
        aBarID(14) = "E"
        aBarID(15) = "F"
        aBarID(16) = "G"
        aBarID(17) = "H"
        aBarID(18) = "I"
        aBarID(19) = "J"
        aBarID(20) = "K"
        aBarID(21) = "L"
        aBarID(22) = "M"
        aBarID(23) = "N"
        aBarID(24) = "O"
        aBarID(25) = "P"
        aBarID(26) = "Q"
        aBarID(27) = "R"
        aBarID(28) = "S"
        aBarID(29) = "T"
        aBarID(30) = "U"
        aBarID(31) = "V"
        aBarID(32) = "W"
        aBarID(33) = "X"
        aBarID(34) = "Y"
        aBarID(35) = "Z"
        aBarID(36) = "-"
        aBarID(37) = "."
        aBarID(38) = " "
        aBarID(39) = "$"
        aBarID(40) = "/"
        aBarID(41) = "+"
        aBarID(42) = "%"

        For iPosit = 1 To Len(sBarcode)
            Dim i As Integer
            For i = 0 To 42
                If Mid(sBarcode, iPosit, 1) = aBarID(i) Then
                    iChkSum = iChkSum + i
                    Exit For
                End If
            Next i
        Next iPosit

        ' Sums of 42 or less are already valid indexes, so the modulo only changes larger sums;
        ' for example, 50 becomes 7.
        If iChkSum > 42 Then
            iChkSum = iChkSum Mod 43
        End If
        sBarcode = sBarcode & aBarID(iChkSum)

        ' Returns before the error label. After an error, the function returns Nothing.
        Return sBarcode

GenerateChecksumError:
        RaiseMessage(Err.Number, Err.Description)
        If DoTrace(TraceLevel.Warning) Then
            With New StackTrace(True)
                With .GetFrame(0)
                    TracePrintCom("Error generating checksums: " & Err.Description, TraceLevel.Warning, .GetMethod.Name)
                End With
            End With
        End If
    End Function

    ''' <summary>
    ''' Stores the number and description in the fields behind the MsgNum and MsgDesc properties
    ''' before raising Message, so handlers that read those properties see the new values.
    ''' </summary>
    Friend Sub RaiseMessage(ByVal iMsgNum As Integer, ByVal sMsgDesc As String)
        Try
            'set private variables that will be read
            'by property procedures
            m_MsgDesc = sMsgDesc
            m_MsgNum = iMsgNum
            'raise the event
            RaiseEvent Message(MsgNum, MsgDesc)
        Catch ex As Exception
            'do nothing, don't let error
            'return to the client
        End Try
    End Sub

    ''' <summary>
    ''' Expects a two-element array holding the number and then the description. Any other size
    ''' raises nothing, and the stored message fields are not updated by this overload.
    ''' </summary>
    Friend Sub RaiseMessage(ByVal ErrorConst() As String)
        Try
            Dim lMsgNum As Short
            Dim sMsgDesc As String

            If UBound(ErrorConst) = 1 Then
                ' A number that does not fit in a Short throws here, and the Catch swallows it, so
                ' no event is raised.
                lMsgNum = CShort(ErrorConst(0))
                sMsgDesc = ErrorConst(1)

                'raise the event
                RaiseEvent Message(lMsgNum, sMsgDesc)
            Else
                'Invalid number of elements in the error constant array
            End If

        Catch ex As Exception
            'do nothing, don't let error
            'return to the client
        End Try
    End Sub

End Class
