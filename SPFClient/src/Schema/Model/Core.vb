' Declares the compare-result and interface contracts of the schema model. It also declares
' enumerations for property value types, property change actions, object status and the handling
' of missing attachments.
Imports SPF.Client.Schema.Collection
Imports System.ComponentModel

Namespace Schema.Model

#Region "Interfaces"

    Public Interface ICompareResult
        Function GetNode() As System.Xml.XmlNode
    End Interface

    Public Interface IInterface

        ReadOnly Property InterfaceDefDisplayAs() As String
        ReadOnly Property InterfaceDefinitionUID() As String
        ReadOnly Property Properties() As PropertyDictionary
        Overloads Function ContainsProperty(ByVal pstrInterfaceDefinitionUID As String) As Boolean
        Overloads Function AddProperty(ByVal pstrInterfaceDefinitionUID As String) As [Property]
        Overloads Sub SetClass(ByVal value As ClassBase)
        Sub AddRequiredProperties()

    End Interface

#End Region

#Region "Public Enums"

    Public Enum ScopedByTypes
        Unknown
        [String]
        [Boolean]
        [Date]
        YMD
        [Integer]
        [Double]
        YesNo
        YesNoNull
        [Enum]
        Objects
        UoMListType
        [Url]
    End Enum

    Public Enum PropertyActions
        [Created]
        [Updated]
        [Deleted]
    End Enum

    Public Enum ObjectStatus
        None
        Created
        Updated
        Deleted
        Terminated
        ' The names the data layer (004) uses.
        Add = Created
        [Default] = None
        Invalid = Deleted
    End Enum

    Public Enum MissingAttachmentsAction
        Abort
        [Continue]
        Prompt
    End Enum

#End Region

End Namespace
