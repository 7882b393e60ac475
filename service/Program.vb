Imports Expand.Communication
Imports Expand.Communication.Services.Win

''' <summary>
''' The server program: loads the settings store, creates the server with its sites, starts the
''' auto-start sites and runs until standard input closes or Ctrl+C, then stops all sites.
''' </summary>
Module Program

    ''' <summary>
    ''' Order matters: the settings store comes first because the Server is built from it, and the
    ''' mailer and both Server services are set before the Server exists.
    ''' </summary>
    Sub Main()
        Dim store = ServerSettingHelper.GetSettingsStore()
        SmtpHelper.RegisterIMailer()
        Expand.Communication.Server.LicenseService = New ExpandCentralStandIn
        Expand.Communication.Server.VersionService = New ExpandCentralStandIn
        Dim server As New Server(store)
        ' Both handlers are attached before AutoStart, so messages and errors raised while the
        ' auto-start sites come up reach the console.
        AddHandler server.LogInfo, Sub(message) Console.WriteLine($"{Now:HH:mm:ss} INFO  {message}")
        ' The inner exception's message is appended only when the error carries one; otherwise the
        ' line ends at e.Message.
        AddHandler server.ErrorOccurred, Sub(sender, e) Console.WriteLine($"{Now:HH:mm:ss} ERROR {e.Message}{If(e.Exception Is Nothing, "", " - " & e.Exception.Message)}")
        Console.WriteLine($"{Now:HH:mm:ss} INFO  Server {store.Service.ServiceName} started")
        server.AutoStart()

        ' Ctrl+C and the end of standard input both set this one event; whichever comes first
        ' releases WaitOne below.
        Dim stopRequested As New Threading.ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               ' Cancelling the key press keeps the process alive,
                                               ' so Main still reaches StopAll instead of being
                                               ' ended at once.
                                               e.Cancel = True
                                               stopRequested.Set()
                                           End Sub
        ' ReadLine returns Nothing only when standard input ends, so piped or redirected input
        ' stops the server at its end; the thread is background so it never keeps the process
        ' alive after Main returns.
        Dim stdinReader As New Threading.Thread(Sub()
                                                   While Console.In.ReadLine() IsNot Nothing
                                                   End While
                                                   stopRequested.Set()
                                               End Sub) With {.IsBackground = True}
        stdinReader.Start()
        stopRequested.WaitOne()

        server.StopAll()
        Console.WriteLine($"{Now:HH:mm:ss} INFO  Server stopped")
    End Sub

End Module
