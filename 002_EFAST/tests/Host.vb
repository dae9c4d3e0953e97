Imports System.IO
Imports System.Threading
Imports EFAST
Imports Outcome = EFAST.EFASTPrint2005.ePrintJobOutcome

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

' The host's side of EFASTPrint2005 as a program joins it: a filing with its handlers, built from
' the shipped form layout, writing into a folder of its own.
Friend Class Host

    Public ReadOnly Filing As New EFASTPrint2005()
    Public ReadOnly Folder As String
    Public ReadOnly Outcomes As New List(Of Outcome)
    Public ReadOnly Comments As New List(Of String)
    Public ReadOnly Messages As New List(Of Integer)
    Public ReadOnly Created As New List(Of String)
    Public Acknowledge As Boolean

    Public Sub New(Optional ByVal folder As String = Nothing, Optional ByVal jobNumber As Integer = 1)
        If folder Is Nothing Then folder = Path.Combine(Path.GetTempPath(), "efast2005-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Me.Folder = folder & Path.DirectorySeparatorChar
        AddHandler Filing.EFASTProcessJobOutcome, AddressOf OnOutcome
        AddHandler Filing.Message, Sub(n, d) Messages.Add(n)
        AddHandler Filing.ELFCreated, Sub(p, n) Created.Add(p)
        With Filing
            .ELFCreateLocation = Me.Folder
            .FilingName = "PLAN2005"
            .EFIN = "123456"
            .EIN = "987654321"
            .SoftwareDevIDCode = "X01"
            .RecordTypeIndicator = RecordType.Test
            .TransmissionType = TransType.FloppyDisk
            .ThePrintJobNumber = jobNumber
            .ThePrintJobName = "job " & jobNumber
        End With
    End Sub

    Private Sub OnOutcome(ByVal job As Integer, ByVal name As String, ByVal note As String, ByVal dt As String, _
                          ByVal anOutcome As Outcome, ByVal folder As String, ByVal printer As String)
        SyncLock Outcomes
            Outcomes.Add(anOutcome)
            Comments.Add(note)
        End SyncLock
        If Acknowledge Then Filing.TheStatusIsUpdated = True
    End Sub

    Public ReadOnly Property DS() As DataSet
        Get
            Return Filing.TheEFAST_DS
        End Get
    End Property

    ' A Form 5500 (pages 1 to 3) and a Schedule A page with values, and one attached file.
    Public Function WithFiling(Optional ByVal planName As String = "Acme Plan") As Host
        Dim p1 As Page = Filing.Pages.AddItem(Pages.FormTypes.Form5500, 1, DS)
        p1.Fields(DS)("PLAN-YEAR-BEGIN").Value = "20050101"
        p1.Fields(DS)("PLAN-NAME").Value = planName
        p1.Fields(DS)("PLAN-NUM").Value = "001"
        p1.Fields(DS)("ENTITY-CODE2").Value = "X"
        p1.Fields(DS)("FUNDING-IND1").Value = "X"
        p1.Fields(DS)("ADMIN-NAME").Value = "Pat"
        Filing.Pages.AddItem(Pages.FormTypes.Form5500, 2, DS).Fields(DS)("TOT-PARTCP-BOY-CNT").Value = "42"
        Filing.Pages.AddItem(Pages.FormTypes.Form5500, 3, DS)
        Filing.Pages.AddItem(Pages.FormTypes.ScheduleA, 1, DS).Fields(DS)("INS-CARRIER-NAME").Value = "Mutual"
        Dim report As String = Folder & "report.pdf"
        File.WriteAllText(report, "%PDF-1.4 report")
        Dim att As New Attachment()
        att.FileName = report
        att.Attachment_Format = Att_Format.PDF
        att.Attachment_Type = Att_Types.ActuarialAttachment
        Filing.Attachments.Add(att)
        Return Me
    End Function

    Public Function Has(ByVal anOutcome As Outcome) As Boolean
        SyncLock Outcomes
            Return Outcomes.Contains(anOutcome)
        End SyncLock
    End Function

    Public Function WaitFor(ByVal anOutcome As Outcome, Optional ByVal ms As Integer = 20000) As Boolean
        Dim limit As Date = Now.AddMilliseconds(ms)
        Do Until Has(anOutcome) OrElse Now > limit
            Thread.Sleep(25)
        Loop
        Return Has(anOutcome)
    End Function

    Public Function Text(ByVal fileName As String) As String
        Return File.ReadAllText(Folder & fileName)
    End Function

    ' A spooler thread for one test; Stop ends it.
    Public Shared Function StartSpooler() As PrintSpooler
        Dim spooler As New PrintSpooler()
        spooler.TheThread.IsBackground = True
        spooler.StartTheThread()
        Return spooler
    End Function

    Public Shared Sub [Stop](ByVal spooler As PrintSpooler)
        spooler.TheThread.Abort()
        spooler.TheThread.Join()
    End Sub

End Class
