' Holds the command and direction codes nested in XmlMessage, which IXmlMessage uses for its
' Direction, Cmd and MessagePut members.
Imports Velvero.MTMSClientTools.GeneralConversion2_3.Conversions
Imports Velvero.MTMSClientTools.GeneralConversion2_3.Constants

Public Class XmlMessage

#Region " Enums "
    Public Enum eCommand As Integer
        Unknown
        ''' <summary>
        ''' Unknown is 0 and value 1 is skipped, so Open through LiteGlobalOut run 3 to 14; Continue
        ''' is bracketed because it is a Visual Basic keyword.
        ''' </summary>
        Control = 2
        Open
        Initiate
        [Continue]
        Complete
        Close
        Dialog
        Identification
        [Transaction]
        LiteIn
        LiteOut
        LiteGlobalIn
        LiteGlobalOut
    End Enum
    Public Enum eDirection As Integer
        Unknown
        Request = 1
        Response = 2
        ''' <summary>
        ''' GlobalIn and GlobalOut follow Response, so they are 3 and 4.
        ''' </summary>
        GlobalIn
        GlobalOut
    End Enum

#End Region

End Class
