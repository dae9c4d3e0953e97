Imports System.IO
Imports EFAST

' The library keeps shared state (spooler queue, wait indicator, trace switches), so the tests run
' one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A host as the library's callers are: one filing object with its events recorded.</summary>
Public Class Host
    Public ReadOnly Filing As New EFASTPrint2008()
    Public ReadOnly Outcomes As New List(Of EFASTPrint2008.ePrintJobOutcome)
    Public ReadOnly Comments As New List(Of String)
    Public ReadOnly Messages As New List(Of Integer)
    Public ReadOnly ElfFiles As New List(Of String)
    Public ReadOnly Dir As String
    Public OnOutcome As Action(Of EFASTPrint2008.ePrintJobOutcome)

    Public Sub New(Optional ByVal filingName As String = "TESTFIL")
        Dir = Path.Combine(Path.GetTempPath(), "efast2008-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        AddHandler Filing.EFASTProcessJobOutcome, Sub(n, name, c, dt, o, f, p)
                                                      SyncLock Outcomes
                                                          Outcomes.Add(o)
                                                          Comments.Add(c)
                                                      End SyncLock
                                                      If OnOutcome IsNot Nothing Then OnOutcome(o)
                                                  End Sub
        AddHandler Filing.Message, Sub(num, desc) Messages.Add(num)
        AddHandler Filing.ELFCreated, Sub(fullPath, name) ElfFiles.Add(fullPath)
        With Filing
            .ThePrintJobNumber = 7
            .ThePrintJobName = "Job " & filingName
            .ELFCreateLocation = Dir
            .FilingName = filingName
            .EFIN = "1234"
            .EIN = "12345678"
            .SoftwareDevIDCode = "123"
            .RecordTypeIndicator = RecordType.Test
            .TransmissionType = TransType.FloppyDisk
        End With
    End Sub

    Public Function AddPage(ByVal form As Pages.FormTypes, ByVal page As Short) As Page
        Return Filing.Pages.AddItem(form, page, Filing.TheEFAST_DS)
    End Function

    Public Sub SetValue(ByVal p As Page, ByVal field As String, ByVal value As String)
        p.Fields(Filing.TheEFAST_DS).ItemByKey(field).Value = value
    End Sub

    ''' <summary>A 5500 page 1 and a Schedule A page 1 with the values a filer gives.</summary>
    Public Sub AddFiling()
        Dim p1 = AddPage(Pages.FormTypes.Form5500, 1)
        SetValue(p1, "FORM-PLAN-YEAR-BEGIN-DATE", "20080101")
        SetValue(p1, "FORM-TAX-PRD", "20081231")
        SetValue(p1, "PLAN-NAME1", "acme plan")
        SetValue(p1, "PLAN-NUM", "001")
        Dim sa = AddPage(Pages.FormTypes.ScheduleA, 1)
        SetValue(sa, "INS-CARRIER-NAME", "mutual co")
    End Sub

    Public Function ReadElf(ByVal ext As String) As String
        Return File.ReadAllText(Path.Combine(Dir, Filing.FilingName & ext))
    End Function
End Class
