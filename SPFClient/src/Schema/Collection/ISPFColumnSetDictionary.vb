' Caches column sets in the base object dictionary and fetches missing ones from the server. Both
' lookups, by name (the default indexer) and by UID, check the cache first. On a miss they run a
' GetColumnSetAndItems request, add the returned object and read it back, raising SPFException
' 6398 when it still cannot be found. Default and ColumnsRequired build on the UID lookup of
' CS_SPFObject.
Imports SPF.Client.Administration
Imports SPF.Client.Schema.Interface
Imports SPF.SmartComponentModel
Imports SPF.Client.Forms

Namespace Schema.Collection

    Public Class ISPFColumnSetDictionary
        Inherits Collection.ObjectDictionary
        Implements IColumnConfigurator

        Private mobjDefault As ISPFColumnSet

        Public Sub New(ByVal pobjSPFSession As SPFSession)

            MyBase.New(pobjSPFSession)

        End Sub

        Default Public Shadows ReadOnly Property ItemByName(ByVal Name As String) As ISPFColumnSet
            Get
                Dim objColumnSet As Schema.Interface.IObject, foraRequest As Administration.ServerRequest
                ' Because this is the default member, dictionary(name) resolves here and looks up
                ' by name, not by UID.
                objColumnSet = MyBase.ItemByName(Name)
                If objColumnSet Is Nothing Then
                    foraRequest = New Administration.ServerRequest(SPFSession, "GetColumnSetAndItems")
                    foraRequest.AddQueryElement("ColumnSetName", Name)

                    foraRequest.Execute()

                    If Not foraRequest.HasExceptions Then

                        'Retrieve the information regarding the requested object
                        MyBase.Add(foraRequest.GetItems.ItemByName(Name))

                        ' Once the object is added, later lookups of this name are answered from
                        ' the base dictionary without another server request.
                        objColumnSet = MyBase.ItemByName(Name)
                    End If
                End If
                ' If the request reported exceptions, objColumnSet is still Nothing, and the
                ' failure is raised here.
                If objColumnSet Is Nothing Then Throw New SPFException(6398, Name)
                Dim csi As ISPFColumnSet = DirectCast(objColumnSet.Interfaces("ISPFColumnSet"), ISPFColumnSet)

                Return csi
            End Get
        End Property

        Public Shadows ReadOnly Property Item(ByVal uid As String) As ISPFColumnSet
            Get
                Dim objColumnSet As Schema.Interface.IObject, foraRequest As ServerRequest

                objColumnSet = MyBase.Item(uid)
                If objColumnSet Is Nothing Then
                    foraRequest = New Administration.ServerRequest(SPFSession, "GetColumnSetAndItems")
                    ' This is the same fetch as the name lookup, but the request carries
                    ' ColumnSetUID and the result is picked from the response by UID.
                    foraRequest.AddQueryElement("ColumnSetUID", uid)

                    foraRequest.Execute()
                    If Not foraRequest.HasExceptions Then

                        'Retrieve the information regarding the requested object
                        MyBase.Add(foraRequest.GetItems.Item(uid))

                        objColumnSet = MyBase.Item(uid)

                    End If
                End If
                If objColumnSet Is Nothing Then Throw New SPFException(6398, uid)
                Dim csi As ISPFColumnSet = CType(objColumnSet.Interfaces("ISPFColumnSet"), ISPFColumnSet)
                Return csi
            End Get
        End Property

        Public Property [Default]() As ISPFColumnSet
            Get
                ' Loaded lazily on first read and then kept; assigning Nothing makes the next read
                ' fetch CS_SPFObject again.
                If mobjDefault Is Nothing Then mobjDefault = Item("CS_SPFObject")
                Return mobjDefault
            End Get
            Set(ByVal value As ISPFColumnSet)
                mobjDefault = value
            End Set
        End Property

        ''' <summary>
        ''' The item argument is not used. The headers come from a fresh Item lookup of
        ''' CS_SPFObject, so assigning Default does not change them.
        ''' </summary>
        Public Function ColumnsRequired(ByVal item As SPF.SmartComponentModel.ISmartComponent) As SPF.Client.Forms.ColumnHeader() Implements IColumnConfigurator.ColumnsRequired
            Return Me.Item("CS_SPFObject").GetColumnHeaders
        End Function
    End Class

End Namespace
