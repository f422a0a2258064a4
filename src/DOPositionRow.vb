' Defines a COM-visible document-line row object that implements ISAFObject by passing nearly
' every call to an inner ISAFObject obtained from the connection. Assigning SAFConnect for the
' first time creates that inner object, makes this wrapper its parent and builds the field schema
' and base query, so SAFConnect must be set before any other member is used. The schema pairs
' integer link ids with read-only object fields that load the linked records. Only a few members
' add logic of their own: Execute builds default parameters, the Field setter routes dotted names
' to linked objects, IsValid keeps the last error text, and Attributes answers some queries
' itself.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' Marks ISAFObject as the default COM interface and turns off the generated class interface, so
''' COM clients see only ISAFObject members under this ProgId.
''' </summary>
<ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None), ComVisible(True), ProgId("DOPositionRow_NET.DOPositionRow")>
Public Class DOPositionRow
    Implements ISAFObject

    ''' <summary>
    ''' Set through SAFConnect; its Parent supplies the new ISAFParams objects that Execute and the
    ''' index description fill in.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner implementation that most members forward to; it stays Nothing until SAFConnect is
    ''' first assigned, and any forwarding call made before then has no object to reach.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Kept only for the Parent property and never handed to mData, whose parent is this wrapper
    ''' instead.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled from mData's error attribute when IsValid fails and returned for the
    ''' SAFErrorDescription attribute; a later successful validation does not clear it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Clears the inner field collection and rebuilds it in a fixed order, then sets the base
    ''' query; it is called from the SAFConnect setter once mData exists, because it writes into
    ''' mData.Fields.
    ''' </summary>
    Private Sub InitFields()
        Dim f As ISAFField
        With mData.Fields
            .Clear()

            ' =======================================================
            f = .newField
            With f
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                ' ID is the only field marked fixed.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldFixed) = True
                ' ID and SYS_FLAGS both carry the key attribute. Only ID is fixed and
                ' has the primary key index.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldKey) = True
                .IndexType = IndexTypeEnum.SafIndexPrimaryKey
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "SYS_FLAGS"
                ' SYS_FLAGS uses the flags type and shares the key attribute with ID, but has no
                ' index.
                .FType = SAFDataType.SAFFlags
                .Attributes(ISAFFieldAttributeEnum.SAFFieldKey) = True
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "TS"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFFieldData) = True
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "QUANTITY"
                ' All four quantity fields use the currency data type rather than integer.
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldData) = True
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "PACKAGEQUANTITY"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldData) = True
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "PACKAGEINVQUANTITY"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldData) = True
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "INVQUANTITY"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldData) = True
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "EXTID"
                .FType = SAFDataType.SAFString
                ' EXTID and BATCH are both mandatory strings limited to 127 characters.
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldData) = True
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "EXPLANATION"
                ' Memo type with no size set, unlike the two bounded string fields.
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SAFFieldData) = True
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "BATCH"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldData) = True
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "IDDOPOSITION"
                .FType = SAFDataType.SAFInteger
                ' The document-line link gets no single-field index here; the index description
                ' lists it as the clustered field instead.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldLink) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldParam) = True
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "IDWORKER"
                .FType = SAFDataType.SAFInteger
                ' The worker link has neither an index type here nor an entry in the index
                ' description.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldLink) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldParam) = True
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldLink) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldParam) = True
                ' The four single-field indexes here match the index names listed under
                ' SAFIndexDescription.
                .IndexType = IndexTypeEnum.SafIndexSingleField
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "IDDRPACKAGE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldLink) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldParam) = True
                .IndexType = IndexTypeEnum.SafIndexSingleField
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "IDINPOSITION"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldLink) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldParam) = True
                .IndexType = IndexTypeEnum.SafIndexSingleField
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "IDOUTPOSITION"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldLink) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldParam) = True
                .IndexType = IndexTypeEnum.SafIndexSingleField
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "DOPOSITION"
                ' Read-only object field that loads a DOPOSITION record: the link property pairs
                ' the target's ID with this row's IDDOPOSITION, and ID=<?> is the query it feeds,
                ' so the object follows whatever id that field holds.
                .FType = SAFDataType.SAFObject
                .LinkObject = "DOPOSITION"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDOPOSITION"
                End With
            End With
            .Add(f)
            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "WORKER"
                .FType = SAFDataType.SAFObject
                ' The field is named WORKER but its target object type is EREMPLOYEE, located
                ' through IDWORKER.
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKER"
                End With
            End With
            .Add(f)
            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "GRARTICLE"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            End With
            .Add(f)
            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "DRPACKAGE"
                .FType = SAFDataType.SAFObject
                .LinkObject = "DRPACKAGE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRPACKAGE"
                End With
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "INPOSITION"
                .FType = SAFDataType.SAFObject
                ' INPOSITION and OUTPOSITION both target DRPOSITION; only the id field named in
                ' the link property, IDINPOSITION or IDOUTPOSITION, tells them apart.
                .LinkObject = "DRPOSITION"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDINPOSITION"
                End With
            End With
            .Add(f)

            ' -------------------------------------------------------
            f = .newField
            With f
                .Name = "OUTPOSITION"
                .FType = SAFDataType.SAFObject
                .LinkObject = "DRPOSITION"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDOUTPOSITION"
                End With
            End With
            .Add(f)

        End With

        ' Set after the fields so the base query selects every column of DOPOSITIONROW for the
        ' schema just built.
        mData.Query = "SELECT * FROM DOPOSITIONROW"
    End Sub


    ''' <summary>
    ''' When no params are given, a new set is created and a nonzero pID is stored under "ID" with
    ''' "1" as the second key; mData always receives 0 as its id, so pID reaches it only through
    ''' params, and pID is ignored when the caller supplies params. Because params is ByRef, the
    ''' caller gets the created set back. Example: Execute("X", Nothing, 42) calls
    ''' mData.Execute("X", params, 0) with params holding ID = 42.
    ''' </summary>
    Private Function ISAFObject_Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        Return mData.Execute(name, params, 0)

    End Function

    ''' <summary>
    ''' Constant type name, independent of the inner object.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType As String Implements ISAFObject.SAFType
        Get
            Return "DOPositionRow"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    ''' <summary>
    ''' The record operations from here on return mData's own Boolean result unchanged, so success,
    ''' failure and cursor position all come from the inner object.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Return mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' The start position is passed through untouched, so the inner object decides what a Nothing
    ''' start means.
    ''' </summary>
    Private Function ISAFObject_Move(off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    ''' <summary>
    ''' Row count of the inner object's current result set.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Count As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The three flags and their defaults are forwarded as given.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SafFindDirectionForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Structure changes go straight to mData and are not reflected in InitFields.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''' <summary>
    ''' Returns whatever mData.Fields gives, the collection InitFields filled.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter forwards the name unchanged; the setter chooses among three routes by value type
    ''' and name.
    ''' </summary>
    Private Property ISAFObject_Field(pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(value As Object)
            ' Object references other than strings use a reference assignment; strings and value
            ' types fall through to let_Field or the dotted path.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name with a non-reference value is split at the first dot: deep field
                ' access is switched on for mData (and not switched off here), the left part is
                ' read as an object field, and the rest is set on that object. Example:
                ' "WORKER.NAME" gives i = 7, Left = "WORKER" and Mid = "NAME", which may itself
                ' contain further dots for that object to handle.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFAllowDeepFieldAccess, True)
                    Dim i As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim o As ISAFObject = mData.Field(Left(pIndex, i - 1))
                    o.Field(Mid(pIndex, i + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' Returns False and copies mData's error description when validation fails; when mData reports
    ''' valid, the result is True whether or not the cursor is at EOF.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid As Boolean Implements ISAFObject.IsValid
        Get
            Dim retB As Boolean = mData.IsValid
            If Not retB Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription))
                Return False
            End If
            If mData.EOF Then Return True
            Return retB
        End Get
    End Property

    Private Property ISAFObject_Bookmark As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Four attributes are answered here and every other index is read from mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As ISAFParams
            Select Case index
                ' This is rebuilt on each read. It describes the storage layout: clustered on the
                ' document-line link, primary key ID, and one single-field index for each of the
                ' four indexed link fields in InitFields. Keep both lists matching when
                ' fields are added or renamed.
                Case ISAFObjectAttributeEnum.SAFIndexDescription
                    params = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(params, "Clustered") = "IDDOPosition"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "I_DOPositionRow_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    SAFServFunctions.ParamsValue(params, "I_DOPositionRow_IDDRPACKAGE", "Field_1") = "IDDRPACKAGE"
                    SAFServFunctions.ParamsValue(params, "I_DOPositionRow_IDINPOSITION", "Field_1") = "IDINPOSITION"
                    SAFServFunctions.ParamsValue(params, "I_DOPositionRow_IDOUTPOSITION", "Field_1") = "IDOUTPOSITION"
                    Return params
                ' Returns the text saved by the last failed IsValid, not mData's current value.
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' Both global attributes always read False for this object, regardless of mData.
                Case ISAFObjectAttributeEnum.SAFIsGlobal
                    Return False
                Case ISAFObjectAttributeEnum.SAFIsGlobalCleared
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(value As Object)
            ' Uses the same reference-versus-let split as the Field setter, but with no
            ' dotted-name handling; every index, including the four overridden in the getter, is
            ' written to mData, so setting SAFErrorDescription does not change what the getter
            ' returns.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag is stored on the inner object, not on this wrapper.
    ''' </summary>
    Private Property ISAFObject_Tag As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored connection even before mData exists.
    ''' </summary>
    Private Property ISAFObject_SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(value As ISAFConnect)
            ' The connection is replaced on every assignment, but mData is created, parented to
            ' this wrapper, connected and given its schema only the first time; later assignments
            ' leave mData's own SAFConnect unchanged.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain stored value; mData's parent stays this wrapper whatever is assigned here.
    ''' </summary>
    Private Property ISAFObject_Parent As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
