' Turns an exception chain into a list of stack-frame nodes and, on request, into an XML document
' of those frames under an "SPEErrors" root. The constructor walks the chain once through
' AddExceptions, which wraps each frame in a node built from an SPFItemStack and adds it under the
' root SPEExceptionTreeNode. It also keeps the innermost exception's message. ExceptionsXML later
' asks that root to append each node's XML into a new document. Frames come either from
' System.Diagnostics.StackTrace or, for server exceptions, from splitting their textual stack
' trace.
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs.SPEDialog.Interfaces
Imports System.Diagnostics
Imports System.Xml

Namespace Dialogs.SPEDialog.Classes
	''' <summary>Represents the Exception Machine.</summary>
	Public Class ExceptionsMachine
		Implements ISPEExceptionsMachine
		'================================================================================================================
		'=== Data members
		'================================================================================================================
		Private mobjException As Exception
		''' <summary>
		''' Holds the message of the deepest exception in the InnerException chain, captured once
		''' during construction.
		''' </summary>
		Private mstrInnerException As String

        ''' <summary>
        ''' Root of the frame list; its unnamed node is never serialized itself, only its direct
        ''' children are.
        ''' </summary>
        Private tvwExceptions As New SPEExceptionTreeNode("")
		'================================================================================================================
		'=== Constructors
		'================================================================================================================
		Public Sub New(ByVal pobjException As Exception)
			' Rejecting Nothing here guarantees that mobjException is set, which ExceptionsXML and
			' AddExceptions rely on.
			If pobjException Is Nothing Then Throw New ArgumentNullException("pobjException")

			mstrInnerException = ""
			mobjException = pobjException

            ' Fills tvwExceptions as a side effect; the returned string is the innermost
            ' exception's message.
            mstrInnerException = ProcessException()
		End Sub

		'================================================================================================================
		'=== Public properties
		'================================================================================================================
		''' <summary>Returns a processed XML document</summary>
		Public ReadOnly Property ExceptionsXML() As XmlDocument Implements ISPEExceptionsMachine.ExceptionsXML
			Get
				Dim xmlDoc As XmlDocument = Nothing

				' mobjException is non-null after construction, so a document is built here, and a
				' new one is built on every read of the property.
				If Not mobjException Is Nothing Then xmlDoc = ConvertExceptionsToXML()

				Return xmlDoc
			End Get
		End Property

		''' <summary>Returns the inner exception or empty string</summary>
        Public ReadOnly Property InnerException() As String Implements ISPEExceptionsMachine.InnerException
            Get
                ' Despite the name, this is a message string, not an exception; for an exception
                ' with no inner one it is that exception's own Message.
                Return mstrInnerException
            End Get
        End Property
        '================================================================================================================
        '=== Private routines
        '================================================================================================================
        Private Function ProcessException() As String
            Dim strMessage As String = ""
            strMessage = AddExceptions(mobjException)
            Return strMessage
        End Function

		Private Function ConvertExceptionsToXML() As XmlDocument
			Dim xmlDocument As XmlDocument = New XmlDocument

			'Add Root 
			Dim rootElement As XmlElement = xmlDocument.CreateElement("SPEErrors")

			xmlDocument.AppendChild(rootElement)

            ' With no frames collected, the document holds only the empty root element.
            If tvwExceptions.Count <> 0 Then tvwExceptions.AppendElementsToXMLNode(rootElement, xmlDocument)

			Return xmlDocument
		End Function

        ''' <summary>
        ''' Records the frames of pobjException, then calls itself on the inner exception and
        ''' returns the message where the chain ends. bolDocumentEmpty is True when the target list
        ''' already holds nodes, and then frames are inserted at indexes 0, 1, ... instead of
        ''' appended, so deeper exceptions come first. Example: an outer exception with 3 frames
        ''' gives [O0,O1,O2], and an inner one with 2 frames then gives [I0,I1,O0,O1,O2]. The
        ''' recursive call passes the same pobjTreeNode, so from the top call every level goes into
        ''' tvwExceptions.
        ''' </summary>
        Private Function AddExceptions(ByRef pobjException As Exception, Optional pobjTreeNode As SPEExceptionTreeNode = Nothing) As String
            Dim objTreeNode As SPEExceptionTreeNode = Nothing
            Dim strMessage As String = ""
            Dim bolDocumentEmpty As Boolean = False

            If pobjTreeNode IsNot Nothing Then
                If pobjTreeNode.Count <> 0 Then bolDocumentEmpty = True
            Else
                If tvwExceptions.Count <> 0 Then bolDocumentEmpty = True
            End If

            ' Exceptions whose type names match these server names are read from their StackTrace
            ' text, and all others are walked with System.Diagnostics.StackTrace.
            If pobjException.GetType().Name.Contains("SPFServerException") OrElse pobjException.GetType().FullName.Contains("SPF.Server.SerializableException") Then
                ' These exceptions carry their frames only as text, which may be missing. Splitting
                ' on CR and LF separately would leave an empty entry between lines; these are
                ' dropped, so each frame's index is its place among the frames.
                Dim strExceptions As String() = If(pobjException.StackTrace, "").Trim().Split(System.Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                Dim intCount As Integer = 0

                ' In VB a Nothing string compares equal to "", so a missing stack trace also takes
                ' the Else branch.
                If pobjException.StackTrace <> "" Then
                    For intCount = 0 To strExceptions.Length - 1 Step 1
                        Dim strException As String = strExceptions(intCount)

                        If strException <> "" Then
                            ' Only the first frame's SPFItemStack receives the exception object;
                            ' later frames get Nothing.
                            If intCount = 0 Then
                                objTreeNode = New SPFItemStack(strException, pobjException).ConvertToTreeNode
                            Else
                                objTreeNode = New SPFItemStack(strException, Nothing).ConvertToTreeNode
                            End If

                            If Not pobjTreeNode Is Nothing Then
                                If Not bolDocumentEmpty Then
                                    pobjTreeNode.Add(objTreeNode)
                                Else
                                    pobjTreeNode.Insert(intCount, objTreeNode)
                                End If
                            Else
                                If Not bolDocumentEmpty Then
                                    tvwExceptions.Add(objTreeNode)
                                Else
                                    tvwExceptions.Insert(intCount, objTreeNode)
                                End If
                            End If

                        End If
                    Next
                Else
                    ' With no frame text, one placeholder node built with the "Unknown" argument
                    ' stands for this exception; intCount is still 0 here, so an insert puts it at
                    ' the front.
                    objTreeNode = New SPFItemStack("  An error occured", pobjException, "Unknown").ConvertToTreeNode()

                    If Not pobjTreeNode Is Nothing Then
                        If Not bolDocumentEmpty Then
                            pobjTreeNode.Add(objTreeNode)
                        Else
                            pobjTreeNode.Insert(intCount, objTreeNode)
                        End If
                    Else
                        If Not bolDocumentEmpty Then
                            tvwExceptions.Add(objTreeNode)
                        Else
                            tvwExceptions.Insert(intCount, objTreeNode)
                        End If
                    End If

                End If
            Else
                ' True asks for file names and line numbers when debug symbols are available.
                Dim stcExceptionStack As New StackTrace(pobjException, True)
                Dim intCount As Integer = 0

                ' An exception with no frames adds no nodes, but its inner exceptions are still
                ' visited below.
                If stcExceptionStack.FrameCount > 0 Then
                    For intCount = 0 To stcExceptionStack.FrameCount - 1 Step 1
                        If intCount = 0 Then
                            objTreeNode = New SPFItemStack(stcExceptionStack.GetFrame(intCount), pobjException).ConvertToTreeNode

                        Else
                            objTreeNode = New SPFItemStack(stcExceptionStack.GetFrame(intCount), Nothing).ConvertToTreeNode
                        End If

                        If Not pobjTreeNode Is Nothing Then
                            If Not bolDocumentEmpty Then
                                pobjTreeNode.Add(objTreeNode)
                            Else
                                pobjTreeNode.Insert(intCount, objTreeNode)
                            End If
                        Else
                            If Not bolDocumentEmpty Then
                                tvwExceptions.Add(objTreeNode)
                            Else
                                tvwExceptions.Insert(intCount, objTreeNode)
                            End If
                        End If
                    Next
                End If
            End If

            ' Recursion ends at the exception with no inner one, whose Message becomes the result.
            If Not pobjException.InnerException Is Nothing Then
                strMessage = AddExceptions(pobjException.InnerException, pobjTreeNode)
            Else
                strMessage = pobjException.Message
            End If

            Return strMessage
        End Function

    End Class

    ''' <summary>Represents a SPE Exception Node</summary>
    ''' <remarks>This node is capable to get the stack frames data and convert them into a tree like structure. This structure then can also be converted to XML.</remarks>
    Public Class SPEExceptionTreeNode
        '================================================================================================================
        '=== Data Members
        '================================================================================================================
        Private mstrName As String
        ''' <summary>
        ''' Child nodes in display order: Add appends, and Insert shifts later nodes to the right.
        ''' </summary>
        Private mobjElements As New List(Of SPEExceptionTreeNode)

        ''' <summary>Represents the exception info SPFItemStack object</summary>
        Public Property Tag() As SPFItemStack

        ''' <summary>Returns the number of exception nodes under this one</summary>
        Public ReadOnly Property Count() As Integer
            Get
                Return mobjElements.Count
            End Get
        End Property
        '================================================================================================================
        '=== Constructors
        '================================================================================================================
        ''' <summary>Creates a new instance and sets the name of the node</summary>
        Public Sub New(ByVal pstrName As String)
            mstrName = pstrName
        End Sub

        '================================================================================================================
        '=== Public functions
        '================================================================================================================
        ''' <summary>Adds a new exception node</summary>
        Public Sub Add(ByVal pobjExceptionTreeNode As SPEExceptionTreeNode)
            mobjElements.Add(pobjExceptionTreeNode)
        End Sub

        ''' <summary>Removes a exception node</summary>
        Public Sub Remove(ByVal pobjPEExecptionTreeNode As SPEExceptionTreeNode)
            mobjElements.Remove(pobjPEExecptionTreeNode)
        End Sub

        ''' <summary>Adds a list of exception nodes</summary>
        Public Sub AddRange(ByVal sPEExecptionTreeNode() As SPEExceptionTreeNode)
            For Each objTreeNode In sPEExecptionTreeNode
                Add(objTreeNode)
            Next
        End Sub

        ''' <summary>Adds a list of exception node to a specific index</summary>
        Public Sub Insert(ByVal pintCount As Integer, ByVal pobjStackFrameTreeNode As SPEExceptionTreeNode)
            ' pintCount must lie between 0 and Count, or List.Insert throws
            ' ArgumentOutOfRangeException.
            mobjElements.Insert(pintCount, pobjStackFrameTreeNode)
        End Sub

        ''' <summary>Appends all the node and subnodes to the referenated XML element</summary>
        Public Sub AppendElementsToXMLNode(ByVal pobjXMLElement As XmlElement, ByRef objXMLDocument As XmlDocument)
            ' Only direct children are visited, and ImportNode with True copies each child's whole
            ' XML subtree into objXMLDocument, so a node created by another XmlDocument can be
            ' appended here.
            For Each objElement As SPEExceptionTreeNode In mobjElements
                ' Tag must be set on every child, because ConvertToXML is called on it without a
                ' check.
                Dim objInfo As SPFItemStack = objElement.Tag
                pobjXMLElement.AppendChild(objXMLDocument.ImportNode(objInfo.ConvertToXML(), True))
            Next
        End Sub

	End Class
End Namespace
