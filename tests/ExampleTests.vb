''' <summary>
''' Runs the example program's entry point in-process with redirected console streams and checks its
''' exit code and output for a full request, a lite request and empty input.
''' </summary>
Public Class ExampleTests

    ' Runs the example's Main with the given input and returns its exit code and output.
    Private Shared Function Run(ByVal sArg As String, ByVal sInput As String, ByRef sOutput As String) As Integer
        Dim oOut As New IO.StringWriter
        Console.SetIn(New IO.StringReader(sInput))
        Console.SetOut(oOut)
        Console.SetError(New IO.StringWriter)
        ' The outer array is the Invoke argument list and the inner one is Main's args, so sArg
        ' arrives as args(0).
        Dim iCode = CInt(Reflection.Assembly.Load("Example").EntryPoint.Invoke(Nothing, {New String() {sArg}}))
        sOutput = oOut.ToString
        Return iCode
    End Function

    <Fact>
    Public Sub ExampleAnswersEitherKindOfMessage()
        Dim sOutput As String = ""
        Assert.Equal(0, Run("full", "<PosRequest TimeStamp=""1""><PosHeader MessageId=""xEMVOpenRq"" /></PosRequest>", sOutput))
        Assert.Contains("MessageId=""xEMVOpenRs""", sOutput)
        Assert.Contains("CompletionMessage=""OK""", sOutput)

        Assert.Equal(0, Run("lite", "<xLiteRq TimeStamp=""1""><PosData Amount=""5"" /></xLiteRq>", sOutput))
        Assert.Contains("<xLiteRs", sOutput)
        Assert.Contains("Success=""OK""", sOutput)

        ' MessagePut refuses empty input, so Main returns 1 before writing an answer.
        Assert.Equal(1, Run("lite", "", sOutput))
    End Sub

End Class
