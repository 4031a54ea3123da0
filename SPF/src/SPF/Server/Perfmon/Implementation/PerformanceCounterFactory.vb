' MEF-exported factory whose Create wraps the given counter name in a new
' PerformanceCounterAdapter each time; the NonShared policy gives every importer its own factory
' instance.
Imports System.ComponentModel.Composition

Imports SPF.Server.Perfmon.Interfaces

Namespace SPF.Server.Perfmon.Implementation
	<Export(GetType(IPerformanceCounterFactory))> _
	<PartCreationPolicy(CreationPolicy.NonShared)> _
	Public Class PerformanceCounterFactory
		Implements IPerformanceCounterFactory

		Public Function Create(ByVal pstrCounterName As String) As SPF.Server.Perfmon.Interfaces.IPerformanceCounter Implements IPerformanceCounterFactory.Create
			Return New PerformanceCounterAdapter (pstrCounterName)
		End Function
	End Class

End Namespace
