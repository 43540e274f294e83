''' <summary>
''' Exercises XmlLite: requests, responses and global-data messages are built with MessagePut,
''' written by MessageGet and parsed back, and raw text is parsed by MessagePut(string). The tests
''' pin the command each written message is read back as, the Success flag derived from the status
''' text, how escaped attribute text is kept, the fields DebugMessage hides, and the records For
''' Each walks.
''' </summary>
Public Class XmlLiteTests

    <Fact>
    Public Sub LiteRequestIsWrittenAndReadBack()
        Dim oMsg As New XmlLite
        ' ReadBack also asserts that the built and read commands match, so expecting LiteIn below
        ' means MessagePut stores LiteIn for a request given LiteOut.
        Assert.True(oMsg.MessagePut(XmlMessage.eDirection.Request, XmlMessage.eCommand.LiteOut))
        Assert.True(oMsg.SetAttributeValue("PosData", "Amount", "1250"))
        Dim oRead = ReadBack(oMsg)
        Assert.Equal(XmlMessage.eCommand.LiteIn, oRead.Cmd)
        Assert.Equal(1250, oRead.GetAttributeValue_Integer("PosData", "Amount"))
    End Sub

    <Fact>
    Public Sub LiteResponseStatusIsOkOnlyForOk()
        ' The check is case-sensitive: OK gives Success OK and ok gives FAILED, while Status and
        ' Message keep what was passed.
        For Each sMessage In {"OK", "ok"}
            Dim oMsg As New XmlLite
            Assert.True(oMsg.MessagePut(XmlMessage.eDirection.Response, XmlMessage.eCommand.LiteIn))
            Assert.True(oMsg.AddResponseStatus("7", sMessage))
            Dim oRead = ReadBack(oMsg)
            Assert.Equal(If(sMessage = "OK", "OK", "FAILED"), oRead.GetAttributeValue("EftData", "Success"))
            Assert.Equal("7", oRead.GetAttributeValue("EftData", "Status"))
            Assert.Equal(sMessage, oRead.GetAttributeValue("EftData", "Message"))
        Next
    End Sub

    <Fact>
    Public Sub GlobalDataMessagesAreWrittenAndReadBack()
        Dim oRequest As New XmlLite
        ' GlobalOut with Unknown writes an xPOSGlobalData root that reads back as LiteGlobalIn;
        ' the response below writes xEFTGlobalData and reads back as LiteGlobalOut.
        Assert.True(oRequest.MessagePut(XmlMessage.eDirection.GlobalOut, XmlMessage.eCommand.Unknown))
        Assert.Equal("xPOSGlobalData", XDocument.Parse(Written(oRequest)).Root.Name.LocalName)
        Assert.Equal(XmlMessage.eCommand.LiteGlobalIn, ReadBack(oRequest).Cmd)

        Dim oResponse As New XmlLite
        Assert.True(oResponse.MessagePut(XmlMessage.eDirection.Response, XmlMessage.eCommand.LiteGlobalIn))
        Assert.Equal("xEFTGlobalData", XDocument.Parse(Written(oResponse)).Root.Name.LocalName)
        Assert.Equal(XmlMessage.eCommand.LiteGlobalOut, ReadBack(oResponse).Cmd)
    End Sub

    <Fact>
    Public Sub IncomingMessageKeepsSpecialCharactersEscaped()
        Dim oMsg As New XmlLite
        ' GetAttributeValue returns the entity text as it stood in the input, and MessageGet
        ' writes it so that a parser decodes it exactly once.
        Assert.True(oMsg.MessagePut("<xLiteRq TimeStamp=""1"" PosSequenceNumber=""2""><PosData Info=""a &amp; &quot;b&quot; &lt;c&gt;"" Amount=""4000000000"" /></xLiteRq>"))
        Assert.Equal(XmlMessage.eDirection.Request, oMsg.Direction)
        Assert.Equal(XmlMessage.eCommand.LiteIn, oMsg.Cmd)
        Assert.Equal("a &amp; &quot;b&quot; &lt;c&gt;", oMsg.GetAttributeValue("PosData", "Info"))
        Assert.Equal(4000000000L, oMsg.GetAttributeValue_Long("PosData", "Amount"))
        ' Attributes on the root are reached by passing the root's name, xLiteRq, as the element.
        Assert.True(oMsg.AttributeExists("xLiteRq", "PosSequenceNumber"))
        Assert.True(oMsg.ElementExists("PosData"))
        Dim oPosData = XDocument.Parse(Written(oMsg)).Root.Element("PosData")
        Assert.Equal("a & ""b"" <c>", oPosData.Attribute("Info").Value)
    End Sub

    <Fact>
    Public Sub DebugMessageMasksCardFields()
        Dim oMsg As New XmlLite
        oMsg.MessagePut(XmlMessage.eDirection.Response, XmlMessage.eCommand.LiteOut)
        oMsg.SetAttributeValue("EftData", "CardNumber", "411111")
        oMsg.SetAttributeValue("EftData", "CardValid", "2912")
        oMsg.SetAttributeValue("EftData", "ControlReceipt", "receipt")
        oMsg.SetAttributeValue("EftData", "Track2Data", "4111=2912")
        oMsg.SetAttributeValue("EftData", "AuthCode", "A1")
        Dim sDebug = oMsg.DebugMessage()
        ' CardNumber, CardValid, ControlReceipt and Track2Data are hidden from DebugMessage,
        ' AuthCode is not, and MessageGet still writes the real card number.
        For Each sSecret In {"411111", "2912", "receipt"}
            Assert.DoesNotContain(sSecret, sDebug)
        Next
        Assert.Contains("AuthCode=""A1""", sDebug)
        Assert.Contains("411111", Written(oMsg))
    End Sub

    <Fact>
    Public Sub ForEachWalksEveryRecord()
        Dim oMsg As New XmlLite
        oMsg.MessagePut(XmlMessage.eDirection.Request, XmlMessage.eCommand.LiteIn)
        Dim sEntries As New List(Of String)
        For Each oData As XmlLite.Data In oMsg
            sEntries.Add(oData.Element & "." & oData.Name & "=" & oData.vValue)
        Next
        ' A LiteIn request has 11 records, ending with an empty Track2Data in PosData.
        Assert.Equal(11, oMsg.Count)
        Assert.Equal(oMsg.Count, sEntries.Count)
        Assert.Equal("PosData.Track2Data=", sEntries.Last())
    End Sub

End Class
