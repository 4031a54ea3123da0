' Implements ISmartAttribute over just a name and a string value. Name and DisplayName return the
' same string. Value and DisplayValue read and write one shared field, so setting either changes
' both. The attribute always reports itself as Text, starts hidden and read-only with a white back
' colour, and is ordered against other attributes through the pair of CompareTo methods.
Imports SPF.SmartComponentModel
Imports SPF.Client.Schema.Interface
Imports System.Drawing

Public Class FakeProperty
    Implements ISmartAttribute
    Private mstrName As String
    Private mstrValue As String
    Private mobjParent As IObject
    Private mobjColor As Color = Color.White

    ''' <summary>
    ''' Both flags start True, so a new instance is hidden and read-only until a caller clears them.
    ''' </summary>
    Private mblnReadOnly As Boolean = True
    Private mblnIsHidden As Boolean = True


    Public Sub New(ByVal pstrName As String, ByVal pstrvalue As String)
        mstrName = pstrName
        mstrValue = pstrvalue
    End Sub

    Private ReadOnly Property ISmartAttribute_DisplayName() As String Implements ISmartAttribute.DisplayName
        Get
            Return mstrName
        End Get
    End Property

    Private ReadOnly Property ISmartAttribute_Name() As String Implements ISmartAttribute.Name
        Get
            Return mstrName
        End Get
    End Property

    ''' <summary>
    ''' Setting Value stores the ToString of the object, so a number 5 is kept and returned as the
    ''' string "5", in the same field that DisplayValue exposes.
    ''' </summary>
    Private Property Value() As Object Implements ISmartAttribute.Value
        Get
            Return mstrValue
        End Get
        Set(ByVal value As Object)
            mstrValue = value.ToString()
        End Set
    End Property

    Public Property DisplayValue() As String Implements ISmartAttribute.DisplayValue
        Get
            Return mstrValue
        End Get
        Set(ByVal Value As String)
            mstrValue = Value
        End Set
    End Property

    Public ReadOnly Property Type() As SmartAttributeTypes Implements ISmartAttribute.Type
        Get
            Return SmartAttributeTypes.Text
        End Get
    End Property

    Public Function GetEnumeratedList() As ISmartComponentCollection Implements ISmartAttribute.GetEnumeratedList

        Return Nothing

    End Function

    Public ReadOnly Property Parent() As ISmartComponent Implements ISmartAttribute.Parent
        Get
            Return mobjParent
        End Get
    End Property

    Public Property BackColor() As Color Implements ISmartAttribute.BackColor
        Get
            Return mobjColor
        End Get
        Set(ByVal Value As Color)
            If Not (mobjColor.Equals(Value)) Then
                mobjColor = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is the non-generic entry point. It casts an ISmartAttribute to the typed overload, and
    ''' any other argument raises SPFException 6413.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo

        If TypeOf (obj) Is ISmartAttribute Then
            Return CompareTo(CType(obj, ISmartAttribute))
        End If

        Throw New SPFException(6413)
    End Function

    ''' <summary>
    ''' The branch is chosen by this attribute's own Type, which returns Text, so the Else branch
    ''' runs and values compare as strings; "10" therefore sorts before "9".
    ''' </summary>
    Public Function CompareTo(ByVal value As ISmartAttribute) As Integer

        Select Case Type
            Case SmartAttributeTypes.Checkbox
                Return CBool(Me.Value).CompareTo(CBool(value.Value))
            Case SmartAttributeTypes.Date
                Return (CType(Me.Value, SPFDate)).ServerDate.CompareTo(CType(value.Value, SPFDate).ServerDate)
            Case SmartAttributeTypes.Number
                Return CInt(Me.Value).CompareTo(CInt(value.Value))
            Case Else
                Return Me.Value.ToString.CompareTo(value.Value.ToString)
        End Select

    End Function

    Public Property IsHidden() As Boolean Implements ISmartAttribute.IsHidden
        Get
            Return mblnIsHidden
        End Get
        Set(ByVal Value As Boolean)
            mblnIsHidden = Value
        End Set
    End Property

    Public Property IsReadOnly() As Boolean Implements ISmartAttribute.IsReadOnly
        Get
            Return mblnReadOnly
        End Get
        Set(ByVal Value As Boolean)
            mblnReadOnly = Value
        End Set
    End Property
End Class
