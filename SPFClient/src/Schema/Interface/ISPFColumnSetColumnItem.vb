' Carries the per-set settings of a column on the relationship object that links a column set to a
' column item: size, display-as text, sequence, sort settings and a default value for new cells.
' ISPFColumnSet reads these settings through that relationship.
Imports SPF.Client.Schema.Model

Namespace Schema.Interface
Public Class ISPFColumnSetColumnItem
    Inherits InterfaceBase

    Public Sub New(ByVal pobjParent As ClassBase)
        MyBase.New("ISPFColumnSetColumnItem", pobjParent)

    End Sub

    Protected Overrides Sub OnInitialiseProperties()

    End Sub

    ''' <summary>
    ''' The same underlying object also carries the IRel interface, whose OrderValue ISPFColumnSet
    ''' sorts by.
    ''' </summary>
    Public ReadOnly Property IRel() As IRel
        Get
            Return IObject.Interfaces("IRel")
        End Get
    End Property

    Public Property SPFColumnSize() As Integer
        Get
            Return Properties("SPFColumnSize").ToInteger
        End Get
        Set(value As Integer)
            Properties("SPFColumnSize").SetValue(value)
        End Set
    End Property

    Public Property SPFColumnDisplayAs() As String
        Get
            Return Properties("SPFColumnDisplayAs").ToString
        End Get
        Set(value As String)
            Properties("SPFColumnDisplayAs").SetValue(value)
        End Set
    End Property

    Public Property SPFColumnSequence() As Integer
        Get
            Return Properties("SPFColumnSequence").ToInteger
        End Get
        Set(value As Integer)
            Properties("SPFColumnSequence").SetValue(value)
        End Set
    End Property

    Public ReadOnly Property SPFSortSequence() As Integer
        Get
            ' An absent property reads as 0, which IsSortingConfigured treats as unsorted.
            If Properties.Contains("SPFSortSequence") Then
                Return Properties("SPFSortSequence").ToInteger
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property SPFSortOrder() As String
        Get
            Return Properties("SPFSortOrder").ToString
        End Get
    End Property

    Public Property SPFCellDefaultCreateValue() As String
        Get
            ' Returns Nothing when the property is not found; ResolveDynamicValues screens that
            ' out with IsNullOrWhiteSpace.
            Dim objProperty As Model.Property = Properties("SPFCellDefaultCreateValue", False)
            If Not objProperty Is Nothing Then
                Return objProperty.ToString
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            Properties("SPFCellDefaultCreateValue").SetValue(value)
        End Set
    End Property

End Class
End Namespace
