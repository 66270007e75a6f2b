''' <summary>
''' Binds a certificate from the "my" store to an HTTP.sys SSL port from the command line. Main
''' first checks the -certificatename and -portnumber switches. It then runs certutil to find the
''' certificate and read its hash, and passes that hash to netsh http add sslcert for the given
''' port. Each failure path prints a console message and ends without running netsh.
''' </summary>
Module Module1

    Sub Main(ByVal strStartupArguments() As String)

        Dim strCertificateName As String = ""
        Dim intArgumentCounter As Integer
        Dim strPortNumber As String = ""
        Dim strCertutilOutput As String = ""
        Dim strCertHash As String = ""
        Dim intPortNumber As Integer

        'Check for correct number of switches
        If UBound(strStartupArguments) <> 3 Then
            ' UBound of 3 means exactly four arguments, which is both switches each followed by
            ' its value.
            Console.WriteLine("Incorrect number of parameters specified. Please specify parameters of -certificatename and -portnumber.")
        Else

            'Process command line switches
            For intArgumentCounter = 0 To UBound(strStartupArguments) - 1
                ' The loop stops one short of the last index so the value at intArgumentCounter +
                ' 1 always exists. Switch matching ignores case, and a repeated switch keeps its
                ' last value.
                Select Case strStartupArguments(intArgumentCounter).ToLower
                    Case "-certificatename"
                        strCertificateName = strStartupArguments(intArgumentCounter + 1)
                    Case "-portnumber"
                        strPortNumber = strStartupArguments(intArgumentCounter + 1)
                End Select
            Next

            'Check required parameters were passed in
            If strCertificateName = "" Or strPortNumber = "" Then
                Console.WriteLine("Please specify parameters of -certificatename and -portnumber.")
            ElseIf Not Integer.TryParse(strPortNumber, Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, intPortNumber) OrElse intPortNumber < 1 OrElse intPortNumber > 65535 Then
                Console.WriteLine("Please specify a valid port number.")
            Else

                'Check certificate is present and get the certificate hash by using certutil. Certutil comes with Windows 7.
                Dim myProcess As New Process()
                Dim myProcessStart As System.Diagnostics.ProcessStartInfo
                ' Double quotes are stripped from the name so it stays inside the quoted certutil
                ' argument.
                myProcessStart = New System.Diagnostics.ProcessStartInfo("certutil", "-store ""my"" """ & strCertificateName.Replace("""", "") & """")
                myProcessStart.UseShellExecute = False
                myProcessStart.RedirectStandardOutput = True
                myProcessStart.CreateNoWindow = True
                myProcess.StartInfo = myProcessStart
                myProcess.Start()
                Dim myStreamReader As System.IO.StreamReader = myProcess.StandardOutput
                ' Standard output is read to the end before WaitForExit so a full output pipe
                ' cannot stall certutil while this process waits.
                strCertutilOutput = myStreamReader.ReadToEnd()
                myProcess.WaitForExit()
                myProcess.Close()

                'Check for an error first of all
                If strCertutilOutput.Contains("FAILED") Then
                    ' Output containing "FAILED" is taken to mean the certificate is not in the
                    ' store.
                    Console.WriteLine("Certificate Not Found")
                ElseIf Not strCertutilOutput.Contains("Key Container") Then
                    ' A found certificate without a "Key Container" line is taken to have no
                    ' private key.
                    Console.WriteLine("Certificate Has No Private Key")
                Else
                    Dim intStartOfCertHash As Integer = strCertutilOutput.IndexOf("Cert Hash")
                    ' Trims the output to the text from "Cert Hash" up to "Key Container".
                    strCertutilOutput = strCertutilOutput.Remove(0, intStartOfCertHash)
                    Dim intStartOfKeyContainer As Integer = strCertutilOutput.IndexOf("Key Container")
                    strCertutilOutput = strCertutilOutput.Remove(intStartOfKeyContainer, strCertutilOutput.Length - intStartOfKeyContainer)
                    ' The first 17 characters are the label before the hash digits, such as "Cert
                    ' Hash(sha1): ". Spaces and line breaks are then removed, leaving one hex
                    ' string.
                    strCertutilOutput = strCertutilOutput.Remove(0, 17)
                    strCertHash = strCertutilOutput.Replace(" ", "").Replace(vbCr, "").Replace(vbLf, "")
                    Dim strHTTPCommand As String = "netsh http add sslcert ipport=0.0.0.0:" & strPortNumber & " certstorename=my certhash=" & strCertHash & " appid={ab3c58f7-8316-42e3-bc6e-771d4ce4b201}"
                    ' Shell returns without waiting, so netsh's result is never checked or
                    ' reported.
                    Shell(strHTTPCommand, AppWinStyle.MinimizedFocus, False)
                End If
            End If
        End If
    End Sub

End Module
