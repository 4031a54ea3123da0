Namespace SPF.Utilities

Public Class DictionaryUtilities

	''' <summary>
	''' The position follows the dictionary's own enumeration order, which need not be insertion
	''' order.
	''' </summary>
	Public Shared Function GetKeyByIndex(pobjDictionary As System.Collections.IDictionary, pintIndex As Integer) As Object
		' if dictionary nothing or negative index or index not less than count return null
		If pobjDictionary Is Nothing Then
			Return Nothing
		End If
		If (pintIndex < 0) Or (pintIndex >= pobjDictionary.Count) Then
			Return Nothing
		End If
		' define a counter
		Dim _intCounter As Integer
		' get the keys
		Dim _objKeys As System.Collections.ICollection = pobjDictionary.Keys
		' set counter to negative 1
		_intCounter = -1
		' enumerate
		Dim _objKeysEnumerator As System.Collections.IEnumerator = _objKeys.GetEnumerator
		' The counter starts at -1, so index 2 takes three MoveNext calls, and the bounds check
		' above makes sure each call lands on an element.
		While Not _intCounter = pintIndex
			_objKeysEnumerator.MoveNext()
			_intCounter += 1
		End While
		' return the current key
		Return _objKeysEnumerator.Current
	End Function

	Public Shared Function GetValueByIndex(pobjDictionary As System.Collections.IDictionary, pintIndex As Integer) As Object
		' if dictionary nothing or negative index or index not less than count return null
		If pobjDictionary Is Nothing Then
			Return Nothing
		End If
		If (pintIndex < 0) Or (pintIndex >= pobjDictionary.Count) Then
			Return Nothing
		End If
		' define a counter
		Dim _intCounter As Integer
		' get the values
		Dim _objValues As System.Collections.ICollection = pobjDictionary.Values
		' set counter to negative 1
		_intCounter = -1
		' enumerate
		Dim _objValuesEnumerator As System.Collections.IEnumerator = _objValues.GetEnumerator
		' This is the same walk as for keys: index 0 still needs one MoveNext before Current is
		' valid.
		While Not _intCounter = pintIndex
			_objValuesEnumerator.MoveNext()
			_intCounter += 1
		End While
		' return the current value
		Return _objValuesEnumerator.Current
	End Function


End Class

End Namespace
