''' <summary>
''' 008's mail job, run by the built console from an action line: the queued .email files go to the console's mail
''' host, which resolves to the SMTP sink .ci/servers.sh starts on 127.0.0.1:587; the sink takes mail only after
''' STARTTLS, keeps each mail in the Maildir &lt;temp&gt;/selnoNia-mail and notes the TLS version in its X-TLS header.
''' </summary>
Public Class ConsoleMailTests

    ''' <summary>The sink's mail whose subject is given, as the Maildir keeps it (lines end in LF).</summary>
    Private Shared Function Mail(sSubject As String) As String
        Return Directory.GetFiles(Path.Combine(Path.GetTempPath(), "selnoNia-mail", "new")).Select(AddressOf File.ReadAllText).
            Single(Function(s) s.Contains("Subject: " & sSubject & vbLf))
    End Function

    <Fact>
    Public Sub SendAllEmails_QueuedMailsSent_OneWithAMissingAttachmentStaysQueued()
        Dim sRoot As String = NewFolder("mail_root")
        Dim sQueue As String = Path.Combine(sRoot, "TransferQueue", "emails")
        Dim sU As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        Directory.CreateDirectory(sQueue)
        File.WriteAllText(Path.Combine(sRoot, "report.csv"), "a,b" & vbCrLf & "1,2")
        File.WriteAllLines(Path.Combine(sQueue, "a.email"), {"ann@site.example", "Plain " & sU, "Line one\nLine two", ""})
        File.WriteAllLines(Path.Combine(sQueue, "b.email"), {"bob@site.example", "Report " & sU, "See attached", Path.Combine(sRoot, "report.csv")})
        File.WriteAllLines(Path.Combine(sQueue, "c.email"), {"cy@site.example", "Lost " & sU, "Gone", Path.Combine(sRoot, "missing.csv")})

        RunConsole(NewHome("mail", "SMTPPASSWORD=pass"), "K-TEST | SendAllEmails | " & sRoot)

        Dim sPlain As String = Mail("Plain " & sU)
        Assert.Contains("To: ann@site.example", sPlain)
        Assert.Contains("X-TLS: TLSv", sPlain)
        Assert.Contains("Line one" & vbLf & "Line two", sPlain)
        Dim sReport As String = Mail("Report " & sU)
        Assert.Contains("To: bob@site.example", sReport)
        Assert.Contains("report.csv", sReport)
        Assert.Contains(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("a,b" & vbCrLf & "1,2")), sReport)
        ' sent mails leave the queue; the one whose attachment is missing stays for the next pass
        Assert.Equal({"c.email"}, Directory.GetFiles(sQueue).Select(AddressOf Path.GetFileName))
        Assert.Empty(Directory.GetFiles(Path.Combine(Path.GetTempPath(), "selnoNia-mail", "new")).Where(Function(s) File.ReadAllText(s).Contains("Lost " & sU)))
    End Sub

End Class
