' The rules that both classes share, checked through IXmlMessage.
Public Class CommonTests

    ''' <summary>
    ''' Creates new instances on every call, so each loop pass starts from an empty message and no
    ''' check sees another's state.
    ''' </summary>
    Private Shared Function Both() As IXmlMessage()
        Return {New XmlFull, New XmlLite}
    End Function

    <Fact>
    Public Sub BadInputIsRefused()
        ' Covers null, empty, non-XML text, a root element neither class reads, and an unclosed
        ' root; both classes must return False for each.
        For Each sXml In {Nothing, "", "not xml", "<Other a=""1"" />", "<PosRequest TimeStamp=""1"">"}
            For Each oMsg In Both()
                Assert.False(oMsg.MessagePut(sXml))
            Next
        Next
    End Sub

    <Fact>
    Public Sub AddResponseStatusNeedsAResponse()
        Dim oFull As New XmlFull, oLite As New XmlLite
        ' Both messages are requests, so AddResponseStatus must return False and the written
        ' message must not carry the status text.
        oFull.MessagePut(XmlMessage.eDirection.Request, XmlMessage.eCommand.Open)
        oLite.MessagePut(XmlMessage.eDirection.Request, XmlMessage.eCommand.LiteIn)
        For Each oMsg As IXmlMessage In {oFull, oLite}
            Assert.False(oMsg.AddResponseStatus("0", "OK"))
            Assert.DoesNotContain("OK", Written(oMsg))
        Next
    End Sub

    <Fact>
    Public Sub NumericGettersGiveZeroForEmptyOrUnreadableValues()
        For Each oMsg In Both()
            oMsg.SetAttributeValue("Data", "Empty", "")
            oMsg.SetAttributeValue("Data", "Text", "abc")
            ' 3000000000 is above Integer.MaxValue (2147483647), so the Integer getter gives 0
            ' while the Long getter reads it in full.
            oMsg.SetAttributeValue("Data", "Big", "3000000000")
            Assert.Equal(0L, oMsg.GetAttributeValue_Long("Data", "Empty"))
            Assert.Equal(0L, oMsg.GetAttributeValue_Long("Data", "Text"))
            Assert.Equal(0L, oMsg.GetAttributeValue_Long("Data", "Missing"))
            Assert.Equal(0, oMsg.GetAttributeValue_Integer("Data", "Text"))
            Assert.Equal(0, oMsg.GetAttributeValue_Integer("Data", "Big"))
            Assert.Equal(3000000000L, oMsg.GetAttributeValue_Long("Data", "Big"))
        Next
    End Sub

End Class
