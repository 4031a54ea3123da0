Imports System

Namespace SPF.Server.Perfmon.Interfaces

    Public Interface IPerformanceCounterFactory

#Region "Methods"


        ''' <summary>
        ''' Produces one counter wrapper per counter name, and each wrapper is disposable.
        ''' </summary>
        Function Create(ByVal pstrCounterName As String) As IPerformanceCounter

#End Region

    End Interface

End Namespace
