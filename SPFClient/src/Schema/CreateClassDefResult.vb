' Immutable holder whose four strings are set once through the constructor and read back through
' matching read-only properties.
Namespace Schema
    Public Class CreateClassDefResult

        Private mstrClassDef As String
        Private mstrComplexGraph As String
        Private mstrClassifiedRelDef As String
        Private mstrClassifiedClassDef As String

        ''' <summary>
        ''' Arguments are stored as given, with no checks, so any of them may be Nothing.
        ''' </summary>
        Public Sub New(ByVal pstrClassDef As String, ByVal pstrComplexGraph As String, ByVal pstrClassifiedRelDef As String, ByVal pstrClassifiedClassDef As String)
            Me.mstrClassDef = pstrClassDef
            Me.mstrComplexGraph = pstrComplexGraph
            Me.mstrClassifiedRelDef = pstrClassifiedRelDef
            Me.mstrClassifiedClassDef = pstrClassifiedClassDef
        End Sub

        Public ReadOnly Property ClassDef() As String
            Get
                Return Me.mstrClassDef
            End Get
        End Property

        Public ReadOnly Property ComplexGraph() As String
            Get
                Return Me.mstrComplexGraph
            End Get
        End Property

        Public ReadOnly Property ClassifiedRelDef() As String
            Get
                Return Me.mstrClassifiedRelDef
            End Get
        End Property

        Public ReadOnly Property ClassifiedClassDef() As String
            Get
                Return Me.mstrClassifiedClassDef
            End Get
        End Property

    End Class
End Namespace
