' Part of the stand-ins for RLECOMPRESSLib.Compress and RLECOMPRESSLib2008.Compress (the outside
' RLE compression and printing libraries of 002 and 001): what both compress and send the same way.
' RunLengthEncode writes a raster row in the PostScript RunLengthDecode format, HexLines carries
' the bytes as ASCIIHexDecode text, cupsPrintFile hands the finished document to CUPS.
Imports System.IO
Imports System.Text

Friend Module RunLengthPostScript

    Public Declare Ansi Function cupsPrintFile Lib "libcups" (ByVal printer As String, ByVal filename As String, _
            ByVal title As String, ByVal numOptions As Integer, ByVal options As IntPtr) As Integer

    Public Function Points(ByVal pixels As Integer, ByVal dpi As Single) As String
        Return (pixels * 72.0 / dpi).ToString("0.###", Globalization.CultureInfo.InvariantCulture)
    End Function

    ' Runs of two or more equal bytes become (257 - count, byte); the bytes between them go as
    ' (count - 1, bytes); no group is longer than 128.
    Public Sub RunLengthEncode(ByVal row() As Byte, ByVal output As HexLines)
        Dim n As Integer = row.Length
        Dim i As Integer = 0
        While i < n
            Dim j As Integer = i + 1
            While j < n AndAlso j - i < 128 AndAlso row(j) = row(i)
                j += 1
            End While
            If j - i >= 2 Then
                output.Add(257 - (j - i))
                output.Add(row(i))
            Else
                While j < n AndAlso j - i < 128 AndAlso Not (j + 1 < n AndAlso row(j) = row(j + 1))
                    j += 1
                End While
                output.Add(j - i - 1)
                For k As Integer = i To j - 1
                    output.Add(row(k))
                Next
            End If
            i = j
        End While
    End Sub

    ' The compressed bytes as ASCIIHexDecode text, in lines of 78 characters, ended by ">".
    Public NotInheritable Class HexLines
        Private ReadOnly myWriter As StreamWriter
        Private ReadOnly myLine As New StringBuilder(80)

        Public Sub New(ByVal writer As StreamWriter)
            myWriter = writer
        End Sub

        Public Sub Add(ByVal value As Integer)
            myLine.Append(value.ToString("X2"))
            If myLine.Length >= 78 Then
                myWriter.WriteLine(myLine.ToString())
                myLine.Length = 0
            End If
        End Sub

        Public Sub Finish()
            myWriter.WriteLine(myLine.ToString() & ">")
            myLine.Length = 0
        End Sub
    End Class

End Module
