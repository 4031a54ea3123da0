Imports System.Runtime.Serialization

Namespace SPF.Common.LiteClasses

    ''' <summary>
    ''' Lets data contract serialization handle any type: a type that the known-type resolver cannot
    ''' name is written with its CLR full name and assembly full name, and read back by loading the
    ''' type from that pair.
    ''' </summary>
    Public Class AllowAllContractResolver
        Inherits DataContractResolver

        Public Overrides Function TryResolveType(ByVal dataContractType As Type, ByVal declaredType As Type, ByVal knownTypeResolver As System.Runtime.Serialization.DataContractResolver, ByRef typeName As System.Xml.XmlDictionaryString, ByRef typeNamespace As System.Xml.XmlDictionaryString) As Boolean
            Dim lblnResult As Boolean = True

            ' Tries the known-type resolver first, and only if it fails describes the type by name
            ' and assembly, so the function returns True in every case.
            If Not knownTypeResolver.TryResolveType(dataContractType, declaredType, Nothing, typeName, typeNamespace) Then
                Dim lxmlDict As New System.Xml.XmlDictionary

                typeName = lxmlDict.Add(dataContractType.FullName)
                typeNamespace = lxmlDict.Add(dataContractType.Assembly.FullName)
            End If

            Return lblnResult
        End Function

        Public Overrides Function ResolveName(ByVal typeName As String, ByVal typeNamespace As String, ByVal declaredType As System.Type, ByVal knownTypeResolver As System.Runtime.Serialization.DataContractResolver) As System.Type
            Dim lobjType As Type = knownTypeResolver.ResolveName(typeName, typeNamespace, declaredType, Nothing)

            If lobjType IsNot Nothing Then
                Return lobjType
            Else
                ' Joins the pair into an assembly-qualified name, e.g. "Ns.Order" and "OrderLib,
                ' ..." give "Ns.Order, OrderLib, ...", which Type.GetType loads, giving Nothing if
                ' it is not found.
                Return Type.GetType(String.Concat(typeName, ", ", typeNamespace))
            End If
        End Function

    End Class

End Namespace
