Imports System.Xml

Namespace Dialogs.SPEDialog.Classes

    ''' <summary>
    ''' Holds one entry of an exception stack trace
    ''' </summary>
    Public Class SPFItemStack

#Region "Fields"
        ''' <summary>
        ''' One frame of a stack trace, with an optional exception attached as a child.
        ''' </summary>
        Private mstrMethodName As String
        Private mstrFileName As String
        Private mintFileLineNo As Integer
        Private mstrLocation As String
        Private mobjSPFItemException As SPFItemException
#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the method name
        ''' </summary>
        Public ReadOnly Property MethodName As String
            Get
                Return mstrMethodName
            End Get
        End Property

        ''' <summary>
        ''' Gets the file name
        ''' </summary>
        Public ReadOnly Property FileName As String
            Get
                Return mstrFileName
            End Get
        End Property

        ''' <summary>
        ''' Gets the line number in the file
        ''' </summary>
        Public ReadOnly Property FileLineNo As Integer
            Get
                Return mintFileLineNo
            End Get
        End Property

        ''' <summary>
        ''' Gets the location
        ''' </summary>
        Public ReadOnly Property Location As String
            Get
                Return mstrLocation
            End Get
        End Property

#End Region

#Region "Methods"

        Protected Sub New()
            mstrFileName = ""
            mstrMethodName = ""
            mintFileLineNo = 0
            mstrLocation = ""
            mobjSPFItemException = Nothing
        End Sub

        ''' <summary>
        ''' Initializes a new instance from a stack frame
        ''' </summary>
        Public Sub New(pobjStackFrame As StackFrame, pobjException As Exception)
            With pobjStackFrame
                ' Without debug symbols this is Nothing and the line number is 0. GetLocation then
                ' yields just "Method()".
                mstrFileName = .GetFileName()
                mstrMethodName = GetMethodName(pobjStackFrame)
                mintFileLineNo = .GetFileLineNumber()
                mstrLocation = GetLocation(pobjStackFrame)
            End With
            If pobjException IsNot Nothing Then mobjSPFItemException = New SPFItemException(pobjException)
        End Sub

        ''' <summary>
        ''' Initializes a new instance from a line of a stack trace
        ''' </summary>
        Public Sub New(pstrStackFrame As String, pobjException As Exception)
            Dim blnParseMethod As Boolean = True
            Dim strFrame As String = pstrStackFrame.Trim()
            Dim intInPos As Integer = strFrame.IndexOf(" in ")
            Dim intLinePos As Integer = strFrame.IndexOf(":line ")
            If intInPos > -1 And intLinePos > -1 Then
                mstrFileName = strFrame.Substring(intInPos + 4, intLinePos - intInPos - 4)
                ' Throws FormatException if anything other than a number follows ":line ".
                mintFileLineNo = Convert.ToInt32(strFrame.Substring(intLinePos + 6))
                ' Assumes the trimmed line begins with the three characters "at ".
                mstrLocation = strFrame.Substring(3, intInPos - 3)
            ElseIf pstrStackFrame.StartsWith("Server stack trace") Then
                blnParseMethod = False
                mstrLocation = "WCF"
            ElseIf pstrStackFrame.StartsWith("Exception rethrown at") Then
                blnParseMethod = False
                mstrLocation = "WCF"
            Else
                ' Takes the first "at " anywhere in the line. If none exists, IndexOf gives -1 and
                ' only the first two characters are dropped.
                mstrLocation = pstrStackFrame.Substring(pstrStackFrame.IndexOf("at ") + 3)
            End If
            If blnParseMethod Then
                ' Arguments are cut only when a "(" is present, as in the three-argument
                ' constructor.
                If Not mstrLocation.LastIndexOf("("c) < 0 Then mstrLocation = mstrLocation.Substring(0, mstrLocation.LastIndexOf("("c)) & "()"
                mstrMethodName = mstrLocation.Substring(mstrLocation.LastIndexOf("."c) + 1)
            End If
            If pobjException IsNot Nothing Then mobjSPFItemException = New SPFItemException(pobjException)
        End Sub

        ''' <summary>
        ''' Initializes a new instance from a line of a stack trace and a given method name
        ''' </summary>
        Public Sub New(pstrStackFrame As String, pobjException As Exception, pstrMethodName As String)
            ' The caller supplies the method name, and WCF header lines get no special handling
            ' here.
            Dim strFrame As String = pstrStackFrame.Trim()
            Dim intInPos As Integer = strFrame.IndexOf(" in ")
            Dim intLinePos As Integer = strFrame.IndexOf(":line ")
            If intInPos > -1 And intLinePos > -1 Then
                mstrFileName = strFrame.Substring(intInPos + 4, intLinePos - intInPos - 4)
                mintFileLineNo = Convert.ToInt32(strFrame.Substring(intLinePos + 6))
                mstrLocation = strFrame.Substring(3, intInPos - 3)
            Else
                mstrLocation = pstrStackFrame.Substring(pstrStackFrame.IndexOf("at ") + 3)
            End If
            ' Arguments are cut only when a "(" is present. Otherwise the location is kept as it
            ' is.
            If Not mstrLocation.LastIndexOf("("c) < 0 Then mstrLocation = mstrLocation.Substring(0, mstrLocation.LastIndexOf("("c)) & "()"
            mstrMethodName = pstrMethodName
            If pobjException IsNot Nothing Then mobjSPFItemException = New SPFItemException(pobjException)
        End Sub

        ''' <summary>
        ''' Returns the method name of a stack frame, "New" for constructors
        ''' </summary>
        Protected Function GetMethodName(pobjStackFrame As StackFrame) As String
            ' Only instance constructors become "New". Static constructors keep ".cctor".
            If pobjStackFrame.GetMethod().Name = ".ctor" Then
                Return "New"
            Else
                Return pobjStackFrame.GetMethod().Name
            End If
        End Function

        ''' <summary>
        ''' Returns the location of a stack frame as File.Method()
        ''' </summary>
        Protected Function GetLocation(pobjStackFrame As StackFrame) As String
            ' Uses the file name, not the type name. "C:\src\Order.vb" with method Save gives
            ' "Order.Save()", and no file gives "Save()".
            Dim objFileInfo As System.IO.FileInfo
            Dim strLocation As String = ""
            If pobjStackFrame.GetFileName() <> "" Then
                objFileInfo = New System.IO.FileInfo(pobjStackFrame.GetFileName())
                strLocation = objFileInfo.Name.Substring(0, objFileInfo.Name.Length - objFileInfo.Extension.Length)
            End If
            If strLocation <> "" Then strLocation &= "."
            Return strLocation & GetMethodName(pobjStackFrame) & "()"
        End Function

        ''' <summary>
        ''' Converts the item to a tree node
        ''' </summary>
        Public Function ConvertToTreeNode() As SPEExceptionTreeNode
            ' The node is labelled with the location. Tag keeps this item so the full details stay
            ' reachable from the tree.
            Dim objNode As New SPEExceptionTreeNode(mstrLocation)
            objNode.Tag = Me
            If mobjSPFItemException IsNot Nothing Then objNode.Add(mobjSPFItemException.ConvertToTreeNode())
            Return objNode
        End Function

        ''' <summary>
        ''' Converts the item to an XML node
        ''' </summary>
        Public Function ConvertToXML() As XmlNode
            ' Each call builds its own XmlDocument, so the returned element belongs to that
            ' document. Callers must import it before appending it elsewhere. Location is not
            ' written to the XML.
            Dim objXmlDocument As New XmlDocument()
            Dim objStackTrace As XmlElement = objXmlDocument.CreateElement("StackTrace")
            objXmlDocument.AppendChild(objStackTrace)
            With objStackTrace
                .SetAttribute("File", mstrFileName)
                .SetAttribute("Method", mstrMethodName)
                .SetAttribute("LineNo", mintFileLineNo.ToString())
            End With
            ' ImportNode is needed because the exception element belongs to another document.
            ' AppendChild across documents throws ArgumentException.
            If mobjSPFItemException IsNot Nothing Then objStackTrace.AppendChild(objXmlDocument.ImportNode(mobjSPFItemException.ConvertToXML(), True))
            Return objStackTrace
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Holds the details of an exception
    ''' </summary>
    Public Class SPFItemException
        Inherits SPFItemStack

#Region "Fields"
        ''' <summary>
        ''' Holds one exception's details. Frame fields inherited from SPFItemStack stay empty.
        ''' </summary>
        Private mintNumber As Integer
        Private mstrTypeName As String
        Private mstrMessage As String
        Private mstrSource As String
#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the number
        ''' </summary>
        Public ReadOnly Property Number As Integer
            Get
                Return mintNumber
            End Get
        End Property

        ''' <summary>
        ''' Gets the name of the exception type
        ''' </summary>
        Public ReadOnly Property TypeName As String
            Get
                Return mstrTypeName
            End Get
        End Property

        ''' <summary>
        ''' Gets the message
        ''' </summary>
        Public ReadOnly Property Message As String
            Get
                Return mstrMessage
            End Get
        End Property

        ''' <summary>
        ''' Gets the source
        ''' </summary>
        Public ReadOnly Property Source As String
            Get
                Return mstrSource
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Initializes a new instance from an exception
        ''' </summary>
        Public Sub New(pobjException As Exception)
            With pobjException
                ' Always -1, since no number is read from the exception.
                mintNumber = -1
                ' The short type name, without namespace. Inner exceptions are not captured.
                mstrTypeName = .GetType().Name
                mstrMessage = .Message
                mstrSource = .Source
            End With
        End Sub

        ''' <summary>
        ''' Converts the exception to a tree node
        ''' </summary>
        Public Shadows Function ConvertToTreeNode() As SPEExceptionTreeNode
            ' This shadows rather than overrides. Through an SPFItemStack reference the base
            ' version runs instead, labelling the node with the empty location.
            Dim objNode As New SPEExceptionTreeNode(mstrMessage)
            objNode.Tag = Me
            Return objNode
        End Function

        ''' <summary>
        ''' Converts the exception to an XML node
        ''' </summary>
        Public Shadows Function ConvertToXML() As XmlNode
            ' Shadows as well, so a call through an SPFItemStack reference produces a StackTrace
            ' element with empty attributes.
            Dim objXmlDocument As New XmlDocument()
            Dim objException As XmlElement = objXmlDocument.CreateElement("Exception")
            objXmlDocument.AppendChild(objException)
            With objException
                .SetAttribute("Type", mstrTypeName)
                .SetAttribute("Number", mintNumber.ToString())
                .SetAttribute("Message", mstrMessage)
                .SetAttribute("Source", mstrSource)
            End With
            Return objException
        End Function

#End Region

    End Class

End Namespace
