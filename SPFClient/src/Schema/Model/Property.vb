Imports SPF.SmartComponentModel

Namespace Schema.Model
    ''' <summary>
    ''' One property value of an interface. The value is kept as the string the server sends
    ''' (dates in server format, enums as their entry UID); the To* functions read it typed.
    ''' </summary>
    Public Class [Property]
        Implements ISmartAttribute

        ''' <summary>
        ''' The raw server text. Nothing means no value and is kept distinct from "":
        ''' ToDisplayString and ToDate return Nothing for it, while "" passes through as text.
        ''' </summary>
        Protected mstrValue As String
        Private mstrPropertyDefinitionUID As String
        ''' <summary>
        ''' Drives ToDisplayString, ToObject, ToInternalString and Type, and can change after
        ''' creation, for example when PropertyDictionary.Add fills in an Unknown scope.
        ''' </summary>
        Private mtypScopedBy As ScopedByTypes
        ''' <summary>
        ''' The only route to the owning object. While it is Nothing, no change notifications are
        ''' sent, DisplayName falls back to the UID and PickListCollection returns Nothing.
        ''' </summary>
        Private mobjInterface As InterfaceBase
        Private mblnIsReadOnly As Boolean
        Private mblnIsHidden As Boolean
        Private mobjBackColor As Color = Color.White
        Private mstrSourceDomainUID As String = ""
        ''' <summary>
        ''' Only cleared in this class. It is shown by ToDisplayString ahead of any scope-based
        ''' formatting, and SetValue clears it on every real change so an old display name is never
        ''' shown for a new value.
        ''' </summary>
        Friend mstrEnumDisplayName As String

        ''' <summary>
        ''' The owning interface is not set here; PropertyDictionary.Add calls SetInterface right
        ''' after construction, and a property built any other way has no owner until SetInterface
        ''' is called.
        ''' </summary>
        Public Sub New(ByVal pstrPropertyDefinitionUID As String, ByVal ptypScopedBy As ScopedByTypes)
            mstrPropertyDefinitionUID = pstrPropertyDefinitionUID
            mtypScopedBy = ptypScopedBy
        End Sub

        Public ReadOnly Property PropertyDefinitionUID() As String
            Get
                Return mstrPropertyDefinitionUID
            End Get
        End Property

        Public Overridable Property ScopedBy() As ScopedByTypes
            Get
                Return mtypScopedBy
            End Get
            Set(ByVal value As ScopedByTypes)
                mtypScopedBy = value
            End Set
        End Property

        Public Property SourceDomainUID() As String
            Get
                Return mstrSourceDomainUID
            End Get
            Set(ByVal value As String)
                mstrSourceDomainUID = value
            End Set
        End Property

        ''' <summary>
        ''' Changes only where notifications and lookups go; it does not add the property to that
        ''' interface's dictionary.
        ''' </summary>
        Public Sub SetInterface(ByVal pobjInterface As InterfaceBase)
            mobjInterface = pobjInterface
        End Sub

        Public Function GetInterface() As InterfaceBase
            Return mobjInterface
        End Function

#Region "Setting the value"

        ''' <summary>
        ''' Stores the value and tells the owning object, unless it is loading from XML.
        ''' </summary>
        Public Overridable Sub SetValue(ByVal value As String)
            ' String.Equals treats Nothing and "" as different, so clearing a property that has no
            ' value to "" still counts as a change and notifies the owner.
            If String.Equals(mstrValue, value) Then Return
            mstrValue = value
            mstrEnumDisplayName = Nothing
            Dim objIObject As SPF.Client.Schema.Interface.IObject = Owner()
            ' While the owner is initialising, the value is still stored but no change event is
            ' raised.
            If objIObject IsNot Nothing AndAlso Not objIObject.IsInitialising Then
                objIObject.OnPropertyValueChange(New PropertyValueEventArgs(Me))
            End If
        End Sub

        ''' <summary>
        ''' Typed values are stored in the server's text form: dates as server dates, booleans as
        ''' True/False and numbers in the invariant culture.
        ''' </summary>
        Public Sub SetValue(ByVal value As Object)
            If value Is Nothing Then
                ' CStr(Nothing) selects the String overload instead of calling this one again, and
                ' the value stays Nothing rather than becoming "".
                SetValue(CStr(Nothing))
            ElseIf TypeOf value Is SPFDate Then
                SetValue(DirectCast(value, SPFDate).ToServerString)
            ElseIf TypeOf value Is Date Then
                SetValue(SPFDate.CreateLocal(DirectCast(value, Date)).ToServerString)
            ElseIf TypeOf value Is IFormattable Then
                ' Numbers are kept culture-independent: a Double of 1234.5 is stored as "1234.5"
                ' even where the local decimal separator is a comma. Booleans are not
                ' IFormattable, so they reach the last branch and are stored as "True" or "False".
                SetValue(DirectCast(value, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture))
            Else
                SetValue(value.ToString)
            End If
        End Sub

        Public Sub SetValue(ByVal ptypScopedBy As ScopedByTypes, ByVal value As String)
            ' The scope is set before the value, so handlers of the change event already see the
            ' new scope; the scope is updated even when the value itself is unchanged.
            ScopedBy = ptypScopedBy
            SetValue(value)
        End Sub

#End Region

#Region "Reading the value"

        Public Overrides Function ToString() As String
            Return mstrValue
        End Function

        ''' <summary>
        ''' The value as shown to a user: local dates, True/False for booleans and the entry's
        ''' display name for enums ("e1Open:Open" or a DisplayName value record shows "Open").
        ''' </summary>
        Public Function ToDisplayString() As String
            If mstrValue Is Nothing Then Return Nothing
            ' A value record's display name (an enum entry's) is shown whether or not the scope is known here.
            If Not String.IsNullOrEmpty(mstrEnumDisplayName) Then Return mstrEnumDisplayName
            Select Case ScopedBy
                Case ScopedByTypes.Enum
                    ' Everything after the first colon is shown, so "a:b:c" displays as "b:c". An
                    ' enum value without a colon falls through and is shown raw.
                    If mstrValue.IndexOf(":"c) > -1 Then Return mstrValue.Substring(mstrValue.IndexOf(":"c) + 1)
                Case ScopedByTypes.Date
                    ' An empty date falls through to the final return and shows as "".
                    If mstrValue <> "" Then Return ToDate.ToDateTimeDisplayString
                Case ScopedByTypes.YMD
                    If mstrValue <> "" Then Return ToDate.ToDateOnlyDisplayString
                Case ScopedByTypes.Boolean
                    ' A boolean always shows as "True" or "False", whatever text is stored.
                    Return ToBoolean.ToString
            End Select
            Return mstrValue
        End Function

        ''' <summary>
        ''' The value in its internal form: an enum's entry UID without its display part.
        ''' </summary>
        Public Function ToInternalString() As String
            ' For example, "e1Open:Open" gives "e1Open"; text without a colon, and any other
            ' scope, is returned whole.
            If ScopedBy = ScopedByTypes.Enum AndAlso mstrValue IsNot Nothing AndAlso mstrValue.IndexOf(":"c) > -1 Then
                Return mstrValue.Substring(0, mstrValue.IndexOf(":"c))
            End If
            Return mstrValue
        End Function

        Public Function ToBoolean() As Boolean
            Return SPF.Utilities.BooleanUtilities.ConvertToBoolean(mstrValue)
        End Function

        Public Function ToInteger() As Integer
            ' A blank or missing value reads as 0 instead of failing to parse.
            If String.IsNullOrWhiteSpace(mstrValue) Then Return 0
            ' Parsing as Double first accepts text such as "12.0". CInt then rounds half to even
            ' ("2.5" gives 2, "3.5" gives 4), and a value outside the Integer range raises
            ' OverflowException.
            Return CInt(Double.Parse(mstrValue, Globalization.CultureInfo.InvariantCulture))
        End Function

        ''' <summary>
        ''' Nothing when no value is held; an empty value is the open-ended termination date.
        ''' </summary>
        Public Function ToDate() As SPFDate
            If mstrValue Is Nothing Then Return Nothing
            Return SPFDate.CreateServer(mstrValue)
        End Function

        Public Function ToObject() As Object
            ' Both Nothing and "" come back unchanged and are not converted to False, 0 or a date.
            If String.IsNullOrEmpty(mstrValue) Then Return mstrValue
            Select Case ScopedBy
                Case ScopedByTypes.Boolean
                    Return ToBoolean()
                Case ScopedByTypes.Date, ScopedByTypes.YMD
                    Return ToDate()
                Case ScopedByTypes.Integer
                    Return ToInteger()
                Case ScopedByTypes.Double
                    ' Text that is not an invariant-culture number raises FormatException. Enum,
                    ' Unknown and the remaining scopes fall through to the raw text, so an enum
                    ' keeps its "UID:Display" form.
                    Return Double.Parse(mstrValue, Globalization.CultureInfo.InvariantCulture)
            End Select
            Return mstrValue
        End Function

        ''' <summary>
        ''' The entries an enum property may take, from the session's enum lists.
        ''' </summary>
        Public Overridable Function PickListCollection() As SPF.Client.Schema.Collection.IObjectDictionary
            Dim objIObject As SPF.Client.Schema.Interface.IObject = Owner()
            ' The enum list is looked up by this property's UID; non-enum properties and
            ' properties with no owner get Nothing.
            If ScopedBy <> ScopedByTypes.Enum OrElse objIObject Is Nothing Then Return Nothing
            Return objIObject.SPFSession.Enums(mstrPropertyDefinitionUID)
        End Function

        ''' <summary>
        ''' Follows property to interface to class to object; any missing link gives Nothing.
        ''' </summary>
        Private Function Owner() As SPF.Client.Schema.Interface.IObject
            If mobjInterface Is Nothing Then Return Nothing
            Return mobjInterface.IObject
        End Function

#End Region

#Region "ISmartAttribute"

        Public ReadOnly Property Parent() As ISmartComponent Implements ISmartAttribute.Parent
            Get
                Return Owner()
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements ISmartAttribute.Name
            Get
                Return mstrPropertyDefinitionUID
            End Get
        End Property

        Public ReadOnly Property DisplayName() As String Implements ISmartAttribute.DisplayName
            Get
                Dim objIObject As SPF.Client.Schema.Interface.IObject = Owner()
                If objIObject IsNot Nothing AndAlso objIObject.SPFSession IsNot Nothing AndAlso objIObject.SPFSession.PropertiesDisplayAs IsNot Nothing AndAlso
                    objIObject.SPFSession.PropertiesDisplayAs.ContainsKey(mstrPropertyDefinitionUID) Then
                    Return objIObject.SPFSession.PropertiesDisplayAs(mstrPropertyDefinitionUID)
                End If
                ' Same fallback as InterfaceDefDisplayAs: with no session, no map or no entry, the
                ' UID itself is shown.
                Return mstrPropertyDefinitionUID
            End Get
        End Property

        Public Overridable Property IsReadOnly() As Boolean Implements ISmartAttribute.IsReadOnly
            Get
                Return mblnIsReadOnly
            End Get
            Set(ByVal value As Boolean)
                ' No notification is sent when the flag is unchanged.
                If mblnIsReadOnly = value Then Return
                mblnIsReadOnly = value
                If Owner() IsNot Nothing Then Owner.OnPropertyReadOnlyChange(New PropertyEventArgs(Me))
            End Set
        End Property

        Public Property IsHidden() As Boolean Implements ISmartAttribute.IsHidden
            Get
                Return mblnIsHidden
            End Get
            Set(ByVal value As Boolean)
                ' Unlike IsReadOnly and BackColor, hiding a property sends no notification to the
                ' owner.
                mblnIsHidden = value
            End Set
        End Property

        Public Property Value() As Object Implements ISmartAttribute.Value
            Get
                Return ToObject()
            End Get
            Set(ByVal value As Object)
                ' Goes through the Object overload, so a typed value round-trips: setting 1.5 on a
                ' Double property stores "1.5", and reading gives 1.5 back.
                SetValue(value)
            End Set
        End Property

        Public Overridable Property DisplayValue() As String Implements ISmartAttribute.DisplayValue
            Get
                Return ToDisplayString()
            End Get
            Set(ByVal value As String)
                ' The text is stored as given, not mapped back from display form; reading
                ' DisplayValue then passes it through ToDisplayString again.
                SetValue(value)
            End Set
        End Property

        Public ReadOnly Property Type() As SmartAttributeTypes Implements ISmartAttribute.Type
            Get
                Select Case ScopedBy
                    Case ScopedByTypes.Boolean : Return SmartAttributeTypes.Boolean
                    Case ScopedByTypes.Date, ScopedByTypes.YMD : Return SmartAttributeTypes.Date
                    Case ScopedByTypes.Integer, ScopedByTypes.Double : Return SmartAttributeTypes.Numeric
                    Case ScopedByTypes.Enum : Return SmartAttributeTypes.Enumerated
                    Case ScopedByTypes.YesNo : Return SmartAttributeTypes.YesNo
                    Case ScopedByTypes.YesNoNull : Return SmartAttributeTypes.YesNoNull
                    Case ScopedByTypes.Url : Return SmartAttributeTypes.Links
                End Select
                ' Unknown and any scope not listed above are presented as plain text.
                Return SmartAttributeTypes.Text
            End Get
        End Property

        Public Property BackColor() As Color Implements ISmartAttribute.BackColor
            Get
                Return mobjBackColor
            End Get
            Set(ByVal value As Color)
                If mobjBackColor.Equals(value) Then Return
                mobjBackColor = value
                If Owner() IsNot Nothing Then Owner.OnPropertyBackColorChange(New PropertyEventArgs(Me))
            End Set
        End Property

        Public Function GetEnumeratedList() As ISmartComponentCollection Implements ISmartAttribute.GetEnumeratedList
            ' Gives Nothing when there is no pick list or when the collection does not implement
            ' ISmartComponentCollection.
            Return TryCast(PickListCollection(), ISmartComponentCollection)
        End Function

        ''' <summary>
        ''' Compares the typed values, so dates and numbers sort by value and not as text.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim objOther As ISmartAttribute = TryCast(obj, ISmartAttribute)
            ' Comparing with anything that is not an ISmartAttribute, including Nothing, raises an
            ' SPFException.
            If objOther Is Nothing Then Throw New SPFException(6413)
            ' Comparing the typed Value puts integer values 9 before 10, where text comparison
            ' would put "10" first; a Nothing value sorts before any other.
            Return Comparer.Default.Compare(Value, objOther.Value)
        End Function

#End Region

    End Class
End Namespace
