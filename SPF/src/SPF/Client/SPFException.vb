Imports System.Xml
Imports System.Web.Services.Protocols

Namespace SPF.Client

    ''' <summary>
    ''' A client error: a message number from the client message table, with the parameters that
    ''' fill its $1, $2... placeholders.
    ''' </summary>
    <Serializable()>
    Public Class SPFException
        Inherits ApplicationException

        ''' <summary>
        ''' The message number, which is also the key of the text in the client message table.
        ''' </summary>
        Private ReadOnly mintNumber As Integer
        ''' <summary>
        ''' The Parameters property returns this same list, so entries added through it show on the
        ''' exception. The protected constructor fills it in the order the strings were given.
        ''' </summary>
        Private ReadOnly mobjParameters As New SPFParameters()

        ''' <summary>
        ''' Each public constructor chains to the four-argument one, which looks up the message and
        ''' then reaches the protected constructor.
        ''' </summary>
        Public Sub New(ByVal pintNumber As Integer)
            Me.New(pintNumber, New String() {}, Nothing)
        End Sub

        Public Sub New(ByVal pintNumber As Integer, ByVal ParamArray pstrParameters() As String)
            Me.New(pintNumber, pstrParameters, Nothing)
        End Sub

        Public Sub New(ByVal pintNumber As Integer, ByVal pobjInnerException As Exception)
            Me.New(pintNumber, New String() {}, pobjInnerException)
        End Sub

        ''' <summary>
        ''' The message is the table text with its placeholders filled. If the filled text is empty,
        ''' the raw table text is used, and an unknown number gives an empty message.
        ''' </summary>
        Public Sub New(ByVal pintNumber As Integer, ByVal pstrParameters() As String, ByVal pobjInnerException As Exception)
            Me.New(pintNumber, Resources.SPFResources.GetStringWithParameters(pintNumber, pstrParameters), pstrParameters, pobjInnerException)
        End Sub

        ''' <summary>
        ''' Protected so that subclasses can pass a message they already have, such as the server's
        ''' own text, instead of looking one up in the table.
        ''' </summary>
        Protected Sub New(ByVal pintNumber As Integer, ByVal pstrMessage As String, ByVal pstrParameters() As String, ByVal pobjInnerException As Exception)
            MyBase.New(pstrMessage, pobjInnerException)
            mintNumber = pintNumber
            ' Common.SPFException passes Nothing here when no parameters were given, and that
            ' leaves the list empty.
            If pstrParameters IsNot Nothing Then
                For Each lstrParameter As String In pstrParameters
                    mobjParameters.Add(New SPFParameter(lstrParameter))
                Next
            End If
        End Sub

        Public ReadOnly Property Number As Integer
            Get
                Return mintNumber
            End Get
        End Property

        Public ReadOnly Property Parameters As SPFParameters
            Get
                Return mobjParameters
            End Get
        End Property

        ''' <summary>The parameters of an exception, in the order of their placeholders.</summary>
        <Serializable()>
        Public Class SPFParameters
            Inherits List(Of SPFParameter)
        End Class

        ''' <summary>
        ''' Holds one parameter string, which cannot be changed after construction.
        ''' </summary>
        <Serializable()>
        Public Class SPFParameter
            Private ReadOnly mstrInfo As String

            Public Sub New(ByVal pstrInfo As String)
                mstrInfo = pstrInfo
            End Sub

            Public ReadOnly Property Info As String
                Get
                    Return mstrInfo
                End Get
            End Property
        End Class

    End Class

    ''' <summary>
    ''' An error that the server reported: its number, message, and the file and procedure where it
    ''' was raised.
    ''' </summary>
    <Serializable()>
    Public Class SPFServerException
        Inherits SPFException

        Private ReadOnly mstrFileName As String
        Private ReadOnly mstrProcedure As String

        ''' <summary>
        ''' Source is set to the server file name, so the standard Exception.Source reports where
        ''' the server raised the error.
        ''' </summary>
        Protected Sub New(ByVal pintNumber As Integer, ByVal pstrMessage As String, ByVal pstrFileName As String, ByVal pstrProcedure As String, ByVal pstrParameters() As String, ByVal pobjInnerException As Exception)
            MyBase.New(pintNumber, pstrMessage, pstrParameters, pobjInnerException)
            mstrFileName = pstrFileName
            mstrProcedure = pstrProcedure
            Source = pstrFileName
        End Sub

        Public ReadOnly Property FileName As String
            Get
                Return mstrFileName
            End Get
        End Property

        Public ReadOnly Property Procedure As String
            Get
                Return mstrProcedure
            End Get
        End Property

        ''' <summary>
        ''' Copies the values that the helper has already parsed and keeps the original
        ''' SoapException as the inner exception.
        ''' </summary>
        Public Shared Function Create(ByVal pobjHelper As SoapExceptionHelper) As SPFServerException
            Return New SPFServerException(pobjHelper.Number, pobjHelper.Message, pobjHelper.FileName, pobjHelper.Procedure, pobjHelper.Parameters, pobjHelper.SoapException)
        End Function

        ''' <summary>
        ''' Reads the server's exception element: &lt;Exception n="number" m="message"
        ''' p="procedure" f="file"&gt;&lt;Parameters&gt;&lt;Parameter v="..."/&gt;...
        ''' </summary>
        Friend Shared Sub ReadExceptionNode(ByVal pobjNode As XmlNode, ByRef pintNumber As Integer, ByRef pstrMessage As String, ByRef pstrFileName As String, ByRef pstrProcedure As String, ByRef pstrParameters() As String)
            ' For a node that is not an element, including Nothing, it returns at once and leaves
            ' every ByRef output at the value the caller set.
            Dim lobjElement As XmlElement = TryCast(pobjNode, XmlElement)
            If lobjElement Is Nothing Then Return
            ' A missing or non-numeric n attribute makes TryParse set the number to 0, whatever
            ' the caller's default was.
            Integer.TryParse(lobjElement.GetAttribute("n"), pintNumber)
            ' The message is replaced only when m is present. Otherwise it keeps the caller's
            ' fallback: the element's InnerText for LoadException, or the fault's own message for
            ' SoapExceptionHelper.
            If lobjElement.HasAttribute("m") Then pstrMessage = lobjElement.GetAttribute("m")
            ' GetAttribute returns "" for a missing attribute, so the file name and procedure
            ' become empty strings, never Nothing.
            pstrFileName = lobjElement.GetAttribute("f")
            pstrProcedure = lobjElement.GetAttribute("p")
            Dim lobjValues As New List(Of String)
            ' The XPath is relative to this element, and the values are kept in document order.
            ' With no Parameters child the result is an empty array, and a Parameter with no v
            ' attribute gives "".
            For Each lobjParameter As XmlElement In lobjElement.SelectNodes("Parameters/Parameter")
                lobjValues.Add(lobjParameter.GetAttribute("v"))
            Next
            pstrParameters = lobjValues.ToArray()
        End Sub
    End Class

    ''' <summary>
    ''' An error in the server's reply to a load (create, update, delete) request, with the XML of
    ''' the object that failed.
    ''' </summary>
    <Serializable()>
    Public Class LoadException
        Inherits SPFServerException

        ''' <summary>
        ''' CreateException does not set this field, so it stays Nothing until a caller assigns the
        ''' failed object's XML.
        ''' </summary>
        Private mobjObjectXML As XmlDocument

        Protected Sub New(ByVal pintNumber As Integer, ByVal pstrMessage As String, ByVal pstrFileName As String, ByVal pstrProcedure As String, ByVal pstrParameters() As String)
            MyBase.New(pintNumber, pstrMessage, pstrFileName, pstrProcedure, pstrParameters, Nothing)
        End Sub

        Public Property ObjectXML As XmlDocument
            Get
                Return mobjObjectXML
            End Get
            Set(value As XmlDocument)
                mobjObjectXML = value
            End Set
        End Property

        ''' <summary>Makes the exception from a reply's Exception or ObjectException element; Nothing for no element.</summary>
        Public Shared Function CreateException(ByVal pobjNode As XmlNode) As LoadException
            If pobjNode Is Nothing Then Return Nothing
            Dim lintNumber As Integer = 0
            ' InnerText is the fallback message for when the element has no m attribute.
            Dim lstrMessage As String = pobjNode.InnerText
            Dim lstrFileName As String = "", lstrProcedure As String = ""
            Dim lstrParameters() As String = New String() {}
            ReadExceptionNode(pobjNode, lintNumber, lstrMessage, lstrFileName, lstrProcedure, lstrParameters)
            Return New LoadException(lintNumber, lstrMessage, lstrFileName, lstrProcedure, lstrParameters)
        End Function
    End Class

    ''' <summary>
    ''' Reads a SOAP fault from the server: the exception element in its detail, or the fault's own
    ''' message when the detail holds none.
    ''' </summary>
    Public Class SoapExceptionHelper
        ''' <summary>
        ''' These ReadOnly fields are passed ByRef to ReadExceptionNode from inside the constructor,
        ''' where they may still be written, so it fills them directly.
        ''' </summary>
        Public ReadOnly SoapException As SoapException
        Public ReadOnly Number As Integer
        Public ReadOnly Message As String
        Public ReadOnly FileName As String = ""
        Public ReadOnly Procedure As String = ""
        Public ReadOnly Parameters() As String = New String() {}

        Public Sub New(ByVal pobjException As SoapException)
            SoapException = pobjException
            Message = pobjException.Message
            Dim lobjNode As XmlNode = Nothing
            ' Finds the first Exception element at any depth under the detail. With no detail, the
            ' node stays Nothing and the defaults remain.
            If pobjException.Detail IsNot Nothing Then lobjNode = pobjException.Detail.SelectSingleNode(".//Exception")
            ' When no element is found, the defaults stay: number 0, the fault's message, empty
            ' file name and procedure, and no parameters.
            SPFServerException.ReadExceptionNode(lobjNode, Number, Message, FileName, Procedure, Parameters)
        End Sub
    End Class

End Namespace
