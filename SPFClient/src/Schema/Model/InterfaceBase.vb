Namespace Schema.Model
    ''' <summary>
    ''' Base of IObject and of every typed interface wrapper: one interface of an object, holding
    ''' that interface's properties.
    ''' </summary>
    Public MustInherit Class InterfaceBase
        Implements IInterface

        Protected mstrInterfaceDefinitionUID As String
        ''' <summary>
        ''' The owning class. It may be Nothing, in which case IObject and the session lookups fall
        ''' back, and SetClass can replace it at any time.
        ''' </summary>
        Protected mobjParent As ClassBase
        ''' <summary>
        ''' Created only by the Properties getter, never directly, so that OnInitialiseProperties
        ''' always runs before the first property is read.
        ''' </summary>
        Private mobjProperties As PropertyDictionary

        ''' <summary>
        ''' Leaves the UID and parent as Nothing; a subclass using this constructor has to set
        ''' mstrInterfaceDefinitionUID itself.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Properties is not touched here, so OnInitialiseProperties runs on first read rather than
        ''' during construction, after a subclass constructor that does not read Properties has
        ''' finished.
        ''' </summary>
        Protected Sub New(ByVal pstrInterfaceDefinitionUID As String, ByVal pobjParent As ClassBase)
            mstrInterfaceDefinitionUID = pstrInterfaceDefinitionUID
            mobjParent = pobjParent
        End Sub

        ''' <summary>
        ''' Registers the interface's typed properties; runs once, when Properties is first read.
        ''' </summary>
        Protected Overridable Sub OnInitialiseProperties()
        End Sub

        ''' <summary>
        ''' Comes straight from the field, so a wrapper built with the parameterless constructor
        ''' reports whatever its subclass stored in mstrInterfaceDefinitionUID.
        ''' </summary>
        Public ReadOnly Property InterfaceDefinitionUID() As String Implements IInterface.InterfaceDefinitionUID
            Get
                Return mstrInterfaceDefinitionUID
            End Get
        End Property

        Public ReadOnly Property Properties() As PropertyDictionary Implements IInterface.Properties
            Get
                If mobjProperties Is Nothing Then
                    ' The dictionary is stored before OnInitialiseProperties runs, so an override
                    ' that reads Properties gets this same dictionary instead of re-entering
                    ' initialisation.
                    mobjProperties = New PropertyDictionary(Me)
                    OnInitialiseProperties()
                End If
                Return mobjProperties
            End Get
        End Property

        Public ReadOnly Property IObject() As SPF.Client.Schema.Interface.IObject
            Get
                If mobjParent Is Nothing Then Return Nothing
                ' Resolved through the parent on every call, so after SetClass the interface and
                ' its properties report the new class's object.
                Return mobjParent.IObject
            End Get
        End Property

        Public Function GetClass() As ClassBase
            Return mobjParent
        End Function

        ''' <summary>
        ''' Only the parent pointer changes; existing properties keep this interface and reach the
        ''' owner through it, so they follow the new class too.
        ''' </summary>
        Public Sub SetClass(ByVal value As ClassBase) Implements IInterface.SetClass
            mobjParent = value
        End Sub

        ''' <summary>
        ''' The property's display string, or "" when the interface has no such property.
        ''' </summary>
        Public Function GetPropertyDisplayString(ByVal pstrPropertyDefinitionUID As String) As String
            ' Passing False means a lookup never adds a property, although the first read of
            ' Properties still runs OnInitialiseProperties.
            Dim objProperty As [Property] = Properties.Item(pstrPropertyDefinitionUID, False)
            If objProperty Is Nothing Then Return ""
            ' A property that is held but has no display string gives "", the same as a missing
            ' one.
            Return If(objProperty.ToDisplayString, "")
        End Function

        ''' <summary>
        ''' The property's stored value, or "" when it is missing or has no value.
        ''' </summary>
        Public Function GetPropertyStringOrBlank(ByVal pstrPropertyDefinitionUID As String) As String
            Dim objProperty As [Property] = Properties.Item(pstrPropertyDefinitionUID, False)
            If objProperty Is Nothing Then Return ""
            ' ToString is the raw stored text, so an enum keeps its "UID:Display" form and a date
            ' stays in server format.
            Return If(objProperty.ToString, "")
        End Function

        Public ReadOnly Property InterfaceDefDisplayAs() As String Implements IInterface.InterfaceDefDisplayAs
            Get
                ' Falls back to the UID when there is no session, no display map, or no entry for
                ' this interface.
                Dim objSession As SPF.Client.Administration.SPFSession = OwnerSession()
                If objSession IsNot Nothing AndAlso objSession.InterfacesDisplayAs IsNot Nothing AndAlso
                    objSession.InterfacesDisplayAs.ContainsKey(mstrInterfaceDefinitionUID) Then
                    Return objSession.InterfacesDisplayAs(mstrInterfaceDefinitionUID)
                End If
                Return mstrInterfaceDefinitionUID
            End Get
        End Property

        Public Function ContainsProperty(ByVal pstrPropertyDefinitionUID As String) As Boolean Implements IInterface.ContainsProperty
            ' Going through Properties means typed properties registered by OnInitialiseProperties
            ' count as contained even before any other read.
            Return Properties.Contains(pstrPropertyDefinitionUID)
        End Function

        Public Function AddProperty(ByVal pstrPropertyDefinitionUID As String) As [Property] Implements IInterface.AddProperty
            ' An existing property of the same UID is returned unchanged, so repeated calls never
            ' duplicate it.
            Return Properties.Add(pstrPropertyDefinitionUID)
        End Function

        ''' <summary>
        ''' Adds every property the session's schema marks as required on this interface.
        ''' </summary>
        Public Sub AddRequiredProperties() Implements IInterface.AddRequiredProperties
            Dim objSession As SPF.Client.Administration.SPFSession = OwnerSession()
            ' Without a session or a property-to-interface map nothing is added and no error is
            ' raised.
            If objSession Is Nothing OrElse objSession.PropertiesInterfaceUID Is Nothing Then Return
            ' Each key is a property UID and each value the interface that owns it, so the loop
            ' walks the whole schema map and keeps only this interface's entries. For example, for
            ' entries {P1→IA, P2→IB}, interface IA with P1 marked required adds P1.
            For Each kvp As KeyValuePair(Of String, String) In objSession.PropertiesInterfaceUID
                ' The ContainsKey test makes a property absent from the required map count as not
                ' required instead of failing on the index.
                If kvp.Value = mstrInterfaceDefinitionUID AndAlso objSession.PropertiesIsRequired.ContainsKey(kvp.Key) AndAlso
                    objSession.PropertiesIsRequired(kvp.Key) Then
                    ' Properties added here have Unknown scope, and one that is already held is
                    ' left as it is, so a second call adds nothing.
                    Properties.Add(kvp.Key)
                End If
            Next
        End Sub

        Private Function OwnerSession() As SPF.Client.Administration.SPFSession
            If mobjParent Is Nothing Then Return Nothing
            Return mobjParent.SPFSession
        End Function

    End Class
End Namespace
