' Reads one message from standard input and writes the response to it.
' "lite" as the first argument uses XmlLite, anything else XmlFull.
Module Program

    Function Main(ByVal args As String()) As Integer
        Dim bLite As Boolean = args.Length > 0 AndAlso args(0) = "lite"
        Dim oMsg As IXmlMessage = If(bLite, CType(New XmlLite, IXmlMessage), New XmlFull)

        If Not oMsg.MessagePut(Console.In.ReadToEnd()) Then
            Console.Error.WriteLine("The input is not a message this class reads.")
            Return 1
        End If
        Console.WriteLine("Direction: " & oMsg.Direction.ToString & ", Cmd: " & oMsg.Cmd.ToString)
        Console.WriteLine(oMsg.DebugMessage())

        Dim oAnswer As IXmlMessage = If(bLite, CType(New XmlLite, IXmlMessage), New XmlFull)
        Dim sAnswer As String = ""
        oAnswer.MessagePut(XmlMessage.eDirection.Response, oMsg.Cmd)
        oAnswer.AddResponseStatus("0", "OK")
        oAnswer.MessageGet(sAnswer)
        Console.WriteLine(sAnswer)
        Return 0
    End Function

End Module
