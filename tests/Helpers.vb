Module Helpers

    Function Written(ByVal oMsg As IXmlMessage) As String
        Dim sXml As String = ""
        Assert.True(oMsg.MessageGet(sXml))
        Return sXml
    End Function

    ' Writes the message and has a new instance of the same class read it back.
    Function ReadBack(Of T As {IXmlMessage, New})(ByVal oMsg As T) As T
        Dim oRead As New T
        Assert.True(oRead.MessagePut(Written(oMsg)))
        Assert.Equal(oMsg.Direction, oRead.Direction)
        Assert.Equal(oMsg.Cmd, oRead.Cmd)
        Return oRead
    End Function

End Module
