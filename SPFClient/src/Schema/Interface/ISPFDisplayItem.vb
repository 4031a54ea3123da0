Imports System.Drawing
Imports SPF.Client.Schema.Model
Imports SPF.Client.Schema.Collection

namespace Schema.Interface

''' <summary>
''' Display Item Scoped Interface
''' </summary>
''' <remarks></remarks>
Public Class ISPFDisplayItem
    Inherits InterfaceBase

    Private mcolOriginalItems As IObjectDictionary
    ''' <summary>
    ''' Held in this field rather than in Properties, so it lives only on this instance.
    ''' </summary>
    Private mstrToolTip As String = ""

    Public Sub New(ByVal pobjParent As ClassBase)
        MyBase.New("ISPFDisplayItem", pobjParent)
    End Sub
    ''' <summary>
    ''' Declares no properties here, unlike ISPFEmailUser; the accessors below look their entries up
    ''' by name in Properties.
    ''' </summary>
    Protected Overrides Sub OnInitialiseProperties()

    End Sub
    ''' <summary>
    ''' SPFSizeOfField
    ''' </summary>
    ''' <value>The SPF size of field.</value>
    ''' <returns>System.Int32.</returns>
    ''' <remarks></remarks>
    Public Property SPFSizeOfField() As Integer
        Get
            Return Properties("SPFSizeOfField").ToInteger
        End Get
        Set(ByVal value As Integer)
            Properties("SPFSizeOfField").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' SPFSizeOfLabel
    ''' </summary>
    ''' <value>The SPF size of label.</value>
    ''' <returns>System.Int32.</returns>
    ''' <remarks></remarks>
    Public Property SPFSizeOfLabel() As Integer
        Get
            Return Properties("SPFSizeOfLabel").ToInteger
        End Get
        Set(ByVal value As Integer)
            Properties("SPFSizeOfLabel").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' SPFDisplayItemType
    ''' </summary>
    ''' <value>The type of the SPF display item.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public Property SPFDisplayItemType() As String
        Get
            ' Keeps only the text before the first colon, so "abc:def" gives "abc". A value
            ' without a colon is returned whole, and Nothing gives an empty string.
            Dim lstrValue As String
            lstrValue = Properties("SPFDisplayItemType").ToString
            If lstrValue Is Nothing Then Return ""
            If lstrValue.IndexOf(":") = -1 Then Return lstrValue
            Return lstrValue.Substring(0, lstrValue.IndexOf(":"))
        End Get
        Set(ByVal value As String)
            Properties("SPFDisplayItemType").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' SPFDefaultUOM
    ''' </summary>
    ''' <value>The SPF default UOM.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public Property SPFDefaultUOM() As String
        Get
            Return GetPropertyStringOrBlank("SPFDefaultUOM")
        End Get
        Set(ByVal value As String)
            Properties("SPFDefaultUOM").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' SPFHelpText
    ''' </summary>
    ''' <value>The SPF help text.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public Property SPFHelpText() As String
        Get
            Return GetPropertyDisplayString("SPFHelpText")
        End Get
        Set(ByVal value As String)
            Properties("SPFHelpText").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' SPFPropertyPicture
    ''' </summary>
    ''' <value>The SPF property picture.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public Property SPFPropertyPicture() As String
        Get
            Return GetPropertyStringOrBlank("SPFPropertyPicture")
        End Get
        Set(ByVal value As String)
            Properties("SPFPropertyPicture").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' SPFOverrideDisplayType
    ''' </summary>
    ''' <value>The type of the SPF override display.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public Property SPFOverrideDisplayType() As String
        Get
            Return GetPropertyStringOrBlank("SPFOverrideDisplayType")
        End Get
        Set(ByVal value As String)
            Properties("SPFOverrideDisplayType").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' SPFDisplayUoMInd
    ''' </summary>
    ''' <value>The SPF display U o M ind.</value>
    ''' <returns>System.Boolean.</returns>
    ''' <remarks></remarks>
    Public Property SPFDisplayUoMInd() As Boolean
        Get
            Return Properties("SPFDisplayUoMInd").ToBoolean
        End Get
        Set(ByVal value As Boolean)
            Properties("SPFDisplayUoMInd").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' SPFDefaultCopyValue
    ''' </summary>
    ''' <value>The SPF default copy value.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public Property SPFDefaultCopyValue() As String
        Get
            Return Properties("SPFDefaultCopyValue").ToString()
        End Get
        Set(ByVal value As String)
            Properties("SPFDefaultCopyValue").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' SPFDefaultCustomValue
    ''' </summary>
    ''' <value>The SPF default custom value.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public Property SPFDefaultCustomValue() As String
        Get
            Return Properties("SPFDefaultCustomValue").ToString()
        End Get
        Set(ByVal value As String)
            Properties("SPFDefaultCustomValue").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' SPFDefaultQueryValue
    ''' </summary>
    ''' <value>The SPF default query value.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public Property SPFDefaultQueryValue() As String
        Get
            Return Properties("SPFDefaultQueryValue").ToString()
        End Get
        Set(ByVal value As String)
            Properties("SPFDefaultQueryValue").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' SPFDefaultValue
    ''' </summary>
    ''' <value>The SPF default value.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public Property SPFDefaultValue() As String
        Get
            Return Properties("SPFDefaultValue").ToString()
        End Get
        Set(ByVal value As String)
            Properties("SPFDefaultValue").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' SPFDefaultReviseValue
    ''' </summary>
    ''' <value>The SPF default revise value.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public Property SPFDefaultReviseValue() As String
        Get
            Return Properties("SPFDefaultReviseValue").ToString()
        End Get
        Set(ByVal value As String)
            Properties("SPFDefaultReviseValue").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' DynInterfaceDef
    ''' </summary>
    ''' <value>The dyn interface def.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public Property DynInterfaceDef() As String
        Get
            Return GetPropertyStringOrBlank("DynInterfaceDef")
        End Get
        Set(ByVal value As String)
            Properties("DynInterfaceDef").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' DynScopedByClassDefUID
    ''' </summary>
    ''' <value>The dyn scoped by class def UID.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public Property DynScopedByClassDefUID() As String
        Get
            Return GetPropertyStringOrBlank("DynScopedByClassDefUID")
        End Get
        Set(ByVal value As String)
            Properties("DynScopedByClassDefUID").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' DynValue
    ''' </summary>
    ''' <value>The dyn value.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public Overridable Property DynValue() As String
        Get
            Return GetPropertyStringOrBlank("DynValue")
        End Get
        Set(ByVal value As String)
            Properties("DynValue").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' DynRelDirection
    ''' </summary>
    ''' <value>The dyn rel direction.</value>
    ''' <returns>System.Boolean.</returns>
    ''' <remarks></remarks>
    Public Property DynRelDirection() As Boolean
        Get
            Return Properties("DynRelDirection").ToBoolean
        End Get
        Set(ByVal value As Boolean)
            Properties("DynRelDirection").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' SPFOverrideComboDisplay
    ''' </summary>
    ''' <value>The SPF override combo display.</value>
    ''' <returns>SPFComboDisplay.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SPFOverrideComboDisplay() As SPFComboDisplay
        Get
            Dim lenValue As SPFComboDisplay
            Dim lstrValue As String

            If Properties.Contains("SPFOverrideComboDisplay") Then
                lstrValue = Properties("SPFOverrideComboDisplay").ToString
                ' The diplay is in the format "e1Name: My text to display"
                If lstrValue.Contains(":") Then
                    lstrValue = lstrValue.Substring(0, lstrValue.IndexOf(":"))
                End If

                ' Only the text before the first colon is matched, so "e1Name: My text" selects
                ' Name. A present value matching none of the three cases returns the enum's zero
                ' value; Default is assigned only when the property is absent.
                Select Case lstrValue
                    Case "e1Name"
                        lenValue = SPFComboDisplay.Name
                    Case "e1Description"
                        lenValue = SPFComboDisplay.Description
                    Case "e1NameAndDescription"
                        lenValue = SPFComboDisplay.NameAndDescription
                End Select
            Else
                lenValue = SPFComboDisplay.Default
            End If

            Return lenValue
        End Get
    End Property
    ''' <summary>
    ''' Gets or sets the tool tip.
    ''' </summary>
    ''' <value>The tool tip.</value>
    ''' <remarks></remarks>
    Public Property ToolTip() As String
        Get
            Return mstrToolTip
        End Get
        Set(ByVal value As String)
            mstrToolTip = value
        End Set
    End Property
    ''' <summary>
    ''' SPFFieldLength
    ''' </summary>
    ''' <value>The length of the SPF field.</value>
    ''' <returns>System.Int32.</returns>
    ''' <remarks></remarks>
    Public Property SPFFieldLength() As Integer
        Get
            ' Returns 0 when the property is missing or its text is empty, so ToInteger is only
            ' reached with a non-blank value.
            If Properties.Contains("SPFFieldLength") Then
                If Not String.IsNullOrEmpty(Properties("SPFFieldLength").ToString()) Then
                    Return Properties("SPFFieldLength").ToInteger
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            Properties("SPFFieldLength").SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' DynRelPropertyDefUID
    ''' </summary>
    ''' <value>The dyn relationship property def UID.</value>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public Property DynRelatedItemPropertyDefUID() As String
        Get
            ' The stored property is named DynRelPropertyDefUID, not after this member; use that
            ' name when going through Properties directly.
            Return GetPropertyStringOrBlank("DynRelPropertyDefUID")
        End Get
        Set(ByVal value As String)
            Properties("DynRelPropertyDefUID").SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Gets the section.
    ''' </summary>
    ''' <returns>ISPFSection.</returns>
    ''' <remarks></remarks>
    Public Function GetSection() As ISPFSection
        Dim lrelThis As IRel

        ' This item is end 2 of an SPFSectionDisplayItem relationship and its section is end 1.
        ' Nothing means the item belongs to no section.
        lrelThis = Me.IObject.GetEnd2Relationships.GetRel("SPFSectionDisplayItem")
        If lrelThis IsNot Nothing Then
            Return CType(lrelThis.GetEnd1.Interfaces("ISPFSection"), ISPFSection)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Determines whether the specified DynValue has UOM.
    ''' </summary>
    ''' <param name="robjValueUOM">The robj value UOM.</param>
    ''' <returns><c>true</c> if the specified DynValue has UOM; otherwise, <c>false</c>.</returns>
    ''' <remarks></remarks>
    Public Function HasUOM(ByRef robjValueUOM As ArrayList) As Boolean
        Dim llngPosOfTilda As Integer
        Dim ldblValue As Double
        Dim lblnIsNumeric As Boolean
        Dim lstrValue As String
        Dim lstrNumericString As String
        Dim lstrUOM As String

        ' Returns True only when DynValue contains a tilde, and only then replaces robjValueUOM,
        ' with element 0 the unit and element 1 the value. Otherwise the caller's list is left as
        ' passed in.
        If DynValue.IndexOf("~") > -1 Then
            llngPosOfTilda = DynValue.IndexOf("~")
            robjValueUOM = New ArrayList
            ' A leading tilde means no unit, so "~12" gives "" and "12".
            If llngPosOfTilda = 0 Then

                robjValueUOM.Add("")
                robjValueUOM.Add(DynValue.Substring(1))
            Else
                ldblValue = 0
                lstrValue = ""
                lstrNumericString = ""
                lstrUOM = ""
                ' Parsed with the invariant culture so the split does not depend on the user's
                ' regional settings.
                lblnIsNumeric = NumberFormat.SplitUoM(DynValue, lstrValue, lstrNumericString, NumberFormat.NumberStyles(True), System.Globalization.CultureInfo.InvariantCulture, lstrUOM)
                If lblnIsNumeric Then
                    robjValueUOM.Add(lstrUOM)
                    robjValueUOM.Add(lstrNumericString)
                Else
                    ' Not numeric, so it is split at the first tilde: "a~b" gives "a" then "b".
                    robjValueUOM.Add(DynValue.Substring(0, llngPosOfTilda))
                    robjValueUOM.Add(DynValue.Substring(llngPosOfTilda + 1))
                End If
            End If

            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Saves this instance.
    ''' </summary>
    ''' <returns>ArrayList.</returns>
    ''' <remarks></remarks>
    Public Function Save() As ArrayList
        Dim lobjRequest As Administration.ServerRequest
        Dim lobjObjectDic As IObjectDictionary

        ' Sends only this object through an InternalLoader request. The returned list holds the
        ' failure exceptions, and an empty list means none were reported.
        lobjRequest = IObject.SPFSession.CreateRequest("InternalLoader")
        lobjObjectDic = New ObjectDictionary(IObject.SPFSession)
        lobjObjectDic.Add(IObject)
        lobjRequest.AddQueryElement(lobjObjectDic.GetNode(NodeOutputTypes.InternalLoader))
        lobjRequest.Execute()
        If lobjRequest.HasFailures Then
            Return lobjRequest.GetFailureExceptions
        End If
        Return New ArrayList
    End Function

    Public Function GetNodeText() As String
        Return Nothing
    End Function
    ''' <summary>
    ''' Gets the relationship UID for the related item.
    ''' </summary>
    ''' <param name="pstrRelatedOBID">The OBID of the related item.</param>
    ''' <returns>System.String.</returns>
    ''' <remarks></remarks>
    Public Function GetRelatedItemRelUID(ByVal pstrRelatedOBID As String) As String
        Dim lstrValue As String
        Dim lstrValues() As String

        ' DynRelUIDValue holds one entry, or several joined by tildes, each a related OBID
        ' immediately followed by the relationship UID. With OBID "A1", the value "A1R9~B2R7"
        ' yields "R9".
        lstrValue = GetPropertyStringOrBlank("DynRelUIDValue")

        If lstrValue.IndexOf("~") > -1 Then
            lstrValues = lstrValue.Split("~"c)
            ' The first entry starting with the OBID wins; if none does, the whole stored string
            ' is returned unchanged.
            For Each lstrElement As String In lstrValues
                If lstrElement.IndexOf(pstrRelatedOBID) = 0 Then
                    lstrValue = lstrElement.Substring(pstrRelatedOBID.Length)
                    Exit For
                End If
            Next
        Else
            ' A single entry is cut by the OBID's length without checking its prefix. A stored
            ' value shorter than the OBID, including blank, gives an empty string.
            If lstrValue.Length >= pstrRelatedOBID.Length Then
                lstrValue = lstrValue.Substring(pstrRelatedOBID.Length)
            Else
                lstrValue = ""
            End If
        End If

        Return lstrValue
    End Function
    ''' <summary>
    ''' Gets the fore color.
    ''' Color that's used in forms and cells
    ''' </summary>
    ''' <returns>System.Drawing.Color.</returns>
    ''' <remarks></remarks>
    Public Function GetForeColor() As System.Drawing.Color
        ' A blank DynForeColor falls back to the system window text colour. Any other value must
        ' be a name or form ColorConverter accepts, such as "Red" or "#FF0000", or the conversion
        ' throws.
        Dim lclrValue As System.Drawing.Color = SystemColors.WindowText
        Dim lstrValue As String

        lstrValue = GetPropertyStringOrBlank("DynForeColor")

        If lstrValue <> String.Empty Then
            Dim lclrConverter As New ColorConverter
            lclrValue = CType(lclrConverter.ConvertFromString(lstrValue), Color)
        End If
        Return lclrValue
    End Function
    ''' <summary>
    ''' Sets the fore color.
    ''' Color that's used in forms and cells
    ''' </summary>
    ''' <param name="pstrColor">Color string</param>
    ''' <remarks></remarks>
    Public Sub SetForeColor(ByVal pstrColor As String)
        ' Stored as given with no check; a string ColorConverter cannot read only fails later, in
        ' GetForeColor.
        Properties("DynForeColor").SetValue(pstrColor)
    End Sub
    ''' <summary>
    ''' Gets the background color.
    ''' Used in cell
    ''' Forms have a form background color
    ''' </summary>
    ''' <param name="pblnIsReadOnly">if set to <c>true</c> [pbln is read only].</param>
    ''' <returns>System.Drawing.Color.</returns>
    ''' <remarks></remarks>
    Public Function GetBackColor(ByVal pblnIsReadOnly As Boolean) As System.Drawing.Color
        Dim lclrValue As System.Drawing.Color = SystemColors.Window
        Dim lstrValue As String

        If pblnIsReadOnly Then
            lclrValue = SystemColors.Control
        End If

        ' A stored DynBackColor wins over both defaults, so a read-only cell shows it too.
        ' SystemColors.Control applies only when the stored value is blank.
        lstrValue = GetPropertyStringOrBlank("DynBackColor")

        If lstrValue <> String.Empty Then
            Dim lclrConverter As New ColorConverter
            lclrValue = CType(lclrConverter.ConvertFromString(lstrValue), Color)
        End If
        Return lclrValue
    End Function
    ''' <summary>
    ''' Sets the back color.
    ''' Used in cell
    ''' Forms have a form background color
    ''' </summary>
    ''' <param name="pstrColor">The PSTR color.</param>
    ''' <remarks></remarks>
    Public Sub SetBackColor(ByVal pstrColor As String)
        ' Stored as given with no check; it is read back through ColorConverter in GetBackColor.
        Properties("DynBackColor").SetValue(pstrColor)
    End Sub
End Class
end namespace
