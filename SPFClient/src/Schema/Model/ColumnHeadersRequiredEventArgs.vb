Imports SPF.Client.Schema.Interface
Namespace Schema.Model
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary> Event arguments which passes both a baseobject and optionally a ColumnSet object.
    ''' It also allows, by setting the ColumnHeaders property, the column set to be over-ridden. </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class ColumnHeadersRequiredEventArgs
        Inherits BaseObjectEventArgs

#Region "Member Variables"
        Private mobjColumnHeaders As ISPFColumnSet
#End Region
#Region "Construction and Initialization Code"
        ''' <summary>
        ''' pobjColumnHeaders may be Nothing when there is no default column set to pass.
        ''' </summary>
        Protected Friend Sub New(ByRef pobjBaseObject As IObject, ByVal pobjColumnHeaders As ISPFColumnSet)
            MyBase.New(pobjBaseObject)
            mobjColumnHeaders = pobjColumnHeaders
        End Sub

#End Region
#Region "External Properties/Methods"
        ''' <summary>
        ''' Settable so a handler can replace the column set. The raiser reads it after the event to
        ''' get the headers to use.
        ''' </summary>
        Public Property ColumnHeaders() As ISPFColumnSet
            Get
                Return mobjColumnHeaders
            End Get
            Set(ByVal Value As ISPFColumnSet)
                mobjColumnHeaders = Value
            End Set
        End Property

#End Region
    End Class
End Namespace
