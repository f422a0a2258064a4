' Stand-in for the SAF framework's generic record object (see README.md): the object that
' GetISAFObjectImpl returns and the business objects keep in mData. It runs its SELECT on the
' connection's in-memory tables, binding <?> to its LinkProperty value, and keeps a pending record.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Class SAFProperty
        Implements ISAFProperty
        Public Property Name As String = "" Implements ISAFProperty.Name
        Public Property Value As Object Implements ISAFProperty.Value
    End Class

    Public Class SAFField
        Implements ISAFField
        Private ReadOnly mAttributes As New Dictionary(Of ISAFFieldAttributeEnum, Boolean)

        Public Property Name As String = "" Implements ISAFField.Name
        Public Property FType As SAFDataType Implements ISAFField.FType
        Public Property Size As Integer Implements ISAFField.Size
        Public Property IndexType As IndexTypeEnum Implements ISAFField.IndexType
        Public Property DefaultValue As Object Implements ISAFField.DefaultValue
        Public Property LinkObject As String = "" Implements ISAFField.LinkObject
        Public Property LinkAttributes As LinkAttributeEnum Implements ISAFField.LinkAttributes
        Public Property LinkQuery As String = "" Implements ISAFField.LinkQuery
        Public ReadOnly Property LinkProperty As ISAFProperty = New SAFProperty Implements ISAFField.LinkProperty

        Public Property Attributes(index As ISAFFieldAttributeEnum) As Boolean Implements ISAFField.Attributes
            Get
                Return mAttributes.ContainsKey(index) AndAlso mAttributes(index)
            End Get
            Set(value As Boolean)
                mAttributes(index) = value
            End Set
        End Property
    End Class

    Public Class SAFFields
        Inherits List(Of ISAFField)
        Implements ISAFFields

        Private Sub ClearFields() Implements ISAFFields.Clear
            Clear()
        End Sub

        Public Function newField() As ISAFField Implements ISAFFields.newField
            Return New SAFField
        End Function

        Private Sub AddField(field As ISAFField) Implements ISAFFields.Add
            Add(field)
        End Sub
    End Class

    Public Class SAFObjectImpl
        Implements ISAFObject

        Private Shared ReadOnly QueryPattern As New Regex("^\s*SELECT\s+(?:TOP\s+(\d+)\s+)?(.+?)\s+FROM\s+(\w+)(?:\s+WHERE\s+(.+?))?(?:\s+ORDER\s+BY\s+(.+?))?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly TermPattern As New Regex("^\s*(\w+)\s*(<>|<=|>=|=|<|>)\s*('(?:[^']|'')*'|<\?>|[-+]?\d+(?:\.\d+)?)\s*$")

        Private mFields As New SAFFields
        Private ReadOnly mLinkProperty As New SAFProperty
        Private ReadOnly mAttributes As New Dictionary(Of ISAFObjectAttributeEnum, Object)
        Private mQuery As String = ""
        Private mTable As String = ""
        Private mColumns As String()
        Private mRows As New List(Of Dictionary(Of String, Object))
        Private mPos As Integer
        Private mPending As Dictionary(Of String, Object)
        Private mPendingNew As Boolean
        ' Linked objects by link field, with the value they were bound to, and those handed out
        ' since the last Update.
        Private ReadOnly mLinks As New Dictionary(Of String, KeyValuePair(Of Object, ISAFObject))(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mHandedOut As New List(Of ISAFObject)

        Friend ReadOnly Property Connection As SAFConnection
            Get
                Return CType(SAFConnect, SAFConnection)
            End Get
        End Property

        Friend ReadOnly Property TableName As String
            Get
                Return mTable
            End Get
        End Property

#Region "Values and criteria"

        Friend Shared Function ValueOf(row As Dictionary(Of String, Object), column As String) As Object
            Dim value As Object = Nothing
            Return If(row IsNot Nothing AndAlso row.TryGetValue(column, value), value, DBNull.Value)
        End Function

        ''' <summary>Nulls first, numbers as numbers, dates as dates, anything else as text ignoring
        ''' case.</summary>
        Friend Shared Function CompareValues(a As Object, b As Object) As Integer
            Dim aNull As Boolean = a Is Nothing OrElse IsDBNull(a)
            Dim bNull As Boolean = b Is Nothing OrElse IsDBNull(b)
            If aNull OrElse bNull Then Return If(aNull, If(bNull, 0, -1), 1)
            If IsNumber(a) AndAlso IsNumber(b) Then Return CDec(a).CompareTo(CDec(b))
            If TypeOf a Is Date AndAlso TypeOf b Is Date Then Return CDate(a).CompareTo(CDate(b))
            Return String.Compare(CStr(a), CStr(b), StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function IsNumber(value As Object) As Boolean
            Return TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Short OrElse
                TypeOf value Is Byte OrElse TypeOf value Is Decimal OrElse TypeOf value Is Double OrElse TypeOf value Is Single
        End Function

        Friend Function FindRow(table As List(Of Dictionary(Of String, Object)), id As Object) As Dictionary(Of String, Object)
            Return table.Find(Function(r) CompareValues(ValueOf(r, "ID"), id) = 0)
        End Function

        ''' <summary>Criteria: "col op value" terms joined by AND; a value is a number, a 'text' or
        ''' &lt;?&gt;, bound to LinkProperty.Value.</summary>
        Private Function Matches(row As Dictionary(Of String, Object), criteria As String) As Boolean
            If String.IsNullOrWhiteSpace(criteria) Then Return True
            For Each term As String In Regex.Split(criteria, "\s+AND\s+", RegexOptions.IgnoreCase)
                Dim t As Match = TermPattern.Match(term)
                If Not t.Success Then Throw New ArgumentException("Criteria not understood: " & term)
                Dim literal As String = t.Groups(3).Value
                Dim value As Object
                If literal = "<?>" Then
                    value = mLinkProperty.Value
                ElseIf literal.StartsWith("'") Then
                    value = literal.Substring(1, literal.Length - 2).Replace("''", "'")
                Else
                    value = Decimal.Parse(literal, CultureInfo.InvariantCulture)
                End If
                Dim rowValue As Object = ValueOf(row, t.Groups(1).Value)
                If IsDBNull(rowValue) OrElse value Is Nothing OrElse IsDBNull(value) Then Return False
                Dim c As Integer = CompareValues(rowValue, value)
                Select Case t.Groups(2).Value
                    Case "=" : If c <> 0 Then Return False
                    Case "<>" : If c = 0 Then Return False
                    Case "<" : If c >= 0 Then Return False
                    Case ">" : If c <= 0 Then Return False
                    Case "<=" : If c > 0 Then Return False
                    Case ">=" : If c < 0 Then Return False
                End Select
            Next
            Return True
        End Function

        Private Function FieldDef(name As String) As ISAFField
            Return mFields.Find(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>A value converted to its field's kind; Nothing and DBNull are null.</summary>
        Private Shared Function ToKind(field As ISAFField, value As Object) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
            If field Is Nothing Then Return value
            Select Case field.FType
                Case SAFDataType.SAFInteger, SAFDataType.SAFFlags : Return CInt(value)
                Case SAFDataType.SAFCurrency : Return CDec(value)
                Case SAFDataType.SAFDateTime : Return CDate(value)
                Case SAFDataType.SAFString, SAFDataType.SAFMemo : Return CStr(value)
                Case SAFDataType.SAFBoolean : Return CBool(value)
                Case Else : Return value
            End Select
        End Function

        Private Function Current() As Dictionary(Of String, Object)
            If mPending IsNot Nothing Then Return mPending
            Return If(mPos >= 0 AndAlso mPos < mRows.Count, mRows(mPos), Nothing)
        End Function

        Private Sub SetError(text As String)
            mAttributes(ISAFObjectAttributeEnum.SAFErrorDescription) = text
        End Sub

#End Region

#Region "Loading and navigation"

        Private Sub Load()
            Dim m As Match = QueryPattern.Match(mQuery)
            If Not m.Success Then Throw New InvalidOperationException("Query not understood: " & mQuery)
            mTable = m.Groups(3).Value
            Dim columns As String = m.Groups(2).Value.Trim()
            mColumns = If(columns = "*", Nothing, columns.Split(","c).Select(Function(c) c.Trim()).ToArray())
            Dim where As String = m.Groups(4).Value
            Dim rows As IEnumerable(Of Dictionary(Of String, Object)) =
                Connection.Table(mTable).Where(Function(r) Matches(r, where) AndAlso Matches(r, Filter)).ToList()
            Dim sorted As IOrderedEnumerable(Of Dictionary(Of String, Object)) = Nothing
            Dim byValue As IComparer(Of Object) = Comparer(Of Object).Create(AddressOf CompareValues)
            For Each part As String In If(Order <> "", Order, m.Groups(5).Value).Split(","c)
                Dim words As String() = part.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If words.Length = 0 Then Continue For
                Dim column As String = words(0)
                Dim descending As Boolean = words.Length > 1 AndAlso words(1).Equals("DESC", StringComparison.OrdinalIgnoreCase)
                Dim key As Func(Of Dictionary(Of String, Object), Object) = Function(r) ValueOf(r, column)
                If sorted Is Nothing Then
                    sorted = If(descending, rows.OrderByDescending(key, byValue), rows.OrderBy(key, byValue))
                Else
                    sorted = If(descending, sorted.ThenByDescending(key, byValue), sorted.ThenBy(key, byValue))
                End If
            Next
            If sorted IsNot Nothing Then rows = sorted
            If m.Groups(1).Success Then rows = rows.Take(CInt(m.Groups(1).Value))
            If mColumns IsNot Nothing Then
                rows = rows.Select(Function(r) mColumns.ToDictionary(Function(c) c, Function(c) ValueOf(r, c), StringComparer.OrdinalIgnoreCase))
            End If
            mRows = rows.ToList()
            Go(0)
        End Sub

        ''' <summary>Stands on pos (-1 is BOF, Count is EOF), dropping a pending record.</summary>
        Private Function Go(pos As Integer) As Boolean
            mPending = Nothing
            mPendingNew = False
            mPos = Math.Max(-1, Math.Min(pos, mRows.Count))
            Return mPos >= 0 AndAlso mPos < mRows.Count
        End Function

        Public Function Init() As Boolean Implements ISAFObject.Init
            Load()
            Return True
        End Function

        Public Function Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
            mLinks.Clear()
            mHandedOut.Clear()
            Load()
            Return True
        End Function

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return Not mPendingNew AndAlso (mPos < 0 OrElse mRows.Count = 0)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return Not mPendingNew AndAlso mPos >= mRows.Count
            End Get
        End Property

        Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
            Return Go(0)
        End Function

        Public Function LastRec() As Boolean Implements ISAFObject.LastRec
            Return Go(mRows.Count - 1)
        End Function

        Public Function NextRec() As Boolean Implements ISAFObject.NextRec
            Return Go(mPos + 1)
        End Function

        Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
            Return Go(mPos - 1)
        End Function

        Public Function Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
            Return Go(If(start Is Nothing, mPos, CInt(start)) + off)
        End Function

        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                Return mPos
            End Get
            Set(value As Object)
                Go(CInt(value))
            End Set
        End Property

        Public Function Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SafFindDirectionForward) As Boolean Implements ISAFObject.Find
            For i As Integer = Math.Max(mPos, 0) To mRows.Count - 1
                If Matches(mRows(i), vFind) Then Return Go(i)
            Next
            Return Go(mRows.Count)
        End Function

        ''' <summary>A (field, row) array of rows from start (or the current one); the object then
        ''' stands after them.</summary>
        Public Function GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
            Dim first As Integer = If(start Is Nothing, Math.Max(mPos, 0), CInt(start))
            Dim n As Integer = Math.Max(0, mRows.Count - first)
            If rows >= 0 Then n = Math.Min(rows, n)
            Dim names As String()
            If fields Is Nothing Then
                names = mFields.Where(Function(f) f.LinkObject = "").Select(Function(f) f.Name).ToArray()
            ElseIf TypeOf fields Is String Then
                names = {CStr(fields)}
            Else
                names = CType(fields, IEnumerable).Cast(Of Object).Select(Function(o) CStr(o)).ToArray()
            End If
            Dim result(names.Length - 1, n - 1) As Object
            For r As Integer = 0 To n - 1
                For c As Integer = 0 To names.Length - 1
                    result(c, r) = ValueOf(mRows(first + r), names(c))
                Next
            Next
            Go(first + n)
            Return result
        End Function

#End Region

#Region "Fields and links"

        Public Property Field(pIndex As String) As Object Implements ISAFObject.Field
            Get
                Dim def As ISAFField = FieldDef(pIndex)
                If def IsNot Nothing AndAlso def.LinkObject <> "" Then Return Linked(def)
                Dim row As Dictionary(Of String, Object) = Current()
                If row Is Nothing Then Throw New InvalidOperationException("No current record.")
                If def Is Nothing AndAlso Not row.ContainsKey(pIndex) Then Throw New ArgumentException("No field " & pIndex & ".")
                Return ValueOf(row, pIndex)
            End Get
            Set(value As Object)
                Dim row As Dictionary(Of String, Object) = Current()
                If row Is Nothing Then Throw New InvalidOperationException("No current record.")
                If mPending Is Nothing Then mPending = New Dictionary(Of String, Object)(row, StringComparer.OrdinalIgnoreCase)
                mPending(pIndex) = ToKind(FieldDef(pIndex), value)
                mAttributes.Remove(ISAFObjectAttributeEnum.SAFErrorDescription)
            End Set
        End Property

        ''' <summary>The object of a link field, bound to this record's value of the field its
        ''' LinkProperty.Value names; the same object while that value stays.</summary>
        Private Function Linked(def As ISAFField) As ISAFObject
            Dim key As Object = ValueOf(Current(), CStr(def.LinkProperty.Value))
            Dim entry As KeyValuePair(Of Object, ISAFObject) = Nothing
            If Not (mLinks.TryGetValue(def.Name, entry) AndAlso Object.Equals(entry.Key, key)) Then
                Dim obj As ISAFObject = CType(SAFConnect.Parent, SAFApplication).MakeObject(def.LinkObject)
                obj.LinkProperty.Name = def.LinkProperty.Name
                obj.LinkProperty.Value = key
                obj.Filter = def.LinkQuery
                obj.Init()
                entry = New KeyValuePair(Of Object, ISAFObject)(key, obj)
                mLinks(def.Name) = entry
            End If
            If Not mHandedOut.Contains(entry.Value) Then mHandedOut.Add(entry.Value)
            Return entry.Value
        End Function

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mFields
            End Get
        End Property

        Public Function ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
            mFields = CType(newFields, SAFFields)
            Return True
        End Function

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

#End Region

#Region "Editing"

        ''' <summary>A pending record with the table's next ID and each field's default; in a
        ''' linked object the field its LinkProperty names gets the bound value.</summary>
        Public Function AddNew() As Boolean Implements ISAFObject.AddNew
            mPending = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each f As ISAFField In mFields.Where(Function(d) d.LinkObject = "")
                Dim value As Object = DBNull.Value
                Select Case f.FType
                    Case SAFDataType.SAFString, SAFDataType.SAFMemo : value = ""
                    Case SAFDataType.SAFInteger, SAFDataType.SAFFlags : value = 0
                    Case SAFDataType.SAFCurrency : value = 0D
                    Case SAFDataType.SAFBoolean : value = False
                End Select
                mPending(f.Name) = If(f.DefaultValue Is Nothing, value, ToKind(f, f.DefaultValue))
            Next
            mPending("ID") = Connection.NextID(mTable)
            If mLinkProperty.Name <> "" AndAlso Not mLinkProperty.Name.Equals("ID", StringComparison.OrdinalIgnoreCase) Then
                mPending(mLinkProperty.Name) = ToKind(FieldDef(mLinkProperty.Name), mLinkProperty.Value)
            End If
            mPendingNew = True
            mAttributes.Remove(ISAFObjectAttributeEnum.SAFErrorDescription)
            Return True
        End Function

        ''' <summary>Writes the pending record, saves the linked objects handed out while deep field
        ''' access is on, then tells Parent "AfterUpdate".</summary>
        Public Function Update() As Boolean Implements ISAFObject.Update
            Dim result As Boolean = True
            Dim savedID As Object = Nothing
            If mPending IsNot Nothing Then
                Dim table As List(Of Dictionary(Of String, Object)) = Connection.Table(mTable)
                savedID = ValueOf(mPending, "ID")
                Dim target As Dictionary(Of String, Object) = FindRow(table, savedID)
                If target Is Nothing Then
                    target = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    table.Add(target)
                End If
                For Each kv As KeyValuePair(Of String, Object) In mPending
                    target(kv.Key) = kv.Value
                Next
                If mPendingNew Then
                    mRows.Add(If(mColumns Is Nothing, target, mPending))
                    mPos = mRows.Count - 1
                Else
                    For Each kv As KeyValuePair(Of String, Object) In mPending
                        mRows(mPos)(kv.Key) = kv.Value
                    Next
                End If
                mPending = Nothing
                mPendingNew = False
            End If
            Dim handedOut As ISAFObject() = mHandedOut.ToArray()
            mHandedOut.Clear()
            If CBool(If(Attributes(ISAFObjectAttributeEnum.SAFAllowDeepFieldAccess), False)) Then
                For Each obj As ISAFObject In handedOut
                    If Not obj.EOF Then result = obj.Update() AndAlso result
                Next
            End If
            If savedID IsNot Nothing AndAlso Parent IsNot Nothing Then Parent.Execute("AfterUpdate", Nothing, CInt(savedID))
            Return result
        End Function

        Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
            mPending = Nothing
            mPendingNew = False
            Return True
        End Function

        ''' <summary>Refused while a record of Parent's dependencies (SAFDependency) flagged True
        ''' refers to this one; those flagged False are deleted with it.</summary>
        Public Function Delete() As Boolean Implements ISAFObject.Delete
            If mPendingNew Then Return CancelUpdate()
            mPending = Nothing
            If mPos < 0 OrElse mPos >= mRows.Count Then
                SetError("No current record.")
                Return False
            End If
            Dim id As Object = ValueOf(mRows(mPos), "ID")
            Dim members As Object(,) = If(Parent Is Nothing, Nothing, TryCast(Parent.Attributes(ISAFObjectAttributeEnum.SAFDependency), Object(,)))
            Dim last As Integer = If(members Is Nothing, -1, members.GetUpperBound(0))
            For i As Integer = 0 To last
                Dim column As String = CStr(members(i, 1))
                If CBool(members(i, 2)) AndAlso Connection.Table(CStr(members(i, 0))).Exists(Function(r) CompareValues(ValueOf(r, column), id) = 0) Then
                    SetError(CStr(members(i, 0)) & " still refers to this record through " & column & ".")
                    Return False
                End If
            Next
            For i As Integer = 0 To last
                Dim column As String = CStr(members(i, 1))
                If Not CBool(members(i, 2)) Then Connection.Table(CStr(members(i, 0))).RemoveAll(Function(r) CompareValues(ValueOf(r, column), id) = 0)
            Next
            Connection.Table(mTable).RemoveAll(Function(r) CompareValues(ValueOf(r, "ID"), id) = 0)
            mRows.RemoveAt(mPos)
            Return True
        End Function

#End Region

#Region "Object"

        Public Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
            Return Nothing
        End Function

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return If(Parent Is Nothing, mTable, Parent.SAFType)
            End Get
        End Property

        Public Property Query As String Implements ISAFObject.Query
            Get
                Return mQuery
            End Get
            Set(value As String)
                mQuery = value
                mTable = QueryPattern.Match(value).Groups(3).Value
            End Set
        End Property

        Public Property Filter As String = "" Implements ISAFObject.Filter

        Public Property Order As String = "" Implements ISAFObject.Order

        Public Property Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                Dim value As Object = Nothing
                If mAttributes.TryGetValue(index, value) Then Return value
                Return If(index = ISAFObjectAttributeEnum.SAFErrorDescription, "", Nothing)
            End Get
            Set(value As Object)
                mAttributes(index) = value
            End Set
        End Property

        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                Return CStr(Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)) = ""
            End Get
        End Property

        Public Property Tag As Object Implements ISAFObject.Tag

        Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect

        Public Property Parent As ISAFObject Implements ISAFObject.Parent

#End Region

    End Class

End Namespace
