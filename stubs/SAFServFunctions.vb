' Stand-in for the SAF framework's service functions (see README.md): params access, DX codes, the
' unique index check and the merging of records. They work on the connection's tables directly.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        Private Function Walk(params As ISAFParams, create As Boolean, path() As String) As SAFParams
            Dim node As SAFParams = CType(params, SAFParams)
            For Each part As String In path
                If node Is Nothing Then Exit For
                If part <> "" Then node = node.Child(part, create)
            Next
            Return node
        End Function

        ''' <summary>The value at the path of child names ("" is the node itself).</summary>
        Public Property ParamsValue(params As ISAFParams, ParamArray path() As String) As Object
            Get
                Dim node As SAFParams = Walk(params, False, path)
                Return If(node Is Nothing, Nothing, node.Value)
            End Get
            Set(value As Object)
                Walk(params, True, path).Value = value
            End Set
        End Property

        ''' <summary>The node at the path, or an empty one where it is missing.</summary>
        Public Function ParamsObject(params As ISAFParams, ParamArray path() As String) As ISAFParams
            Return If(Walk(params, False, path), New SAFParams)
        End Function

        Public Function GetDXCode(obj As ISAFObject, prefix As String) As String
            Return prefix & obj.SAFType & "-" & CStr(obj.Field("ID"))
        End Function

        ''' <summary>Checks the unique indexes of obj.Parent.Attributes(SAFIndexDescription) against
        ''' the other records of the table; gives the first clash as a message, else "".</summary>
        Public Function CheckUniqueFields(obj As ISAFObject) As String
            Dim engine As SAFObjectImpl = CType(obj, SAFObjectImpl)
            Dim indexes As ISAFParams = TryCast(obj.Parent.Attributes(ISAFObjectAttributeEnum.SAFIndexDescription), ISAFParams)
            If indexes Is Nothing Then Return ""
            Dim id As Object = obj.Field("ID")
            For Each index As ISAFParams In indexes
                If Not CBool(If(ParamsValue(index, "Unique"), False)) Then Continue For
                Dim names As New List(Of String)
                Dim values As New List(Of Object)
                Dim name As Object = ParamsValue(index, "Field_1")
                Do While name IsNot Nothing
                    names.Add(CStr(name))
                    values.Add(obj.Field(CStr(name)))
                    name = ParamsValue(index, "Field_" & (names.Count + 1))
                Loop
                For Each row As Dictionary(Of String, Object) In engine.Connection.Table(engine.TableName)
                    If SAFObjectImpl.CompareValues(SAFObjectImpl.ValueOf(row, "ID"), id) = 0 Then Continue For
                    If Enumerable.Range(0, names.Count).All(Function(i) SAFObjectImpl.CompareValues(SAFObjectImpl.ValueOf(row, names(i)), values(i)) = 0) Then
                        Return index.Name & ": " & String.Join(", ", Enumerable.Range(0, names.Count).Select(Function(i) names(i) & " '" & CStr(values(i)) & "'")) & " is already used."
                    End If
                Next
            Next
            Return ""
        End Function

        ''' <summary>Merges record pID into params' TargetID: the records of
        ''' obj.Parent.Attributes(SAFDependency) that refer to pID are pointed at TargetID, then pID
        ''' is deleted.</summary>
        Public Function AggrRec(obj As ISAFObject, pID As Integer, params As ISAFParams) As Boolean
            Dim engine As SAFObjectImpl = CType(obj, SAFObjectImpl)
            Dim targetID As Integer = CInt(Val(ParamsValue(params, "TargetID")))
            Dim table As List(Of Dictionary(Of String, Object)) = engine.Connection.Table(engine.TableName)
            Dim merged As Dictionary(Of String, Object) = engine.FindRow(table, pID)
            If pID = targetID OrElse merged Is Nothing OrElse engine.FindRow(table, targetID) Is Nothing Then Return False
            Dim members As Object(,) = TryCast(obj.Parent.Attributes(ISAFObjectAttributeEnum.SAFDependency), Object(,))
            For i As Integer = 0 To If(members Is Nothing, -1, members.GetUpperBound(0))
                Dim column As String = CStr(members(i, 1))
                For Each row As Dictionary(Of String, Object) In engine.Connection.Table(CStr(members(i, 0)))
                    If SAFObjectImpl.CompareValues(SAFObjectImpl.ValueOf(row, column), pID) = 0 Then row(column) = targetID
                Next
            Next
            table.Remove(merged)
            obj.Requery()
            Return True
        End Function

    End Module

End Namespace
