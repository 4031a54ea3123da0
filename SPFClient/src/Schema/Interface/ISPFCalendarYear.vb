' Wraps a calendar-year object's property bag with typed accessors for its pattern and its year,
' and registers both property definitions with their types when properties are initialised. The
' year doubles as the object's display text. The owning calendar is reached from the year's end-2
' side of the calendar-year relationship.
Imports SPF.Client.Schema.Model

Namespace Schema.Interface
Public Class ISPFCalendarYear
    Inherits InterfaceBase

    Public Sub New(ByVal pobjParent As ClassBase)
        MyBase.New("ISPFCalendarYear", pobjParent)

    End Sub

    Protected Overrides Sub OnInitialiseProperties()
        Properties.Add("SPFCalendarPattern", ScopedByTypes.String)
        Properties.Add("SPFYear", ScopedByTypes.Integer)
    End Sub

    Public Property SPFCalendarPattern() As String
        Get
            Return GetPropertyDisplayString("SPFCalendarPattern")
        End Get
        Set(strValue As String)
            Properties("SPFCalendarPattern").SetValue(strValue)
        End Set
    End Property

    Public Property SPFYear() As Integer
        Get
            Return Properties("SPFYear").ToInteger
        End Get
        Set(intValue As Integer)
            Properties("SPFYear").SetValue(intValue)
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' The Integer year is converted implicitly to its digit string.
        Return SPFYear
    End Function

    Public Function GetCalendarRel() As Collection.IRelDictionary
        Return IObject.GetEnd2Relationships.GetRels("SPFCalendarCalendarYear", True)
    End Function

End Class
End Namespace
