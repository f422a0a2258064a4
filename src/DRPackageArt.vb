' Exposes a COM-visible record object for package-article rows by wrapping an inner ISAFObject
' taken from the connection and passing nearly every interface member on to it. Assigning
' SAFConnect creates that inner object, makes this class its parent and defines its fields and
' base query through InitFields. Every other member dereferences mData or mSAFConnect, so
' SAFConnect must be assigned before anything else is called. Field writes are split three ways:
' object references, dotted paths resolved through a link field, and plain values. A few
' attributes are answered locally (index layout, cached error text, two system flags); all others
' come from the inner object.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
<ComVisible(True)>
<ProgId("DRPackageArt_NET.DRPackageArt")>
<ComDefaultInterface(GetType(ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
Public Class DRPackageArt
    Implements ISAFObject
    ''' <summary>
    ''' Connection whose Parent supplies the fresh ISAFParams objects built in Execute and in the
    ''' SAFIndexDescription branch of Attributes.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real record work; it is Nothing until SAFConnect is first
    ''' assigned, and it is created only on that first assignment.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned only; the inner object's own Parent is this instance, not this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Starts as "" and is filled only when IsValid finds the inner object invalid;
    ''' Attributes(SAFErrorDescription) returns it from here instead of asking mData.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Because params is ByRef, a caller that passes a variable holding Nothing gets back the
    ''' params object created here. When params is supplied, pID is ignored. A pID of 0 means no ID
    ''' entry is written, so Execute("X", , 42) forwards new params with section ID, key 1 set to
    ''' 42, while Execute("X") forwards empty params.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then _
            ParamsValue(params, "ID", "1") = pID
        End If

        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Clears and rebuilds the inner field list, so the order of the Add calls is the column order.
    ''' ID is a hidden, read-only primary key. The three nullable integer columns IDDRPACKAGE,
    ''' IDGRARTICLE and IDINPACKAGE each get a single-field index, and each backs one object field
    ''' added after them. The index names returned by Attributes(SAFIndexDescription) refer to these
    ''' same columns, so a column rename must be made in both places.
    ''' </summary>
    Private Sub InitFields()
        Dim vField As ISAFField
        With mData.Fields
            .Clear()
            vField = .newField
            With vField
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.Hidden) = True
                .IndexType = IndexTypeEnum.SafIndexPrimaryKey
            End With
            .Add(vField)

            vField = .newField
            With vField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFFlags
                .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            End With
            .Add(vField)

            vField = .newField
            With vField
                .Name = "WEIGHT"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.CanWrite) = True
            End With
            .Add(vField)

            vField = .newField
            With vField
                .Name = "QUANTITY"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.CanWrite) = True
            End With
            .Add(vField)

            vField = .newField
            With vField
                .Name = "PACKAGEQUANTITY"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.CanWrite) = True
            End With
            .Add(vField)

            vField = .newField
            With vField
                ' Limited to 127 characters and marked unique, so two rows cannot share an EAN
                ' value.
                .Name = "EAN"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.CanWrite) = True
            End With
            .Add(vField)

            vField = .newField
            With vField
                .Name = "DIMY"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.CanWrite) = True
            End With
            .Add(vField)

            vField = .newField
            With vField
                .Name = "DIMX"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.CanWrite) = True
            End With
            .Add(vField)

            vField = .newField
            With vField
                .Name = "DIMZ"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.CanWrite) = True
            End With
            .Add(vField)

            vField = .newField
            With vField
                .Name = "DESCRIPTION"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.CanWrite) = True
            End With
            .Add(vField)

            ' Foreign-key columns are nullable, so a row may exist without a package, article or
            ' containing package.
            vField = .newField
            With vField
                .Name = "IDDRPACKAGE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.NullsAllowed) = True
                .IndexType = IndexTypeEnum.SafIndexSingleField
            End With
            .Add(vField)


            vField = .newField
            With vField
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.NullsAllowed) = True
                .IndexType = IndexTypeEnum.SafIndexSingleField
            End With
            .Add(vField)

            vField = .newField
            With vField
                .Name = "IDINPACKAGE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.NullsAllowed) = True
                .IndexType = IndexTypeEnum.SafIndexSingleField
            End With
            .Add(vField)

            ' Object field resolved by a member query: the <?> in "ID=<?>" is matched against ID
            ' on the linked object, and LinkProperty.Value names the local column that holds the
            ' key, here IDDRPACKAGE.
            vField = .newField
            With vField
                .Name = "DRPACKAGE"
                .FType = SAFDataType.SAFObject
                .LinkObject = "DRPACKAGE"
                .LinkAttributes = LinkAttributeEnum.MemberQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRPACKAGE"
                End With
            End With
            .Add(vField)

            vField = .newField
            With vField
                .Name = "GRARTICLE"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.MemberQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            End With
            .Add(vField)

            ' Links to the same DRPACKAGE object type as the DRPACKAGE field, but is keyed by
            ' IDINPACKAGE, so one row can point to two different packages.
            vField = .newField
            With vField
                .Name = "INPACKAGE"
                .FType = SAFDataType.SAFObject
                .LinkObject = "DRPACKAGE"
                .LinkAttributes = LinkAttributeEnum.MemberQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDINPACKAGE"
                End With
            End With
            .Add(vField)

        End With
        ' Set after the fields are defined; Filter and Order later narrow and sort this base query
        ' through the inner object.
        mData.Query = "SELECT * FROM DRPACKAGEART"
    End Sub


#Region "implements ISAFObject"

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Constant type name returned regardless of the inner object's state.
            SAFType = "DRPackageArt"
        End Get
    End Property

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    ''' <summary>
    ''' CancelUpdate through Requery, apart from Field, only hand their arguments and results
    ''' straight to mData, so behaviour on an empty set, at EOF or after a failed update is whatever
    ''' the inner object does.
    ''' </summary>
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate()
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete()
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec()
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SafFindDirectionForward) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew()
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update()
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec()
    End Function

    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init()
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' Named arguments keep the mapping exact. The default rows value of -1 and any Nothing
        ' start or fields are passed on unchanged for the inner object to interpret.
        GetRows = mData.GetRows(rows:=rows, start:=start, fields:=fields, includeBookmarks:=includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec()
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec()
    End Function

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' The getter reads through mData directly. The setter chooses how to write by value type and
    ''' by whether the name contains a dot.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Non-string reference values (COM objects) are assigned by reference. Strings and
            ' value types go through let_Field, or through the dotted-path branch when the name
            ' contains a dot.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                If InStr(1, pIndex, ".") > 0 Then
                    ' Deep field access is switched on before the link field is read and is not
                    ' switched back off after the write.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFAllowDeepFieldAccess, True)
                    ' Splits only at the first dot. For "DRPACKAGE.X" the dot is at position 10,
                    ' so Left gives "DRPACKAGE" and Mid from position 11 gives "X". Any further
                    ' dots stay in the remainder and are handled by the linked object's own Field
                    ' setter.
                    Dim pos As Integer = InStr(1, pIndex, ".")
                    ' The part before the dot must name an object field such as DRPACKAGE,
                    ' GRARTICLE or INPACKAGE. The value is then written to the linked object, not
                    ' to a column of this row.
                    Dim fObj As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                    fObj.Field(Mid(pIndex, pos + 1)) = Value
                Else
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' Returns False as soon as the inner check fails, after caching its error text. Otherwise the
    ''' result is True.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim result As Boolean
            result = mData.IsValid
            If Not result Then
                ' The description is cached here so that Attributes(SAFErrorDescription) returns
                ' it. It stays "" until validation fails, and a later successful check does not
                ' clear it.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            End If
            If mData.EOF Then Return True
            Return result
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Four attribute indexes are answered here and never reach mData; every other index is passed
    ''' through.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim vParams As ISAFParams
            Select Case index
                Case ISAFObjectAttributeEnum.SAFIndexDescription
                    ' Builds a new params object on every read. It lists ID as both clustered and
                    ' primary index, and adds one single-field index per foreign-key column under
                    ' the key Field_1.
                    vParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(vParams, "Clustered") = "ID"
                    ParamsValue(vParams, "Primary") = "ID"
                    ParamsValue(vParams, "I_DRPackageArt_IDDRPACKAGE", "Field_1") = "IDDRPACKAGE"
                    ParamsValue(vParams, "I_DRPackageArt_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    ParamsValue(vParams, "I_DRPackageArt_IDINPACKAGE", "Field_1") = "IDINPACKAGE"
                    Attributes = vParams
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Attributes = mErrorDescription
                ' SYS_ATTRIBUTES and SYS_CANRESTRUCTURE both always report False for this type,
                ' whatever the inner object would say.
                Case ISAFObjectAttributeEnum.SYS_ATTRIBUTES
                    Attributes = False
                Case ISAFObjectAttributeEnum.SYS_CANRESTRUCTURE
                    Attributes = False
                Case Else
                    Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: non-string references are assigned as objects, and
            ' everything else goes through let_Attributes. This includes SAFErrorDescription,
            ' whose stored value the getter never reads back from mData.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' The new connection is always stored. The inner object is created, parented, given
            ' the connection and given its fields only while mData is still Nothing. Later
            ' assignments change only mSAFConnect, which Execute and Attributes use for new
            ' params.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Makes this wrapper the inner object's parent before the connection and fields
                ' are set on it.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain stored reference with no effect on mData or on any other member.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
