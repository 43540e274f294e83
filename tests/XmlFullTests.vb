''' <summary>
''' Exercises XmlFull: messages built with MessagePut(direction, command) are filled, written by
''' MessageGet and parsed again through ReadBack or XDocument, and raw text is parsed by
''' MessagePut(string). Checks cover MessageId suffixes, response trailers, repeated Button and
''' Usage elements, numeric getters, DebugMessage masking, enumeration and attribute escaping.
''' </summary>
Public Class XmlFullTests

    ''' <summary>
    ''' The eight commands the request and response loops run over; Transaction is checked on its
    ''' own in TransactionRequestAndResponseAreReadBack.
    ''' </summary>
    Private Shared ReadOnly Commands As XmlMessage.eCommand() = {
        XmlMessage.eCommand.Open, XmlMessage.eCommand.Initiate, XmlMessage.eCommand.Continue,
        XmlMessage.eCommand.Complete, XmlMessage.eCommand.Close, XmlMessage.eCommand.Dialog,
        XmlMessage.eCommand.Identification, XmlMessage.eCommand.Control}

    <Fact>
    Public Sub RequestForEachCommandIsWrittenAndReadBack()
        For Each eCmd In Commands
            Dim oMsg As New XmlFull
            Assert.True(oMsg.MessagePut(XmlMessage.eDirection.Request, eCmd))
            Assert.Equal(eCmd, oMsg.Cmd)
            ' PosId is set after MessagePut, so the round trip shows later values are written and
            ' read back, and that a request's MessageId ends in Rq.
            Assert.True(oMsg.SetAttributeValue("PosHeader", "PosId", "12"))
            Dim oRead = ReadBack(oMsg)
            Assert.Equal("12", oRead.GetAttributeValue("PosHeader", "PosId"))
            Assert.EndsWith("Rq", oRead.GetAttributeValue("PosHeader", "MessageId"))
        Next
    End Sub

    <Fact>
    Public Sub ResponseForEachCommandCarriesItsStatus()
        For Each eCmd In Commands
            Dim oMsg As New XmlFull
            Assert.True(oMsg.MessagePut(XmlMessage.eDirection.Response, eCmd))
            ' The quotes would break the attribute unless escaped; XDocument.Parse succeeding and
            ' returning the text unchanged shows they were.
            Assert.True(oMsg.AddResponseStatus("5", "Declined ""late"""))
            Dim oTrailer = XDocument.Parse(Written(oMsg)).Root.Element("EftTrailer")
            Assert.Equal("5", oTrailer.Attribute("CompletionCode").Value)
            Assert.Equal("Declined ""late""", oTrailer.Attribute("CompletionMessage").Value)
            ' A response carries its MessageId in EftHeader, ending in Rs, where the request test
            ' reads it from PosHeader.
            Assert.EndsWith("Rs", ReadBack(oMsg).GetAttributeValue("EftHeader", "MessageId"))
        Next
    End Sub

    <Fact>
    Public Sub TransactionRequestAndResponseAreReadBack()
        For Each eDirect In {XmlMessage.eDirection.Request, XmlMessage.eDirection.Response}
            Dim oMsg As New XmlFull
            Assert.True(oMsg.MessagePut(eDirect, XmlMessage.eCommand.Transaction))
            Assert.Equal(XmlMessage.eCommand.Transaction, ReadBack(oMsg).Cmd)
        Next
    End Sub

    <Fact>
    Public Sub IncomingMessageIsRead()
        Dim oMsg As New XmlFull
        ' An xEMVTransInitiateRs header inside EftResponse is read as Response with command
        ' Initiate.
        Assert.True(oMsg.MessagePut("<EftResponse TimeStamp=""1""><EftHeader MessageId=""xEMVTransInitiateRs"" />" &
                                    "<EftData Pan=""4111"" Amount=""4000000000"" UsageMethod=""42"" /></EftResponse>"))
        Assert.Equal(XmlMessage.eDirection.Response, oMsg.Direction)
        Assert.Equal(XmlMessage.eCommand.Initiate, oMsg.Cmd)
        Assert.Equal("4111", oMsg.GetAttributeValue("EftData", "Pan"))
        ' 4000000000 is beyond Integer range, so it goes through the Long getter; 42 fits and is
        ' read as Integer.
        Assert.Equal(4000000000L, oMsg.GetAttributeValue_Long("EftData", "Amount"))
        Assert.Equal(42, oMsg.GetAttributeValue_Integer("EftData", "UsageMethod"))
        Assert.True(oMsg.AttributeExists("EftData", "Pan"))
        Assert.False(oMsg.AttributeExists("EftData", "Track2EquivalentData"))
        Assert.True(oMsg.ElementExists("EftHeader"))
        ' ElementExists reports only elements present in the parsed text, and this response has
        ' EftHeader but no PosHeader.
        Assert.False(oMsg.ElementExists("PosHeader"))
    End Sub

    <Fact>
    Public Sub DialogRequestWritesOneButtonPerButton()
        Dim oMsg As New XmlFull
        oMsg.MessagePut(XmlMessage.eDirection.Request, XmlMessage.eCommand.Dialog)
        Assert.True(oMsg.AddButton("1", "Yes"))
        ' The ampersand must be escaped when written or XDocument.Parse would throw; the buttons
        ' come out as Button children of the root in the order added.
        Assert.True(oMsg.AddButton("2", "No & back"))
        Dim oButtons = XDocument.Parse(Written(oMsg)).Root.Elements("Button").ToList()
        Assert.Equal({"Yes", "No & back"}, oButtons.Select(Function(b) b.Attribute("ButtonText").Value))

        Dim oResponse As New XmlFull
        oResponse.MessagePut(XmlMessage.eDirection.Response, XmlMessage.eCommand.Dialog)
        ' On the Dialog response AddButton returns False.
        Assert.False(oResponse.AddButton("1", "Yes"))
    End Sub

    <Fact>
    Public Sub IdentificationResponseWritesOneUsagePerUsage()
        Dim oMsg As New XmlFull
        oMsg.MessagePut(XmlMessage.eDirection.Response, XmlMessage.eCommand.Identification)
        ' Each AddUsageData call adds one Usage child under the root, and the quotes in the second
        ' name must survive escaping.
        Assert.True(oMsg.AddUsageData("1", "Debit", "1"))
        Assert.True(oMsg.AddUsageData("2", "Loyalty ""plus""", "0"))
        Dim oUsages = XDocument.Parse(Written(oMsg)).Root.Elements("Usage").ToList()
        Assert.Equal({"Debit", "Loyalty ""plus"""}, oUsages.Select(Function(u) u.Attribute("ApplicationName").Value))
    End Sub

    <Fact>
    Public Sub DebugMessageMasksCardDataAndInputText()
        Dim oMsg As New XmlFull
        oMsg.MessagePut(XmlMessage.eDirection.Response, XmlMessage.eCommand.Initiate)
        ' Pan and Track2EquivalentData share 4111, so one DoesNotContain check covers both being
        ' masked.
        oMsg.SetAttributeValue("EftData", "Track2EquivalentData", "4111=2912")
        oMsg.SetAttributeValue("EftData", "InputText", "9876")
        oMsg.SetAttributeValue("EftData", "Pan", "4111")
        oMsg.SetAttributeValue("EftData", "ApplicationPreferredName", "Debit")
        Dim sDebug = oMsg.DebugMessage()
        Assert.DoesNotContain("4111", sDebug)
        Assert.DoesNotContain("9876", sDebug)
        Assert.Contains("Debit", sDebug)
        ' InputText is replaced by a fixed text rather than dropped, ApplicationPreferredName
        ' stays visible, and MessageGet still writes the real values.
        Assert.Contains("InputText=""REMOVED FROM TRACE FILE BY PA DSS""", sDebug)
        Assert.Contains("9876", Written(oMsg))

        Dim oRequest As New XmlFull
        oRequest.MessagePut(XmlMessage.eDirection.Request, XmlMessage.eCommand.Identification)
        ' Masking also applies on the request side, to CardTrack2Data in PosData.
        oRequest.SetAttributeValue("PosData", "CardTrack2Data", "4111=2912")
        Assert.DoesNotContain("4111", oRequest.DebugMessage())
    End Sub

    <Fact>
    Public Sub ForEachWalksEveryEntry()
        Dim oMsg As New XmlFull
        oMsg.MessagePut(XmlMessage.eDirection.Request, XmlMessage.eCommand.Open)
        Dim sEntries As New List(Of String)
        For Each oData As XmlFull.Data In oMsg
            sEntries.Add(oData.Element & "." & oData.Name & "=" & oData.b)
        Next
        ' An Open request has 9 entries and the enumerator yields each once, ending with
        ' OpenCommand in PosData, whose value is empty.
        Assert.Equal(9, oMsg.Count)
        Assert.Equal(oMsg.Count, sEntries.Count)
        Assert.Equal("PosData.OpenCommand=", sEntries.Last())
    End Sub

    <Fact>
    Public Sub SetAttributeValueEscapesExistingAndNewAttributes()
        Dim oMsg As New XmlFull
        oMsg.MessagePut(XmlMessage.eDirection.Request, XmlMessage.eCommand.Open)
        ' Values with an ampersand, quotes and angle brackets must come out of MessageGet escaped,
        ' else XDocument.Parse below would fail or return other text.
        Assert.True(oMsg.SetAttributeValue("PosHeader", "PosId", "A&B"))
        Assert.True(oMsg.SetAttributeValue("PosData", "Note", "say ""hi"" & <bye>"))
        ' What is read back is written again well-formed, with the same values.
        Dim oRoot = XDocument.Parse(Written(ReadBack(oMsg))).Root
        Assert.Equal("A&B", oRoot.Element("PosHeader").Attribute("PosId").Value)
        Assert.Equal("say ""hi"" & <bye>", oRoot.Element("PosData").Attribute("Note").Value)
    End Sub

End Class
