' Wraps an inner ISAFObject, obtained from the connection, and exposes it to COM as a
' DRPositionCat record set. Nearly every member forwards straight to that inner object. The class
' adds its own checks in a few places: it requires a Code on the current record, reports index and
' dependency metadata through Attributes, and routes dotted field names to linked sub-objects. The
' SAFConnect setter creates the inner object and defines its fields and base query, so it must be
' set before any other member is used. Otherwise those members dereference a Nothing mData.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None with ISAFObject as the default interface means COM clients reach the
''' members only through ISAFObject. That is why every member can be Private.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), System.Runtime.InteropServices.ProgId("DRPositionCat_NET.DRPositionCat")> Public Class DRPositionCat : Implements ISAFObject
''' <summary>
''' Assigned by the SAFConnect setter; its Parent supplies translations and new ISAFParams objects.
''' </summary>
Private mSAFConnect As ISAFConnect
''' <summary>
''' Created once, on the first SAFConnect assignment, and then receives almost every call made on
''' this class.
''' </summary>
Private mData As ISAFObject 'Interne Verwaltung der Objektstrukturen
''' <summary>
''' Only stored and returned by the Parent property; no other member here reads it.
''' </summary>
Private mParent As ISAFObject
''' <summary>
''' Written by IsValid and returned by Attributes(SAFErrorDescription).
''' </summary>
Private mErrorDescription As String = ""

Private ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
	Get
		' The inner object's own validation runs first, and its error text is copied so that
		' Attributes can report it.
		If Not mData.IsValid Then
			mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
			Return False
		End If
		' With no current record there is nothing to check, so the object counts as valid.
		If mData.EOF Then Return True
		' OrElse keeps the string comparison from running on DBNull. The message joins the
		' translated field label and the translated error text with no separator.
		If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
			mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAF_LNG_DEFAULT, SAFLanguageEnum.SAF_LNG_USER) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAF_LNG_DEFAULT, SAFLanguageEnum.SAF_LNG_USER)
			Return False
		End If
		Return True
	End Get
End Property

''' <summary>
''' params is ByRef, so a caller passing Nothing gets back the newly created object. pID is written
''' under "ID" with sub-key "1" only when it is nonzero, and only into params created here; the
''' inner call always receives 0.
''' </summary>
Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
	If params Is Nothing Then
		params = mSAFConnect.Parent.newISAFParams()
		If pID <> 0 Then
			SAFServFunctions.ParamsValue(params, "ID", "1") = pID
		End If
	End If
	Return mData.Execute(name, params, 0)
End Function

''' <summary>
''' Clear runs first so the field list holds exactly these six fields, and Query is set once they
''' exist.
''' </summary>
Private Sub InitFields()
	Dim f As ISAFField
	With mData.Fields
		.Clear()
		f = .newField()
		With f
			.Name = "ID"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.SafAttrIsPrimaryKey) = True
			.Attributes(ISAFFieldAttributeEnum.SafAttrIsNotNew) = True
			.IndexType = IndexTypeEnum.SafIndexPrimaryKey
		End With
		.Add(f)
		f = .newField()
		With f
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.SAFFlags
			.Attributes(ISAFFieldAttributeEnum.SafAttrIsNotNew) = True
		End With
		.Add(f)
		f = .newField()
		With f
			.Name = "NAME"
			.FType = SAFDataType.SAFString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SafAttrIsUserField) = True
			.Attributes(ISAFFieldAttributeEnum.SafAttrIsInDisplay) = True
		End With
		.Add(f)
		f = .newField()
		With f
			.Name = "CODE"
			.FType = SAFDataType.SAFString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SafAttrIsUserField) = True
			.Attributes(ISAFFieldAttributeEnum.SafAttrIsInDisplay) = True
			' The unique index on CODE matches the U_DRPositionCat_CODE entry reported by
			' Attributes(SAFIndexDescription).
			.IndexType = IndexTypeEnum.SafIndexUnique
		End With
		.Add(f)
		f = .newField()
		With f
			.Name = "DRPOSITIONARTCAT"
			.FType = SAFDataType.SAFObject
			.LinkObject = "DRPOSITIONARTCAT"
			' The LinkProperty below pairs the child column IDDRPOSITIONCAT with this object's ID
			' field, which is the same column that LinkQuery filters on.
			.LinkAttributes = LinkAttributeEnum.SafLinkAttributeMemberExists Or LinkAttributeEnum.SafLinkAttributeLoadOnQuery
			.LinkQuery = "IDDRPOSITIONCAT=<?>"
			With .LinkProperty
				.Name = "IDDRPOSITIONCAT"
				.Value = "ID"
			End With
		End With
		.Add(f)
		f = .newField()
		With f
			.Name = "DRPOSITION"
			.FType = SAFDataType.SAFObject
			.LinkObject = "DRPOSITION"
			' This field differs from DRPOSITIONARTCAT only in leaving out
			' SafLinkAttributeMemberExists.
			.LinkAttributes = LinkAttributeEnum.SafLinkAttributeLoadOnQuery
			.LinkQuery = "IDDRPOSITIONCAT=<?>"
			With .LinkProperty
				.Name = "IDDRPOSITIONCAT"
				.Value = "ID"
			End With
		End With
		.Add(f)
	End With
	mData.Query = "SELECT * FROM DRPOSITIONCAT"

End Sub

Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
	Get
        Return "DRPositionCat"
	End Get
End Property

Private Function Init() As Boolean Implements ISAFObject.Init
	Return mData.Init()
End Function

Private Function AddNew() As Boolean Implements ISAFObject.AddNew
	Return mData.AddNew()
End Function

Private Function Update() As Boolean Implements ISAFObject.Update
	Return mData.Update()
End Function

Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
	Return mData.CancelUpdate()
End Function

Private Function Delete() As Boolean Implements ISAFObject.Delete
	Return mData.Delete()
End Function

'Bewegen des Datenobjektes oder des Abfragecursors des Datenobjektes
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

'LetField
Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
	Get
		Return mData.Field(pIndex)
	End Get
	Set(ByVal value As Object)
		' Objects other than strings are handed over as references. Strings and other values go
		' through the dotted-name check or let_Field.
		If IsReference(value) AndAlso Not (TypeOf value Is String) Then
			mData.Field(pIndex) = value
		ElseIf InStr(1, pIndex, ".") > 0 Then
			' Deep field access is switched on before the linked field is read as a sub-object.
			mData.let_Attributes(ISAFObjectAttributeEnum.SAFAllowDeepFieldAccess, True)
			Dim p As Integer = InStr(1, pIndex, ".")
			Dim so As ISAFObject = mData.Field(Left(pIndex, p - 1))
			so.Field(Mid(pIndex, p + 1)) = value
		Else
			mData.let_Field(pIndex, value)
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

'LetAttributes
Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
	Get
		Dim p As ISAFParams
		Select Case index
			' Reports a clustered index and a primary key on ID, plus a unique index named
			' U_DRPositionCat_CODE on the single field CODE.
			Case ISAFObjectAttributeEnum.SAFIndexDescription	'Order by Params
				p = mSAFConnect.Parent.newISAFParams()
                SAFServFunctions.ParamsValue(p, "Clustered") = "ID"
                SAFServFunctions.ParamsValue(p, "Primary") = "ID"
                SAFServFunctions.ParamsValue(p, "U_DRPositionCat_CODE", "Unique") = True
                SAFServFunctions.ParamsValue(p, "U_DRPositionCat_CODE", "Field_1") = "CODE"
				Return p
			Case ISAFObjectAttributeEnum.SAFDependency 'Linked Data Information	ObjInfo
				' Each row gives a dependent object, its column pointing at this ID, and a flag;
				' only DRPosition carries True.
				Return New Object(,) { _
				  {"DRPositionArtCat", "IDDRPOSITIONCAT", False}, _
				  {"DRPosition", "IDDRPOSITIONCAT", True}, _
				  {"DPPositionReport", "IDDRPOSITIONCAT", False} _
				}
			Case ISAFObjectAttributeEnum.SAFErrorDescription
				Return mErrorDescription
			Case ISAFObjectAttributeEnum.SafObjAttrIsAutoIncrement
				Return False	'Value wird bei Update und nicht bei AddNew geändert
			Case ISAFObjectAttributeEnum.SafObjAttrIsTreeObject
				Return False
			Case ISAFObjectAttributeEnum.SafObjAttrCaptions
				Return 3080
			Case Else
				' Any attribute not handled above falls through to the inner object.
				Return mData.Attributes(index)
		End Select
	End Get
	Set(ByVal value As Object)
		' Uses the same split as the Field setter: non-string objects go by reference, everything
		' else through let_Attributes.
		If IsReference(value) AndAlso Not (TypeOf value Is String) Then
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
		'Freier Speicherplatz
		mData.Tag = value
	End Set
End Property

'SAFConnect beim Setzen
Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
	Get
		Return mSAFConnect
	End Get
	Set(ByVal value As ISAFConnect)
		' The connection is replaced on every assignment. The inner object, however, is built only
		' on the first one, and later assignments do not reach mData.SAFConnect.
		mSAFConnect = value
		If mData Is Nothing Then
			mData = mSAFConnect.GetISAFObjectImpl()
			' Parent and SAFConnect are set on the inner object before InitFields, because
			' InitFields works through mData.Fields.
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
		mParent = value
	End Set
End Property

End Class
