' Keeps a message as a flat list of element, attribute and value records. The list is filled
' either by parsing an XML string or by building a fixed template for a request, response or
' global-data message. Both MessagePut overloads fill the list and then call SetMsg, which works
' out Direction and Cmd from the root element names present; IsOK reports whether that found one.
' The getters and setters search the same list by element and attribute name, and MessageGet turns
' it back into XML text using the derived direction and command. Records are only appended or
' updated, never removed, so repeated MessagePut calls on one instance add to the same list.
Option Strict On
Option Explicit On 
Imports System.Xml
Imports Velvero.MTMSTools.GeneralConvert

Public Class XmlLite
    Implements IXmlMessage, ICollection
#Region " Property "

    ''' <summary>
    ''' One stored attribute: the element it belongs to, the attribute name and its value. Nesting
    ''' is not kept, so two elements with the same name share one namespace of attributes.
    ''' </summary>
    Private Class XmlData
        Public Data As String
        Public Name As String
        Public Element As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Parameter order is element, attribute, value, while the fields are assigned in reverse;
        ''' the templates in MessagePut rely on this order.
        ''' </summary>
        Public Sub New(ByVal xElement As String, ByVal xAttribute As String, ByVal xValue As String)
            Data = xValue
            Name = xAttribute
            Element = xElement
        End Sub

    End Class

    ''' <summary>
    ''' Enumerator over the owning message's records. Current returns this same object after copying
    ''' the current record into its public fields, so a reference kept from one step shows the next
    ''' record's values after the following Current read.
    ''' </summary>
    Public Class Data
        Implements IEnumerator
        ''' <summary>
        ''' Starts at -1, before the first record, so MoveNext must be called before Current is
        ''' valid.
        ''' </summary>
        Private iIndex As Integer = -1
        Public vValue As String
        Public Name As String
        Public Element As String
        Private BaseMsg As XmlLite

        Public Sub New(ByVal oMsg As XmlLite)
            BaseMsg = oMsg
        End Sub

        Private Sub Reset() Implements IEnumerator.Reset
            iIndex = -1
        End Sub

        Public Overridable ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                ' Throws before the first MoveNext or once the index is past the last record. An
                ' empty list has UBound -1, so every index fails this check.
                If iIndex < 0 OrElse iIndex > UBound(BaseMsg.arrMsgData) Then
                    Throw New InvalidOperationException
                Else
                    vValue = BaseMsg.arrMsgData(iIndex).Data
                    Name = BaseMsg.arrMsgData(iIndex).Name
                    Element = BaseMsg.arrMsgData(iIndex).Element

                    Return Me
                End If
            End Get
        End Property

        Private Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ' With an empty list UBound is -1 and iIndex starts at -1, so the first call already
            ' returns False. With three records, the calls advance to 0, 1 and 2, and the fourth
            ' returns False.
            If iIndex >= UBound(BaseMsg.arrMsgData) Then
                Return False
            Else
                iIndex += 1
                Return True
            End If
        End Function

    End Class

    Private Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements ICollection.CopyTo
    End Sub

    ''' <summary>
    ''' Number of attribute records, not elements. It is 0 for a new instance and 11 after a request
    ''' template is built on an empty list.
    ''' </summary>
    Public ReadOnly Property Count() As Integer Implements ICollection.Count
        Get
            Return arrMsgData.Length
        End Get
    End Property

    Private ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return (False)
        End Get
    End Property

    Private ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            Return (Me)
        End Get
    End Property

    ''' <summary>
    ''' Each call returns a fresh enumerator placed before the first record. It reads the live
    ''' array, so records appended during enumeration are picked up because UBound is checked on
    ''' each step.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return (New Data(Me))
    End Function


#End Region

#Region " Common MODE !!! "

    ''' <summary>
    ''' Declared with upper bound -1, an empty array whose UBound is -1, so the pattern ReDim
    ''' Preserve UBound+1 followed by assigning at UBound works from the first append.
    ''' </summary>
    Private arrMsgData(-1) As XmlData
    ''' <summary>
    ''' These stay Unknown until SetMsg runs, and MessageGet refuses to produce output while the
    ''' direction is Unknown.
    ''' </summary>
    Private iDirection As XmlMessage.eDirection = XmlMessage.eDirection.Unknown
    Private iCmd As XmlMessage.eCommand = XmlMessage.eCommand.Unknown

#End Region

#Region " Input "
    ''' <summary>
    ''' Walks every node of the document and records only attributes; text content and elements
    ''' without attributes leave no trace. An exception stops parsing and returns False, but records
    ''' added before the failure stay in the array.
    ''' </summary>
    Private Function ParseAttributes(ByRef oMessage As Xml.XmlTextReader) As Boolean
        Try
            While oMessage.Read()              'read all information from the data message
                ' Taken before moving to the attributes, because once the reader is on an
                ' attribute, Name returns the attribute's name instead of the element's.
                Dim sElementName As String = oMessage.Name
                Dim bFirstAttribute As Boolean 'search a element

                If oMessage.HasAttributes Then    'the element has attributes
                    bFirstAttribute = oMessage.MoveToFirstAttribute
                    While bFirstAttribute
                        Dim objRec As New XmlData             'all attributes will be read
                        ' Parsed values pass through Str2Xml before storage, the same as values
                        ' set through SetAttributeValue, so both routes store values in one form.
                        objRec.Data = Str2Xml(oMessage.Value)
                        objRec.Name = oMessage.Name
                        objRec.Element = sElementName

                        ReDim Preserve arrMsgData(UBound(arrMsgData) + 1)  'save value in array
                        arrMsgData(UBound(arrMsgData)) = objRec
                        bFirstAttribute = oMessage.MoveToNextAttribute  'next attribute
                    End While
                End If
            End While
            Return True
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "Create : MessagePut"
    Public ReadOnly Property Direction() As XmlMessage.eDirection Implements IXmlMessage.Direction
        Get
            Return iDirection
        End Get
    End Property

    Public ReadOnly Property Cmd() As XmlMessage.eCommand Implements IXmlMessage.Cmd
        Get
            Return iCmd
        End Get
    End Property

    ''' <summary>
    ''' Appends a fixed template of records for the requested message type and then derives
    ''' Direction and Cmd from it through SetMsg. A combination without a template, such as Request
    ''' with a global command, adds nothing; the result then depends only on records already
    ''' present.
    ''' </summary>
    Public Function MessagePut(ByVal eDirect As XmlMessage.eDirection, ByVal eCmd As XmlMessage.eCommand) As Boolean Implements IXmlMessage.MessagePut
        Try

            Select Case eDirect
                Case XmlMessage.eDirection.Request
                    Select Case eCmd
                        Case XmlMessage.eCommand.LiteIn, XmlMessage.eCommand.LiteOut
                            ' Grows by 11 and fills from the end backwards. On an empty list
                            ' UBound goes from -1 to 10, so UBound-10 is index 0 and UBound is
                            ' index 10. On a list that already held records, the new block starts
                            ' right after them.
                            ReDim Preserve arrMsgData(UBound(arrMsgData) + 11)
                            ' Timestamps are generated as 17-digit local time down to
                            ' milliseconds, for example 20240131235959123. All other template
                            ' attributes start empty for the caller to fill.
                            arrMsgData(UBound(arrMsgData) - 10) = New XmlData("xLiteRq", "TimeStamp", Format(Now, "yyyyMMddHHmmssfff"))
                            arrMsgData(UBound(arrMsgData) - 9) = New XmlData("xLiteRq", "PosSequenceNumber", "")

                            arrMsgData(UBound(arrMsgData) - 8) = New XmlData("PosData", "CompanyId", "")
                            arrMsgData(UBound(arrMsgData) - 7) = New XmlData("PosData", "StoreId", "")
                            arrMsgData(UBound(arrMsgData) - 6) = New XmlData("PosData", "PosId", "")
                            arrMsgData(UBound(arrMsgData) - 5) = New XmlData("PosData", "ReceiptId", "")
                            arrMsgData(UBound(arrMsgData) - 4) = New XmlData("PosData", "Timestamp", Format(Now, "yyyyMMddHHmmssfff"))
                            arrMsgData(UBound(arrMsgData) - 3) = New XmlData("PosData", "Amount", "")
                            arrMsgData(UBound(arrMsgData) - 2) = New XmlData("PosData", "TransactionCode", "")
                            arrMsgData(UBound(arrMsgData) - 1) = New XmlData("PosData", "Info", "")
                            arrMsgData(UBound(arrMsgData)) = New XmlData("PosData", "Track2Data", "") 'empty attribut
                    End Select

                ' Selected by direction alone; eCmd is not looked at here. SetMsg later classifies
                ' the result as Request with LiteGlobalIn, whichever of the two directions was
                ' passed.
                Case XmlMessage.eDirection.GlobalIn, XmlMessage.eDirection.GlobalOut  'Global
                    ReDim Preserve arrMsgData(UBound(arrMsgData) + 2)
                    arrMsgData(UBound(arrMsgData) - 1) = New XmlData("xPOSGlobalData", "TimeStamp", Format(Now, "yyyyMMddHHmmssfff"))
                    arrMsgData(UBound(arrMsgData)) = New XmlData("PosData", "Timeout", "")

                Case XmlMessage.eDirection.Response
                    Select Case eCmd
                        Case XmlMessage.eCommand.LiteIn, XmlMessage.eCommand.LiteOut
                            ' Grows by 23: two root attributes plus 21 EftData attributes, indexed
                            ' UBound-22 through UBound.
                            ReDim Preserve arrMsgData(UBound(arrMsgData) + 23)
                            arrMsgData(UBound(arrMsgData) - 22) = New XmlData("xLiteRs", "TimeStamp", Format(Now, "yyyyMMddHHmmssfff"))
                            arrMsgData(UBound(arrMsgData) - 21) = New XmlData("xLiteRs", "PosSequenceNumber", "")

                            arrMsgData(UBound(arrMsgData) - 20) = New XmlData("EftData", "Success", "")
                            arrMsgData(UBound(arrMsgData) - 19) = New XmlData("EftData", "Status", "")
                            arrMsgData(UBound(arrMsgData) - 18) = New XmlData("EftData", "Message", "")
                            arrMsgData(UBound(arrMsgData) - 17) = New XmlData("EftData", "Amount", "")
                            arrMsgData(UBound(arrMsgData) - 16) = New XmlData("EftData", "EFTId", "")
                            arrMsgData(UBound(arrMsgData) - 15) = New XmlData("EftData", "PosTime", "")
                            arrMsgData(UBound(arrMsgData) - 14) = New XmlData("EftData", "EFTTime", Format(Now, "yyyyMMddHHmmssfff"))
                            arrMsgData(UBound(arrMsgData) - 13) = New XmlData("EftData", "CardNumber", "")
                            arrMsgData(UBound(arrMsgData) - 12) = New XmlData("EftData", "CardValid", "")
                            arrMsgData(UBound(arrMsgData) - 11) = New XmlData("EftData", "AID_Version", "")
                            arrMsgData(UBound(arrMsgData) - 10) = New XmlData("EftData", "CardName", "")

                            arrMsgData(UBound(arrMsgData) - 9) = New XmlData("EftData", "UsageMethod", "")
                            arrMsgData(UBound(arrMsgData) - 8) = New XmlData("EftData", "UsageMethodName", "")
                            arrMsgData(UBound(arrMsgData) - 7) = New XmlData("EftData", "UsageIsPayment", "")
                            arrMsgData(UBound(arrMsgData) - 6) = New XmlData("EftData", "BranchCode", "")
                            arrMsgData(UBound(arrMsgData) - 5) = New XmlData("EftData", "AppCrypt", "")
                            arrMsgData(UBound(arrMsgData) - 4) = New XmlData("EftData", "AuthCode", "")
                            arrMsgData(UBound(arrMsgData) - 3) = New XmlData("EftData", "CVM", "")
                            arrMsgData(UBound(arrMsgData) - 2) = New XmlData("EftData", "EnableCheckPerson", "")
                            arrMsgData(UBound(arrMsgData) - 1) = New XmlData("EftData", "EnableSignature", "")
                            arrMsgData(UBound(arrMsgData)) = New XmlData("EftData", "VelveroFileID", "") 'empty attribut

                        ' Both commands build the same xEFTGlobalData block. SetMsg then reports
                        ' LiteGlobalOut whichever one was passed, just as LiteIn and LiteOut are
                        ' normalised for the Lite blocks.
                        Case XmlMessage.eCommand.LiteGlobalIn, XmlMessage.eCommand.LiteGlobalOut
                            ReDim Preserve arrMsgData(UBound(arrMsgData) + 2)
                            arrMsgData(UBound(arrMsgData) - 1) = New XmlData("xEFTGlobalData", "TimeStamp", Format(Now, "yyyyMMddHHmmssfff"))
                            arrMsgData(UBound(arrMsgData)) = New XmlData("EftData", "Timeout", "")
                    End Select


            End Select
            ' Direction and command are derived from the records, not from the arguments. Request
            ' with LiteOut therefore ends up as Request with LiteIn, and Response with LiteIn ends
            ' up as Response with LiteOut.
            SetMsg()
            Return (IsOK())

        Catch
            Return (False)
        End Try
    End Function
#End Region

#Region " Input "
    ''' <summary>
    ''' Parses an XML string into records and classifies it. It returns False for malformed input or
    ''' for a document whose roots match none of the four known element names.
    ''' </summary>
    Public Function MessagePut(ByVal sXml As String) As Boolean Implements IXmlMessage.MessagePut
        Try
            Dim oReader As New IO.StringReader(sXml)
            Dim oXmlReader As New Xml.XmlTextReader(oReader)
            ' With no resolver, external resources referenced by the document are not fetched
            ' while reading.
            oXmlReader.XmlResolver = Nothing
            If Me.ParseAttributes(oXmlReader) Then
                SetMsg()
                Return (IsOK())
            Else
                Return (False)
            End If
        Catch
            Return (False)
        End Try
    End Function

    Private Sub SetMsg()
        ' Checks run in this order, and the first match wins. If records for more than one root
        ' exist, for example after two MessagePut calls, xLiteRq takes precedence over xLiteRs,
        ' which takes precedence over the two global roots.
        If ElementExists("xLiteRq") Then
            iDirection = XmlMessage.eDirection.Request
            iCmd = XmlMessage.eCommand.LiteIn
        ElseIf ElementExists("xLiteRs") Then
            iDirection = XmlMessage.eDirection.Response
            iCmd = XmlMessage.eCommand.LiteOut

        ElseIf ElementExists("xPOSGlobalData") Then
            iDirection = XmlMessage.eDirection.Request
            iCmd = XmlMessage.eCommand.LiteGlobalIn
        ElseIf ElementExists("xEFTGlobalData") Then
            iDirection = XmlMessage.eDirection.Response
            iCmd = XmlMessage.eCommand.LiteGlobalOut

        Else  'no element is used
            iDirection = XmlMessage.eDirection.Unknown
            iCmd = XmlMessage.eCommand.Unknown
        End If
    End Sub

    ''' <summary>
    ''' Only the four pairs set by SetMsg pass; Unknown in either value fails.
    ''' </summary>
    Private Function IsOK() As Boolean
        If iCmd = XmlMessage.eCommand.Unknown OrElse iDirection = XmlMessage.eDirection.Unknown Then
            Return (False)
        Else
            Return (True)
        End If
    End Function


#End Region

#Region "Create Response(_ait)"
    Public Function MessageGet(ByRef sMessage As String) As Boolean Implements IXmlMessage.MessageGet
        Return MessageGet(sMessage, False)
    End Function

    ''' <summary>
    ''' Builds the XML text: a declaration, a root start tag with its attributes, one self-closing
    ''' data element, then the closing root tag, each followed by CRLF. A request gives, for
    ''' example, &lt;xLiteRq TimeStamp="..." PosSequenceNumber=""&gt;, then &lt;PosData CompanyId=""
    ''' ... /&gt;, then &lt;/xLiteRq&gt;. Values are written as stored, with no further conversion
    ''' here.
    ''' </summary>
    Private Function MessageGet(ByRef sMessage As String, ByVal bDebug As Boolean) As Boolean
        Try
            Dim sData As New Text.StringBuilder
            sData.Append("<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf)
            Select Case iDirection
                Case XmlMessage.eDirection.Request
                    Select Case iCmd
                        Case XmlMessage.eCommand.LiteIn
                            sData.Append("<xLiteRq TimeStamp=""" & GetAttributeValue("xLiteRq", "TimeStamp") & """ PosSequenceNumber=""" & GetAttributeValue("xLiteRq", "PosSequenceNumber") & """>" & vbCrLf)
                        Case XmlMessage.eCommand.LiteGlobalIn
                            sData.Append("<xPOSGlobalData TimeStamp=""" & GetAttributeValue("xPOSGlobalData", "TimeStamp") & """>" & vbCrLf)
                    End Select
                    ' The data element is written for any request, even if the command matched
                    ' neither root case above. GetElement then lists every PosData record in array
                    ' order.
                    sData.Append(GetElement("PosData", bDebug) & vbCrLf)

                    Select Case iCmd
                        Case XmlMessage.eCommand.LiteIn
                            sData.Append("</xLiteRq>" & vbCrLf)
                        Case XmlMessage.eCommand.LiteGlobalIn
                            sData.Append("</xPOSGlobalData>" & vbCrLf)
                    End Select

                Case XmlMessage.eDirection.Response
                    Select Case iCmd
                        Case XmlMessage.eCommand.LiteOut
                            sData.Append("<xLiteRs TimeStamp=""" & GetAttributeValue("xLiteRs", "TimeStamp") & """ PosSequenceNumber=""" & GetAttributeValue("xLiteRs", "PosSequenceNumber") & """>" & vbCrLf)
                        Case XmlMessage.eCommand.LiteGlobalOut
                            sData.Append("<xEFTGlobalData TimeStamp=""" & GetAttributeValue("xEFTGlobalData", "TimeStamp") & """>" & vbCrLf)
                    End Select

                    sData.Append(GetElement("EftData", bDebug) & vbCrLf)

                    Select Case iCmd
                        Case XmlMessage.eCommand.LiteOut
                            sData.Append("</xLiteRs>" & vbCrLf)
                        Case XmlMessage.eCommand.LiteGlobalOut
                            sData.Append("</xEFTGlobalData>" & vbCrLf)
                    End Select

                ' Unknown direction means nothing was classified, so the output is empty and the
                ' result is False.
                Case Else
                    sMessage = ""
                    Return (False)
            End Select
            sMessage = sData.ToString
            Return (True)
        Catch
            sMessage = ""
            Return (False)
        End Try
    End Function

#End Region

#Region "Basic attribut methods"
    '-----------------------------------------------
    Public Function GetAttributeValue_Long(ByVal sElement As String, ByVal sAttribute As String) As Long Implements IXmlMessage.GetAttributeValue_Long
        ' Empty and non-numeric text both give 0, so 0 cannot be told apart from a missing
        ' attribute. IsNumeric accepts decimals, which CLng rounds to the nearest even integer, so
        ' 12.5 gives 12. A value too large for Long makes CLng throw, which is caught and returns
        ' 0.
        Try
            Dim sValue As String = GetAttributeValue(sElement, sAttribute)
            If sValue = "" Then
                Return (0)
            ElseIf IsNumeric(sValue) Then
                Return CLng(sValue)
            Else
                Return (0)
            End If
        Catch
            Return (0)
        End Try
    End Function

    Public Function GetAttributeValue_Integer(ByVal sElement As String, ByVal sAttribute As String) As Integer Implements IXmlMessage.GetAttributeValue_Integer
        ' Same rules as the Long variant, but the range is Integer. A numeric value such as
        ' 3000000000 overflows in CInt and returns 0 through the catch.
        Try
            Dim sValue As String = GetAttributeValue(sElement, sAttribute)
            If sValue = "" Then
                Return (0)
            ElseIf IsNumeric(sValue) Then
                Return CInt(sValue)
            Else
                Return (0)
            End If
        Catch
            Return (0)
        End Try
    End Function

    ''' <summary>
    ''' Linear search that returns the first record matching both names. If the same pair was stored
    ''' twice, for example by two parses, the earlier value is returned. A missing pair and an empty
    ''' value both return "".
    ''' </summary>
    Public Function GetAttributeValue(ByVal sElement As String, ByVal sAttribute As String) As String Implements IXmlMessage.GetAttributeValue
        Try
            If sElement Is Nothing Or sAttribute Is Nothing Then
                Return ("")
            ElseIf sElement = "" Or sAttribute = "" Then
                Return ("")  'no empty string
            End If

            Dim objRec As XmlData
            For Each objRec In arrMsgData
                If sAttribute = objRec.Name And sElement = objRec.Element Then
                    Return (objRec.Data)
                End If
            Next
            Return ("")
        Catch
            Return ("")
        End Try
    End Function

    ''' <summary>
    ''' Appends without checking for duplicates, so callers wanting replace-or-add behaviour go
    ''' through SetAttributeValue. Value must already be in its stored form.
    ''' </summary>
    Private Function AddAttribute(ByVal Element As String, ByVal Attribute As String, ByVal Value As String) As Boolean
        Try
            If Value Is Nothing Then
                Return (False)
            ElseIf Element Is Nothing Or Attribute Is Nothing Then
                Return (False)
            ElseIf Element = "" Or Attribute = "" Then
                Return (False)  'no empty string
            End If

            Dim objRec As New XmlData
            objRec.Data = Value
            objRec.Element = Element
            objRec.Name = Attribute

            ReDim Preserve arrMsgData(UBound(arrMsgData) + 1)  'save value in array
            arrMsgData(UBound(arrMsgData)) = objRec

            Return (True)
        Catch
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Updates the first matching record in place, which changes the array entry because XmlData is
    ''' a reference type. If no record matches, it appends a new one. Either way the value passes
    ''' through Str2Xml first, and Nothing or empty names are rejected with False.
    ''' </summary>
    Public Function SetAttributeValue(ByVal sElement As String, ByVal sAttribute As String, ByVal sValue As String) As Boolean Implements IXmlMessage.SetAttributeValue
        Try
            If sValue Is Nothing Then
                Return (False)
            ElseIf sElement Is Nothing Or sAttribute Is Nothing Then
                Return (False)
            ElseIf sElement = "" Or sAttribute = "" Then
                Return (False)  'no empty string
            End If

            ' Checked first so an existing record is updated rather than a second one added, which
            ' GetAttributeValue would never return.
            If AttributeExists(sElement, sAttribute) Then
                Dim objRec As XmlData
                For Each objRec In arrMsgData
                    If sAttribute = objRec.Name And sElement = objRec.Element Then
                        objRec.Data = Str2Xml(sValue)
                        Return (True)
                    End If
                Next
            Else
                Return (AddAttribute(sElement, sAttribute, Str2Xml(sValue)))
            End If
            Return (False)

        Catch
            Return (False)
        End Try
    End Function

    Public Function AttributeExists(ByVal sElement As String, ByVal sAttribute As String) As Boolean Implements IXmlMessage.AttributeExists
        Try
            If sElement Is Nothing Or sAttribute Is Nothing Then
                Return (False)
            ElseIf sElement = "" Or sAttribute = "" Then
                Return (False)  'no empty string
            End If

            Dim objRec As XmlData
            For Each objRec In arrMsgData
                If sAttribute = objRec.Name And sElement = objRec.Element Then
                    Return (True)
                End If
            Next
            Return (False)
        Catch
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' True if any record has this element name. SetMsg uses this to recognise the root element.
    ''' </summary>
    Public Function ElementExists(ByVal Element As String) As Boolean
        Try
            If Element Is Nothing Then
                Return (False)
            ElseIf Element = "" Then
                Return (False)
            End If

            Dim objRec As XmlData
            For Each objRec In arrMsgData
                If Element = objRec.Element Then
                    Return (True)
                End If
            Next
            Return (False)
        Catch
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Only allowed after the message has been classified as a response; otherwise it returns False
    ''' without changing anything. The results of the three SetAttributeValue calls are not checked.
    ''' </summary>
    Public Function AddResponseStatus(ByVal sCompletionCode As String, ByVal sCompletionMessage As String) As Boolean Implements IXmlMessage.AddResponseStatus
        Try
            If sCompletionCode Is Nothing Then
                Return (False)
            ElseIf sCompletionMessage Is Nothing Then
                Return (False)
            End If

            If iDirection = XmlMessage.eDirection.Response Then
                ' Success is OK only when the message text is exactly OK. Any other text,
                ' including lowercase ok, sets FAILED, while Status and Message keep the caller's
                ' values; for example, ("05", "DECLINED") stores FAILED, 05 and DECLINED.
                If sCompletionMessage = "OK" Then
                    SetAttributeValue("EftData", "Success", sCompletionMessage)
                Else
                    SetAttributeValue("EftData", "Success", "FAILED")
                End If
                SetAttributeValue("EftData", "Status", sCompletionCode)
                SetAttributeValue("EftData", "Message", sCompletionMessage)
            Else
                Return (False)
            End If
            Return (True)

        Catch
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Same output as MessageGet, with the card-related attributes masked. It returns "" when the
    ''' message cannot be built.
    ''' </summary>
    Public Function DebugMessage() As String Implements IXmlMessage.DebugMessage
        Dim sDebugMessage As String = Nothing
        MessageGet(sDebugMessage, True)
        Return sDebugMessage
    End Function

    ''' <summary>
    ''' Produces one self-closing tag listing every record of the given element in array order, each
    ''' followed by a space. With no matching records it yields only the element name, as in
    ''' &lt;PosData /&gt;.
    ''' </summary>
    Private Function GetElement(ByVal sElement As String, ByVal bDebug As Boolean) As String
        Dim objRec As XmlData
        Dim strData As New Text.StringBuilder
        strData.Append("<" & sElement & " ")

        For Each objRec In arrMsgData
            If sElement = objRec.Element Then
                If bDebug Then
                    Select Case objRec.Name
                        ' Only these four attribute names are masked in debug output; every other
                        ' value, including Track2-like data under a different name, is written as
                        ' stored.
                        Case "ControlReceipt", "CardNumber", "CardValid", "Track2Data"
                            strData.Append(objRec.Name & "=")
                            strData.Append("""" & "REMOVED FROM TRACE FILE BY PA DSS" & """" & " ")

                        Case Else
                            strData.Append(objRec.Name & "=")
                            strData.Append("""" & objRec.Data & """" & " ")

                    End Select
                Else
                    strData.Append(objRec.Name & "=")
                    strData.Append("""" & objRec.Data & """" & " ")
                End If
            End If
        Next
        strData.Append("/>")

        Return (strData.ToString)
    End Function
#End Region

End Class
