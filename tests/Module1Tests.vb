Public Class Module1Tests

    ' A temporary certificate store and bindings file for the stand-ins in stubs/, first on PATH.
    Private ReadOnly strTempFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private ReadOnly strBindingsFile As String = IO.Path.Combine(strTempFolder, "bindings.txt")

    Public Sub New()
        IO.Directory.CreateDirectory(IO.Path.Combine(strTempFolder, "my"))
        Environment.SetEnvironmentVariable("CERTUTIL_STORES", strTempFolder)
        Environment.SetEnvironmentVariable("NETSH_BINDINGS", strBindingsFile)
        Dim strStubs As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs"))
        ' The colon is the Unix PATH separator; prepending makes the stubs win over any real tools
        ' of the same name.
        Environment.SetEnvironmentVariable("PATH", strStubs & ":" & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    ' Puts a certificate named strName into the "my" store; its private key goes to strKeyOut.
    Private Function MakeCertificate(strName As String, strKeyOut As String) As String
        Dim strCertificateFile As String = IO.Path.Combine(strTempFolder, "my", strName & ".pem")
        ' The certificate PEM goes to stdout, redirected into the store file; with strKeyOut "-"
        ' the unencrypted key lands in that same file, while "/dev/null" leaves a certificate
        ' without a key.
        Process.Start("sh", "-c ""openssl req -x509 -newkey rsa:2048 -noenc -subj /CN=" & strName & " -keyout " & strKeyOut & " > " & strCertificateFile & " 2>/dev/null""").WaitForExit()
        Return strCertificateFile
    End Function

    Private Shared Function Run(ParamArray strArguments() As String) As String
        Dim myWriter As New IO.StringWriter()
        Dim myPreviousOut As IO.TextWriter = Console.Out
        Console.SetOut(myWriter)
        Try
            Module1.Main(strArguments)
        Finally
            ' Restoring in Finally keeps later output uncaptured even when Main throws.
            Console.SetOut(myPreviousOut)
        End Try
        Return myWriter.ToString()
    End Function

    <Fact>
    Public Sub ArgumentChecksSayWhatIsWrong()
        Assert.StartsWith("Incorrect number of parameters specified.", Run("-certificatename", "x"))
        Assert.StartsWith("Please specify parameters of -certificatename and -portnumber.", Run("-name", "x", "-portnumber", "443"))
        Assert.StartsWith("Please specify parameters of -certificatename and -portnumber.", Run("-certificatename", "x", "-port", "443"))
        ' The flags must come before their values, so a value ahead of its flag counts as missing.
        Assert.StartsWith("Please specify parameters of -certificatename and -portnumber.", Run("-certificatename", "x", "443", "-portnumber"))
        ' 0 and 65536 sit just outside 1 to 65535, and "abc" is not a number.
        For Each strPort As String In {"0", "65536", "abc"}
            Assert.StartsWith("Please specify a valid port number.", Run("-certificatename", "x", "-portnumber", strPort))
        Next
    End Sub

    <Fact>
    Public Sub BindsTheCertificateHashToThePort()
        Dim strThumbprint As String = New Security.Cryptography.X509Certificates.X509Certificate2(MakeCertificate("site", "-")).Thumbprint

        Run("-certificatename", "site", "-portnumber", "8443")
        ' Main does not wait for netsh: wait briefly for its whole line.
        Dim strBindings As String = ""
        Dim datDeadline As Date = Now.AddSeconds(10)
        ' Stops at the first newline or after 10 seconds; a timeout leaves partial text for the
        ' assertion to report.
        Do Until strBindings.EndsWith(vbLf) OrElse Now > datDeadline
            Threading.Thread.Sleep(100)
            If IO.File.Exists(strBindingsFile) Then strBindings = IO.File.ReadAllText(strBindingsFile)
        Loop
        ' Both sides are lowercased, so the thumbprint's hex case does not matter.
        Assert.Equal("ipport=0.0.0.0:8443 certstorename=my certhash=" & strThumbprint.ToLower & " appid={ab3c58f7-8316-42e3-bc6e-771d4ce4b201}",
                     strBindings.Trim().ToLower)
    End Sub

    <Fact>
    Public Sub UnknownCertificateIsNotBound()
        Assert.StartsWith("Certificate Not Found", Run("-certificatename", "missing", "-portnumber", "8443"))
        MakeCertificate("nokey", "/dev/null")
        Assert.StartsWith("Certificate Has No Private Key", Run("-certificatename", "nokey", "-portnumber", "8443"))
        ' Neither rejected run may have created the bindings file.
        Assert.False(IO.File.Exists(strBindingsFile))
    End Sub

End Class
