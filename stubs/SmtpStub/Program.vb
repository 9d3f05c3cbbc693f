' SMTP stand-in for running and testing the site here: not a mail server. On 127.0.0.1 it offers
' STARTTLS with the certificate given and AUTH (accepting any login), through the SmtpServer
' package, and writes each message it receives to the folder given, one .eml file a message.
' Usage: SmtpStub port certificate.pfx folder
Imports System.Buffers
Imports System.IO
Imports System.Net
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports SmtpServer
Imports SmtpServer.Authentication
Imports SmtpServer.ComponentModel
Imports SmtpServer.Protocol
Imports SmtpServer.Storage

Module Program
    Sub Main(args As String())
        Dim certificate = X509CertificateLoader.LoadPkcs12FromFile(args(1), "")
        Dim options = New SmtpServerOptionsBuilder().ServerName("localhost").Endpoint(
            Sub(endpoint) endpoint.Endpoint(New IPEndPoint(IPAddress.Loopback, CInt(args(0)))).Certificate(certificate).SupportedSslProtocols(SslProtocols.Tls Or SslProtocols.Tls12).AllowUnsecureAuthentication(False).AuthenticationRequired(True)).Build()
        Dim services As New ServiceProvider()
        services.Add(New FolderStore(args(2)))
        services.Add(New DelegatingUserAuthenticator(Function(user, password) True))
        Console.WriteLine("SMTP stand-in listening on 127.0.0.1:" & args(0))
        Dim server As New SmtpServer.SmtpServer(options, services)
        server.StartAsync(CancellationToken.None).Wait()
    End Sub
End Module

Public Class FolderStore
    Inherits MessageStore
    ReadOnly folder As String

    Public Sub New(folder As String)
        Me.folder = folder
        Directory.CreateDirectory(folder)
    End Sub

    Public Overrides Async Function SaveAsync(context As ISessionContext, transaction As IMessageTransaction, buffer As ReadOnlySequence(Of Byte), cancellationToken As CancellationToken) As Task(Of SmtpResponse)
        Await File.WriteAllBytesAsync(Path.Combine(folder, Guid.NewGuid().ToString() & ".eml"), buffer.ToArray(), cancellationToken)
        Return SmtpResponse.Ok
    End Function
End Class
