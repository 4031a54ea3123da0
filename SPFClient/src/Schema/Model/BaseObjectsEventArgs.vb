' Base event arguments for passing an IObjectDictionary of objects; the constructor keeps the
' dictionary reference and Collection returns it unchanged. The action and cancel variants derive
' from this class and each adds one value.
Imports SPF.Client.Schema.Collection
Namespace Schema.Model
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary> Event arguments which passes a IObjectDictionary of baseobjects </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class BaseObjectsEventArgs
        Inherits EventArgs

#Region "Member Variables"
        Private mobjBaseCollection As IObjectDictionary
#End Region
#Region "Construction and Initialization Code"
        Public Sub New(ByRef pobjBaseCollection As IObjectDictionary)
            mobjBaseCollection = pobjBaseCollection
        End Sub

#End Region
#Region "External Properties/Methods"
        Public ReadOnly Property Collection() As IObjectDictionary
            Get
                Return mobjBaseCollection
            End Get
        End Property

#End Region
    End Class
End Namespace
