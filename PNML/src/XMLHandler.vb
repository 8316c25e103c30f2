Imports System.Xml
Imports System.Reflection
Imports System.IO
Imports System.Drawing
Imports System.Text

Namespace PNML

''' <summary>
''' Reads a PNML document into the object model and writes it back out through the nested visitor;
''' most import failures are logged to the error logger and show up as a Nothing result.
''' </summary>
Public Class XMLHandler
    '--- section for constants ---'
    Const EpnmlNamespace As String = "http://www.yasper.org/specs/epnml-1.1"
    ''' <summary>
    ''' Bound to a prefix of its own in both namespace managers, and used as the element namespace
    ''' for the tool-specific elements written on export.
    ''' </summary>
    Const YasperNamespace As String = "http://www.yasper.org/specs/epnml-1.1/toolspec"
    ''' <summary>
    ''' Written as the tool attribute of every toolspecific element on export. The import XPath
    ''' queries carry their tool literal directly, so changing this constant changes only what
    ''' export writes.
    ''' </summary>
    Const toolName As String = "Yasper"
    ''' <summary>
    ''' Read once from the executing assembly's version when the class is first used, and written as
    ''' the version attribute next to the tool name.
    ''' </summary>
    Shared toolVersion As String = Assembly.GetExecutingAssembly().GetName().Version.ToString()
    '--- end of section for constants ---'

    '--- section for data members ---'
    Private _errorHandler As PNMLUtilities.ErrorLogger
    ''' <summary>
    ''' Both managers are built by the shared constructor and differ only in what the empty prefix
    ''' maps to. XPath 1.0 ignores a default namespace for unprefixed names, so unprefixed queries
    ''' still match only elements without a namespace.
    ''' </summary>
    Protected Shared epnmlNsManager As XmlNamespaceManager
    Protected Shared yasperNsManager As XmlNamespaceManager
    '--- end of section for data members ---'

    '--- section for class functions ---'
    Public Sub New(ByVal errorHandler As PNMLUtilities.ErrorLogger)
        ' A missing logger is replaced by a private one, so later Log and Count calls need no null
        ' check; a caller passing Nothing just does not see the messages.
        If errorHandler Is Nothing Then
            Me._errorHandler = New PNMLUtilities.ErrorLogger("PNML import or export")
        Else
            Me._errorHandler = errorHandler
        End If
    End Sub

    ''' <summary>
    ''' Plain PNML with no filter, so on success the document keeps fileName as its path.
    ''' </summary>
    Public Function ImportPNML(ByVal fileName As String) As PNMLDocument
        Return ImportPNML(fileName, Nothing)
    End Function

    Public Function ImportPNML(ByVal fileName As String, ByVal xmlFilter As PNMLUtilities.IXMLFilter) As PNMLDocument
        ' Checked up front, so a missing file gives a logged message and Nothing instead of an
        ' exception from the FileStream constructor.
        If Not File.Exists(fileName) Then
            Me._errorHandler.Log("The input file does not exist.")
            Return Nothing
        End If

        Dim normalStream As New System.IO.FileStream(fileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Dim netDoc As PNMLDocument = ImportPNML(New XmlTextReader(normalStream), xmlFilter)

        ' Only an unfiltered import keeps the file path. A filtered import reads a foreign format,
        ' so its path is cleared and a later ExportPNML, which writes to FilePath, does not write
        ' over the source file.
        If netDoc Is Nothing Then
            ' do not change the document
        ElseIf xmlFilter Is Nothing Then
            netDoc.FilePath = fileName
        Else
            netDoc.FilePath = ""
        End If

        ' The stream stays open until parsing is over, because the reader chain pulls from it
        ' while the DOM loads.
        normalStream.Close()
        Return netDoc
    End Function

    Public Function ImportPNML(ByVal txtRdr As XmlTextReader, ByVal xmlFilter As PNMLUtilities.IXMLFilter) As PNMLDocument
        ' A filter converts the input to PNML first; its output is wrapped back into a text reader
        ' so the rest of the method works on the same reader type.
        If Not xmlFilter Is Nothing Then
            Try
                Dim translatedXml As XmlReader = xmlFilter.Translate(txtRdr)
                txtRdr = PNMLUtilities.XML.TextReaderFromReader(translatedXml)
            Catch e As Exception
                Me._errorHandler.Log("problems translating to PNML: " & e.Message)
                Return Nothing
            End Try
        End If

        ' The logger is handed to the validating reader, and parseAndStorePNML later refuses to
        ' build the net when the logger holds any entry.
        Dim rdr As New PnmlValidatingReader(txtRdr, Me._errorHandler)

        Dim netDoc As PNMLDocument = parseAndStorePNML(rdr)

        ' Callers that pass their own reader get the same rule as the file overload: filtered
        ' input ends with an empty path.
        If Not xmlFilter Is Nothing AndAlso Not netDoc Is Nothing Then
            netDoc.FilePath = ""
        End If

        Return netDoc
    End Function

    ''' <summary>
    ''' After logging a failure the function falls off its end and returns Nothing; both
    ''' ExportPNML(doc) and ExportFSQ test for that before writing.
    ''' </summary>
    Private Function xmlWriterToFile(ByVal filePath As String) As XmlTextWriter
        Try
            Dim result As New XmlTextWriter(filePath, System.Text.Encoding.UTF8)
            result.Formatting = Formatting.Indented
            Return result
        Catch e As Exception
            Me._errorHandler.Log("Cannot write to file " & filePath & ": " & vbNewLine & e.Message)
        End Try
    End Function

    ''' <summary>
    ''' Serialises into a StringBuilder. The visitor closes the XmlTextWriter and with it the
    ''' StringWriter, but the builder keeps its text, so reading it afterwards still works.
    ''' </summary>
    Public Shared ReadOnly Property ToPNML(ByVal doc As PNMLDocument) As String
        Get
            Dim strBuilder As New System.Text.StringBuilder
            Dim visitor As New visitCreateEPNMLFile(New XmlTextWriter(New StringWriter(strBuilder)))
            If Not visitor Is Nothing Then
                visitor.visitDocument(doc)
            End If
            Return strBuilder.ToString()
        End Get
    End Property

    Public Sub ExportPNML(ByVal doc As PNMLDocument)
        ' The target is the document's own path. For a filtered import that path is empty, so
        ' creating the writer fails and is only logged.
        Dim writer As XmlTextWriter = xmlWriterToFile(doc.FilePath)
        If Not writer Is Nothing Then
            Dim visitor As New visitCreateEPNMLFile(writer)
            visitor.visitDocument(doc)
        End If
    End Sub

    Public Sub ExportPNML(ByVal doc As PNMLDocument, ByVal writer As XmlTextWriter)
        ' The visitor closes writer when it finishes, so the caller cannot go on using it
        ' afterwards.
        Dim visitor As New visitCreateEPNMLFile(writer)
        visitor.visitDocument(doc)
    End Sub

    Public Sub ExportFSQ(ByVal fsq As PNML.Collections.PNMLFiringSequence)
        ' The firing sequence is saved next to its document under the same name with the extension
        ' replaced, e.g. net.pnml gives net.fsq.
        Dim writer As XmlTextWriter = xmlWriterToFile(Path.ChangeExtension(fsq.document.FilePath, ".fsq"))
        If Not writer Is Nothing Then
            Dim visitor As New visitCreateEPNMLFile(writer)
            visitor.visitFiringSequence(fsq)
        End If
    End Sub
    '--- end of section for class functions ---'

    '--- section for class constants ---'
    Shared Sub New()
        ' Both managers bind the pnml prefix and the tool prefix to the same two namespaces; only
        ' the empty-prefix entry differs between them.
        epnmlNsManager = New XmlNamespaceManager(New Xml.NameTable())
        epnmlNsManager.AddNamespace("pnml", EpnmlNamespace)
        epnmlNsManager.AddNamespace("yasper", YasperNamespace)
        epnmlNsManager.AddNamespace(String.Empty, EpnmlNamespace)

        yasperNsManager = New XmlNamespaceManager(New Xml.NameTable())
        yasperNsManager.AddNamespace("pnml", EpnmlNamespace)
        yasperNsManager.AddNamespace("yasper", YasperNamespace)
        yasperNsManager.AddNamespace(String.Empty, YasperNamespace)
    End Sub
    '--- end of section for class constants ---'

    '--- section of private class functions ---'
    Private Shared Function getAttributeString(ByVal node As XmlNode, ByVal attribute As String) As String
        ' GetNamedItem gives Nothing for an absent attribute, and Attributes is Nothing on
        ' non-element nodes; either way the resulting exception is caught and the attribute reads
        ' as an empty string.
        Try
            Return node.Attributes.GetNamedItem(attribute).Value
        Catch e As Exception
            Return ""
        End Try
    End Function

    Private Shared Function getAttributeInt(ByVal node As XmlNode, ByVal attribute As String) As Integer
        ' Absent or unparsable attributes read as 0, through the empty-string and exception paths
        ' of toInteger.
        Return toInteger(getAttributeString(node, attribute))
    End Function

    ''' <summary>
    ''' Accepts only the exact strings true, 1, false and 0. Anything else, such as True or a
    ''' missing attribute, falls out of the Select and returns False, the function's default.
    ''' </summary>
    Private Shared Function getAttributeBool(ByVal node As XmlNode, ByVal attribute As String) As Boolean
        Dim value As String = ""
        Try
            value = node.Attributes.GetNamedItem(attribute).Value
        Catch e As Exception
        End Try

        Select Case value
            Case "true", "1"
                Return True
            Case "false", "0"
                Return False
        End Select
    End Function

    Private Shared Function whitespaceNormalized(ByVal s As String) As String
        ' Removes all whitespace, not only at the ends: Split with no separators splits on
        ' whitespace and Concat joins the parts, so " 1 2 " becomes "12".
        Return String.Concat(s.Trim().Split())
    End Function

    Private Shared Function getElementValue(ByVal node As XmlNode, ByVal normalizeWhitespace As Boolean, ByVal replaceDot As Boolean) As String
        ' A missing element, such as an indexer lookup that found no child, reads as empty.
        If node Is Nothing Then
            ' if the element-node is not present
            Return ""
        End If

        Dim nodeValue As String
        Try
            nodeValue = node.InnerText
        Catch e As Exception
            ' if the element-node has no text-node child
            Return ""
        End Try

        ' Whitespace is removed before the dot replacement and the entity pass, so " 3.5 " with
        ' both flags set becomes "3,5".
        If normalizeWhitespace Then
            nodeValue = whitespaceNormalized(nodeValue)
        End If
        If replaceDot Then
            nodeValue = nodeValue.Replace(".", ",")
        End If
        ' A second decoding pass over InnerText, which the parser has already decoded once. &amp;
        ' goes first, so a text node holding &amp;lt; ends up as <.
        nodeValue = nodeValue.Replace("&amp;", "&")
        nodeValue = nodeValue.Replace("&lt;", "<")
        nodeValue = nodeValue.Replace("&gt;", ">")
        Return nodeValue
    End Function

    ''' <summary>
    ''' Loads the whole input into a DOM, then builds the model from the first net under the pnml
    ''' root; a read, XML or parse failure gives Nothing.
    ''' </summary>
    Private Function parseAndStorePNML(ByVal rdr As PnmlValidatingReader) As PNMLDocument
        ' try to load the document
        Dim doc As New XmlDocument()
        Try
            ' The validating reader is closed here only after a successful load; the file overload
            ' closes the underlying stream itself.
            doc.Load(rdr)
            rdr.Close()
        Catch ex As System.IO.IOException
            Me._errorHandler.Log("the input cannot be opened or read")
            Return Nothing
        Catch xmlex As XmlException
            Me._errorHandler.Log("the input cannot be loaded as an XML document")
            Return Nothing
        End Try

        ' try to get the nets (documents) if the validation
        ' did not find too many problems
        If Me._errorHandler.Count <= 0 Then
            ' Any exception while building the model is collapsed into one logged message; the
            ' partly built document is discarded and Nothing is returned.
            Try
                ' Only the first net is read and further net elements are ignored. A root other
                ' than pnml gives a Nothing node and so a Nothing document.
                Dim rootNode As XmlNode = doc.SelectSingleNode("/pnml[1]/net[1]")
                Return parseAndStoreDocument(rootNode)
            Catch
                Me._errorHandler.Log("The input cannot be parsed, although it validated against " & _
                "the syntax description.")
            End Try
        End If
        Return Nothing
    End Function

    Private Function parseAndStoreDocument(ByVal docNode As XmlNode) As PNMLDocument
        If docNode Is Nothing Then
            Return Nothing
        End If

        ' The document is created first, with the net's id, because roles and all later elements
        ' are created against it and looked up through it by id.
        Dim doc As New PNMLDocument(getAttributeString(docNode, "id"))

        Dim rolesList As XmlNodeList = Nothing

        ' A missing or malformed roles section is ignored and leaves rolesList Nothing, so the
        ' loop below is skipped.
        Try
            Dim rolesElt As XmlNode = yasperSpecificElement(docNode, "roles")
            If Not rolesElt Is Nothing Then
                rolesList = yasperSpecificSubElements(rolesElt, "role")
            End If
        Catch ex As Exception
        End Try

        If Not rolesList Is Nothing Then
            Dim roleNode As XmlNode
            For Each roleNode In rolesList
                Dim roleName As String = pnmlAttributeValue(roleNode, "name", False)
                Dim role As PNMLRole = Nothing
                Dim roleId As String = getAttributeString(roleNode, "id")
                ' A role with an id is always created new under that id. One without an id reuses
                ' an existing role of the same name, so two id-less roles named Clerk become one
                ' role holding both actor lists.
                If roleId <> "" Then
                    role = New PNMLRole(roleName, doc, roleId)
                Else
                    For Each r As PNMLRole In doc.roles
                        If r.name = roleName Then
                            role = r
                            Exit For
                        End If
                    Next

                    If role Is Nothing Then
                        role = New PNMLRole(roleName, doc)
                    End If
                End If
                Dim actorList As XmlNodeList = yasperSpecificSubElements(roleNode, "actor")
                If Not actorList Is Nothing Then
                    Dim actorNode As XmlNode
                    For Each actorNode In actorList
                        ' Each actor is the text child of its actor element; an actor element
                        ' without one adds an empty actor.
                        Dim actor As String = getElementValue(actorNode("text"), False, False)
                        role.AddActor(actor)
                    Next
                End If
            Next
        End If

        ' Roles are read before the net content because transitions resolve their roles by id or
        ' by name against the document while they are parsed.
        processNetContent(docNode, doc)

        Return doc
    End Function

    Private Sub processNetContent(ByVal netNode As XmlNode, ByVal net As PNMLNet)
        ' Fills a document's net or a page's inner net. Nodes come first, then arcs, which resolve
        ' source and target by id through the document, and weights last, since they need the arcs
        ' that form each transition's postset.
        net.name = pnmlAttributeValue(netNode, "name", False)
        net.description = pnmlAttributeValue(netNode, "description", False)

        ' Reference places come before this net's own places, so a reference place can only
        ' resolve a target that already exists, such as a place of an enclosing net. Pages run
        ' after this net's places and transitions, so their reference places can reach those.
        processAllReferencePlaces(netNode, net)
        processAllPlaces(netNode, net)
        processAllTransitions(netNode, net)
        processAllPages(netNode, net)
        processAllArcs(netNode, net)
        net.PruneArcs()

        processAllTransitionConnectionWeights(netNode, net)

        ' Size.Empty is 0 by 0, so these checks clamp a negative width or height to zero, e.g. a
        ' net dimension of (-5, 40) becomes (0, 40).
        Dim emptySize As Size = Size.Empty
        If net.Dimension.Height < emptySize.Height Then
            net.Dimension = New Size(net.Dimension.Width, emptySize.Height)
        End If
        If net.Dimension.Width < emptySize.Width Then
            net.Dimension = New Size(emptySize.Width, net.Dimension.Height)
        End If
    End Sub
    '--- end of section of private class functions ---'

    '--- section of private data members ---'
    Private Shared Function pnmlAttributeValue(ByVal node As XmlNode, ByVal attrName As String, ByVal normalizeWhitespace As Boolean) As String
        ' node(attrName) finds the first child element with that name. PNML labels are elements
        ' holding a text child, so both levels must exist or the value is empty.
        Dim attrNode As XmlNode = node(attrName)
        If attrNode Is Nothing Then Return ""
        Return getElementValue(attrNode("text"), normalizeWhitespace, False)
    End Function

    Private Function pnmlBooleanAttributeValue(ByVal node As XmlNode, ByVal attrname As String) As Boolean
        ' Unlike getAttributeBool this is case-insensitive: whitespace is removed and the text
        ' lowered, so " TRUE " counts. Anything else, including an absent element, is False.
        Dim attrValue As String = pnmlAttributeValue(node, attrname, True).ToLower()
        Select Case attrValue
        Case "true", "1"
            Return True
        Case Else
            Return False
        End Select
    End Function

    Private Function pnmlDoubleAttributeValue(ByVal node As XmlNode, ByVal attrname As String) As Double
        ' Whitespace is removed, then toHackedDouble accepts either decimal separator, so "1,5"
        ' and "1.5" both give 1.5; a failure gives 0.
        Dim stringValue As String = pnmlAttributeValue(node, attrname, True)
        Dim result As Double
        Try
            result = toHackedDouble(stringValue)
        Catch
            result = 0
        End Try
        Return result
    End Function

    Private Function yasperSpecificElement(ByVal node As XmlNode, ByVal eltName As String) As XmlNode
        ' Searches every toolspecific child with the matching tool attribute in document order,
        ' and returns the first sub-element of that name found in any of them, or Nothing.
        For Each subnode As XmlNode In node.SelectNodes("toolspecific[@tool='Yasper']", epnmlNsManager)
            For Each result As XmlNode In yasperSpecificSubElements(subnode, eltName)
                Return result
            Next
        Next

        Return Nothing
    End Function

    Private Shared Function yasperSpecificAttributeValue(ByVal node As XmlNode, ByVal attrName As String, ByVal normalizeWhitespace As Boolean) As String
        ' An empty value counts as absent and the search moves on to the next toolspecific block,
        ' so a present but empty label cannot be told apart from a missing one.
        For Each subnode As XmlNode In node.SelectNodes("toolspecific[@tool='Yasper']", epnmlNsManager)
            Dim result As String = pnmlAttributeValue(subnode, attrName, normalizeWhitespace)
            If result <> "" Then
                Return result
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Same true/1 rule as pnmlBooleanAttributeValue, applied to the first non-empty tool-specific
    ''' value.
    ''' </summary>
    Private Shared Function yasperSpecificBooleanAttributeValue(ByVal node As XmlNode, ByVal attrname As String) As Boolean
        Dim attrValue As String = yasperSpecificAttributeValue(node, attrname, True).ToLower()
        Select Case attrValue
        Case "true", "1"
            Return True
        Case Else
            Return False
        End Select
    End Function

    Private Shared Function yasperSpecificDoubleAttributeValue(ByVal node As XmlNode, ByVal attrname As String) As Double
        Try
            ' The string becomes a Double by the implicit Visual Basic conversion. A non-numeric
            ' or empty string raises InvalidCastException and gives 0.
            Return yasperSpecificAttributeValue(node, attrname, True)
        Catch e As InvalidCastException
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Tries three spellings in turn and keeps the first non-empty result: elements in the tool
    ''' namespace, then in the PNML namespace, then elements with no namespace. Returns Nothing only
    ''' for a Nothing node; otherwise the result can be an empty list.
    ''' </summary>
    Private Shared Function yasperSpecificSubElements(ByVal node As XmlNode, ByVal eltName As String) As XmlNodeList
        If node Is Nothing Then Return Nothing

        Dim result As XmlNodeList = node.SelectNodes("yasper:" & eltName, yasperNsManager)
        If result Is Nothing OrElse result.Count = 0 Then
            result = node.SelectNodes("pnml:" & eltName, yasperNsManager)
        End If
        If result Is Nothing OrElse result.Count = 0 Then
            result = node.SelectNodes(eltName, yasperNsManager)
        End If

        Return result
    End Function

    Private Shared Function toHackedDouble(ByVal v As String) As Double
        Return toDouble(v.Replace(",", "."))
    End Function

    Private Shared Function toDouble(ByVal v As String) As Double
        ' Empty text is 0 without going through the conversion.
        If v = "" Then
            Return 0
        End If

        ' A static local, so the culture object is created on first use and shared by later calls;
        ' parsing with it does not depend on the machine's regional settings.
        Static regionEN As New Globalization.CultureInfo("en-US")
        Try
            Return Convert.ToDouble(v, regionEN)
        Catch e As Exception
            Return 0
        End Try
    End Function

    Private Shared Function toInteger(ByVal v As String) As Integer
        If v = "" Then
            Return 0
        End If

        Try
            Return Convert.ToInt32(toDouble(v))
        Catch
            Return 0
        End Try
    End Function

    Private Function getInitialMarking(ByVal node As XmlNode) As Integer
        ' A missing or non-numeric marking reads as 0.
        Return toInteger(pnmlAttributeValue(node, "initialMarking", True))
    End Function

    Private Function parseAndStorePlace(ByVal node As XmlNode, ByVal parent As PNMLNet) As PNMLPlace
        Dim placeID As String = getAttributeString(node, "id")

        Dim storePlace As Boolean = False
        ' The type label is compared after whitespace removal and lowering, so " Store " marks a
        ' store place; any other value gives an ordinary place.
        Dim placeType As String = pnmlAttributeValue(node, "type", True).ToLower()
        If "store" = placeType Then
            storePlace = True
        End If

        ' Case sensitivity is tool-specific data and reads as False when absent, which fits export
        ' writing it only when True.
        Dim caseSensitive As Boolean = parseTokenCaseSensitivity(node)

        Dim placePosition As Point = parsePosition(node)
        Dim placeDimension As Size = parseDimension(node, PNMLRefOrPlace.DefaultSize)
        Dim resultPlace As New PNMLPlace(storePlace, caseSensitive, placePosition, placeDimension, parent, placeID)

        resultPlace.name = pnmlAttributeValue(node, "name", False)
        resultPlace.description = pnmlAttributeValue(node, "description", False)

        Dim initialMarking As Integer = getInitialMarking(node)
        ' One plain token per unit of marking; a zero or negative count adds none, since a loop
        ' from 1 to 0 does not run.
        For i As Integer = 1 To initialMarking
            resultPlace.Marking.Add(New PNMLTokenContent())
        Next

        Return resultPlace
    End Function

    Private Function parseAndStoreReferencePlace(ByVal node As XmlNode, ByVal parent As PNMLNet) As PNMLReferencePlace
        Dim placeID As String = getAttributeString(node, "id")
        Dim refID As String = getAttributeString(node, "ref")
        Dim name As String = pnmlAttributeValue(node, "name", False)
        Dim description As String = pnmlAttributeValue(node, "description", False)

        Dim placePosition As Point = parsePosition(node)
        Dim placeDimension As Size = parseDimension(node, New Size(PNMLRefOrPlace.DefaultSize.Width, PNMLRefOrPlace.DefaultSize.Height))

        ' Support points come from the children of the tool-specific pathGraphics element, each
        ' read as x and y defaulting to 0; a failure part-way keeps the points read so far.
        Dim supportPoints As PNML.Collections.Points = New PNML.Collections.Points()
        Try
            Dim pathGraphicsElt As XmlNode = yasperSpecificElement(node, "pathGraphics")
            If Not pathGraphicsElt Is Nothing Then
                For Each subnode As XmlNode In pathGraphicsElt.ChildNodes
                    Dim x As Integer = getAttributeInt(subnode, "x")
                    Dim y As Integer = getAttributeInt(subnode, "y")
                    supportPoints.Add(New Point(x, y))
                Next
            End If
        Catch ex As Exception
        End Try

        ' The referenced element must already exist in the document; otherwise no reference place
        ' is created and Nothing is returned.
        Dim ref As PNMLRefOrPlace = parent.document.NetElementByID(refID)
        If ref Is Nothing Then
            Return Nothing
        End If
        Dim resultPlace As New PNMLReferencePlace(placePosition, placeDimension, ref, parent, placeID)

        resultPlace.name = name
        resultPlace.description = description

        ' set supportPoints
        resultPlace.Arc.SupportPoints = supportPoints
        Return resultPlace
    End Function

    ''' <summary>
    ''' Only the first position under the first graphics element is used; a node without one is
    ''' placed at (0,0).
    ''' </summary>
    Private Function parsePosition(ByVal node As XmlNode) As Point
        For Each graphicsElt As XmlNode In yasperSpecificSubElements(node, "graphics")
            For Each positionElt As XmlNode In yasperSpecificSubElements(graphicsElt, "position")
                Dim result As New Point()

                result.X = getAttributeInt(positionElt, "x")
                result.Y = getAttributeInt(positionElt, "y")

                Return result
            Next
        Next
        Return New Point(0, 0)
    End Function

    '    parses the dimension - tries to load the yasper-specific one, and if not available
    '    the general pnml-one. If neither is found it returns the given default size
    Private Function parseDimension(ByVal node As XmlNode, ByVal defaultSize As Size) As Size
        ' Each axis falls back on its own: a dimension with x missing or 0 and y 30 keeps height
        ' 30 and takes the default width.
        For Each graphicsElt As XmlNode In yasperSpecificSubElements(node, "graphics")
            For Each dimensionElt As XmlNode In yasperSpecificSubElements(graphicsElt, "dimension")
                Dim result As New Size()

                result.Width = getAttributeInt(dimensionElt, "x")
                If result.Width = 0 Then
                    result.Width = defaultSize.Width
                End If
                result.Height = getAttributeInt(dimensionElt, "y")
                If result.Height = 0 Then
                    result.Height = defaultSize.Height
                End If

                Return result
            Next
        Next

        Return defaultSize
    End Function

    Private Function parseTokenCaseSensitivity(ByVal node As XmlNode) As Boolean
        Return yasperSpecificBooleanAttributeValue(node, "tokenCaseSensitive")
    End Function

    Private Function parseAndStoreTransition(ByVal transNode As XmlNode, ByVal parent As PNMLNet) As PNMLTransition
        Dim transitionId As String = getAttributeString(transNode, "id")

        ' parse transition type
        ' firing type
        Dim firingType As String = pnmlAttributeValue(transNode, "type", True).ToUpper()
        ' The type label is matched after whitespace removal and upper-casing, so xor and XOR both
        ' select exclusive semantics; any other text, or none, gives AND.
        Dim firingSemantics As PNMLTransition.e_firingSemantics
        Select Case firingType
        Case "XOR"
            firingSemantics = PNMLTransition.e_firingSemantics.xorSem
        Case Else
            firingSemantics = PNMLTransition.e_firingSemantics.andSem
        End Select

        Dim transitionPosition As Point = parsePosition(transNode)
        Dim transitionDimension As Size = parseDimension(transNode, PNMLTransition.DefaultSize)
        Dim resultTrans As New PNMLTransition(firingSemantics = PNMLTransition.e_firingSemantics.xorSem, transitionPosition, transitionDimension, parent, transitionId)

        resultTrans.name = pnmlAttributeValue(transNode, "name", False)
        resultTrans.description = pnmlAttributeValue(transNode, "description", False)
        resultTrans.Transformation = pnmlAttributeValue(transNode, "transformation", True)

        ' Cost and processing time are optional tool-specific blocks. An absent cost block leaves
        ' the transition's cost values untouched, an absent time block sets both time values to 0,
        ' and errors inside either block are ignored.
        Try
            Dim costSet As XmlNode = yasperSpecificElement(transNode, "cost")
            If Not costSet Is Nothing Then
                resultTrans.ProcessingCostFixed = pnmlDoubleAttributeValue(costSet, "fixed")
                resultTrans.ProcessingCostPerTimeUnit = pnmlDoubleAttributeValue(costSet, "variable")
            End If
        Catch ex As Exception
        End Try
        Try
            Dim processingTimeNode As XmlNode = yasperSpecificElement(transNode, "processingTime")
            If processingTimeNode Is Nothing Then
                resultTrans.ProcessingTimeMean = 0
                resultTrans.ProcessingTimeDeviation = 0
            Else
                resultTrans.ProcessingTimeMean = pnmlDoubleAttributeValue(processingTimeNode, "mean")
                resultTrans.ProcessingTimeDeviation = pnmlDoubleAttributeValue(processingTimeNode, "deviation")
            End If
        Catch ex As Exception
        End Try

        ' roles
        Dim rolesList As XmlNodeList = Nothing
        Try
            Dim rolesElt As XmlNode = yasperSpecificElement(transNode, "roles")
            If Not rolesElt Is Nothing Then
                rolesList = yasperSpecificSubElements(rolesElt, "role")
            End If
        Catch ex As Exception
        End Try

        If Not rolesList Is Nothing Then
            Dim roleNode As XmlNode
            ' Each role entry is resolved in up to four steps: the ref attribute as an id, then
            ' the name label, then the entry's own text, and finally a new role named by that text
            ' with one empty actor.
            For Each roleNode In rolesList
                Dim role As PNMLRole = Nothing
                Try
                    Dim roleRef As String = getAttributeString(roleNode, "ref")
                    ' NetElementByID may return an element that is not a role; the implicit
                    ' conversion then throws and is swallowed, leaving role Nothing so the name
                    ' lookups run.
                    role = resultTrans.document.NetElementByID(roleRef)
                Catch dummy As Exception
                End Try

                If role Is Nothing Then
                    Dim roleName As String = pnmlAttributeValue(roleNode, "name", False)
                    If roleName <> "" Then
                        Dim r As PNMLRole
                        For Each r In resultTrans.document.roles
                            If r.name = roleName Then
                                role = r
                                Exit For
                            End If
                        Next
                    End If

                    If role Is Nothing Then
                        Dim textContent As String = getElementValue(roleNode("text"), False, False)
                        ' The text lookup runs only when the text differs from the name already
                        ' tried; when no role matches, a new role with the last tried name is
                        ' created.
                        If textContent <> roleName Then
                            roleName = textContent
                            Dim r As PNMLRole
                            For Each r In resultTrans.document.roles
                                If r.name = roleName Then
                                    role = r
                                    Exit For
                                End If
                            Next
                        End If

                        If role Is Nothing Then
                            role = New PNMLRole(roleName, resultTrans.document)
                            role.AddActor("")
                        End If
                    End If
                End If

                resultTrans.AddRole(role)
            Next
        End If

        Return resultTrans
    End Function

    Private Function parseAndStorePage(ByVal node As XmlNode, ByVal parent As PNMLNet) As PNMLPage
        Dim pageID As String = getAttributeString(node, "id")
        Dim pagePosition As Point = parsePosition(node)
        Dim pageDimension As Size = parseDimension(node, New Size(PNMLTransition.DefaultSize.Width, PNMLTransition.DefaultSize.Height))
        ' The page is created first and its inner net then filled through processNetContent, so
        ' nested pages are read recursively.
        Dim resultPage As New PNMLPage(pagePosition, pageDimension, parent, pageID, "")

        processNetContent(node, resultPage.net)

        Return resultPage
    End Function

    Private Function parseAndStoreArc(ByVal node As XmlNode, ByVal parent As PNMLNet) As PNMLTransPlaceArc
        Dim arcId As String = getAttributeString(node, "id")
        Dim arcSource As String = getAttributeString(node, "source")
        Dim arcTarget As String = getAttributeString(node, "target")

        ' process type
        Dim fullArcType As String = pnmlAttributeValue(node, "type", True)
        Dim supportPoints As PNML.Collections.Points = New PNML.Collections.Points()
        Try
            ' process support points
            For Each graphicsElt As XmlNode In yasperSpecificSubElements(node, "graphics")
                ' Every child of each graphics element is taken as a support point with x and y
                ' attributes defaulting to 0, kept in file order, which is the order the route is
                ' drawn in.
                For Each positionElt As XmlNode In graphicsElt.ChildNodes
                    Dim x As Integer = getAttributeInt(positionElt, "x")
                    Dim y As Integer = getAttributeInt(positionElt, "y")
                    supportPoints.Add(New Point(x, y))
                Next
            Next
        Catch ex As Exception
        End Try

        Dim t As PNMLTransition = Nothing
        Dim p As PNMLRefOrPlace = Nothing
        Try
            ' Source and target are looked up in the whole document, so an arc can connect to
            ' elements defined in other nets or pages.
            Dim source As PNMLNetElement = parent.document.NetElementByID(arcSource)
            Dim target As PNMLNetElement = parent.document.NetElementByID(arcTarget)
            If source Is Nothing OrElse target Is Nothing Then
                Return Nothing
            End If
            ' Direction is recovered from element kinds, not from which attribute names them. A
            ' later assignment wins, so an arc between two transitions or two places leaves p or t
            ' Nothing and is dropped below.
            If TypeOf source Is PNMLTransition Then
                t = CType(source, PNMLTransition)
            End If
            If TypeOf (target) Is PNMLTransition Then
                t = CType(target, PNMLTransition)
            End If
            If TypeOf (source) Is PNMLRefOrPlace Then
                p = CType(source, PNMLRefOrPlace)
            End If
            If TypeOf (target) Is PNMLRefOrPlace Then
                p = CType(target, PNMLRefOrPlace)
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        If t Is Nothing OrElse p Is Nothing Then
            Return Nothing
        End If

        Try
            ' An arc to a store without aspect letters keeps the empty type.
            If "" = fullArcType AndAlso Not p.MyPlace.IsStore Then
                If arcSource = p.id Then
                    fullArcType = "inflow"
                Else
                    fullArcType = "outflow"
                End If
            End If

            ' designatedArcTP is a dummy in case it is not needed
            Dim designatedArcTP As New PNMLTransPlaceArc(fullArcType, t, p, arcId)
            ' The place refuses a type it cannot take, and the arc then keeps its default type.
            Dim designatedArcCanBeAdded As Boolean = designatedArcTP.FullType = fullArcType
            Dim existingArcTP As PNMLTransPlaceArc = Nothing

            ' check for arc to combine with, if designatedArc can not be added
            For Each q As PNMLTransPlaceArc In p.ConnectingArcs
                ' The first other arc between the same transition and place whose type can merge
                ' with the new one; CanCombineWith excludes the new arc itself.
                If q.CanCombineWith(designatedArcTP) Then
                    existingArcTP = q
                    Exit For
                End If
            Next

            ' An arc whose type was refused is kept only when an existing arc can absorb it;
            ' otherwise it is deleted, which first notifies both endpoints.
            If (Not designatedArcCanBeAdded AndAlso (existingArcTP Is Nothing)) Then
                designatedArcTP.Delete()
                Return Nothing
            End If

            ' set name and description
            designatedArcTP.name = pnmlAttributeValue(node, "name", False)
            designatedArcTP.description = pnmlAttributeValue(node, "description", False)

            ' set inscription
            Dim inscriptionValue As Integer = toInteger(pnmlAttributeValue(node, "inscription", True))
            ' A positive inscription sets the token count only for inflow and outflow arcs; for
            ' other types, and for values of 0 or below, the counts the constructor set stay.
            If inscriptionValue > 0 Then
                Select Case designatedArcTP.fullType
                Case "inflow"
                    designatedArcTP.SetNrTokensConsumed(inscriptionValue)
                Case "outflow"
                    designatedArcTP.SetNrTokensProduced(inscriptionValue)
                End Select
            End If

            ' set supportPoints
            designatedArcTP.SupportPoints = supportPoints

            ' Merging happens only on reference places: CombineWith deletes the new arc and the
            ' existing, combined arc is returned in its place.
            If TypeOf (p) Is PNMLReferencePlace Then
                Dim rp As PNMLReferencePlace = CType(designatedArcTP.placeNode, PNMLReferencePlace)
                If Not existingArcTP Is Nothing Then
                    existingArcTP.CombineWith(designatedArcTP)
                    designatedArcTP = existingArcTP

                End If
            End If

            Return designatedArcTP
        Catch e As Exception
            Return Nothing
        End Try
    End Function

    Private Sub processAllTransitionConnectionWeights(ByVal netNode As XmlNode, ByVal parent As PNMLNet)
        ' Only transitions of this net are visited; a failure for one transition, such as an id
        ' that is not a transition, skips it and moves on.
        For Each transNode As XmlNode In netNode.SelectNodes("transition")
            Try
                Dim trans As PNMLTransition = parent.document.NetElementByID(getAttributeString(transNode, "id"))
                parseAndStoreTransitionConnectionWeight(transNode, trans)
            Catch ex As Exception
            End Try
        Next
    End Sub

    Private Sub parseAndStoreTransitionConnectionWeight(ByVal transNode As XmlNode, ByVal trans As PNMLTransition)
        ' Weights are read only for XOR transitions, as export writes connectionWeights only for
        ' them.
        If Not trans.IsXor Then Return

        Dim connectionWeightsNode As XmlNodeList = Nothing
        Dim connectionListElt As XmlNode
        Try
            connectionListElt = yasperSpecificElement(transNode, "connectionWeights")
            If Not connectionListElt Is Nothing Then
                connectionWeightsNode = yasperSpecificSubElements(connectionListElt, "connectionWeight")
            End If
        Catch ex As Exception
            Return
        End Try

        If connectionWeightsNode Is Nothing Then
            Return
        End If

        For Each connectionWeightNode As XmlNode In connectionWeightsNode
            Try
                ' The connection attribute names a place by id; an element that is not a place
                ' makes the implicit conversion throw, and the catch skips that entry.
                Dim ref As PNMLRefOrPlace = trans.document.NetElementByID(getAttributeString(connectionWeightNode, "connection"))
                Dim weight As Double = pnmlDoubleAttributeValue(connectionWeightNode, "weight")

                ' Weights 0 and 1 are skipped, 1 being what export leaves out, and a weight
                ' applies only to a place already in the postset, which is why this runs after
                ' arcs and pruning. Example: weight "0,3" for a postset place sets 0.3.
                If weight <> 0 AndAlso weight <> 1 AndAlso trans.Postset.Contains(ref) Then
                    trans.SetOutputWeight(ref, weight)
                End If
            Catch e As Exception
            End Try
        Next
    End Sub

    Private Sub processAllPlaces(ByVal node As XmlNode, ByVal parent As PNMLNet)
        ' An unprefixed name in SelectNodes matches only direct children that have no namespace.
        For Each placeNode As XmlNode In node.SelectNodes("place")
            parseAndStorePlace(placeNode, parent)
        Next
    End Sub

    Private Sub processAllReferencePlaces(ByVal node As XmlNode, ByVal parent As PNMLNet)
        For Each refPlaceNode As XmlNode In node.SelectNodes("referencePlace")
            parseAndStoreReferencePlace(refPlaceNode, parent)
        Next
    End Sub

    Private Sub processAllTransitions(ByVal node As XmlNode, ByVal parent As PNMLNet)
        For Each transNode As XmlNode In node.SelectNodes("transition")
            parseAndStoreTransition(transNode, parent)
        Next
    End Sub

    Private Sub processAllPages(ByVal node As XmlNode, ByVal parent As PNMLNet)
        For Each pageNode As XmlNode In node.SelectNodes("page")
            parseAndStorePage(pageNode, parent)
        Next
    End Sub

    Private Sub processAllArcs(ByVal node As XmlNode, ByVal parent As PNMLNet)
        For Each arcNode As XmlNode In node.SelectNodes("arc")
            parseAndStoreArc(arcNode, parent)
        Next
    End Sub
    '--- end of section of private data members ---'
    Private Class visitCreateEPNMLFile
        Inherits visitEPNML

        '--- section for data members ---'
        Private _xmlTextWriter As XmlTextWriter
        ''' <summary>
        ''' Arc ids come from a generator owned by this writer, so ids read from the input are not
        ''' kept on export.
        ''' </summary>
        Private arcIdGenerator As New PNMLUtilities.idFactory()
        '--- end of section for data members ---'

        '--- section of class functions ---'
        Protected Friend Sub New(ByVal output As XmlTextWriter)
            _xmlTextWriter = output
        End Sub

        '--- end of section of class functions ---'

        '--- section of private functions ---'
        Private Sub writePNMLAttribute(ByVal name As String, ByVal value As String)
            ' A PNML label is an element holding a text child, the same two-level shape
            ' pnmlAttributeValue reads back.
            _xmlTextWriter.WriteStartElement(name)
            _xmlTextWriter.WriteElementString("text", value)
            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeYasperAttribute(ByVal name As String, ByVal value As String)
            ' Same shape as writePNMLAttribute, but the outer element is placed in the tool
            ' namespace.
            _xmlTextWriter.WriteStartElement(name, YasperNamespace)
            _xmlTextWriter.WriteElementString("text", value)
            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeOptionalPNMLAttribute(ByVal name As String, ByVal value As String)
            ' Empty values are not written, and an absent label reads back as empty, so the value
            ' survives a round trip.
            If value <> "" Then
                writePNMLAttribute(name, value)
            End If
        End Sub

        Private Sub writeObjectProperties(ByVal obj As PNMLObject)
            ' The id goes out as an attribute before any child element, since XmlTextWriter does
            ' not allow attributes after content has been written.
            _xmlTextWriter.WriteAttributeString("id", obj.id.ToString())
            writeOptionalPNMLAttribute("name", obj.name)
            writeOptionalPNMLAttribute("description", obj.description)
        End Sub

        Private Sub writePosition(ByVal pos As Point)
            _xmlTextWriter.WriteStartElement("position")
            _xmlTextWriter.WriteAttributeString("x", pos.X.ToString())
            _xmlTextWriter.WriteAttributeString("y", pos.Y.ToString())
            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeDimension(ByVal size As Size)
            _xmlTextWriter.WriteStartElement("dimension")
            _xmlTextWriter.WriteAttributeString("x", size.Width.ToString())
            _xmlTextWriter.WriteAttributeString("y", size.Height.ToString())
            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeOptionalNetGraphics(ByVal net As PNMLNet)
            ' The graphics element is written only when the centre or the dimension is non-empty,
            ' and inside it each part only when it is set.
            If Not net.Center.IsEmpty() OrElse Not net.Dimension.IsEmpty Then
                _xmlTextWriter.WriteStartElement("graphics")
                If Not net.Center.IsEmpty Then
                    writePosition(net.Center)
                End If
                If Not net.Dimension.IsEmpty Then
                    writeDimension(net.Dimension)
                End If
                _xmlTextWriter.WriteEndElement()
            End If
        End Sub

        Private Sub writeOptionalNodeGraphics(ByVal node As PNMLNode)
            ' A node centred exactly at (0,0) counts as empty, so neither position nor dimension
            ' is written; on import it then gets position (0,0) and its kind's default size.
            If node.Center.IsEmpty Then
                Return
            End If
            _xmlTextWriter.WriteStartElement("graphics")
            writePosition(node.Center)
            If (Not node.Dimension.IsEmpty) Then
                writeDimension(node.Dimension)
            End If
            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeOptionalArcGraphics(ByVal arc As PNMLArc)
            ' Writes bare position elements, one per support point in route order; the caller
            ' supplies the enclosing graphics or pathGraphics element.
            For Each supportPoint As Point In arc.SupportPoints
                _xmlTextWriter.WriteStartElement("position")
                _xmlTextWriter.WriteAttributeString("x", supportPoint.X.ToString())
                _xmlTextWriter.WriteAttributeString("y", supportPoint.Y.ToString())
                _xmlTextWriter.WriteEndElement()
            Next
        End Sub

        Private Sub writeDocumentProperties(ByVal doc As PNMLDocument)
            ' The type attribute carries the PNML namespace string as the net type.
            _xmlTextWriter.WriteAttributeString("type", EpnmlNamespace)

            '--- the id-child ---'
            writeObjectProperties(doc)
            '--- end of the id-child ---'

            '--- the graphics-child ---'
            writeOptionalNetGraphics(doc)
            '--- end of the graphics-child ---'

            '--- the toolspecific ---'
            _xmlTextWriter.WriteStartElement("toolspecific")
            _xmlTextWriter.WriteAttributeString("tool", toolName)
            _xmlTextWriter.WriteAttributeString("version", toolVersion)

            ' roles
            _xmlTextWriter.WriteStartElement("roles", YasperNamespace)
            ' All roles of the document are written here, inside the document's toolspecific
            ' block; writeNetMembers skips roles so each role appears once.
            For Each r As PNMLRole In doc.roles
                r.accept(Me)
            Next
            _xmlTextWriter.WriteEndElement()

            _xmlTextWriter.WriteEndElement()
            '--- end of section for the toolspecific ---'
        End Sub

        Private Sub writeProcessProperties(ByVal transOrPage As PNMLProcess)
            writeNodeProperties(transOrPage)
        End Sub

        Private Sub writePageProperties(ByVal page As PNMLPage)
            writeProcessProperties(page)
        End Sub

        Private Sub writeNetMembers(ByVal net As PNMLNet)
            ' Nodes are written before arcs, each through its own accept, so pages recurse through
            ' visitPage and arcs through visitArc.
            For Each n As PNMLNetElement In net.Nodes
                If Not (TypeOf (n) Is PNMLRole) Then
                    n.accept(Me)
                End If
            Next

            For Each arc As PNMLArc In net.arc
                arc.accept(Me)
            Next
        End Sub

        Private Sub writeNodeProperties(ByVal node As PNMLNode)
            writeObjectProperties(node)
            writeOptionalNodeGraphics(node)
        End Sub

        Private Sub writeRefOrPlaceProperties(ByVal refOrP As PNMLRefOrPlace)
            writeNodeProperties(refOrP)
            ' Case sensitivity is written only when True; import reads its absence as False.
            If refOrP.MyPlace.IsCaseSensitive Then
                _xmlTextWriter.WriteStartElement("toolspecific")
                _xmlTextWriter.WriteAttributeString("tool", toolName)
                _xmlTextWriter.WriteAttributeString("version", toolVersion)
                _xmlTextWriter.WriteStartElement("tokenCaseSensitive", YasperNamespace)
                _xmlTextWriter.WriteElementString("text", "true")
                _xmlTextWriter.WriteEndElement()
                _xmlTextWriter.WriteEndElement()
            End If
        End Sub
        '--- end of section of private functions ---'

        Public Overrides Sub visitFiringSequence(ByVal fseq As PNML.Collections.PNMLFiringSequence)
            ' The writer is closed at the end, which also closes the file it was created on.
            _xmlTextWriter.WriteStartDocument()
            _xmlTextWriter.WriteStartElement("firingSequence")
            For Each f As PNML.Collections.PNMLFiring In fseq
                visitFiring(f)
            Next
            _xmlTextWriter.WriteEndElement()
            _xmlTextWriter.WriteEndDocument()
            _xmlTextWriter.Close()
        End Sub

        Private Sub visitFiring(ByVal f As PNML.Collections.PNMLFiring)
            _xmlTextWriter.WriteStartElement("firing")
            ' The transition's id is written into an attribute named role; each lost or gained
            ' token becomes one token element naming its place.
            _xmlTextWriter.WriteAttributeString("role", f.transition.id)
            _xmlTextWriter.WriteAttributeString("time", f.time.ToString())

            _xmlTextWriter.WriteStartElement("consume")

            For Each loss As PNMLPlace In f.loss
                _xmlTextWriter.WriteStartElement("token")
                _xmlTextWriter.WriteAttributeString("place", loss.id)
                _xmlTextWriter.WriteEndElement()
            Next

            _xmlTextWriter.WriteEndElement()
            _xmlTextWriter.WriteStartElement("produce")

            For Each gain As PNMLPlace In f.gain
                _xmlTextWriter.WriteStartElement("token")
                _xmlTextWriter.WriteAttributeString("place", gain.id)
                _xmlTextWriter.WriteEndElement()
            Next

            _xmlTextWriter.WriteEndElement()
            _xmlTextWriter.WriteEndElement()
        End Sub

        Friend Sub visitDocument(ByVal doc As PNMLDocument)
            ' Wraps the document's net in a pnml root. The writer is closed afterwards, so one
            ' visitor instance serves one document.
            _xmlTextWriter.WriteStartDocument()
            _xmlTextWriter.WriteStartElement("pnml")
            visitNet(doc)
            _xmlTextWriter.WriteEndElement()
            _xmlTextWriter.WriteEndDocument()
            _xmlTextWriter.Close()
        End Sub

        '--- section of public functions ---'
        Public Overrides Sub visitNet(ByVal net As PNMLNet)
            _xmlTextWriter.WriteStartElement("net")
            Try
                ' The cast succeeds only for a document; for any other net it throws before
                ' anything is written, and the net is written without id, graphics or roles.
                writeDocumentProperties(CType(net, PNMLDocument))
            Catch e As Exception

            End Try

            writeNetMembers(net)

            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitPlace(ByVal place As PNMLPlace)
            _xmlTextWriter.WriteStartElement("place")
            writeRefOrPlaceProperties(place)
            ' Storeplace
            If place.IsStore Then
                writePNMLAttribute("type", "store")
            End If
            ' Marking
            If place.Marking.Count <> 0 Then
                ' The marking is written as a bare token count; import creates that many plain
                ' tokens, so token contents are not written out.
                writePNMLAttribute("initialMarking", place.Marking.Count.ToString())
            End If
            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitReferencePlace(ByVal refPlace As PNMLReferencePlace)
            _xmlTextWriter.WriteStartElement("referencePlace")
            ' The ref attribute must be written before writeRefOrPlaceProperties adds child
            ' elements, since attributes cannot follow content in XmlTextWriter.
            _xmlTextWriter.WriteAttributeString("ref", refPlace.ref.id.ToString())
            writeRefOrPlaceProperties(refPlace)

            ' write out the support points
            If refPlace.Arc.SupportPoints.Count() > 0 Then
                _xmlTextWriter.WriteStartElement("toolspecific")
                _xmlTextWriter.WriteAttributeString("tool", toolName)
                _xmlTextWriter.WriteAttributeString("version", toolVersion)

                _xmlTextWriter.WriteStartElement("pathGraphics", YasperNamespace)
                writeOptionalArcGraphics(refPlace.Arc)
                _xmlTextWriter.WriteEndElement()

                _xmlTextWriter.WriteEndElement()
            End If

            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitRole(ByVal role As PNMLRole)
            _xmlTextWriter.WriteStartElement("role")
            writeObjectProperties(role)
            For Each a As IPNMLActor In role.Actors
                _xmlTextWriter.WriteStartElement("actor")
                _xmlTextWriter.WriteElementString("text", a.Name)
                _xmlTextWriter.WriteEndElement()
            Next
            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitTransition(ByVal trans As PNMLTransition)
            _xmlTextWriter.WriteStartElement("transition")
            writeProcessProperties(trans)

            ' type of transition
            Select Case trans.firingSemantics
            ' AND is the import default, so only XOR needs a type label.
            Case PNMLTransition.e_firingSemantics.andSem
            Case PNMLTransition.e_firingSemantics.xorSem
                writeOptionalPNMLAttribute("type", "XOR")
            End Select

            writeOptionalPNMLAttribute("transformation", trans.Transformation)

            ' write extra information
            If trans.ProcessingCostFixed = 0 AndAlso trans.ProcessingCostPerTimeUnit = 0 AndAlso trans.ProcessingTimeDeviation = 0 AndAlso trans.ProcessingTimeMean = 0 AndAlso Not trans.IsXor AndAlso Not trans.IsEmitter AndAlso Not trans.IsCollector AndAlso trans.PossibleRoles.IsEmpty() Then
                ' A transition with nothing tool-specific ends here without a toolspecific block.
                ' An XOR transition never does, and it always gets a connectionWeights block,
                ' which may be empty.
                _xmlTextWriter.WriteEndElement()
                Return
            End If

            ' Numbers use the English culture so the decimal separator is a dot; import accepts a
            ' dot or a comma.
            Static regionEN As New Globalization.CultureInfo("en-US")

            _xmlTextWriter.WriteStartElement("toolspecific")
            _xmlTextWriter.WriteAttributeString("tool", toolName)
            _xmlTextWriter.WriteAttributeString("version", toolVersion)

            If trans.IsEmitter = True Then
                writeYasperAttribute("emitor", "true")
            End If
            If trans.IsCollector = True Then
                writeYasperAttribute("collector", "true")
            End If

            ' write roles
            If Not trans.PossibleRoles.IsEmpty() Then
                _xmlTextWriter.WriteStartElement("roles", YasperNamespace)
                For Each role As PNMLRole In trans.PossibleRoles
                    _xmlTextWriter.WriteStartElement("role")
                    _xmlTextWriter.WriteAttributeString("ref", role.id)
                    _xmlTextWriter.WriteEndElement()
                Next
                _xmlTextWriter.WriteEndElement()
            End If

            ' cost
            If trans.ProcessingCostFixed <> 0 OrElse trans.ProcessingCostPerTimeUnit <> 0 Then
                _xmlTextWriter.WriteStartElement("cost", YasperNamespace)
                _xmlTextWriter.WriteStartElement("fixed")
                _xmlTextWriter.WriteElementString("text", trans.ProcessingCostFixed.ToString(regionEN))
                _xmlTextWriter.WriteEndElement()
                _xmlTextWriter.WriteStartElement("variable")
                _xmlTextWriter.WriteElementString("text", trans.ProcessingCostPerTimeUnit.ToString(regionEN))
                _xmlTextWriter.WriteEndElement()
                _xmlTextWriter.WriteEndElement()
            End If

            ' processing times
            If Not trans.ProcessingTimeMean = 0 OrElse Not trans.ProcessingTimeDeviation = 0 Then
                _xmlTextWriter.WriteStartElement("processingTime", YasperNamespace)
                _xmlTextWriter.WriteStartElement("mean")
                _xmlTextWriter.WriteElementString("text", trans.ProcessingTimeMean.ToString(regionEN))
                _xmlTextWriter.WriteEndElement()
                _xmlTextWriter.WriteStartElement("deviation")
                _xmlTextWriter.WriteElementString("text", trans.ProcessingTimeDeviation.ToString(regionEN))
                _xmlTextWriter.WriteEndElement()
                _xmlTextWriter.WriteEndElement()
            End If

            ' output weights
            If trans.IsXor Then
                _xmlTextWriter.WriteStartElement("connectionWeights", YasperNamespace)
                For Each refOrP As PNMLRefOrPlace In trans.Postset
                    ' Only weights other than 1 are written, and import ignores 0 and 1 as well.
                    If trans.OutputWeight(refOrP) <> 1 Then
                        _xmlTextWriter.WriteStartElement("connectionWeight")
                        _xmlTextWriter.WriteAttributeString("connection", refOrP.id.ToString())
                        writePNMLAttribute("weight", trans.OutputWeight(refOrP).ToString(regionEN))
                        _xmlTextWriter.WriteEndElement()
                    End If
                Next
                _xmlTextWriter.WriteEndElement()
            End If

            ' The first end closes the toolspecific block, the second the transition.
            _xmlTextWriter.WriteEndElement()
            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitPage(ByVal page As PNMLPage)
            _xmlTextWriter.WriteStartElement("page")
            writePageProperties(page)

            writeNetMembers(page.net)

            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeSingularArc(ByVal arc As PNMLProcessPlaceArc, ByVal arcFullType As String)
            _xmlTextWriter.WriteStartElement("arc")
            ' The loop draws further numbers until the candidate names neither a non-arc element
            ' nor a net, e.g. if a1 is a place the arc gets a2 or later.
            Dim newId As String = "a" & arcIdGenerator.nextId.ToString()
            ' make sure that this ID is not taken by any net or place or page
            ' (the arcs read in are written anew, so their ids are free)
            While (Not arc.document.NetElementByID(newId) Is Nothing AndAlso Not TypeOf arc.document.NetElementByID(newId) Is PNMLArc) OrElse Not arc.document.NetByID(newId) Is Nothing
                newId = "a" & arcIdGenerator.nextId.ToString()
            End While
            _xmlTextWriter.WriteAttributeString("id", newId)
            ' write flow direction
            Select Case arcFullType
            ' visitArc never passes biflow here, since it splits every directed arc into separate
            ' inflow and outflow arcs.
            Case "biflow"
            Case "inflow"
                _xmlTextWriter.WriteAttributeString("source", arc.placeNode.id)
                _xmlTextWriter.WriteAttributeString("target", arc.processNode.id)
            Case "outflow"
                _xmlTextWriter.WriteAttributeString("source", arc.processNode.id)
                _xmlTextWriter.WriteAttributeString("target", arc.placeNode.id)
            Case Else
                ' Non-directed and store types are written from transition to place with their
                ' type label; a store arc with an empty type gets no label and reads back as
                ' typeless.
                _xmlTextWriter.WriteAttributeString("source", arc.processNode.id)
                _xmlTextWriter.WriteAttributeString("target", arc.placeNode.id)
                ' check for correct type, if type is not yet set correctly (when translating)
                writeOptionalPNMLAttribute("type", arcFullType)
            End Select

            writeOptionalPNMLAttribute("name", arc.name)
            writeOptionalPNMLAttribute("description", arc.description)

            If arc.SupportPoints.Count() > 0 Then
                _xmlTextWriter.WriteStartElement("graphics")
                writeOptionalArcGraphics(arc)
                _xmlTextWriter.WriteEndElement()
            End If

            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitArc(ByVal arc As PNMLArc)
            If Not TypeOf (arc) Is PNMLTransPlaceArc Then
                'has been visited already
                Return
            End If
            Dim arcTP As PNMLTransPlaceArc = CType(arc, PNMLTransPlaceArc)

            ' Each token becomes its own arc: a biflow arc consuming 2 and producing 1 is written
            ' as two inflow arcs and one outflow arc, each with no inscription.
            If PNMLTransPlaceArc.IsDirectedChannelType(arcTP.fullType) Then
                ' an inflow and outflow arc
                ' this has to be splitted into a set of inflow and a set of outflow arcs

                For i As Integer = 1 To arcTP.nrTokensConsumed
                    writeSingularArc(arcTP, "inflow")
                Next

                For i As Integer = 1 To arcTP.nrTokensProduced
                    writeSingularArc(arcTP, "outflow")
                Next

            Else
                ' the biflow or read arc; or an old inflow/outflow
                ' old files may exist with singular inflow and outflow arcs
                writeSingularArc(arcTP, arc.fullType)
            End If
        End Sub
        '--- end of section of public functions ---'
    End Class
End Class
End Namespace
