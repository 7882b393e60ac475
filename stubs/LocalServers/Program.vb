' Stand-ins for the outside servers a site talks to, for runs of the server program on this
' machine: an SMTP server (netDumbster) on each site's SMTP port and the SMS gateway stand-in on
' each site's SmsGatewayUrl, both on 127.0.0.1, as the settings file names them. It prints what
' arrives and runs until it is stopped (Ctrl+C or kill).
Imports System.Net
Imports Expand.Core.Setting
Imports netDumbster.smtp

Module Program

    Sub Main(args As String())
        Dim store = XmlServerSettingStore.Load(args(0))
        For Each site In store.Sites
            Dim smtp = Configuration.Configure().WithAddress(IPAddress.Loopback).WithPort(site.Email.SmtpPort).Build()
            AddHandler smtp.MessageReceived, Sub(sender, e) Console.WriteLine($"SMTP {site.SiteCode}: from {e.Message.FromAddress} to {String.Join(", ", e.Message.ToAddresses.Select(Function(a) a.ToString))}: {e.Message.Headers("Subject")}")
            Dim gateway As New Stubs.Sms.SmsGatewayStub
            gateway.Start(site.SmsGatewayUrl.TrimEnd("/"c) & "/")
            Console.WriteLine($"Site {site.SiteCode}: SMTP on 127.0.0.1:{site.Email.SmtpPort}, SMS gateway on {site.SmsGatewayUrl}")
        Next
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
