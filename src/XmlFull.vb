' Holds one request or response message as a flat list of element, attribute and value entries,
' and turns that list into XML text and back. Entries come either from an XML string, where every
' attribute of every element is read in document order, or from MessagePut with a direction and
' command, which appends a fixed template of header and data attributes with mostly empty values.
' After either load, the direction is worked out from which root element name is present, and the
' command from keywords in the stored MessageId. Both must be recognised for the load to report
' success. Callers then read and change values through the attribute methods, add repeated Button,
' Usage or trailer status groups, and call MessageGet to write the list back out grouped by
' element, in the order the entries were stored.
Imports System.IO
Imports System.Xml
Imports Velvero.MTMSTools

''' <summary>
''' Nothing in the class ever clears or shrinks arrMsgData, because every load and every Add method
''' appends. Loading twice into one instance therefore gives a combined list, in which lookups find
''' the earlier entry first.
''' </summary>
Public Class XmlFull
    Implements ICollection, IEnumerable, IXmlMessage

    ''' <summary>
    ''' Starts with upper bound -1, so Length is 0 and UBound is -1; each append grows it with ReDim
    ''' Preserve, which copies the array once per growth.
    ''' </summary>
    Private arrMsgData(-1) As XmlData
    ''' <summary>
    ''' Both stay Unknown until a MessagePut call sets them; Direction, Cmd and IsOK read them, and
    ''' the Add methods and MessageGet branch on them.
    ''' </summary>
    Private iDirection As XmlMessage.eDirection = XmlMessage.eDirection.Unknown
    Private iCmd As XmlMessage.eCommand = XmlMessage.eCommand.Unknown


#Region "Impelmentation of IEnumerable "
    ''' <summary>
    ''' One stored attribute: Element is the owning element's name, Name the attribute's name and
    ''' Data its value. An element exists in the list only through the attributes that carry its
    ''' name.
    ''' </summary>
    Private Class XmlData
        Public Data As String
        Public Name As String
        Public Element As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal xElement As String, ByVal xAttribute As String, ByVal xValue As String)
            Data = xValue
            Name = xAttribute
            Element = xElement
        End Sub
    End Class

    ''' <summary>
    ''' Enumerator returned by GetEnumerator. It walks arrMsgData of the owning XmlFull by index
    ''' and, instead of yielding the stored entries, copies each one into its own public fields.
    ''' </summary>
    Public Class Data
        Implements IEnumerator

        ''' <summary>
        ''' -1 means before the first entry, so MoveNext must be called before Current is valid.
        ''' </summary>
        Private iIndex As Integer = -1
        ''' <summary>
        ''' b, Name and Element hold the value, attribute name and element name of the entry last
        ''' read through Current.
        ''' </summary>
        Public b As String
        Public Name As String
        Public Element As String

        Private BaseMsg As XmlFull

        Public Sub New(ByVal oMsg As XmlFull)
            BaseMsg = oMsg
        End Sub

        Private Sub Reset() Implements System.Collections.IEnumerator.Reset
            iIndex = -1
        End Sub

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                ' Rejects reads before the first MoveNext and after the end; with an empty list
                ' UBound is -1, so every index fails here.
                If iIndex < 0 OrElse iIndex > UBound(BaseMsg.arrMsgData) Then
                    Throw New InvalidOperationException
                Else
                    b = BaseMsg.arrMsgData(iIndex).Data
                    Name = BaseMsg.arrMsgData(iIndex).Name
                    Element = BaseMsg.arrMsgData(iIndex).Element
                    ' Returns the enumerator itself, so every item of a For Each loop is the same
                    ' object and its fields are overwritten on the next Current read. A caller
                    ' that keeps an item must copy its fields first.
                    Return Me
                End If
            End Get
        End Property

        Private Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            ' With three entries UBound is 2, so successive calls move the index to 0, 1 and 2 and
            ' return True, and the fourth returns False. With no entries the first call already
            ' returns False. The live field is read each time, so entries appended during a loop
            ' are also visited.
            If iIndex >= UBound(BaseMsg.arrMsgData) Then
                Return False
            Else
                iIndex += 1
                Return True
            End If
        End Function
    End Class
#End Region


    Private Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
    End Sub

    ''' <summary>
    ''' Counts stored attribute entries, not elements; a fresh instance gives 0.
    ''' </summary>
    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return arrMsgData.Length
        End Get
    End Property

    Private ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Each call makes a new enumerator positioned before the first entry, so separate loops do not
    ''' share a position.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New Data(Me)
    End Function


    ''' <summary>
    ''' Decides purely from whether any attribute is stored under a root element name. PosRequest is
    ''' checked first, so a list holding both root names counts as a Request. A message whose root
    ''' element carried no attributes gives Unknown.
    ''' </summary>
    Private Function GetMsgDirection() As XmlMessage.eDirection
        Try
            If ElementExists("PosRequest") Then
                Return XmlMessage.eDirection.Request
            ElseIf ElementExists("EftResponse") Then
                Return XmlMessage.eDirection.Response
            Else
                Return XmlMessage.eDirection.Unknown
            End If
        Catch
            Return XmlMessage.eDirection.Unknown
        End Try
    End Function


    'Pasre all element and attributes from XML string into data part
    Private Function ParseAttributes(ByRef oMessage As XmlTextReader) As Boolean
        ' Appends one XmlData per attribute, in document order, to the existing list; element text
        ' and elements without attributes leave no entry. An exception from malformed input is
        ' caught and returns False, but entries added before the bad node stay in the list.
        Try
            Dim bRes As Boolean
            Dim sElement As String
            Do While oMessage.Read

                ' Taken before moving to the attributes, because after MoveToFirstAttribute the
                ' reader's Name is the attribute's name, not the element's.
                sElement = oMessage.Name
                If oMessage.HasAttributes Then
                    bRes = oMessage.MoveToFirstAttribute
                    Do While bRes
                        Dim NewData As New XmlData
                        ' Parsed values are converted by GeneralConvert.Str2Xml on the way in, so
                        ' a parsed value and one set through SetAttributeValue are stored in the
                        ' same form.
                        NewData.Data = GeneralConvert.Str2Xml(oMessage.Value)
                        NewData.Name = oMessage.Name
                        NewData.Element = sElement
                        ' Grows by one slot per attribute; on an empty list UBound -1 becomes 0,
                        ' so the first entry goes to index 0.
                        ReDim Preserve arrMsgData(UBound(arrMsgData) + 1)
                        arrMsgData(UBound(arrMsgData)) = NewData
                        ' Returns False after the last attribute, which ends the inner loop; the
                        ' next Read then moves the reader on from the attribute to the following
                        ' node.
                        bRes = oMessage.MoveToNextAttribute
                    Loop
                End If
            Loop
            Return True
        Catch
            Return False
        End Try
    End Function


#Region "Initiate Request/Response XML Message"
    Public ReadOnly Property Direction() As XmlMessage.eDirection Implements IXmlMessage.Direction
        Get
            'return direction
            Return iDirection
        End Get
    End Property

    Public ReadOnly Property Cmd() As XmlMessage.eCommand Implements IXmlMessage.Cmd
        Get
            'return command
            Return iCmd
        End Get
    End Property


    ''' <summary>
    ''' Appends a template instead of parsing text: a fixed header block, then data attributes
    ''' chosen by command, nearly all empty for the caller to fill through SetAttributeValue. The
    ''' command is not taken from eCmd directly but read back from the MessageId written here, so
    ''' Cmd reflects GetMsgCommand's keyword match on that id. An eDirect other than Request or
    ''' Response adds nothing, and on an empty instance the call then returns False.
    ''' </summary>
    Public Function MessagePut(ByVal eDirect As XmlMessage.eDirection, ByVal eCmd As XmlMessage.eCommand) As Boolean Implements IXmlMessage.MessagePut
        Try
            'Create clasic Response message for the given command
            Select Case eDirect
                Case XmlMessage.eDirection.Request
                    'Common header part for all Requests
                    ReDim Preserve arrMsgData(arrMsgData.Length + 7)

                    ' Each block grows the array by ReDim to Length + n - 1, which adds n slots,
                    ' and fills them from UBound - (n - 1) to UBound. On an empty list, ReDim to 0
                    ' + 7 gives indices 0 to 7, so TimeStamp lands at 7 - 7 = 0 and TrnNumber at
                    ' 7.
                    arrMsgData(UBound(arrMsgData) - 7) = New XmlData("PosRequest", "TimeStamp", Format(Now, "yyyyMMddHHmmssfff"))
                    ' For Open with Request this is xEMVOpenRq, which GetMsgCommand later maps
                    ' back through the keyword open.
                    arrMsgData(UBound(arrMsgData) - 6) = New XmlData("PosHeader", "MessageId", GetMessageId(eCmd, eDirect))
                    arrMsgData(UBound(arrMsgData) - 5) = New XmlData("PosHeader", "PosId", "")
                    arrMsgData(UBound(arrMsgData) - 4) = New XmlData("PosHeader", "CashierId", "")
                    arrMsgData(UBound(arrMsgData) - 3) = New XmlData("PosHeader", "TimeStamp", Format(Now, "yyyyMMddHHmmssfff"))
                    arrMsgData(UBound(arrMsgData) - 2) = New XmlData("PosHeader", "ReceiptId", "")
                    arrMsgData(UBound(arrMsgData) - 1) = New XmlData("PosHeader", "Retransmit", "0")
                    arrMsgData(UBound(arrMsgData)) = New XmlData("PosHeader", "TrnNumber", "")

                    Select Case eCmd
                        Case XmlMessage.eCommand.Open
                            ' Open gets its single data attribute through a one-slot step on
                            ' UBound, the same step that ParseAttributes uses.
                            ReDim Preserve arrMsgData(UBound(arrMsgData) + 1)
                            arrMsgData(UBound(arrMsgData)) = New XmlData("PosData", "OpenCommand", "")
                        Case XmlMessage.eCommand.Initiate
                            ' Length + 2 on the 8-entry header gives upper bound 10, so the three
                            ' attributes fill indices 8, 9 and 10.
                            ReDim Preserve arrMsgData(arrMsgData.Length + 2)

                            arrMsgData(UBound(arrMsgData) - 2) = New XmlData("PosData", "pmsTransactionType", "")
                            arrMsgData(UBound(arrMsgData) - 1) = New XmlData("PosData", "pmsTransactionAmount", "")
                            arrMsgData(UBound(arrMsgData)) = New XmlData("PosData", "pmsMerchantForcedOnline", "")
                        Case XmlMessage.eCommand.Identification
                            ReDim Preserve arrMsgData(arrMsgData.Length + 6)

                            arrMsgData(UBound(arrMsgData) - 6) = New XmlData("PosData", "CardTrack1Available", "")
                            arrMsgData(UBound(arrMsgData) - 5) = New XmlData("PosData", "CardTrack1Data", "")
                            arrMsgData(UBound(arrMsgData) - 4) = New XmlData("PosData", "CardTrack2Available", "")
                            arrMsgData(UBound(arrMsgData) - 3) = New XmlData("PosData", "CardTrack2Data", "")
                            arrMsgData(UBound(arrMsgData) - 2) = New XmlData("PosData", "CardTrack3Available", "")
                            arrMsgData(UBound(arrMsgData) - 1) = New XmlData("PosData", "CardTrack3Data", "")
                            arrMsgData(UBound(arrMsgData)) = New XmlData("PosData", "CardReadByMCR", "")
                        Case XmlMessage.eCommand.Transaction
                            ReDim Preserve arrMsgData(arrMsgData.Length + 7)

                            arrMsgData(UBound(arrMsgData) - 7) = New XmlData("PosData", "CardNumber", "")
                            arrMsgData(UBound(arrMsgData) - 6) = New XmlData("PosData", "CardReadByMCR", "")
                            arrMsgData(UBound(arrMsgData) - 5) = New XmlData("PosData", "TransactionReferenceAvailable", "")
                            arrMsgData(UBound(arrMsgData) - 4) = New XmlData("PosData", "TransactionReferenceData", "")
                            arrMsgData(UBound(arrMsgData) - 3) = New XmlData("PosData", "Amount", "")
                            arrMsgData(UBound(arrMsgData) - 2) = New XmlData("PosData", "AuthorizationAlways", "")
                            arrMsgData(UBound(arrMsgData) - 1) = New XmlData("PosData", "TransactionType", "")
                            arrMsgData(UBound(arrMsgData)) = New XmlData("PosData", "ExtendedType", "")
                        Case XmlMessage.eCommand.Dialog
                            ReDim Preserve arrMsgData(arrMsgData.Length + 1)
                            arrMsgData(UBound(arrMsgData) - 1) = New XmlData("PosData", "CmdType", "")
                            arrMsgData(UBound(arrMsgData)) = New XmlData("PosData", "CustomerDisplayText", "")
                        ' These commands carry only the common header; Control and any other value
                        ' fall to Case Else, which adds nothing either.
                        Case XmlMessage.eCommand.Continue, XmlMessage.eCommand.Complete, XmlMessage.eCommand.Close
                        Case Else
                    End Select
                ' The response header is a root TimeStamp, three EftHeader attributes and an
                ' EftTrailer OperationCode of 0. AddResponseStatus later appends CompletionCode
                ' and CompletionMessage to that same trailer element.
                Case XmlMessage.eDirection.Response
                    'Common header part for all Responses
                    ReDim Preserve arrMsgData(arrMsgData.Length + 4)

                    arrMsgData(UBound(arrMsgData) - 4) = New XmlData("EftResponse", "TimeStamp", Format(Now, "yyyyMMddHHmmssfff"))

                    arrMsgData(UBound(arrMsgData) - 3) = New XmlData("EftHeader", "MessageId", GetMessageId(eCmd, eDirect))
                    arrMsgData(UBound(arrMsgData) - 2) = New XmlData("EftHeader", "TimeStamp", Format(Now, "yyyyMMddHHmmssfff"))
                    arrMsgData(UBound(arrMsgData) - 1) = New XmlData("EftHeader", "Retransmit", "0")
                    arrMsgData(UBound(arrMsgData)) = New XmlData("EftTrailer", "OperationCode", "0")

                    Select Case eCmd
                        Case XmlMessage.eCommand.Initiate
                            ReDim Preserve arrMsgData(arrMsgData.Length + 8)

                            arrMsgData(UBound(arrMsgData) - 8) = New XmlData("EftData", "Pan", "")
                            arrMsgData(UBound(arrMsgData) - 7) = New XmlData("EftData", "Track2EquivalentData", "")
                            arrMsgData(UBound(arrMsgData) - 6) = New XmlData("EftData", "ApplicationIdentifier", "")
                            arrMsgData(UBound(arrMsgData) - 5) = New XmlData("EftData", "ApplicationPreferredName", "")
                            arrMsgData(UBound(arrMsgData) - 4) = New XmlData("EftData", "UsageMethod", "")
                            arrMsgData(UBound(arrMsgData) - 3) = New XmlData("EftData", "BranchCode", "")
                            arrMsgData(UBound(arrMsgData) - 2) = New XmlData("EftData", "CheckPersonLimit", "")
                            arrMsgData(UBound(arrMsgData) - 1) = New XmlData("EftData", "AuthorisationCode", "")
                            arrMsgData(UBound(arrMsgData)) = New XmlData("EftData", "AIDVersion", "")
                        Case XmlMessage.eCommand.Identification
                            ReDim Preserve arrMsgData(arrMsgData.Length + 3)

                            arrMsgData(UBound(arrMsgData) - 3) = New XmlData("EftData", "CardNumber", "")
                            arrMsgData(UBound(arrMsgData) - 2) = New XmlData("EftData", "TrackData", "")
                            arrMsgData(UBound(arrMsgData) - 1) = New XmlData("EftData", "CardIsEMVCard", "")
                            arrMsgData(UBound(arrMsgData)) = New XmlData("EftData", "MaxUsages", "")
                        Case XmlMessage.eCommand.Transaction
                            ReDim Preserve arrMsgData(arrMsgData.Length + 5)

                            arrMsgData(UBound(arrMsgData) - 5) = New XmlData("EftData", "TransactionReferenceData", "")
                            arrMsgData(UBound(arrMsgData) - 4) = New XmlData("EftData", "AuthorizationCode", "")
                            arrMsgData(UBound(arrMsgData) - 3) = New XmlData("EftData", "CheckPersonLimit", "")
                            arrMsgData(UBound(arrMsgData) - 2) = New XmlData("EftData", "AID", "")
                            arrMsgData(UBound(arrMsgData) - 1) = New XmlData("EftData", "AIDVersion", "")
                            arrMsgData(UBound(arrMsgData)) = New XmlData("EftData", "BranchCode", "")
                        Case XmlMessage.eCommand.Dialog
                            ' Dialog responses add only ButtonID under EftData; the separate
                            ' Button elements written by GetMultiElement belong to Dialog
                            ' requests.
                            ReDim Preserve arrMsgData(UBound(arrMsgData) + 1)
                            arrMsgData(UBound(arrMsgData)) = New XmlData("EftData", "ButtonID", "")
                        ' Open, Close, Continue, Complete and Control responses carry only the
                        ' common header.
                        Case Else
                    End Select
                Case Else
            End Select

            ' Both results come from the stored list, not from the arguments, and the order
            ' matters: GetMsgCommand picks which header to read from iDirection, so that must be
            ' set first.
            iDirection = GetMsgDirection()
            iCmd = GetMsgCommand()

            ' True only when both were recognised; on False the appended template entries stay in
            ' the list.
            Return IsOK()
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses sXml into the list, then derives direction and command the same way as the template
    ''' overload. Values are not checked against any template, so unexpected elements and attributes
    ''' are kept too.
    ''' </summary>
    Public Function MessagePut(ByVal sXml As String) As Boolean Implements IXmlMessage.MessagePut
        Try
            'Read XML String into data part
            Dim TextReader As New StringReader(sXml)

            If Me.ParseAttributes(New XmlTextReader(TextReader)) Then
                'Get direction from data part
                iDirection = GetMsgDirection()
                'Get command from data part
                iCmd = GetMsgCommand()
                Return IsOK()
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Success rule shared by both MessagePut overloads.
    ''' </summary>
    Private Function IsOK() As Boolean
        If iCmd = XmlMessage.eCommand.Unknown OrElse iDirection = XmlMessage.eDirection.Unknown Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The public form writes card data in full; only DebugMessage asks for masking.
    ''' </summary>
    Public Function MessageGet(ByRef sMessage As String) As Boolean Implements IXmlMessage.MessageGet
        Return MessageGet(sMessage, False)
    End Function

    'get data part of class as XML string
    Private Function MessageGet(ByRef sMessage As String, ByVal bDebug As Boolean) As Boolean
        Try
            ' Output uses fixed element names only, so attributes stored under any other element,
            ' such as extra ones kept from parsed input, are never written.
            Dim sMsg As New System.Text.StringBuilder

            'Common part of XML message for all Message/Commands
            sMsg.Append("<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbNewLine)

            ' Direction picks the root name and the set of child elements; with an Unknown
            ' direction nothing is built and sMessage is set to empty.
            Select Case iDirection
                Case XmlMessage.eDirection.Request
                    ' The root element carries only the first stored TimeStamp; any other
                    ' attribute stored under PosRequest is left out of the output.
                    sMsg.Append("<PosRequest TimeStamp=""" & GetAttributeValue("PosRequest", "TimeStamp") & """>" & vbNewLine)

                    ' Header and trailer are never masked; only the data element passes bDebug on
                    ' to GetElement.
                    sMsg.Append(Me.GetElement("PosHeader", False) & vbNewLine)
                    ' For Dialog requests the Button groups from AddButton follow PosData.
                    ' GetMultiElement returns an empty string when there are none, which leaves
                    ' just a blank line.
                    sMsg.Append(Me.GetElement("PosData", bDebug) & vbNewLine)

                    'Special part for Dialog message
                    If iCmd = XmlMessage.eCommand.Dialog Then sMsg.Append(Me.GetMultiElement("Button", "ButtonID") & vbNewLine)

                    ' GetElement writes an element even with no stored attributes, so a request
                    ' template, which has no PosTrailer entries, still gets <PosTrailer /> here.
                    sMsg.Append(Me.GetElement("PosTrailer", False) & vbNewLine)
                    sMsg.Append("</PosRequest>" & vbNewLine)

                Case XmlMessage.eDirection.Response
                    sMsg.Append("<EftResponse TimeStamp=""" & GetAttributeValue("EftResponse", "TimeStamp") & """>" & vbNewLine)

                    sMsg.Append(Me.GetElement("EftHeader", False) & vbNewLine)
                    ' For Identification responses the Usage groups from AddUsageData follow
                    ' EftData, before the trailer.
                    sMsg.Append(Me.GetElement("EftData", bDebug) & vbNewLine)

                    'Special part for Identification message
                    If iCmd = XmlMessage.eCommand.Identification Then sMsg.Append(Me.GetMultiElement("Usage", "UsageMethod") & vbNewLine)

                    sMsg.Append(Me.GetElement("EftTrailer", False) & vbNewLine)
                    sMsg.Append("</EftResponse>" & vbNewLine)

                Case Else
                    sMessage = ""
                    Return False
            End Select

            ' sMessage is assigned only after the whole text is built, so a failure part way
            ' through leaves it empty, not partial.
            sMessage = sMsg.ToString

            Return True
        Catch
            sMessage = ""
            Return False
        End Try
    End Function
#End Region


#Region "Work with attributes of Data part"
    'return value of given Attribute
    Public Function GetAttributeValue_Long(ByVal sElement As String, _
                                           ByVal sAttribute As String) As Long Implements IXmlMessage.GetAttributeValue_Long
        ' Returns 0 for a missing, empty, non-numeric or unconvertible value, so a caller cannot
        ' tell a stored 0 from a missing attribute. CLng rounds fractions to the nearest even
        ' whole number, so 2.5 gives 2 and 3.5 gives 4. A value beyond the Long range throws
        ' inside the Try and also yields 0.
        Dim sVal As String

        Try
            sVal = GetAttributeValue(sElement, sAttribute)
            If sVal = "" Then
                Return 0
            ElseIf IsNumeric(sVal) Then
                Return CLng(sVal)
            Else
                Return 0
            End If
        Catch
            Return 0
        End Try
    End Function

    Public Function GetAttributeValue_Integer(ByVal sElement As String, _
                                              ByVal sAttribute As String) As Integer Implements IXmlMessage.GetAttributeValue_Integer

        ' Same rules as the Long version but narrower: 3000000000 passes IsNumeric, CInt
        ' overflows, and the catch returns 0.
        Dim sVal As String

        Try
            sVal = GetAttributeValue(sElement, sAttribute)
            If sVal = "" Then
                Return 0
            ElseIf IsNumeric(sVal) Then
                Return CInt(sVal)
            Else
                Return 0
            End If
        Catch
            Return 0
        End Try
    End Function

    'return value of given Attribute
    Public Function GetAttributeValue(ByVal sElement As String, _
                                      ByVal sAttribute As String) As String Implements IXmlMessage.GetAttributeValue
        ' Linear search that returns the value of the first entry matching both element and
        ' attribute name, so later duplicates are ignored here even though GetElement writes them
        ' all. Missing names and no match both give an empty string, the same as a stored empty
        ' value; AttributeExists tells these apart.
        Dim Data As XmlData
        Try
            If sElement Is Nothing Or sAttribute Is Nothing Then
                Return ""
            ElseIf sElement = "" Or sAttribute = "" Then
                Return ""
            Else
                For Each Data In arrMsgData
                    If sAttribute = Data.Name And sElement = Data.Element Then
                        Return Data.Data
                    End If
                Next
                Return ""
            End If
        Catch
            Return ""
        End Try
    End Function

    'add attribute and value into data part
    Private Function AddAttribute(ByVal Element As String, _
                                  ByVal Attribute As String, _
                                  ByVal Value As String) As Boolean
        ' Appends without looking for an existing entry and stores Value as given.
        ' SetAttributeValue, which calls it, checks AttributeExists first and converts the value
        ' before passing it.
        Try
            If Value Is Nothing Then
                Return False
            ElseIf Element Is Nothing Or Attribute Is Nothing Then
                Return False
            ElseIf Element = "" Or Attribute = "" Then
                Return False
            Else
                Dim NewAttr As New XmlData

                NewAttr.Data = Value
                NewAttr.Element = Element
                NewAttr.Name = Attribute

                ReDim Preserve arrMsgData(UBound(arrMsgData) + 1)
                arrMsgData(UBound(arrMsgData)) = NewAttr

                Return True
            End If
        Catch
            Return False
        End Try
    End Function

    'add attribute if its not exists, or change value
    Public Function SetAttributeValue(ByVal sElement As String, _
                                      ByVal sAttribute As String, _
                                      ByVal sValue As String) As Boolean Implements IXmlMessage.SetAttributeValue
        Dim Data As XmlData
        Try
            If sValue Is Nothing Then
                Return False
            ElseIf sElement Is Nothing Or sAttribute Is Nothing Then
                Return False
            ElseIf sElement = "" Or sAttribute = "" Then
                Return False
            Else
                ' Updates only the first matching entry, matching GetAttributeValue's first-match
                ' lookup, so the value set is the one read back. An empty sValue is accepted and
                ' stored; only Nothing is refused.
                If Me.AttributeExists(sElement, sAttribute) Then
                    For Each Data In arrMsgData
                        If sAttribute = Data.Name And sElement = Data.Element Then
                            ' Both this update path and the add path below pass the value
                            ' through GeneralConvert.Str2Xml.
                            Data.Data = GeneralConvert.Str2Xml(sValue)
                            Return True
                        End If
                    Next
                    Return False
                Else
                    Return AddAttribute(sElement, sAttribute, GeneralConvert.Str2Xml(sValue))
                End If
            End If
        Catch
            Return False
        End Try
    End Function

    'return true if given attribute is exist in given element
    Public Function AttributeExists(ByVal sElement As String, _
                                    ByVal sAttribute As String) As Boolean Implements IXmlMessage.AttributeExists
        ' The only way to distinguish a stored empty value from a missing attribute, since
        ' GetAttributeValue returns an empty string for both.
        Dim Data As XmlData
        Try
            If sElement Is Nothing Or sAttribute Is Nothing Then
                Return False
            ElseIf sElement = "" Or sAttribute = "" Then
                Return False
            Else
                For Each Data In arrMsgData
                    If sAttribute = Data.Name And sElement = Data.Element Then
                        Return True
                    End If
                Next
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

    'return true if given element is exists in data part
    Public Function ElementExists(ByVal Element As String) As Boolean
        ' An element counts as present only if at least one attribute is stored under its name;
        ' GetMsgDirection relies on this for the root names.
        Dim Data As XmlData
        Try
            If Element Is Nothing Then
                Return False
            ElseIf Element = "" Then
                Return False
            Else
                For Each Data In arrMsgData
                    If Element = Data.Element Then
                        Return True
                    End If
                Next
                Return False
            End If
        Catch
            Return False
        End Try
    End Function
#End Region


#Region "Work with Special elements for Commands"
    'add part Dialog/Response message
    Public Function AddResponseStatus(ByVal sCompletionCode As String, _
                                      ByVal sCompletionMessage As String) As Boolean Implements IXmlMessage.AddResponseStatus
        ' Appends a CompletionCode and CompletionMessage pair to EftTrailer, so MessageGet writes
        ' them after OperationCode in the trailer element. It works only once the direction is
        ' Response and returns False otherwise, so it must follow a MessagePut that produced a
        ' response. Each call adds a new pair and does not replace an earlier one.
        Try
            If sCompletionCode Is Nothing Then
                Return False
            ElseIf sCompletionMessage Is Nothing Then
                Return False
            Else
                If iDirection = XmlMessage.eDirection.Response Then
                    ' Length + 1 adds two slots, which are filled at UBound - 1 and UBound.
                    ReDim Preserve arrMsgData(arrMsgData.Length + 1)
                    arrMsgData(UBound(arrMsgData) - 1) = New XmlData("EftTrailer", "CompletionCode", GeneralConvert.Str2Xml(sCompletionCode))
                    arrMsgData(UBound(arrMsgData)) = New XmlData("EftTrailer", "CompletionMessage", GeneralConvert.Str2Xml(sCompletionMessage))
                Else
                    Return False
                End If
                Return True
            End If
        Catch
            Return False
        End Try
    End Function

    'add part for Identification command
    Public Function AddUsageData(ByVal UsageMethod As String, _
                                 ByVal ApplicationName As String, _
                                 ByVal UsageIsPayment As String) As Boolean
        ' Appends one Usage group of three attributes with UsageMethod first. GetMultiElement
        ' starts a new Usage element at each UsageMethod, so each call becomes one element. Only
        ' Response messages accept it, and MessageGet writes the groups only when the command is
        ' Identification.
        Try
            If UsageMethod Is Nothing Then
                Return False
            ElseIf ApplicationName Is Nothing Then
                Return False
            ElseIf UsageIsPayment Is Nothing Then
                Return False
            Else
                If iDirection = XmlMessage.eDirection.Response Then
                    ReDim Preserve arrMsgData(arrMsgData.Length + 2)
                    arrMsgData(UBound(arrMsgData) - 2) = New XmlData("Usage", "UsageMethod", GeneralConvert.Str2Xml(UsageMethod))
                    arrMsgData(UBound(arrMsgData) - 1) = New XmlData("Usage", "ApplicationName", GeneralConvert.Str2Xml(ApplicationName))
                    arrMsgData(UBound(arrMsgData)) = New XmlData("Usage", "UsageIsPayment", GeneralConvert.Str2Xml(UsageIsPayment))
                Else
                    Return False
                End If
                Return True
            End If
        Catch
            Return False
        End Try
    End Function

    'add part for Dialog command
    Public Function AddButton(ByVal ButtonID As String, ByVal ButtonText As String) As Boolean
        ' Each call adds one Button group starting with ButtonID, accepted only for Requests.
        ' MessageGet writes the groups only when the command is Dialog.
        Try
            If ButtonID Is Nothing Then
                Return False
            ElseIf ButtonText Is Nothing Then
                Return False
            Else
                If iDirection = XmlMessage.eDirection.Request Then
                    ReDim Preserve arrMsgData(arrMsgData.Length + 1)
                    arrMsgData(UBound(arrMsgData) - 1) = New XmlData("Button", "ButtonID", GeneralConvert.Str2Xml(ButtonID))
                    arrMsgData(UBound(arrMsgData)) = New XmlData("Button", "ButtonText", GeneralConvert.Str2Xml(ButtonText))
                Else
                    Return False
                End If
                Return True
            End If
        Catch
            Return False
        End Try
    End Function
#End Region


    'getdata part as XML message, with all attributes and elements, this is used for DEBUG purpose only.
    Public Function DebugMessage() As String Implements IXmlMessage.DebugMessage
        ' Same text as MessageGet but with the card fields under EftData or PosData masked.
        ' Returns an empty string when the direction is unknown or building fails.
        Dim sTmp As String
        MessageGet(sTmp, True)
        Return sTmp
    End Function


    'get MesageId value depend on given direction and command
    Private Shared Function GetMessageId(ByVal mCmd As XmlMessage.eCommand, _
                                         ByVal mType As XmlMessage.eDirection) As String
        ' Joins a command prefix with Rq or Rs; for example, Transaction with Response gives
        ' xMgsTransactionRs. With any other direction sDir stays Nothing, which concatenates as
        ' empty, so only the prefix is returned.
        Dim sDir As String
        Select Case mType
            Case XmlMessage.eDirection.Request
                sDir = "Rq"
            Case XmlMessage.eDirection.Response
                sDir = "Rs"
        End Select

        Select Case mCmd
            Case XmlMessage.eCommand.Close
                Return "xEMVClose" & sDir
            Case XmlMessage.eCommand.Complete
                Return "xEMVTransComplete" & sDir
            Case XmlMessage.eCommand.Continue
                Return "xEMVTransContinue" & sDir
            Case XmlMessage.eCommand.Control
                Return "xControl" & sDir
            Case XmlMessage.eCommand.Dialog
                Return "xEMVDialog" & sDir
            Case XmlMessage.eCommand.Initiate
                Return "xEMVTransInitiate" & sDir
            Case XmlMessage.eCommand.Open
                Return "xEMVOpen" & sDir
            Case XmlMessage.eCommand.Identification
                Return "xMgsIdentification" & sDir
            Case XmlMessage.eCommand.Transaction
                Return "xMgsTransaction" & sDir
            Case XmlMessage.eCommand.Unknown
                Return ""
        End Select
    End Function

    'get command from data part of class
    Private Function GetMsgCommand() As XmlMessage.eCommand
        ' Reverses GetMessageId with a case-insensitive substring search of the MessageId from the
        ' header that matches iDirection. The tests run in a fixed order and the first keyword
        ' found wins, so an id containing several keywords maps to the earliest one;
        ' xEMVTransCompleteRq, for example, matches complete.
        Try
            Dim sMessageId As String
            Select Case iDirection
                Case XmlMessage.eDirection.Request
                    sMessageId = GetAttributeValue("PosHeader", "MessageId")
                Case XmlMessage.eDirection.Response
                    sMessageId = GetAttributeValue("EftHeader", "MessageId")
                Case Else
                    ' With no direction the field is reset to Unknown as well as being returned.
                    iCmd = XmlMessage.eCommand.Unknown
                    Return XmlMessage.eCommand.Unknown
            End Select

            ' InStr returns 0 both when the keyword is absent and when sMessageId is empty, so a
            ' missing MessageId matches no keyword.
            If InStr(sMessageId, "open", CompareMethod.Text) <> 0 Then
                Return XmlMessage.eCommand.Open
            ElseIf InStr(sMessageId, "close", CompareMethod.Text) <> 0 Then
                Return XmlMessage.eCommand.Close
            ElseIf InStr(sMessageId, "initiate", CompareMethod.Text) <> 0 Then
                Return XmlMessage.eCommand.Initiate
            ElseIf InStr(sMessageId, "continue", CompareMethod.Text) <> 0 Then
                Return XmlMessage.eCommand.Continue
            ElseIf InStr(sMessageId, "complete", CompareMethod.Text) <> 0 Then
                Return XmlMessage.eCommand.Complete
            ElseIf InStr(sMessageId, "control", CompareMethod.Text) <> 0 Then
                Return XmlMessage.eCommand.Control
            ElseIf InStr(sMessageId, "dialog", CompareMethod.Text) <> 0 Then
                Return XmlMessage.eCommand.Dialog
            ElseIf InStr(sMessageId, "identification", CompareMethod.Text) <> 0 Then
                Return XmlMessage.eCommand.Identification
            ElseIf InStr(sMessageId, "transaction", CompareMethod.Text) <> 0 Then
                Return XmlMessage.eCommand.Transaction
            End If

        Catch
            Return XmlMessage.eCommand.Unknown
        End Try
    End Function


    'return string with given Element with all Attributes
    Private Function GetElement(ByVal sElement As String, ByVal bDebug As Boolean) As String
        ' Writes one self-closing element with every stored attribute of that name, in storage
        ' order. For example, MessageId xEMVOpenRq and an empty PosId under PosHeader give a
        ' result that begins <PosHeader MessageId="xEMVOpenRq" PosId="" .
        Dim Data As XmlData
        Dim sTmp As New System.Text.StringBuilder

        sTmp.Append("<" & sElement & " ")
        For Each Data In arrMsgData
            If sElement = Data.Element Then
                If bDebug = True Then
                    Select Case sElement
                        Case "EftData", "PosData"
                            ' In debug output the card data and input text under EftData and
                            ' PosData are replaced by fixed text. Every other element and name is
                            ' written in full.
                            Select Case Data.Name
                                Case "Track2EquivalentData", "InputText", "Pan", "CardNumber", "TrackData", _
                                     "CardTrack1Data", "CardTrack2Data", "CardTrack3Data"
                                    sTmp.Append(Data.Name & "=")
                                    sTmp.Append("""REMOVED FROM TRACE FILE BY PA DSS"" ")
                                Case Else
                                    sTmp.Append(Data.Name & "=")
                                    sTmp.Append("""" & Data.Data & """ ")
                            End Select
                        Case Else
                            sTmp.Append(Data.Name & "=")
                            sTmp.Append("""" & Data.Data & """ ")
                    End Select
                Else
                    sTmp.Append(Data.Name & "=")
                    ' Values are placed between double quotes exactly as stored; they are stored
                    ' already escaped by GeneralConvert.Str2Xml.
                    sTmp.Append("""" & Data.Data & """ ")
                End If
            End If
        Next
        ' Closes the element in every case, so an element with no stored attributes still comes
        ' out as an empty tag made of just its name.
        sTmp.Append("/>")

        Return sTmp.ToString
    End Function


    'used in Dialog/Identification message, 
    'when user have to more than one element with different data in Data part
    Private Function GetMultiElement(ByRef Element As String, ByVal FirstAttr As String) As String
        ' Splits the entries of one element name into several elements, starting a new one at each
        ' FirstAttr entry. For Button entries ButtonID 1, ButtonText OK, ButtonID 2, ButtonText
        ' Cancel it returns <Button ButtonID="1" ButtonText="OK" /> and <Button ButtonID="2"
        ' ButtonText="Cancel" /> on two lines. Each group must start with its FirstAttr entry, as
        ' AddButton and AddUsageData store it. No masking is applied, and with no entries the
        ' result is empty.
        Dim Data As XmlData
        Dim sTmp As New System.Text.StringBuilder

        'find first given element and put all its Attributes into String
        'if more than one element is found, they will be concatenate together
        For Each Data In arrMsgData
            ' An entry with the first attribute name opens a new element; an entry matching only
            ' the element name joins the element currently open.
            If Data.Name = FirstAttr And Element = Data.Element Then
                'if we already exist in String and want to add a new element, then insert "/>" end-element tag

                If sTmp.Length > 0 Then sTmp.Append("/>" & vbNewLine)

                sTmp.Append("<" & Element & " ")
                sTmp.Append(Data.Name & "=")
                sTmp.Append("""" & Data.Data & """ ")

            ElseIf Element = Data.Element Then
                'found all other Attributes of the given element
                sTmp.Append(Data.Name & "=")
                sTmp.Append("""" & Data.Data & """ ")

            End If
        Next
        ' Closes the last group; earlier groups were closed when the next FirstAttr entry was
        ' reached.
        If sTmp.Length > 0 Then sTmp.Append("/>")
        Return sTmp.ToString
    End Function
End Class
