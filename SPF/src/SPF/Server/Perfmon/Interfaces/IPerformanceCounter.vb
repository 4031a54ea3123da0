Namespace SPF.Server.Perfmon.Interfaces

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''   Represents a managed performance counter wrapper.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Interface IPerformanceCounter : Inherits IDisposable

#Region "Methods"

        ''' <summary>
        ''' Increment is the single-step form of IncrementBy, and both return a Long; as the
        ''' interface is IDisposable, each counter wrapper should be disposed after use.
        ''' </summary>
        Function Increment() As Long

        Function IncrementBy(ByVal plngValue As Long) As Long

        ReadOnly Property RawValue() As Long

#End Region

    End Interface

End Namespace
