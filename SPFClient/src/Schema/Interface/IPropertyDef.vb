Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Model

Namespace Schema.Interface

    ''' <summary>
    ''' IPropertyDef
    ''' </summary>
    ''' <remarks></remarks>
    Public Class IPropertyDef
        Inherits InterfaceBase

        Public Sub New(ByVal pobjParent As ClassBase)
            ' The interface name passed to the base is the same key that other classes use to
            ' reach this interface, as in Interfaces("IPropertyType").
            MyBase.New("IPropertyDef", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()

        End Sub

#Region " Properties "

        Public ReadOnly Property SPFSession() As Administration.SPFSession
            Get
                Return IObject.SPFSession
            End Get
        End Property

        Public Property DefaultValue() As String
            Get
                Return GetPropertyStringOrBlank("DefaultValue")
            End Get
            Set(ByVal Value As String)
                Properties("DefaultValue").SetValue(Value)
            End Set
        End Property

#End Region 'Properties

        ''' <summary>
        ''' Return the scoped by for this propertyDef IPropertyType 
        ''' </summary>
        ''' <returns>
        ''' IPropertyType Which contains Scoped By Interface
        ''' Nothing - no propertytype found
        ''' </returns>
        ''' <remarks></remarks>
        Public Function GetScopedBy() As IPropertyType

            ' Nothing is returned when this definition has no entry in PropertiesScopedByUID, when
            ' that entry is blank, or when the container yields no object for the UID.
            Dim TheIPropertyType As IPropertyType = Nothing

            'Container for PropertyTypes
            Dim TheIPropertyTypeUID As String = String.Empty

            'Does the SPFSession contain the PropertyName UID
            If SPFSession.PropertiesScopedByUID.ContainsKey(Me.IObject.UID) = True Then
                ' PropertiesScopedByUID is keyed by the property definition UID, and its value is
                ' the UID of the scoping property type.
                TheIPropertyTypeUID = SPFSession.PropertiesScopedByUID(Me.IObject.UID)
            End If

            If TheIPropertyTypeUID <> "" Then
                ' The scoping type is resolved from the client schema container, not from the
                ' session master collection.
                Dim TheScopedBy As IObject = SPFSession.ClientSchema.Container.Item(TheIPropertyTypeUID)
                If TheScopedBy IsNot Nothing Then
                    TheIPropertyType = CType(TheScopedBy.Interfaces("IPropertyType"), IPropertyType)
                End If
            End If

            'Return the possible PropertyType Or Nothing
            Return TheIPropertyType

        End Function


        ''' <summary>
        ''' Determine whether UoM parameter on value as text is allowed
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetAllowUoMValueAsText() As Boolean

            ' The result is False unless IPropertyDefExt is present, carries AllowUoMValueAsText,
            ' and that value reads True.
            Dim AllowUoMValueAsText As Boolean = False

            If Me.IObject.Interfaces.Contains("IPropertyDefExt") = True Then
                If Me.IObject.Interfaces("IPropertyDefExt").Properties.Contains("AllowUoMValueAsText") = True Then
                    '### REMARKS
                    '### A property that is not set will automatically be populated with the default of the attribute.
                    '### If this gets changed, always use IF .. ElseIf tests.
                    If Me.IObject.Interfaces("IPropertyDefExt").Properties.Item("AllowUoMValueAsText").ToBoolean = True Then
                        ' Only a value that reads True sets the flag, so any other value leaves
                        ' the result False.
                        AllowUoMValueAsText = True
                    End If
                End If
            End If

            Return AllowUoMValueAsText

        End Function


    End Class


End Namespace
