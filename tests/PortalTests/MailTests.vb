Imports System.IO
Imports Xunit

Public Class MailTests
    <Fact>
    Public Sub OpeningWebmailDeliversTheOrderConfirmation()
        Dim folder = Environment.GetEnvironmentVariable("MAIL_FOLDER")
        ' A folder that does not exist yet counts as holding no files.
        Dim before = If(Directory.Exists(folder), Directory.GetFiles(folder).Length, 0)
        Dim browser As New Browser()
        browser.Open("webmail.aspx")
        Dim mails = Directory.GetFiles(folder)
        ' Opening the page must add exactly one file. The newest one by write time is then read.
        Assert.Equal(before + 1, mails.Length)
        Dim mail = File.ReadAllText(mails.OrderBy(Function(f) File.GetLastWriteTimeUtc(f)).Last())
        Assert.Contains("From: onlineorder@shop.example", mail)
        Assert.Contains("To: recipient@mail.example", mail)
        Assert.Contains("Subject: Order Confirmation", mail)
        ' A blank line must come before the closing text. TrimEnd ignores any trailing whitespace.
        Assert.EndsWith(vbCrLf & vbCrLf & "SYSTEM EMAIL", mail.TrimEnd())
    End Sub
End Class
