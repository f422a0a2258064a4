' DRPosition is a COM-visible ISAFObject that wraps an inner object taken from the connection and
' forwards almost every call to it, adding its own field layout, validation and a few behaviours.
' Assigning SAFConnect creates the inner object, points its Parent back at this wrapper and builds
' the field list, so that assignment must come before any member that touches mData. Update fills
' DXCode, stamps TS, clears a flag bit and refuses the save when a unique field clashes, while
' IsValid requires a non-blank Code. Execute sends "AggregateRecords" to a local merge-and-log
' step and every other command to the inner object. The Attributes getter answers index layout,
' dependencies, error text and several fixed values itself and passes the rest through.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients see only the
''' ISAFObject members, so every member below can be Private and still be reached through the
''' interface; the ProgId is the name COM clients create it by.
''' </summary>
<ComVisible(True)>
<ComDefaultInterface(GetType(ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("DRPosition_NET.DRPosition")>
Public Class DRPosition
    Implements ISAFObject

    ''' <summary>
    ''' Connection set through SAFConnect; used for translations, user options, audit checks,
    ''' logging, new params and creating the inner object.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the rows and does the real work; Nothing until SAFConnect is first
    ''' set, and created only once.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; the inner object's own Parent is this
    ''' wrapper instead.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text from IsValid or Update; the Attributes getter returns it for
    ''' SAFErrorDescription. Nothing here clears it when a later check passes.
    ''' </summary>
    Private mErrorDescription As String = ""


#Region "Interface"

    ''' <summary>
    ''' Checks run in order: the inner object's own validity first, then an empty set (EOF) counts
    ''' as valid, then the current row must have a Code that is neither DBNull nor empty.
    ''' </summary>
    Private ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
        Get
            ' The inner object's error text is copied so this object's SAFErrorDescription can
            ' return it.
            If Not mData.IsValid Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription))
                Return False
            End If
            If mData.EOF Then Return True
            ' DBNull is tested first because CStr on DBNull throws; OrElse keeps CStr from running
            ' in that case.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message is the translated field label followed by the translated
                ' must-have-a-value text, each converted from the default language to the user's
                ' language.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAF_LNG_DEFAULT, SAFLanguageEnum.SAF_LNG_USER) _
                                   & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAF_LNG_DEFAULT, SAFLanguageEnum.SAF_LNG_USER)
                Return False
            End If

            Return True

        End Get
    End Property

    ''' <summary>
    ''' Each child under the "ID" key of params holds one record ID, and AggrRec is called for every
    ''' nonzero one with the full params. The result is True if at least one AggrRec call returned
    ''' True, and False when there are no IDs or every call fails. Afterwards one log entry may be
    ''' written against the record named by "TargetID".
    ''' </summary>
    Private Function AggregateRecords(ByRef params As ISAFParams) As Object
        Dim result As Object = False
        Dim pID As Integer
        For Each paramsObj As ISAFParams In SAFServFunctions.ParamsObject(params, "ID")
            pID = SAFServFunctions.ParamsValue(paramsObj, "")
            ' Integer in a Boolean test: 0 is skipped, any other value is merged.
            If pID Then
                If SAFServFunctions.AggrRec(mData, pID, params) Then result = True
            End If
        Next

        ' Logging depends only on the audit setting for this type, not on whether any merge
        ' succeeded.
        If mSAFConnect.GetAudit(0, "REGISTER", Me.SAFType, 0, 4) = LogActionEnum.SAFD_LAD_CHPROP Then
            Dim target As ISAFObject
            ' TargetID goes through Val and CLng so only a whole number enters the query text:
            ' "12" and "12abc" both give 12, "abc" gives 0. SAFType supplies the table name.
            target = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.SAFType & " WHERE ID=" & CLng(Val(SAFServFunctions.ParamsValue(params, "TargetID"))), "", "", "", SAFRecordSetType.SAFD_RECORDSET)
            ' No log entry is written when no row has that ID.
            If Not target.EOF Then
                ' The entry uses the raw TargetID from params, while the lookup used the parsed
                ' number; its text carries the target's Code.
                mSAFConnect.WriteLog(LogActionEnum.SAFD_LAD_CHPROP, Me.SAFType, SAFServFunctions.ParamsValue(params, "TargetID"), _
                                     Me.SAFType & " Aggregated/Updated", CStr(target.Field("code")), 0)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' When the caller passes no params a new set is created and a nonzero pID is stored as child
    ''' "1" under "ID", the shape AggregateRecords iterates, so Execute("AggregateRecords", , 5)
    ''' merges record 5. Because params is ByRef, the caller's variable receives the created set.
    ''' Under Option Compare Text the Select Case match ignores case.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
        End Select
        ' Every other command name goes to the inner object with the same params.
        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Rebuilds the inner object's field list, clearing it first so it holds only the fields added
    ''' below, then sets the base query. Each field is created with newField, configured and added.
    ''' Scalar fields come first, then five object fields that reach related records through
    ''' LinkObject, LinkQuery and LinkProperty.
    ''' </summary>
    Private Sub InitFields()
        Dim newField As ISAFField
        With mData.Fields
            .Clear()
            newField = .newField
            With newField
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.EFLD_ReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.EFLD_AutoIncrement) = True
                ' ID is the primary key; SAFIndexDescription also names it as primary and
                ' clustered.
                .IndexType = IndexTypeEnum.SafIndexPrimaryKey
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "SYS_FLAGS"
                ' Bit field; Update clears its 256 bit on every save.
                .FType = SAFDataType.SAFFlags
                .Attributes(ISAFFieldAttributeEnum.EFLD_AutoIncrement) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "RECORD_STATE"
                .FType = SAFDataType.SAFString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.EFLD_NoUpdate) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "WEIGHT"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.EFLD_NoUpdate) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "TS"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.EFLD_AutoIncrement) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "POSY"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.EFLD_NotBlank) = True
                .Attributes(ISAFFieldAttributeEnum.EFLD_NoUpdate) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "POSX"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.EFLD_NotBlank) = True
                .Attributes(ISAFFieldAttributeEnum.EFLD_NoUpdate) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "POSZ"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.EFLD_NotBlank) = True
                .Attributes(ISAFFieldAttributeEnum.EFLD_NoUpdate) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "NAME"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.EFLD_NotBlank) = True
                .Attributes(ISAFFieldAttributeEnum.EFLD_NoUpdate) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "DXCODE"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.EFLD_NotBlank) = True
                .Attributes(ISAFFieldAttributeEnum.EFLD_NoUpdate) = True
                ' DXCODE and CODE carry unique indexes matching the U_DRPosition_DXCODE and
                ' U_DRPosition_CODE entries in SAFIndexDescription; Update calls CheckUniqueFields
                ' before saving.
                .IndexType = IndexTypeEnum.SafIndexUnique
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "DIMY"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.EFLD_NoUpdate) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "DIMX"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.EFLD_NoUpdate) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "DIMZ"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.EFLD_NoUpdate) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "CODE"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.EFLD_NotBlank) = True
                .Attributes(ISAFFieldAttributeEnum.EFLD_NoUpdate) = True
                .IndexType = IndexTypeEnum.SafIndexUnique
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ACTIVE"
                .FType = SAFDataType.SAFBoolean
                ' The default is stored as the text "True".
                .DefaultValue = "True"
                .Attributes(ISAFFieldAttributeEnum.EFLD_NoUpdate) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "IDDRPOSITIONCAT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.EFLD_AutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.EFLD_ForeignKey) = True
                ' Of the four foreign keys only IDDRPOSITIONCAT gets a single-field index,
                ' matching the I_DRPosition_IDDRPOSITIONCAT entry.
                .IndexType = IndexTypeEnum.SafIndexSingleField
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "IDGRUNIT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.EFLD_AutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.EFLD_ForeignKey) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "IDWEIGHTUNIT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.EFLD_AutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.EFLD_ForeignKey) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "IDDRSTORE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.EFLD_AutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.EFLD_ForeignKey) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "DCURPOSBALANCE"
                ' In each object field, LinkQuery names a column of the linked object with a <?>
                ' placeholder, LinkProperty.Name repeats that column and LinkProperty.Value names
                ' a field of this record. Here DCURPOSBALANCE's IDDRPOSITION pairs with this
                ' record's ID, flagged no-delete and on-demand query; it matches the first
                ' SAFDependency row.
                .FType = SAFDataType.SAFObject
                .LinkObject = "DCURPOSBALANCE"
                .LinkAttributes = LinkAttributeEnum.SAFD_LINK_NODELETE Or LinkAttributeEnum.SAFD_LINK_ONDEMAND_QUERY
                .LinkQuery = "IDDRPOSITION=<?>"
                With .LinkProperty
                    .Name = "IDDRPOSITION"
                    .Value = "ID"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "DRPOSITIONCAT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "DRPOSITIONCAT"
                ' The other direction: this record's IDDRPOSITIONCAT pairs with the category's ID,
                ' with all fields linked.
                .LinkAttributes = LinkAttributeEnum.SAFD_LINK_ALLFIELD
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRPOSITIONCAT"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "GRUNIT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRUNIT"
                .LinkAttributes = LinkAttributeEnum.SAFD_LINK_ALLFIELD
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRUNIT"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "WEIGHTUNIT"
                .FType = SAFDataType.SAFObject
                ' Same GRUNIT object as the GRUNIT field but reached through IDWEIGHTUNIT, so the
                ' two can point at different rows.
                .LinkObject = "GRUNIT"
                .LinkAttributes = LinkAttributeEnum.SAFD_LINK_ALLFIELD
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWEIGHTUNIT"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "DRSTORE"
                .FType = SAFDataType.SAFObject
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.SAFD_LINK_ALLFIELD
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With
            End With
            .Add(newField)
        End With
        ' Base query covers the whole DRPOSITION table; Order, Filter and Query set through this
        ' wrapper go to the inner object.
        mData.Query = "SELECT * FROM DRPOSITION"
    End Sub

    Private ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            ' Fixed name; AggregateRecords also uses it as the table name in its lookup query and
            ' as the object type in its log entry.
            Return "DRPosition"
        End Get
    End Property

    ''' <summary>
    ''' From here the record operations forward straight to the inner object; Update is the only one
    ''' of them that adds work of its own.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function

    ''' <summary>
    ''' A blank or DBNull DXCode is generated by GetDXCode, and a filled one is overwritten with
    ''' Code only when the GDocument option UpdateRegisterXML is true. TS is then set to now and
    ''' SYS_FLAGS loses bit 256. The inner Update runs only if CheckUniqueFields returns an empty
    ''' string.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        Else
            If CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If
        mData.Field("TS") = Now
        ' x And (x Xor 256) clears bit 256 and keeps every other bit: for 300, 300 Xor 256 = 44
        ' and 300 And 44 = 44; for 44, 44 Xor 256 = 300 and 44 And 300 = 44.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)

        Dim strResult As String
        strResult = SAFServFunctions.CheckUniqueFields(mData)
        ' On a clash the pending edit is cancelled, force-update is switched off and False is
        ' returned without calling the inner Update.
        If strResult <> "" Then
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.EOBJ_IsForceUpdate) = False
            ' The message goes on the inner object, and on mErrorDescription, which this
            ' wrapper's own SAFErrorDescription getter returns.
            mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription) = strResult
            mErrorDescription = strResult
            Return False
        End If
        Return mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SafFindDirectionForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The default rows value of -1 is passed on unchanged, as are start, fields and
    ''' includeBookmarks.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter reads the inner object directly. The setter passes object values straight
    ''' through. For strings and value types a name such as "DRSTORE.NAME" is split at its first
    ''' dot: deep field access is enabled, the object in field DRSTORE is fetched and its NAME is
    ''' set. For "A.B.C" only the first dot splits, so "B.C" goes to the object in A.
    ''' </summary>
    Private Property ISAFObject_Field(pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(value As Object)
            ' IsReference is True for strings too, so strings are excluded here to reach the
            ' dotted-name path; Nothing is passed straight through, since IsReference returns True
            ' for it.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' The flag stays set after the assignment; nothing here resets it.
                    mData.Attributes(ISAFObjectAttributeEnum.SAFAllowDeepFieldAccess) = True
                    Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim par As ISAFObject
                    ' The part before the dot must name a field holding an ISAFObject.
                    par = CType(mData.Field(Left(pIndex, pos - 1)), ISAFObject)
                    par.Field(Mid(pIndex, pos + 1)) = value
                Else
                    mData.Field(pIndex) = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter, Query, BOF, EOF, Bookmark and Tag live only on the inner object.
    ''' </summary>
    Private Property ISAFObject_Order As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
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

    Private Property ISAFObject_Bookmark As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' The getter answers six attributes itself and forwards the rest. The setter forwards every
    ''' attribute, so setting SAFErrorDescription from outside changes the inner object but not what
    ''' the getter returns.
    ''' </summary>
    Private Property ISAFObject_Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim pars As ISAFParams
            Select Case index
                ' A new params set is built on each read: ID as clustered and primary, unique
                ' indexes on DXCODE and CODE, and a plain index on IDDRPOSITIONCAT, with each
                ' named index listing its column under Field_1.
                Case ISAFObjectAttributeEnum.SAFIndexDescription
                    pars = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(pars, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(pars, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(pars, "U_DRPosition_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(pars, "U_DRPosition_DXCODE", "Field_1") = "DXCODE"
                    SAFServFunctions.ParamsValue(pars, "U_DRPosition_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(pars, "U_DRPosition_CODE", "Field_1") = "CODE"
                    SAFServFunctions.ParamsValue(pars, "I_DRPosition_IDDRPOSITIONCAT", "Field_1") = "IDDRPOSITIONCAT"
                    Return pars
                Case ISAFObjectAttributeEnum.SAFDependency
                    ' Dim members(2, 2) gives a 3 by 3 array, indices 0 to 2. Each row holds a
                    ' dependent object name, a column of it and a Boolean flag; DOPositionRow
                    ' appears twice, once with IDINPOSITION and once with IDOUTPOSITION.
                    Dim members(2, 2) As Object
                    members(0, 0) = "DCurPosBalance"
                    members(0, 1) = "IDDRPOSITION"
                    members(0, 2) = False
                    members(1, 0) = "DOPositionRow"
                    members(1, 1) = "IDINPOSITION"
                    members(1, 2) = True
                    members(2, 0) = "DOPositionRow"
                    members(2, 1) = "IDOUTPOSITION"
                    members(2, 2) = True
                    Return members
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' Logging and linkability are reported as False and the record colour as a fixed
                ' number, whatever the inner object holds.
                Case ISAFObjectAttributeEnum.EOBJ_IsLog
                    Return False
                Case ISAFObjectAttributeEnum.EREC_IsLinkable
                    Return False
                Case ISAFObjectAttributeEnum.EOBJ_RECORD_COLOR
                    Return 3079
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            mData.Attributes(index) = value
        End Set
    End Property

    Private Property ISAFObject_Tag As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Only the first assignment creates the inner object; later ones change mSAFConnect alone, and
    ''' mData keeps the connection and fields it got first.
    ''' </summary>
    Private Property ISAFObject_SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object refers back to this wrapper and gets its connection before
                ' InitFields adds fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored here only and not passed to the inner object.
    ''' </summary>
    Private Property ISAFObject_Parent As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(value As ISAFObject)
            mParent = value
        End Set
    End Property

#End Region

End Class
