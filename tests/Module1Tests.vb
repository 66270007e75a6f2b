Public Class Module1Tests

    Private Shared Function Run(ParamArray strArguments() As String) As String
        Dim myWriter As New IO.StringWriter()
        Dim myPreviousOut As IO.TextWriter = Console.Out
        Console.SetOut(myWriter)
        Try
            Module1.Main(strArguments)
        Finally
            Console.SetOut(myPreviousOut)
        End Try
        Return myWriter.ToString()
    End Function

    <Fact>
    Public Sub ArgumentChecksSayWhatIsWrong()
        Assert.StartsWith("Incorrect number of parameters specified.", Run("-certificatename", "x"))
        Assert.StartsWith("Please specify parameters of -certificatename and -portnumber.", Run("-name", "x", "-portnumber", "443"))
        Assert.StartsWith("Please specify parameters of -certificatename and -portnumber.", Run("-certificatename", "x", "-port", "443"))
        For Each strPort As String In {"0", "65536", "abc"}
            Assert.StartsWith("Please specify a valid port number.", Run("-certificatename", "x", "-portnumber", strPort))
        Next
    End Sub

End Class
