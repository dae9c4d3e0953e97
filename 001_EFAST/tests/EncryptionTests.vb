Imports System.IO
Imports EFAST
Imports Xunit
Imports Outcome = EFAST.EFASTPrint2008.ePrintJobOutcome

' Encrypting a DOL for modem transmission, through the efcryp32 stand-in.
Public Class EncryptionTests

    Private Const CryptRecord As String = "0040****CRYPT"

    Private Shared Function Attach(ByVal h As Host) As Host
        Dim attFile = Path.Combine(h.Dir, "report.txt")
        File.WriteAllText(attFile, "attached report")
        Dim a As New Attachment()
        a.FileName = attFile
        a.Attachment_Format = Att_Format.txt
        h.Filing.Attachments.Add(a)
        Return h
    End Function

    ' A written floppy DOL with its attachment, its transmission type changed to the one given.
    Private Shared Function WrittenDol(ByVal transType As String) As Host
        Dim h = Attach(New Host())
        h.AddFiling()
        h.Filing.CreateDOL = True
        Assert.Equal(0, h.Filing.CreateELF(1, False))
        Dim dolFile = Path.Combine(h.Dir, "TESTFIL.DOL")
        Dim dol = File.ReadAllText(dolFile)
        File.WriteAllText(dolFile, dol.Substring(0, 34) & transType & dol.Substring(35))
        h.Filing.EncryptionKey = "filer key"
        Return h
    End Function

    ' A modem DOL with TheDOLEncrypt is written encrypted with its attachment,
    ' the .RDY file beside it, EncryptionComplete raised, and no plain copy left in Temp.
    <Fact>
    Public Sub ModemDolEncrypted()
        Dim h = Attach(New Host())
        h.AddFiling()
        h.Modem()
        h.Filing.TheDOLEncrypt = True

        Assert.Equal(0, h.Filing.CreateELF(1, False))

        Assert.StartsWith(CryptRecord, h.ReadElf(".DOL"))
        Assert.StartsWith(CryptRecord, h.ReadElf(".001"))
        Assert.Equal("JF", h.ReadElf(".RDY").Trim())
        Assert.Single(h.Encrypted)
        Assert.Contains(Outcome.EncryptionComplete, h.Outcomes)
        Assert.Equal(Outcome.ELFFilingSaved, h.Outcomes.Last())
        Assert.Empty(Directory.GetFiles(Path.Combine(h.Dir, "Temp")))
    End Sub

    ' EncryptDOL encrypts a written modem DOL with its attachment.
    <Fact>
    Public Sub EncryptDol()
        Dim h = WrittenDol("M")

        Assert.True(h.Filing.EncryptDOL(1))

        Assert.StartsWith(CryptRecord, h.ReadElf(".DOL"))
        Assert.StartsWith(CryptRecord, h.ReadElf(".001"))
        Assert.Equal("JF", h.ReadElf(".RDY").Trim())
        Assert.Single(h.Encrypted)
    End Sub

    ' EncryptDOL refuses a DOL that is not for modem transmission or is missing, and reports a
    ' failed encryption (no key given).
    <Theory>
    <InlineData("D", "filer key", 20012)>
    <InlineData("", "filer key", 20011)>
    <InlineData("M", "", 20009)>
    Public Sub EncryptDolRefused(ByVal transType As String, ByVal key As String, ByVal code As Integer)
        Dim h = WrittenDol(transType)
        If transType = "" Then File.Delete(Path.Combine(h.Dir, "TESTFIL.DOL"))
        h.Filing.EncryptionKey = key

        Assert.False(h.Filing.EncryptDOL(1))

        Assert.Contains(code, h.Messages)
        Assert.Equal(Outcome.UnableToEncryptFiling, h.Outcomes.Last())
        Assert.Empty(h.Encrypted)
    End Sub

    ' A filing is not appended to an encrypted DOL.
    <Fact>
    Public Sub AppendToEncryptedDolRefused()
        Dim first As New Host()
        first.AddFiling()
        first.Modem()
        Assert.Equal(0, first.Filing.CreateELF(1, False))
        Dim encrypted = first.ReadElf(".DOL")
        Dim second As New Host()
        second.Filing.ELFCreateLocation = first.Dir
        second.AddFiling()
        second.Modem()

        Assert.Equal(20001, second.Filing.CreateELF(2, True))

        Assert.Contains(20001, second.Messages)
        Assert.Equal(Outcome.UnableToCreateOrAppendELF, second.Outcomes.Last())
        Assert.Equal(encrypted, first.ReadElf(".DOL"))
    End Sub

    ' A failed encryption leaves the plain DOL and its attachment where they were, so it can be
    ' encrypted once the key is given.
    <Fact>
    Public Sub FailedEncryptionKeepsDol()
        Dim h = WrittenDol("M")
        h.Filing.EncryptionKey = ""

        Assert.False(h.Filing.EncryptDOL(1))

        Assert.StartsWith("0064****TRANS", h.ReadElf(".DOL"))
        Assert.Equal("attached report", h.ReadElf(".001"))
        h.Filing.EncryptionKey = "filer key"
        Assert.True(h.Filing.EncryptDOL(1))
        Assert.StartsWith(CryptRecord, h.ReadElf(".DOL"))
    End Sub

    ' A modem DOL whose attachment cannot be copied is neither encrypted nor reported saved.
    <Fact>
    Public Sub ModemDolAttachmentMissing()
        Dim h As New Host()
        Dim a As New Attachment()
        a.FileName = Path.Combine(h.Dir, "gone.txt")
        a.Attachment_Format = Att_Format.txt
        h.Filing.Attachments.Add(a)
        h.AddFiling()
        h.Modem()

        Assert.Equal(20009, h.Filing.CreateELF(1, False))

        Assert.Contains(20008, h.Messages)
        Assert.Equal(Outcome.UnableToCreateOrAppendELF, h.Outcomes.Last())
        Assert.DoesNotContain(Outcome.ELFFilingSaved, h.Outcomes)
        Assert.Empty(h.ElfFiles)
    End Sub

End Class
