''' <summary>
''' Interface for an XML message tagged with a direction and command taken from XmlMessage's enums.
''' MessagePut has two overloads: one takes a direction and command, the other takes an XML string.
''' Element attributes are set, tested and read as text, Long or Integer. A completion code and
''' message can be added, and MessageGet returns the text through its ByRef argument.
''' </summary>
Public Interface IXmlMessage

    ReadOnly Property Direction() As XmlMessage.eDirection
    ReadOnly Property Cmd() As XmlMessage.eCommand

    Function MessagePut(ByVal eDirect As XmlMessage.eDirection, ByVal eCmd As XmlMessage.eCommand) As Boolean
    Function MessagePut(ByVal sXml As String) As Boolean
    Function SetAttributeValue(ByVal sElement As String, ByVal sAttribute As String, ByVal sValue As String) As Boolean
    Function GetAttributeValue_Long(ByVal sElement As String, ByVal sAttribute As String) As Long
    Function GetAttributeValue_Integer(ByVal sElement As String, ByVal sAttribute As String) As Integer
    Function GetAttributeValue(ByVal sElement As String, ByVal sAttribute As String) As String
    Function AttributeExists(ByVal sElement As String, ByVal sAttribute As String) As Boolean
    Function AddResponseStatus(ByVal sCompletionCode As String, ByVal sCompletionMessage As String) As Boolean
    Function MessageGet(ByRef sMessage As String) As Boolean
    Function DebugMessage() As String

End Interface
