Imports System.IO
Imports System.Threading
Imports Xunit

' Both tests listen on port 25, so they stay in this one class and do not run in parallel.
Public Class AlertTests

    ''' <summary>
    ''' Process1 is "sleep", which the test itself starts, so only the six names after it are absent
    ''' and mailed about.
    ''' </summary>
    Private ReadOnly names As String() = {"sleep", "notepad", "calc", "mspaint", "wordpad", "winword", "excel"}

    <Fact>
    Public Sub MailsEachAbsentProcessOnEveryTickUntilStopped()
        Dim running As Process = Process.Start("sleep", "60")
        Using smtp As New SmtpListener()
            Dim service As Process = ServiceHost.Start(Config(1000, {"a@localhost", "b@localhost"}, names))
            Dim mails As List(Of String) = smtp.Received(12)
            ServiceHost.Stop(service)
            Assert.True(mails.Count >= 12)
            For i As Integer = 0 To 11
                ' Index i Mod 6 + 1 cycles through names 1 to 6 and skips sleep: i = 6 gives
                ' notepad again, so twelve mails are two rounds of six alerts in Process order.
                Dim alert As String = names(i Mod 6 + 1) & " Process Down on testhost"
                Assert.Contains("MAIL FROM:<isrunning@localhost>" & vbLf & "RCPT TO:<a@localhost>" & vbLf & "RCPT TO:<b@localhost>" & vbLf, mails(i))
                Assert.Contains("Subject: " & alert & vbLf, mails(i))
                Assert.EndsWith(vbLf & vbLf & alert & vbLf & "." & vbLf, mails(i))
            Next
            ' Once the service is stopped, three more one-second periods must pass with no new
            ' mail.
            Dim count As Integer = smtp.Received(0).Count
            Thread.Sleep(3000)
            Assert.Equal(count, smtp.Received(0).Count)
        End Using
        running.Kill()
    End Sub

    <Fact>
    Public Sub SendsNothingWithoutSmtpToAndGoesOn()
        Using smtp As New SmtpListener()
            Dim service As Process = ServiceHost.Start(Config(1000, {}, Absent))
            Thread.Sleep(3000)
            Assert.Empty(smtp.Received(0))
            Assert.False(service.HasExited)
            ' The service is still running, so it must pick up the rewritten config.xml with one
            ' recipient and send a first mail for notepad, the first Absent name.
            File.WriteAllText(Path.Combine(service.StartInfo.WorkingDirectory, "config.xml"), Config(1000, {"a@localhost"}, Absent))
            Assert.Contains("Subject: notepad Process Down on testhost" & vbLf, smtp.Received(1)(0))
            ServiceHost.Stop(service)
        End Using
    End Sub

End Class
