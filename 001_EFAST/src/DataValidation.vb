''' <summary>
''' Finds the validation rows for one form and page in the first table of
''' EFASTPrint2008.TheValidationDS and turns each row's ValidationAction text into ValidationAction
''' objects. GetValidationActions calls GetValidationRows, which filters by FormId and Page. It then
''' checks each row again using the two tolerant readers, which give fallback values when a column
''' can't be read. Each row's text holds bar-separated entries, and each entry has three
''' colon-separated parts. Actions from every matching row are gathered into one array, and the
''' result is Nothing when there are none.
''' </summary>
Friend Class DataValidation
    Private myFieldNumber As Integer
    Private myValidationActions As ValidationAction()

    ''' <summary>
    ''' Gives SystemForms when the row is Nothing or its FormId can't be converted, so such a row
    ''' fails the form comparison in GetValidationActions unless SystemForms was requested.
    ''' </summary>
    Private Shared Function GetTheFormID(ByVal aRow As DataRow) As Pages.FormTypes
        If aRow Is Nothing Then
            Return Pages.FormTypes.SystemForms
        End If

        Try
            Return CType(aRow("FormId"), Pages.FormTypes)
        Catch ex As Exception
            Return Pages.FormTypes.SystemForms
        End Try
    End Function
    ''' <summary>
    ''' Gives -1 when the row is Nothing or its Page can't be read as a Short.
    ''' </summary>
    Private Shared Function GetThePageNumber(ByVal aRow As DataRow) As Short
        If aRow Is Nothing Then
            Return CShort(-1)
        End If

        Try
            Return CType(aRow("Page"), Short)
        Catch ex As Exception
            Return CShort(-1)
        End Try
    End Function

    ''' <summary>
    ''' For example, "PYB_PYE:X:Error||DisplayFormat:0##:Warning" yields two actions: the empty
    ''' middle entry is skipped, and an entry such as "A:B" without exactly three parts is dropped.
    ''' </summary>
    Public Shared Function GetValidationActions(ByVal formID As Pages.FormTypes, ByVal pageNumber As Short) As ValidationAction()
        Dim i As Integer
        Dim actionList As ValidationAction() = Nothing

        ' Nothing here means no row matched, so no actions are built.
        Dim aValidationRows As DataRow() = GetValidationRows(formID, pageNumber)
        If aValidationRows Is Nothing Then
            Return Nothing
        End If

        Try
            For Each aRow As DataRow In aValidationRows

                If aRow Is Nothing Then
                    Continue For
                End If

                Dim aFormID = GetTheFormID(aRow)
                Dim aPageNumber = GetThePageNumber(aRow)

                If aFormID <> formID Or aPageNumber <> pageNumber Then
                    Continue For
                End If

                ' A DBNull ValidationAction value throws on this cast, and the Catch then returns
                ' the actions gathered from earlier rows.
                Dim s As String = CType(aRow.Item("ValidationAction"), String)
                Dim anActionList(), aValidationAction() As String
                anActionList = s.Split(New Char() {"|"c})
                For Each s In anActionList
                    '22916 Avoids an Error 9 (subscript out of range) when text of validation string contains more than
                    'one bar operator (|) in "a row" and thereby adds a blank into the string seperated by bars.

                    If Not s Is Nothing AndAlso s.Length <> 0 Then
                        aValidationAction = s.Split(New Char() {":"c})
                        If aValidationAction.GetLength(0) = 3 Then
                            ' The array grows by one slot per accepted entry, and i counts entries
                            ' across all rows, not per row.
                            ReDim Preserve actionList(i)
                            actionList(i) = New ValidationAction(aValidationAction(0), aValidationAction(1), aValidationAction(2), aRow)
                            i += 1
                        Else
                            ' Ignore invalid validation string
                        End If
                    Else
                        'Informrmation is incomplete
                    End If
                Next
            Next
            Return actionList
        Catch ex As Exception
            ' Ignore invalid validation information
            Return actionList
        End Try
    End Function

    Private Shared Function GetValidationRows(ByVal formID As Pages.FormTypes, ByVal pageNumber As Short) As DataRow()
        ' Because this is a Static local, the table reference is read once on the first call and
        ' reused on every later call.
        Static theValidationTable As System.Data.DataTable = EFASTPrint2008.TheValidationDS.Tables(0)

        Dim nRows As Integer
        Dim someRows() As DataRow = Nothing
        Try
            For Each aRow As DataRow In theValidationTable.Rows
                ' If FormId or Page can't be converted, the exception ends the scan, and only the
                ' rows matched before that point are returned.
                If CInt(aRow("FormId")) = CInt(formID) And CShort(aRow("Page")) = pageNumber Then
                    ReDim Preserve someRows(nRows)
                    someRows(nRows) = aRow
                    nRows += 1
                End If
            Next
            ' Stays Nothing when no row matches.
            Return someRows
        Catch ex As Exception
            Return someRows
        End Try
    End Function
End Class
