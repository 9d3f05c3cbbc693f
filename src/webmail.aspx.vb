Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Web
Imports System.Net.Mail
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Net

Partial Public Class webmail
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        SendOrderConfirmationEmail()
    End Sub

    Protected Sub SendOrderConfirmationEmail()
        Using mailMessage As New MailMessage()
            mailMessage.From = New MailAddress("onlineorder@shop.example")

            ' Add recipient(s)
            mailMessage.To.Add("recipient@mail.example")

            ' Set the subject
            mailMessage.Subject = "Order Confirmation"

            ' Set the body and enable HTML emails
            mailMessage.Body = "SYSTEM EMAIL"
            mailMessage.IsBodyHtml = True

            ' Create an SmtpClient instance
            Using smtpClient As New SmtpClient(ConfigurationManager.AppSettings("MailHost"))
                ' Set the port: SmtpClient speaks explicit TLS (STARTTLS), which port 587 offers, not the implicit SSL of port 465
                smtpClient.Port = 587 ' For STARTTLS

                smtpClient.Credentials = New NetworkCredential("onlineorder@shop.example", "<SMTP_PASSWORD>")
                smtpClient.EnableSsl = True
                ' Send the email
                smtpClient.Send(mailMessage)
            End Using
        End Using
    End Sub
End Class
