Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization

Namespace Base.Classes
    ''' <summary>
    ''' Reflection helpers of SPEModelBase: the fields of a type and all its base types, and a deep
    ''' copy of an object graph (strings, delegates, reflection objects and handles are shared,
    ''' everything else is copied once, so cycles and shared references stay as they are; the
    ''' elements of a multi-dimensional array are shared).
    ''' </summary>
    Public Module SPEObjectExtensions

        ''' <summary>
        ''' Walks from the type up to Object, asking each level for its DeclaredOnly fields. Private
        ''' fields of base classes, which GetFields with Instance and NonPublic leaves out, are
        ''' included this way, and no field is yielded twice.
        ''' </summary>
        <Extension()>
        Public Iterator Function GetAllFields(pobjType As Type, penumFlags As BindingFlags) As IEnumerable(Of FieldInfo)
            Dim objType As Type = pobjType
            While objType IsNot Nothing
                For Each objField As FieldInfo In objType.GetFields(penumFlags Or BindingFlags.DeclaredOnly)
                    Yield objField
                Next
                objType = objType.BaseType
            End While
        End Function

        <Extension()>
        Public Function DeepCopy(Of T)(pobjSource As T) As T
            ' Compares by reference, so objects whose Equals override says they are equal are
            ' still copied separately.
            Return DirectCast(Copy(pobjSource, New Dictionary(Of Object, Object)(New ReferenceComparer())), T)
        End Function

        Private Function Copy(pobjSource As Object, pobjCopies As Dictionary(Of Object, Object)) As Object
            If pobjSource Is Nothing Then Return Nothing
            Dim objType As Type = pobjSource.GetType()
            If objType.IsPrimitive OrElse objType.IsEnum OrElse TypeOf pobjSource Is String OrElse TypeOf pobjSource Is [Delegate] OrElse
               TypeOf pobjSource Is MemberInfo OrElse TypeOf pobjSource Is Runtime.ConstrainedExecution.CriticalFinalizerObject OrElse
               TypeOf pobjSource Is MarshalByRefObject Then Return pobjSource
            Dim objCopy As Object = Nothing
            ' Checked after the shared kinds, so only objects that get copied enter the map.
            If pobjCopies.TryGetValue(pobjSource, objCopy) Then Return objCopy

            If objType.IsArray Then
                ' Clone gives a shallow copy of any rank. The copy is registered before its
                ' elements are copied, so an element that refers back to the array finds this
                ' copy.
                Dim objArray As Array = DirectCast(DirectCast(pobjSource, Array).Clone(), Array)
                pobjCopies(pobjSource) = objArray
                ' Only rank-1 arrays of non-primitive elements have their elements copied. An
                ' Integer() stays as cloned, while each element of an Object() goes through Copy.
                If objArray.Rank = 1 AndAlso Not objType.GetElementType().IsPrimitive Then
                    For intIndex As Integer = objArray.GetLowerBound(0) To objArray.GetUpperBound(0)
                        objArray.SetValue(Copy(objArray.GetValue(intIndex), pobjCopies), intIndex)
                    Next
                End If
                Return objArray
            End If

            ' GetUninitializedObject runs no constructor, so the copy gets its state only from the
            ' field loop below.
            objCopy = FormatterServices.GetUninitializedObject(objType)
            ' Value types are not registered: each GetValue returns a new box, so a map entry for
            ' it would never be hit again.
            If Not objType.IsValueType Then pobjCopies(pobjSource) = objCopy
            For Each objField As FieldInfo In objType.GetAllFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                objField.SetValue(objCopy, Copy(objField.GetValue(pobjSource), pobjCopies))
            Next
            Return objCopy
        End Function

        ''' <summary>
        ''' RuntimeHelpers.GetHashCode ignores any GetHashCode override, which matches the Is test
        ''' in Equals.
        ''' </summary>
        Private Class ReferenceComparer
            Implements IEqualityComparer(Of Object)
            Public Shadows Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
                Return x Is y
            End Function
            Public Shadows Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
                Return RuntimeHelpers.GetHashCode(obj)
            End Function
        End Class
    End Module
End Namespace
