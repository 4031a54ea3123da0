''' <summary>
''' Interface for object that need to set an underlying XML Node
''' </summary>
Public Interface ISetXmlNode
	''' <summary>
	''' Sets the underlying XML node
	''' </summary>
	Sub SetNode(ByVal value As System.Xml.XmlNode)
End Interface

''' <summary>
''' Interface for objects that reference the element name in the XML.  
''' As elements are renamed, this ensures that all the calls across the object model are all using the same element names.  This has already been  the source of lots of bugs and is not good for performance either
''' </summary>
   ''' <remarks>For Developers.  This should be applied to all objects who's XML Node is not directly returned by a method on that object.
   ''' e.g. Clsfct.Objects().GetNode would not need this interface because everytime it is called, the code would reference the member variable mnodNode directly (i.e. no function call)
   ''' The Model.GetRelNodeByName method does not directly return the XML Node because there are many type of Rel model elements (basetype, relattr, source/target classifications, SPFFile,...)
   ''' This has one method call to determine the type of Rel Node it is, which may include another method call to build Node names </remarks>
   Public Interface IXMLNodeName
	''' <summary>
	''' The name of the XML element from this.GetNode.Name
	''' </summary>
	''' <remarks>Don't define member variables to store this value.</remarks>
	ReadOnly Property XMLNodeName() As String

End Interface
