' Exposes the ten generic string parameters and the create-configuration flag of a client API
' object, and turns its parameter properties into ordered descriptors for building a form.
' GetArgumentsForFormLabels scans every property and asks IsAPIParam whether it is a numbered
' parameter with a value. It then enriches each resulting ISPFClientAPIParameter from the sibling
' Description, Type and Default properties that share its number. The methods linked to the API
' are reached through the end-2 side of its method relationships.
Imports SPF.Client.Schema.Model

Namespace Schema.Interface
Public Class ISPFClientAPI
    Inherits InterfaceBase

    Public Sub New(ByVal pobjParent As ClassBase)
        MyBase.New("ISPFClientAPI", pobjParent)
    End Sub

    ''' <summary>
    ''' No property definitions are added here; the accessors below look their properties up by
    ''' name.
    ''' </summary>
    Protected Overrides Sub OnInitialiseProperties()

    End Sub

    Public Property SPFAPIParam1() As String
        Get
            Return GetPropertyStringOrBlank("SPFAPIParam1")
        End Get
        Set(strValue As String)
            Properties("SPFAPIParam1").SetValue(strValue)
        End Set
    End Property

    Public Property SPFAPIParam2() As String
        Get
            Return GetPropertyStringOrBlank("SPFAPIParam2")
        End Get
        Set(strValue As String)
            Properties("SPFAPIParam2").SetValue(strValue)
        End Set
    End Property

    Public Property SPFAPIParam3() As String
        Get
            Return GetPropertyStringOrBlank("SPFAPIParam3")
        End Get
        Set(strValue As String)
            Properties("SPFAPIParam3").SetValue(strValue)
        End Set
    End Property

    Public Property SPFAPIParam4() As String
        Get
            Return GetPropertyStringOrBlank("SPFAPIParam4")
        End Get
        Set(strValue As String)
            Properties("SPFAPIParam4").SetValue(strValue)
        End Set
    End Property

    Public Property SPFAPIParam5() As String
        Get
            Return GetPropertyStringOrBlank("SPFAPIParam5")
        End Get
        Set(strValue As String)
            Properties("SPFAPIParam5").SetValue(strValue)
        End Set
    End Property

    Public Property SPFAPIParam6() As String
        Get
            Return GetPropertyStringOrBlank("SPFAPIParam6")
        End Get
        Set(strValue As String)
            Properties("SPFAPIParam6").SetValue(strValue)
        End Set
    End Property

    Public Property SPFAPIParam7() As String
        Get
            Return GetPropertyStringOrBlank("SPFAPIParam7")
        End Get
        Set(strValue As String)
            Properties("SPFAPIParam7").SetValue(strValue)
        End Set
    End Property

    Public Property SPFAPIParam8() As String
        Get
            Return GetPropertyStringOrBlank("SPFAPIParam8")
        End Get
        Set(strValue As String)
            Properties("SPFAPIParam8").SetValue(strValue)
        End Set
    End Property

    Public Property SPFAPIParam9() As String
        Get
            Return GetPropertyStringOrBlank("SPFAPIParam9")
        End Get
        Set(strValue As String)
            Properties("SPFAPIParam9").SetValue(strValue)
        End Set
    End Property

    Public Property SPFAPIParam10() As String
        Get
            Return GetPropertyStringOrBlank("SPFAPIParam10")
        End Get
        Set(strValue As String)
            Properties("SPFAPIParam10").SetValue(strValue)
        End Set
    End Property

    Public Property SPFIsACreateConfigurationAPI() As Boolean
        Get
            Return Properties("SPFIsACreateConfigurationAPI").ToBoolean
        End Get
        Set(value As Boolean)
            Properties("SPFIsACreateConfigurationAPI").SetValue(value)
        End Set
    End Property

    Public Function GetMethods() As Collection.IObjectDictionary
        ' End-1 relationships of type SPFClientAPIMethods lead from this API to its methods, which
        ' are collected from their end-2 side.
        Return IObject.GetEnd1Relationships.GetRels("SPFClientAPIMethods").GetEnd2s
    End Function

    ''' <summary>
    ''' The list is keyed by parameter number, so entries come back in numeric order rather than
    ''' property order, and 10 sorts after 9 because the keys are Integers. Only parameters with a
    ''' non-blank value appear.
    ''' </summary>
    Public Function GetArgumentsForFormLabels() As SortedList
        Dim lstOfProperties As New SortedList
        For Each objProperty As Model.Property In Properties
            Dim objAPIParam As ISPFClientAPIParameter = IsAPIParam(objProperty)
            If Not objAPIParam Is Nothing Then

                ' For a parameter with key 3 this looks up "SPFAPIParam3Description". With the
                ' False argument a missing companion comes back as Nothing, and the check below
                ' then keeps the descriptor's empty default.
                Dim objAPIParamProperty As Model.Property = Properties("SPFAPIParam" & objAPIParam.Key.ToString & "Description", False)
                If Not objAPIParamProperty Is Nothing Then
                    objAPIParam.Description = objAPIParamProperty.ToDisplayString
                End If

                Dim objAPIParamTypeProperty As Model.Property = Properties("SPFAPIParam" & objAPIParam.Key.ToString & "Type", False)
                If Not objAPIParamTypeProperty Is Nothing Then
                    objAPIParam.Type = objAPIParamTypeProperty.ToDisplayString
                End If

                Dim objAPIParamDefaultProperty As Model.Property = Properties("SPFAPIParam" & objAPIParam.Key.ToString & "Default", False)
                If Not objAPIParamDefaultProperty Is Nothing Then
                    objAPIParam.DefaultValue = objAPIParamDefaultProperty.ToDisplayString
                End If

                ' SortedList.Add throws ArgumentException if two properties yield the same
                ' parameter number.
                lstOfProperties.Add(objAPIParam.Key, objAPIParam)
            End If
        Next
        Return lstOfProperties
    End Function

    ''' <summary>
    ''' Returns a descriptor only for properties whose definition UID is "SPFAPIParam" followed by
    ''' exactly one or two characters and whose display value is non-blank; otherwise it returns
    ''' Nothing. The display value becomes the descriptor's Name and the trailing number its Key.
    ''' </summary>
    Private Function IsAPIParam(ByVal pobjProperty As Model.Property) As ISPFClientAPIParameter
        Dim objAPIParam As ISPFClientAPIParameter = Nothing
        Dim strPropertyUIDAfterReplace As String = pobjProperty.PropertyDefinitionUID
        Dim intAPIParamKey As Integer = 0
        If strPropertyUIDAfterReplace.StartsWith("SPFAPIParam") Then
            ' Example: "SPFAPIParam10" leaves "10", which becomes key 10. "SPFAPIParam3Type"
            ' leaves "3Type", five characters long, so the key stays 0 and companion properties
            ' are never treated as parameters themselves.
            strPropertyUIDAfterReplace = strPropertyUIDAfterReplace.Replace("SPFAPIParam", "").Substring(0)
            If strPropertyUIDAfterReplace.Length = 1 Then
                ' Assigning the remaining characters to an Integer relies on implicit
                ' string-to-number conversion.
                intAPIParamKey = strPropertyUIDAfterReplace
            ElseIf strPropertyUIDAfterReplace.Length = 2 Then
                intAPIParamKey = strPropertyUIDAfterReplace
            End If
        End If

        ' Key 0 means the name did not match. Empty or whitespace values are also skipped, so
        ' unset parameters produce no form entry.
        If intAPIParamKey > 0 Then
            Dim strPropertyDisplayString As String = pobjProperty.ToDisplayString
            If Not strPropertyDisplayString Is Nothing AndAlso Not strPropertyDisplayString.Trim = "" Then
                objAPIParam = New ISPFClientAPIParameter(strPropertyDisplayString, intAPIParamKey)
            End If
        End If

        Return objAPIParam
    End Function

    ''' <summary>
    ''' Holds one parameter's form data. Name and key are fixed at construction. Description, type
    ''' and default start empty and are filled in afterwards by GetArgumentsForFormLabels.
    ''' </summary>
    Public Class ISPFClientAPIParameter
        Private mintKey As Integer = 0
        Private mstrName As String = ""
        Private mstrDescription As String = ""
        Private mstrType As String = ""
        Private mstrDefaultValue As String = ""

        Public Sub New(ByVal pstrName As String, ByVal pintKey As Integer)
            mstrName = pstrName
            mintKey = pintKey
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return mstrName
            End Get
        End Property

        Public ReadOnly Property Key() As Integer
            Get
                Return mintKey
            End Get
        End Property

        Public Property Description() As String
            Get
                Return mstrDescription
            End Get
            Set(value As String)
                mstrDescription = value
            End Set
        End Property

        Public Property Type() As String
            Get
                Return mstrType
            End Get
            Set(value As String)
                mstrType = value
            End Set
        End Property

        Public Property DefaultValue() As String
            Get
                Return mstrDefaultValue
            End Get
            Set(value As String)
                mstrDefaultValue = value
            End Set
        End Property

    End Class

End Class
End Namespace
