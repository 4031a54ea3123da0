' Defines an application exception identified by a numeric code. Its message is a resource string
' looked up by that code, with the given parameters filled into its placeholders; if the lookup
' returns nothing or an empty string, the supplied description is used instead. The parameters are
' also kept in a string collection that points back to its exception. Both the code and the
' parameters can be written out as XML elements. The shorter constructors funnel into two full
' overloads, which differ only in whether a target culture is passed to the resource lookup.
Imports System.Xml
Imports System.Collections.Specialized
Imports System.Reflection

Namespace SPF.Server
<Serializable()> _
Public Class SPFException
    Inherits ApplicationException

    ''' <summary>
    ''' Numeric code used both to pick the resource message and as the n attribute in the XML
    ''' output.
    ''' </summary>
    Private mlngNumber As Long
    Private mobjParameters As SPFParameterCollection

#Region "Constructors"
    Public Sub New(ByVal plngNumber As Long, ByVal pstrDescription As String)
        Me.New(plngNumber, pstrDescription, Nothing, Nothing)
    End Sub

    Public Sub New(ByVal plngNumber As Long, ByVal pstrDescription As String, ByVal pobjParams As String())
        Me.New(plngNumber, pstrDescription, pobjParams, Nothing)
    End Sub
    Public Sub New(ByVal plngNumber As Long, ByVal pobjTargetCulture As System.Globalization.CultureInfo, ByVal pstrDescription As String, ByVal pobjParams As String())
        Me.New(plngNumber, pobjTargetCulture, pstrDescription, pobjParams, Nothing)
    End Sub

    Public Sub New(ByVal plngNumber As Long, ByVal pstrDescription As String, ByVal innerException As Exception)
        Me.New(plngNumber, pstrDescription, Nothing, innerException)
    End Sub

    ''' <summary>
    ''' The message must be ready when MyBase.New runs, and that call has to be the first statement,
    ''' so a shared helper builds it. The parameter collection is created and filled only
    ''' afterwards, in the order given.
    ''' </summary>
    Public Sub New(ByVal plngNumber As Long, ByVal pstrDescription As String, ByVal pobjParams As String(), ByVal innerException As Exception)
        MyBase.New(ConvertMsgPlaceHolders(plngNumber, pstrDescription, pobjParams), innerException)
        mobjParameters = New SPFParameterCollection(Me)

        If Not pobjParams Is Nothing Then
            Parameters.AddRange(pobjParams)
        End If

        mlngNumber = plngNumber

    End Sub

    ''' <summary>
    ''' Same as the overload above, except that the resource lookup is asked for the string in the
    ''' given culture.
    ''' </summary>
    Public Sub New(ByVal plngNumber As Long, ByVal pobjTargetCulture As System.Globalization.CultureInfo, ByVal pstrDescription As String, ByVal pobjParams As String(), ByVal innerException As Exception)
        MyBase.New(ConvertMsgPlaceHolders(plngNumber, pobjTargetCulture, pstrDescription, pobjParams), innerException)
        mobjParameters = New SPFParameterCollection(Me)

        If Not pobjParams Is Nothing Then
            Parameters.AddRange(pobjParams)
        End If

        mlngNumber = plngNumber

    End Sub
#End Region


    '++  Public Properties  +++++++++++++++++++++++++++++++++++++++++++++++++
#Region "Public Properties"
    Public ReadOnly Property Number() As Long
        Get
            Return mlngNumber
        End Get
    End Property

    Public ReadOnly Property Parameters() As SPFParameterCollection
        Get
            Return mobjParameters
        End Get
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Returns an Exception element with attributes n (code), m (resolved message), p (throwing
    ''' method name) and f (Source). Its Parameters child holds one Parameter element per stored
    ''' parameter, with the value in v, in insertion order. The given document only creates the
    ''' element and does not hold it, so the caller must append it.
    ''' </summary>
    Public Function ConvertToXMLElement(ByVal pdomParent As XmlDocument) As System.Xml.XmlElement
        Dim objNodeException As XmlElement
        Dim objNodeParameters As XmlElement
        Dim objNodeParameter As XmlElement
        Dim objParameterEnumerator As StringEnumerator

        objNodeException = pdomParent.CreateElement("Exception")
        objNodeException.SetAttribute("n", mlngNumber.ToString)
        objNodeException.SetAttribute("m", Me.Message)

        ' TargetSite stays Nothing until the exception has been thrown, so an unthrown instance
        ' writes an empty p.
        If Me.TargetSite Is Nothing Then
            objNodeException.SetAttribute("p", "")
        Else
            objNodeException.SetAttribute("p", Me.TargetSite.Name)
        End If
        objNodeException.SetAttribute("f", Me.Source)

        objNodeParameters = pdomParent.CreateElement("Parameters")

        objParameterEnumerator = mobjParameters.GetEnumerator()
        While objParameterEnumerator.MoveNext
            objNodeParameter = pdomParent.CreateElement("Parameter")
            objNodeParameter.SetAttribute("v", objParameterEnumerator.Current)
            objNodeParameters.AppendChild(objNodeParameter)
        End While
        objParameterEnumerator = Nothing

        objNodeException.AppendChild(objNodeParameters)
        Return objNodeException

    End Function


    ''' <summary>
    ''' Builds the same element shape for a stack frame instead of this exception. It uses the fixed
    ''' code 1000 and an empty message, sets p to the reflected type name plus the method name and f
    ''' to that type's namespace, and adds an empty Parameters element.
    ''' </summary>
    Public Function ConvertStackFrameToXMLElement(ByVal pdomParent As XmlDocument, ByVal pobjStackFrame As System.Diagnostics.StackFrame) As System.Xml.XmlElement
        Dim objNodeException As XmlElement
        Dim objNodeParameters As XmlElement

        objNodeException = pdomParent.CreateElement("Exception")
        objNodeException.SetAttribute("n", "1000")
        objNodeException.SetAttribute("m", "")
        objNodeException.SetAttribute("p", pobjStackFrame.GetMethod.ReflectedType.Name.ToString + "." + pobjStackFrame.GetMethod.Name)
        objNodeException.SetAttribute("f", pobjStackFrame.GetMethod.ReflectedType.Namespace.ToString)

        objNodeParameters = pdomParent.CreateElement("Parameters")
        objNodeException.AppendChild(objNodeParameters)
        Return objNodeException

    End Function
#End Region


#Region "Private Methods"
    ''' <summary>
    ''' Shared because it is evaluated inside the call to MyBase.New, before the instance can be
    ''' used.
    ''' </summary>
    Private Shared Function ConvertMsgPlaceHolders( _
                                ByVal plngNumber As Long, _
                                ByVal pstrString As String, ByRef pstrParameters() As String) As String

        Dim strFinal As String
        strFinal = pstrString


        '# Retrieve resource string and insert Parameters into placeholders
        strFinal = Resources.SPFResources.GetStringWithParameters(plngNumber, pstrParameters)

        ' Falls back to the caller's description, so a code without a resource string still yields
        ' the text that was passed in.
        If strFinal Is Nothing OrElse strFinal = "" Then strFinal = pstrString
        Return strFinal

    End Function
    Private Shared Function ConvertMsgPlaceHolders( _
            ByVal plngNumber As Long, _
            ByVal pobjTargetCulture As System.Globalization.CultureInfo, _
            ByVal pstrString As String, ByRef pstrParameters() As String) As String

        Dim strFinal As String
        '# Retrieve resource string and insert Parameters into placeholders
        strFinal = Resources.SPFResources.GetStringWithParameters(plngNumber, pobjTargetCulture, pstrParameters)

        If strFinal Is Nothing OrElse strFinal = String.Empty Then strFinal = pstrString

        Return strFinal

    End Function
#End Region

    '++  Class Members  +++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Class SPFParameterCollection
        Inherits StringCollection
        ''' <summary>
        ''' Back reference to the exception that owns this collection, set once at construction.
        ''' </summary>
        Private mobjParent As SPFException

        Public Sub New(ByVal pobjParent As SPFException)
            mobjParent = pobjParent
        End Sub

        Public ReadOnly Property Parent() As SPFException
            Get
                Return mobjParent
            End Get
        End Property

    End Class
End Class

End Namespace
