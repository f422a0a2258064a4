' Presents a package record as a COM-visible ISAFObject by wrapping an inner ISAFObject that
' SAFConnect obtains from the connection, and nearly every member forwards to that inner object.
' The SAFConnect setter must run before anything else, because it creates the inner object and
' defines its fields and base query through InitFields. The wrapper adds its own behavior in four
' places: the Code check in IsValid, the stamping in Update, the fixed answers in Attributes, and
' dotted paths in the Field setter. Option Compare Text makes plain string comparisons such as the
' empty-Code test case-insensitive, which is why the InStr calls below ask for binary comparison
' explicitly.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM clients get ISAFObject as the default interface and no generated class interface. Since
''' every member is a Private interface implementation, the object is reachable only through
''' ISAFObject.
''' </summary>
<ComVisible(True), ProgId("DRPackage_NET.DRPackage")> _
<ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject))> _
Public Class DRPackage
    Implements ISAFObject

    ''' <summary>
    ''' Connection passed in through SAFConnect, and the source of the inner object, new parameter
    ''' sets, translations and user options.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the actual record work. It stays Nothing until SAFConnect is first
    ''' set, so any member used earlier fails with a null reference.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by Parent only; it is never handed to the inner object.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last message set by IsValid, read back through Attributes(SAFErrorDescription). A successful
    ''' check does not reset it.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' A failure of the inner object takes precedence, and its own error text is copied so
            ' callers read it from this wrapper.
            If Not mData.IsValid Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription))
                Return False
            End If
            ' With no current record there is no Code to check, so the object counts as valid.
            If mData.EOF Then
                Return True
            End If
            ' A DBNull Code and an empty Code are both rejected.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message is the translated field label followed directly by the translated
                ' rule text, with no separator added here.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAF_LNG_DEFAULT, SAFLanguageEnum.SAF_LNG_USER) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAF_LNG_DEFAULT, SAFLanguageEnum.SAF_LNG_USER)
                Return False
            End If
            Return True
        End Get
    End Property

    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' A fresh parameter set is built only when the caller passes none. Because params is
        ' ByRef, the caller receives the created set. When the caller supplies its own set, pID is
        ' ignored.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                ' For example, pID = 42 stores 42 under the path ID/1. A pID of 0 leaves the new
                ' set empty.
                SAFServFunctions.ParamsValue(params, {"ID", "1"}) = pID
            End If
        End If
        ' The inner call always receives 0, because any ID has already been moved into params.
        Return mData.Execute(name, params, 0)
    End Function


    ''' <summary>
    ''' Rebuilds the schema from scratch by clearing the inner field list first, so calling it again
    ''' does not duplicate fields. It finishes by setting the base query over the DRPACKAGE table.
    ''' </summary>
    Private Sub InitFields()
        Dim fields As ISAFFields
        Dim field As ISAFField
        fields = mData.Fields
        fields.Clear()

        field = fields.newField()
        With field
            .Name = "ID"
            .FType = SAFDataType.SAFInteger
            ' ID is the primary key, and it is also the value that every link below copies into
            ' the linked object.
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_PRIMARYKEY) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_CHILD_OF_KEY) = True
            .IndexType = IndexTypeEnum.SafIndexPrimaryKey
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFFlags
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_CHILD_OF_KEY) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "WEIGHT"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_LOCALE_ON) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "TS"
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_CHILD_OF_KEY) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "NAME"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_DESCRIPTOR) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_LOCALE_ON) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "DXCODE"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_DESCRIPTOR) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_LOCALE_ON) = True
            ' DXCODE and CODE carry unique indexes. The SAFIndexDescription branch of Attributes
            ' declares the same two, so a change here should be mirrored there.
            .IndexType = IndexTypeEnum.SafIndexUnique
        End With
        fields.Add(field)


        field = fields.newField()
        With field
            .Name = "DIMY"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_LOCALE_ON) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "DIMX"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_LOCALE_ON) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "DIMZ"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_LOCALE_ON) = True
        End With
        fields.Add(field)


        field = fields.newField()
        With field
            .Name = "CODE"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_DESCRIPTOR) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_LOCALE_ON) = True
            .IndexType = IndexTypeEnum.SafIndexUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDGRUNIT"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_CHILD_OF_KEY) = True
            ' IDGRUNIT and IDWEIGHTUNIT are foreign keys read by the GRUNIT and WEIGHTUNIT link
            ' fields further down.
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_FOREIGNKEY) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "IDWEIGHTUNIT"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_CHILD_OF_KEY) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_FLD_ATTR_FOREIGNKEY) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "DRPACKAGEART"
            .FType = SAFDataType.SAFObject
            .LinkObject = "DRPACKAGEART"
            ' Of the child links, only this one also carries the synchronized insert and update
            ' flags. DCURPOSBALANCE and INPACKAGEART are query-only.
            .LinkAttributes = LinkAttributeEnum.SAF_LATTR_QUERY Or LinkAttributeEnum.SAF_LATTR_SYNCRO_INSERT Or LinkAttributeEnum.SAF_LATTR_SYNCRO_UPDATE
            .LinkQuery = "IDDRPACKAGE=<?>"
            With .LinkProperty
                ' Pairs the linked object's IDDRPACKAGE with this record's ID, matching the
                ' IDDRPACKAGE=<?> link query.
                .Name = "IDDRPACKAGE"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "DCURPOSBALANCE"
            .FType = SAFDataType.SAFObject
            .LinkObject = "DCURPOSBALANCE"
            .LinkAttributes = LinkAttributeEnum.SAF_LATTR_QUERY
            .LinkQuery = "IDDRPACKAGE=<?>"
            With .LinkProperty
                .Name = "IDDRPACKAGE"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "INPACKAGEART"
            .FType = SAFDataType.SAFObject
            ' Targets the same DRPACKAGEART object as the first link, but matches on IDINPACKAGE
            ' rather than IDDRPACKAGE.
            .LinkObject = "DRPACKAGEART"
            .LinkAttributes = LinkAttributeEnum.SAF_LATTR_QUERY
            .LinkQuery = "IDINPACKAGE=<?>"
            With .LinkProperty
                .Name = "IDINPACKAGE"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "GRUNIT"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRUNIT"
            ' GRUNIT and WEIGHTUNIT both open the GRUNIT object read-only, keyed by IDGRUNIT and
            ' IDWEIGHTUNIT respectively.
            .LinkAttributes = LinkAttributeEnum.SAF_LATTR_READONLY
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRUNIT"
            End With
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "WEIGHTUNIT"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRUNIT"
            .LinkAttributes = LinkAttributeEnum.SAF_LATTR_READONLY
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWEIGHTUNIT"
            End With
        End With
        fields.Add(field)

        mData.Query = "SELECT * FROM DRPACKAGE"
    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "DRPackage"
        End Get
    End Property

    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        ' An empty DXCode is generated from the record. The user option copies Code into DXCode
        ' only when a DXCode already exists, so a newly generated value is never overwritten in
        ' the same call.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        ' TS is restamped with local time on every save, whether the record is new or edited.
        mData.Field("TS") = Now
        ' x And (x Xor 256) clears only the 256 bit. For 257: 257 Xor 256 = 1, and 257 And 1 = 1.
        ' For 1: 1 Xor 256 = 257, and 1 And 257 = 1.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
        ' The result is returned through the function name. It is the inner object's result after
        ' the three fields above have been written.
        Update = mData.Update()
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SafFindDirectionForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings go through the property-set path, so a linked
            ' object is assigned as a reference. Strings and value types go through let_Field
            ' below.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Field(pIndex) = value
            Else
                ' A name with a dot, such as "LINK.FIELD", is split at the first dot only. The
                ' part before the dot must name a link field that returns an ISAFObject. The rest,
                ' which may hold more dots, is set on that object, so paths resolve one level at a
                ' time. Deep field access is switched on before the linked object is
                ' fetched and is left on afterwards.
                If InStr(1, pIndex, ".", vbBinaryCompare) > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFAllowDeepFieldAccess, True)
                    Dim pos As Integer, obj As ISAFObject
                    pos = InStr(1, pIndex, ".", vbBinaryCompare)
                    obj = mData.Field(Left(pIndex, pos - 1))
                    obj.Field(Mid(pIndex, pos + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As ISAFParams
            Dim attr(,) As Object
            ' Only the cases listed here answer from this class. Every other attribute comes from
            ' the inner object.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFIndexDescription
                    params = mSAFConnect.Parent.newISAFParams()
                    ' The clustered and primary index are both on ID. Each unique index is a named
                    ' branch holding a Unique flag and its Field_1 column.
                    SAFServFunctions.ParamsValue(params, {"Clustered"}) = "ID"
                    SAFServFunctions.ParamsValue(params, {"Primary"}) = "ID"
                    SAFServFunctions.ParamsValue(params, {"U_DRPackage_DXCODE", "Unique"}) = True
                    SAFServFunctions.ParamsValue(params, {"U_DRPackage_DXCODE", "Field_1"}) = "DXCODE"
                    SAFServFunctions.ParamsValue(params, {"U_DRPackage_CODE", "Unique"}) = True
                    SAFServFunctions.ParamsValue(params, {"U_DRPackage_CODE", "Field_1"}) = "CODE"
                    Return params
                Case ISAFObjectAttributeEnum.SAFDependency
                    ' The bounds are upper limits, so this is 4 rows by 3 columns. Each row holds
                    ' a dependent object, the column in it that refers to this package, and a
                    ' flag.
                    attr = New Object(3, 2) {}
                    ' This is the only row whose flag is False. The same object appears again in
                    ' the IDINPACKAGE row with True.
                    attr(0, 0) = "DRPackageArt" : attr(0, 1) = "IDDRPACKAGE" : attr(0, 2) = False
                    attr(1, 0) = "DCurPosBalance" : attr(1, 1) = "IDDRPACKAGE" : attr(1, 2) = True
                    attr(2, 0) = "DRPackageArt" : attr(2, 1) = "IDINPACKAGE" : attr(2, 2) = True
                    attr(3, 0) = "DOPositionRow" : attr(3, 1) = "IDDRPACKAGE" : attr(3, 2) = True
                    Return attr
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' Append-only and read-only are always reported as off, regardless of what the
                ' inner object holds.
                Case ISAFObjectAttributeEnum.SAF_OBJ_ATTR_APPENDONLY
                    Return False
                Case ISAFObjectAttributeEnum.SAF_OBJ_ATTR_READONLY
                    Return False
                Case ISAFObjectAttributeEnum.SAF_OBJ_ATTR_FACTORYID
                    ' A fixed value returned unchanged to the caller.
                    Return 3078
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same reference-versus-value split as the Field setter.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            ' The inner object is created and configured only on the first assignment. Later
            ' assignments replace mSAFConnect but leave the inner object tied to the first
            ' connection and its existing fields.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Points the inner object back to this wrapper before it is connected and its
                ' fields are defined by InitFields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' Only stored here; it has no effect on the inner object, whose Parent stays set to
            ' this wrapper.
            mParent = value
        End Set
    End Property
End Class
