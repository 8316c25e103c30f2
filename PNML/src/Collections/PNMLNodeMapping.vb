' Maps nodes to nodes. PNMLNodeMapping keeps a partial function in a hashtable, with a PNMLNodes
' set recording its domain; setting an image to Nothing removes the pair. PNMLNodeBijection pairs
' two such mappings, forward and backward, and every SetOf updates both, so each node has at most
' one partner on each side.
Imports Object2Object = System.Collections.Hashtable

Namespace PNML.Collections

#Region "Bijection of nodes function etc.  Not in iso diagrams."
#Region "Class PNMLNodeMapping"
Public NotInheritable Class PNMLNodeMapping
	Implements IPNMLNodeMapping

#Region "Implementation"
	Public Function [Of]( _
		ByVal original As PNMLNode _
		) As PNMLNode _
		 Implements IPNMLNodeMapping.Of
		' Unmapped nodes, Nothing included, give Nothing; the domain set is checked rather than
		' the hashtable.
		If (_orig.Contains(original)) Then Return _
			CType(_orig2image(original),PNMLNode)
		Return Nothing
	End Function

	Public Sub SetOf( _
		ByVal original As PNMLNode, _
		ByVal image As PNMLNode _
		) Implements IPNMLNodeMapping.SetOf

		' A Nothing original is ignored, a Nothing image removes the pair, and any other image
		' replaces or adds one.
		If (original Is Nothing) Then
		ElseIf (image Is Nothing) Then
			If (_orig.Contains(original)) Then
				_orig.Remove(original)
				_orig2image.Remove(original)
			End If
		Else
			If (_orig.Contains(original)) Then
				_orig2image(original) = image
			Else
				_orig.Add(original)
				_orig2image.Add(original, image)
			End If
		End If
	End Sub

	Public ReadOnly Property Domain As IPNMLNodesRO _
		 Implements IPNMLNodeMapping.Domain
		Get
			Return _orig
		End Get
	End Property

	Public ReadOnly Property Range As IPNMLNodesRO _
		 Implements IPNMLNodeMapping.Range
		Get
			' Built anew on every read from the images of the domain; since PNMLNodes skips
			' duplicates, two originals with the same image give one range entry.
			Dim result As PNMLNodes = New PNMLNodes()
			Dim uu As PNMLNode
			For Each uu In Domain
				result.Add([Of](uu))
			Next uu
			Return result
		End Get
	End Property
#End Region 'Implementation

	Private _orig As PNMLNodes = New PNMLNodes()

	Private _orig2image As _
		New Object2Object()

End Class
#End Region 'Class PNMLNodeMapping
#End Region 'Bijection of nodes function etc.  Not in iso diagrams.


#Region "Bijectivity and Invertibility"
#Region "Class PNMLNodeBijection"
Public NotInheritable Class PNMLNodeBijection
  Implements IPNMLNodeBijection

#Region "Implementation"


#Region "Of/SetOf"

  Public Function [Of]( _
          ByVal origNode As PNMLNode _
          ) As PNMLNode _
           Implements IPNMLNodeMapping.Of
    Return _orig2image.Of(origNode)
  End Function
        
  Public Sub SetOf( _
          ByVal origNode As PNMLNode, _
          ByVal image As PNMLNode _
          ) Implements IPNMLNodeMapping.SetOf

    ' Both old links are cut before the new pair is written. Example: with a to x and b to y,
    ' SetOf(a, y) drops b to y and x to a, leaving only a to y and y to a. A Nothing image just
    ' unmaps origNode.
    _orig2image.SetOf(Me.Original(image), Nothing) 'disconnect from old image (if any)
    _image2orig.SetOf(Me.Of(origNode), Nothing) 'and the old image of origNode from it
    _orig2image.SetOf(origNode, image)
    _image2orig.SetOf(image, origNode)

  End Sub

#End Region 'Of/SetOf

#Region "Original/SetOriginal"

  Public Function Original( _
          ByVal image As PNMLNode _
          ) As PNMLNode _
           Implements IPNMLNodeBijection.Original
    Return _image2orig.Of(image)
  End Function
        
  Public Sub SetOriginal( _
          ByVal image As PNMLNode, _
          ByVal orig As PNMLNode _
          ) Implements IPNMLNodeBijection.SetOriginal
    SetOf(orig, image)
  End Sub

#End Region 'Original/SetOriginal

#Region "Domain/Range"

  Public ReadOnly Property Domain As IPNMLNodesRO _
           Implements IPNMLNodeMapping.Domain
    Get
      Return _orig2image.Domain
    End Get
  End Property
        
  Public ReadOnly Property Range As IPNMLNodesRO _
           Implements IPNMLNodeMapping.Range
    Get
      ' Range reads the backward mapping's domain, which holds exactly the current images.
      Return _image2orig.Domain
    End Get
  End Property

#End Region 'Domain/Range

#End Region 'Implementation

  ''' <summary>
  ''' Forward mapping.
  ''' </summary>
  Private _orig2image As PNMLNodeMapping = New PNMLNodeMapping()

  ''' <summary>
  ''' Backward mapping.
  ''' </summary>
  Private _image2orig As PNMLNodeMapping = New PNMLNodeMapping()

End Class
#End Region 'Class PNMLNodeBijection
#End Region 'Bijectivity and Invertibility

End Namespace 'PNML.Collections
