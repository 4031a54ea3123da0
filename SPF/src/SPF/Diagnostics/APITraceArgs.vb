' Holds the values that describe one API trace event. The constructor takes them all at once, and
' read-only properties expose them. No member writes the private fields after construction, so an
' instance's values stay fixed for its lifetime.
Option Explicit On

Namespace SPF.Diagnostics
	Public Class APITraceArgs
		Private mstrSessionID As String
		Private mblnStart As Boolean
		Private mstrUserName As String
		Private mstrHostName As String
		Private mstrAPIName As String
		Private mstrRequestID As String
		''' <summary>
		''' The timing values are kept as strings, so any parsing or formatting happens outside this
		''' class.
		''' </summary>
		Private mstrTimeSpan As String
		Private mstrDuration As String

		''' <summary>
		''' No argument is checked, so Nothing or empty strings pass straight through to the
		''' properties.
		''' </summary>
		Public Sub New( _
		  ByVal pstrSessionID As String, _
		  ByVal pblnStart As Boolean, _
		  ByVal pstrUserName As String, _
		  ByVal pstrHostName As String, _
		  ByVal pstrAPIName As String, _
		  ByVal pstrRequestID As String, _
		  ByVal pstrTimeSpan As String, _
		  ByVal pstrDuration As String)

			mstrSessionID = pstrSessionID
			mblnStart = pblnStart
			mstrUserName = pstrUserName
			mstrHostName = pstrHostName
			mstrAPIName = pstrAPIName
			mstrRequestID = pstrRequestID
			mstrTimeSpan = pstrTimeSpan
			mstrDuration = pstrDuration
		End Sub

		Public ReadOnly Property SessionID() As String
			Get
				Return mstrSessionID
			End Get
		End Property

		''' <summary>
		''' Start is a flag supplied by the caller; nothing here pairs start and end events or
		''' derives Duration from TimeSpan.
		''' </summary>
		Public ReadOnly Property Start() As Boolean
			Get
				Return mblnStart
			End Get
		End Property

		Public ReadOnly Property UserName() As String
			Get
				Return mstrUserName
			End Get
		End Property

		Public ReadOnly Property HostName() As String
			Get
				Return mstrHostName
			End Get
		End Property

		Public ReadOnly Property APIName() As String
			Get
				Return mstrAPIName
			End Get
		End Property

		Public ReadOnly Property RequestID() As String
			Get
				Return mstrRequestID
			End Get
		End Property

		Public ReadOnly Property TimeSpan() As String
			Get
				Return mstrTimeSpan
			End Get
		End Property

		Public ReadOnly Property Duration() As String
			Get
				Return mstrDuration
			End Get
		End Property
	End Class
End Namespace
