' Exposes a COM-visible DOPosition business object that implements ISAFObject by wrapping an inner
' ISAFObject supplied by the connection and forwarding nearly every member to it. SAFConnect must
' be set first: that setter creates the inner object once, points its parent back here, and
' defines the field schema and base query, and every other member depends on mData existing.
' Execute sends the name "AfterUpdate" to a local handler that fills an empty SourceDocNo by
' incrementing the previous row's number, and passes every other name to the inner object. Field
' writes with a dotted path are routed into the linked object, and a few attributes such as index
' description, dependency and error text are answered here rather than by the inner object.
Option Compare Text
Option Strict On

Imports System.Runtime.InteropServices

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions


''' <summary>
''' With ClassInterface None and ISAFObject as the default interface, COM clients reach the object
''' only through ISAFObject members, created by the ProgId string shown.
''' </summary>
<ProgId("DOPosition_NET.DOPosition")> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
Public Class DOPosition
	Implements ISAFObject

	''' <summary>
	''' Connection handed in through the SAFConnect setter; it supplies the inner object, new
	''' parameter sets and ad hoc queries used by AfterUpdate.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner object that does the real data work; it stays Nothing until SAFConnect is first set,
	''' so calling other members before then fails.
	''' </summary>
	Private mData As ISAFObject

	''' <summary>
	''' Only stored and returned by the Parent property; nothing else in this class reads it.
	''' </summary>
	Private mParent As ISAFObject
	
	''' <summary>
	''' Filled by IsValid when the inner object reports invalid data, and returned through
	''' Attributes(SAFErrorDescription).
	''' </summary>
	Private mErrorDescription As String = ""

	''' <summary>
	''' Gives a document whose SourceDocNo is blank the next number after the row with the closest
	''' lower ID, then saves it; a document that already has a number is left untouched. It always
	''' returns Nothing.
	''' </summary>
	Public Function AfterUpdate(ByRef pParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object
		' {begin_user_code AfterUpdate}
		On Error Resume Next
		Dim sourceDocBase As String = ""
		Dim sourceDocNum As Integer
		Dim osrcDocObj As ISAFObject
		Dim oprevDocObj As ISAFObject
		osrcDocObj = CType(SAFServFunctions.ParamsValue(pParams, "DocObj"), ISAFObject)
		' Normal error handling is restored, so failures in the lookup, query or update below
		' reach the caller.
		On Error GoTo 0
		If osrcDocObj Is Nothing Then
			' Loads the record by the "ID" parameter, defaulting to "1"; Val keeps only the
			' leading number, so a value of "12abc" yields the filter "ID=12".
			osrcDocObj = mSAFConnect.Parent.InitObject(Me.SAFType, _
			                                                             "", _
			                                                             "ID=" & CStr(Val(CStr(SAFServFunctions.ParamsValue(pParams, "ID", "1")))), _
			                                                             "", _
			                                                             SAFRecordSetType.DEFAULT)
		End If
		' Both a database null and an empty string count as blank; only blank numbers are
		' generated.
		If IsDBNull(osrcDocObj.Field("SourceDocNo")) OrElse (CStr(osrcDocObj.Field("SourceDocNo")) = "") Then
			' Picks the single row with the largest ID below the current one, which serves as the
			' previous document for numbering.
			oprevDocObj = mSAFConnect.Parent.InitObject("SELECT TOP 1 ID, SourceDocNo FROM DOPosition WHERE ID<" & CStr(Val(CStr(osrcDocObj.Field("ID")))) & " ORDER BY ID DESC", _
			  "", _
			  "", _
			  "", _
			  SAFRecordSetType.DYNASET)
			' With no earlier row, or one whose number is blank, base and number keep their
			' defaults, so the new SourceDocNo becomes "1".
			If Not oprevDocObj.EOF Then
				If (CStr(oprevDocObj.Field("SourceDocNo")) <> "") Then
					Dim docNo As String = CStr(oprevDocObj.Field("SourceDocNo"))
					Dim digitCount As Integer = 0
					' Walks back from the end of the string while characters are digits, so
					' "INV12" gives a count of 2 and "INV" gives 0.
					Do While digitCount < Len(docNo) AndAlso Char.IsDigit(docNo, Len(docNo) - 1 - digitCount)
						digitCount += 1
					Loop
					sourceDocNum = CInt(Val(Right(docNo, digitCount)))
					' The base is the text before the trailing digits, padded with zeros so the new
					' number keeps their width. For "PO-0042" it is "PO-00" and the new number is
					' "PO-0043"; "PO-0099" gives "PO-0100". A number without trailing digits is kept
					' whole, so "PO-A" gives "PO-A1".
					sourceDocBase = Left(docNo, Len(docNo) - digitCount) & StrDup(Math.Max(digitCount - Len(CStr(sourceDocNum + 1)), 0), "0")
				End If
			End If
			' The previous row is released before the current record is written.
			oprevDocObj = Nothing
			' The saved value is the base followed by the incremented number, so the padding zeros
			' computed above keep the original digit width.
			osrcDocObj.Field("SourceDocNo") = sourceDocBase & CStr(sourceDocNum + 1)
			osrcDocObj.Update()
		End If
		osrcDocObj = Nothing
		Return Nothing
		' {end_user_code AfterUpdate}


	End Function

	#Region "ISAFObject implementation"

	''' <summary>
	''' Dispatches a named command; only "AfterUpdate" is handled here. When no params are given, a
	''' new set is created and, because params is ByRef, handed back to the caller. A nonzero pID is
	''' stored as "ID"; the default is 0, so no ID is added.
	''' </summary>
	Private Function Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If pID <> 0 Then
				SAFServFunctions.ParamsValue(params, "ID", "1") = pID
			End If
		End If
		Select Case name
			Case "AfterUpdate"
				Return AfterUpdate(params)
			Case Else
				Return mData.Execute(name, params)
		End Select
	End Function

	''' <summary>
	''' Defines the schema once, right after the inner object is created: the key ID, system flags
	''' and timestamp, text and date columns, three required foreign keys, and four linked-object
	''' fields. It finishes by setting the base query over the DOPOSITION table.
	''' </summary>
	Private Sub InitFields()
		Dim pField As ISAFField
		With mData.Fields
			.Clear()
			pField = .newField
			With pField
				.Name = "ID"
				.FType = SAFDataType.SAFInteger
				.Attributes(ISAFFieldAttributeEnum.SAFKeyField) = True
				.Attributes(ISAFFieldAttributeEnum.SAFMandatoryField) = True
				.IndexType = IndexTypeEnum.SafIndexPrimaryKey
			End With
			.Add(pField)
			pField = .newField
			With pField
				.Name = "SYS_FLAGS"
				.FType = SAFDataType.SAFFlags
				.Attributes(ISAFFieldAttributeEnum.SAFMandatoryField) = True
			End With
			.Add(pField)
			pField = .newField
			With pField
				.Name = "TS"
				.FType = SAFDataType.SAFDateTime
				.Attributes(ISAFFieldAttributeEnum.SAFUpdatedField) = True
			End With
			.Add(pField)
			pField = .newField
			With pField
				.Name = "SOURCEDOCNO"
				.FType = SAFDataType.SAFString
				.Size = 127
				.Attributes(ISAFFieldAttributeEnum.SAFAllowZeroLengthField) = True
				.Attributes(ISAFFieldAttributeEnum.SAFUpdatedField) = True
			End With
			.Add(pField)
			pField = .newField
			With pField
				.Name = "OPERATIONTYPE"
				.FType = SAFDataType.SAFString
				.Size = 127
				.Attributes(ISAFFieldAttributeEnum.SAFAllowZeroLengthField) = True
				.Attributes(ISAFFieldAttributeEnum.SAFUpdatedField) = True
			End With
			.Add(pField)
			pField = .newField
			With pField
				.Name = "EXTID"
				.FType = SAFDataType.SAFString
				.Size = 127
				.Attributes(ISAFFieldAttributeEnum.SAFAllowZeroLengthField) = True
				.Attributes(ISAFFieldAttributeEnum.SAFUpdatedField) = True
			End With
			.Add(pField)
			pField = .newField
			With pField
				.Name = "EXPLANATION"
				.FType = SAFDataType.SAFMemo
				.Attributes(ISAFFieldAttributeEnum.SAFUpdatedField) = True
			End With
			.Add(pField)
			pField = .newField
			With pField
				.Name = "DOCDATE"
				.FType = SAFDataType.SAFDateTime
				.Attributes(ISAFFieldAttributeEnum.SAFUpdatedField) = True
			End With
			.Add(pField)
			pField = .newField
			With pField
				.Name = "IDGDOCUMENT"
				.FType = SAFDataType.SAFInteger
				.Attributes(ISAFFieldAttributeEnum.SAFMandatoryField) = True
				.Attributes(ISAFFieldAttributeEnum.SAFRequiredField) = True
				.IndexType = IndexTypeEnum.SafIndexSingleField
			End With
			.Add(pField)
			pField = .newField
			With pField
				.Name = "IDSAFUSER"
				.FType = SAFDataType.SAFInteger
				.Attributes(ISAFFieldAttributeEnum.SAFMandatoryField) = True
				.Attributes(ISAFFieldAttributeEnum.SAFRequiredField) = True
			End With
			.Add(pField)
			pField = .newField
			With pField
				.Name = "IDWORKER"
				.FType = SAFDataType.SAFInteger
				.Attributes(ISAFFieldAttributeEnum.SAFMandatoryField) = True
				.Attributes(ISAFFieldAttributeEnum.SAFRequiredField) = True
			End With
			.Add(pField)
			pField = .newField
			With pField
				.Name = "DOPOSITIONROW"
				.FType = SAFDataType.SAFObject
				.LinkObject = "DOPOSITIONROW"
				' Child rows are a composition loaded with the parent query and matched by
				' IDDOPOSITION equal to this row's ID; they are kept out of field listings.
				.LinkAttributes = LinkAttributeEnum.SAFLinkComposition Or LinkAttributeEnum.SAFAttachToParentQuery Or LinkAttributeEnum.SAFDontListField
				.LinkQuery = "IDDOPOSITION=<?>"
				With .LinkProperty
					.Name = "IDDOPOSITION"
					.Value = "ID"
				End With
			End With
			.Add(pField)
			pField = .newField
			With pField
				' Each of the next three links resolves a single record whose ID equals the named
				' foreign key column on this row.
				.Name = "GDOCUMENT"
				.FType = SAFDataType.SAFObject
				.LinkObject = "GDOCUMENT"
				.LinkAttributes = LinkAttributeEnum.SAFSingleRecord
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDGDOCUMENT"
				End With
			End With
			.Add(pField)
			pField = .newField
			With pField
				.Name = "SAFUSER"
				.FType = SAFDataType.SAFObject
				.LinkObject = "SAFUSER"
				.LinkAttributes = LinkAttributeEnum.SAFSingleRecord
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDSAFUSER"
				End With
			End With
			.Add(pField)
			pField = .newField
			With pField
				.Name = "WORKER"
				.FType = SAFDataType.SAFObject
				.LinkObject = "EREMPLOYEE"
				.LinkAttributes = LinkAttributeEnum.SAFSingleRecord
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDWORKER"
				End With
			End With
			.Add(pField)
		End With
		mData.Query = "SELECT * FROM DOPOSITION"
	End Sub


	''' <summary>
	''' The type name also serves as the object type that AfterUpdate passes to InitObject when it
	''' loads a record by ID.
	''' </summary>
	Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
		Get
			SAFType = "DOPosition"
		End Get
	End Property


	Private Function Init() As Boolean Implements ISAFObject.Init
		Init = mData.Init
	End Function

	Private Function AddNew() As Boolean Implements ISAFObject.AddNew
		AddNew = mData.AddNew
	End Function

	Private Function Update() As Boolean Implements ISAFObject.Update
		Update = mData.Update
	End Function

	Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		CancelUpdate = mData.CancelUpdate
	End Function

	Private Function Delete() As Boolean Implements ISAFObject.Delete
		Delete = mData.Delete
	End Function

	Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		Move = mData.Move(off, start)
	End Function

	Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
		FirstRec = mData.FirstRec
	End Function

	Private Function LastRec() As Boolean Implements ISAFObject.LastRec
		LastRec = mData.LastRec
	End Function

	Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
		PrevRec = mData.PrevRec
	End Function

	Private Function NextRec() As Boolean Implements ISAFObject.NextRec
		NextRec = mData.NextRec
	End Function

	Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
		Get
			Count = mData.Count
		End Get
	End Property

	Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SafFindDirectionForward) As Boolean Implements ISAFObject.Find
		Find = mData.Find(vFind, direction)
	End Function

	Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		ChangeStructure = mData.ChangeStructure(newFields)
	End Function

	Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			LinkProperty = mData.LinkProperty
		End Get
	End Property


	Private Function GetRows(Optional ByVal rows As Integer = - 1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			Fields = mData.Fields
		End Get
	End Property


	''' <summary>
	''' Reads pass the whole index, dotted or not, straight to the inner object. Only writes split a
	''' dotted path.
	''' </summary>
	Private Property Item(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			Item = mData.Field(pIndex)
		End Get
		
		Set(ByVal Value As Object)
			' Strings are reference types too, so they are excluded here so that string values can
			' still take the dotted-path branch below.
			If (IsReference(Value) AndAlso Not TypeOf Value Is String) Then
				mData.Field(pIndex) = Value
			Else
				' For "WORKER.Name", nPos is 7, the linked object comes from field "WORKER", and
				' "Name" is set on it. Only the first dot splits, so "A.B.C" sets "B.C" on A. Deep
				' field access is switched on before the linked field is read.
				If InStr(1, pIndex, ".") > 0 Then
					mData.Attributes(ISAFObjectAttributeEnum.SAFAllowDeepFieldAccess) = True
					Dim nPos As Integer = InStr(1, pIndex, ".")
					Dim pobj As ISAFObject = CType(mData.Field(Left(pIndex, nPos - 1)), ISAFObject)
					pobj.Field(Mid(pIndex, nPos + 1)) = Value
				Else
					mData.Field(pIndex) = Value
				End If
			End If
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

	Private Property Filter() As String Implements ISAFObject.Filter
		Get
			Filter = mData.Filter
		End Get
		
		Set(ByVal Value As String)
			mData.Filter = Value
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
	''' When the inner object reports invalid, its error text is captured for later retrieval
	''' through Attributes and False is returned; otherwise the result is True.
	''' </summary>
	Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			Dim b As Boolean = mData.IsValid
			If Not b Then
				mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription))
				Return False
			End If
			If mData.EOF Then
				Return True
			End If
			Return b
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
	''' Several attributes are answered here without asking the inner object, but the setter
	''' forwards every index to it, so setting one of those attributes does not change what this
	''' getter returns.
	''' </summary>
	Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Select Case index
				Case ISAFObjectAttributeEnum.SAFIndexDescription
					' Describes a clustered primary index on ID and a secondary index named
					' I_DOPosition_IDGDOCUMENT over IDGDOCUMENT.
					Dim pParams As ISAFParams = mSAFConnect.Parent.newISAFParams
					SAFServFunctions.ParamsValue(pParams, "Clustered") = "ID"
					SAFServFunctions.ParamsValue(pParams, "Primary") = "ID"
					SAFServFunctions.ParamsValue(pParams, "I_DOPosition_IDGDOCUMENT", "Field_1") = "IDGDOCUMENT"
					Attributes = pParams
				Case ISAFObjectAttributeEnum.SAFDependency
					' One row with three columns: the dependent object type, its field that refers
					' back to this ID, and a False flag.
					Dim a(0, 2) As Object
					a(0, 0) = "DOPositionRow"
					a(0, 1) = "IDDOPOSITION"
					a(0, 2) = False
					Attributes = a
				Case ISAFObjectAttributeEnum.SAFErrorDescription
					Attributes = mErrorDescription
				Case ISAFObjectAttributeEnum.SAFReadOnly
					Attributes = False
				Case ISAFObjectAttributeEnum.SAFObjectUpdatingEvent
					Attributes = False
				Case ISAFObjectAttributeEnum.SAFPreferredQuery
					Attributes = 3066
				Case Else
					Attributes = mData.Attributes(index)
			End Select
		End Get
		
		Set(ByVal Value As Object)
			mData.Attributes(index) = Value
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

	''' <summary>
	''' Setting this property is the required first step. Only the first call creates and configures
	''' the inner object; later calls replace just the stored connection, while the inner object
	''' keeps the connection it was given at creation.
	''' </summary>
	Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			SAFConnect = mSAFConnect
		End Get
		
		Set(ByVal Value As ISAFConnect)
			mSAFConnect = Value
			If (mData Is Nothing) Then
				mData = mSAFConnect.GetISAFObjectImpl()
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				Call InitFields()
			End If
		End Set
	End Property

	Private Property Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			Parent = mParent
		End Get
	
		Set (BYVal Value As ISAFObject)
			mParent = Value
		
		End Set
	End Property
	#End Region

End Class
