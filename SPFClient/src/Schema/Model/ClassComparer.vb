Imports SPF.Client.Schema.Interface
Namespace Schema.Model
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary> A special comparer which CAN sort using a property in a given interfacedef with a
    ''' given propertydef. Assumes anything passed into the comparer will support the interface
    ''' (as per the constructor). Where the property is not supported, Nothing is compared
    ''' instead. </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class ClassComparer
        Implements IComparer

        Private mstrInterfaceDefUID As String
        Private mstrPropertyDefUID As String

        ''' <summary>
        ''' Both UIDs are fixed for the comparer's lifetime. Every compared object must expose the
        ''' interface, since Interfaces.Item is called without a Contains check.
        ''' </summary>
        Public Sub New(ByVal pstrInterfaceDefUID As String, ByVal pstrPropertyDefUID As String)
            mstrInterfaceDefUID = pstrInterfaceDefUID
            mstrPropertyDefUID = pstrPropertyDefUID
        End Sub

        Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            If TypeOf x Is IObject And TypeOf y Is IObject Then
                Return Compare(DirectCast(x, IObject), DirectCast(y, IObject))
            Else
                ' Values that are not IObject compare as equal.
                Return 0
            End If
        End Function

        Function Compare(ByVal x As IObject, ByVal y As IObject) As Integer
            Dim objValue1, objValue2 As Object
            objValue1 = Nothing
            objValue2 = Nothing
            ' A missing property leaves Nothing, which Comparer.Default sorts before any value.
            ' Two missing values compare as equal.
            If x.Interfaces.Item(mstrInterfaceDefUID).Properties.Contains(mstrPropertyDefUID) Then objValue1 = x.Interfaces.Item(mstrInterfaceDefUID).Properties.Item(mstrPropertyDefUID).ToObject
            If y.Interfaces.Item(mstrInterfaceDefUID).Properties.Contains(mstrPropertyDefUID) Then objValue2 = y.Interfaces.Item(mstrInterfaceDefUID).Properties.Item(mstrPropertyDefUID).ToObject
            Return Comparer.Default.Compare(objValue1, objValue2)
        End Function

    End Class
End Namespace
