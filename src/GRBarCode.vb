' Acts as a COM-visible barcode business object that wraps an inner ISAFObject (mData) obtained
' from the connection and forwards most members to it. Assigning SAFConnect must come first,
' because it creates the inner object, sets its Parent to this wrapper and builds the field list
' and query that every other member relies on. On top of the delegation, the wrapper adds several
' behaviours: it defaults ContentQuantity on new rows, checks Code, fills DXCode and checks
' uniqueness before saving, and runs an "AggregateRecords" command with optional audit logging. It
' also answers index, linked-object and error-text attributes itself. mErrorDescription carries
' the latest failure text from IsValid and Update to the Attributes getter.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

<ProgId("GRBarCode_NET.GRBarCode"), _
 ClassInterface(ClassInterfaceType.None), _
 ComVisible(True), _
 ComDefaultInterface(GetType(ISAFObject))> _
Public Class GRBarCode
	Implements ISAFObject

	''' <summary>
	''' Assigned through the SAFConnect setter and used for translations, user options, audit
	''' checks, logging and creating parameter sets.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Created once, on the first SAFConnect assignment; every ISAFObject member dereferences it,
	''' so none may run before a connection is set.
	''' </summary>
	Private mData As ISAFObject
	Private mParent As ISAFObject

	''' <summary>
	''' Holds the message from the most recent failed check, which the Attributes getter returns for
	''' saErrorDescription.
	''' </summary>
	Private mErrorDescription As String = ""

	Private Sub OnAddNew()
		' Runs after every AddNew call, even when the inner AddNew reported failure.
		mData.Field("ContentQuantity") = 1
	End Sub

	''' <summary>
	''' The inner object's own check runs first, and its message is copied so the Attributes getter
	''' can report it as saErrorDescription.
	''' </summary>
	Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			If Not mData.IsValid Then
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription)
				Return False
			End If

			' With no current record there is nothing to check, so the object counts as valid.
			If mData.EOF Then Return True
			' A null or empty Code fails; the message joins the translated field label with the
			' translated error text, using the current language and falling back to the default.
			If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
				mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault)
				Return False
			End If

			Return True
		End Get
	End Property

	Private Function AggregateRecords(ByRef params As ISAFParams)
		Dim AggRes As Boolean = True
		Dim Param As ISAFParams
		Dim sourceID As Integer
		' Each "ID" entry in params names one source record; a zero ID is skipped, and a failing
		' source marks the result False without stopping the remaining sources.
		For Each Param In ParamsObject(params, "ID")
			sourceID = ParamsValue(Param, "")
			If sourceID <> 0 Then
				If Not AggrRec(mData, sourceID, params) Then
					AggRes = False
				End If
			End If
		Next
		If AggRes Then
			' Only when every source succeeded and the REGISTER audit level for this type is full
			' is the target's Code read and an update log entry written.
			If mSAFConnect.GetAudit(0, "REGISTER", Me.SAFType, 0, SAFAuditEnum.SAFAuditFull) = SAFAuditEnum.SAFAuditFull Then
				' TargetID passes through CInt before being concatenated into the SQL text, so
				' only an integer reaches the query, and a non-numeric value throws here.
				Dim target As ISAFObject = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.SAFType & " WHERE ID=" & CStr(CInt(ParamsValue(params, "TargetID"))), "", "", "", SAFRecordSetType.saReadOnly)
				' A missing target skips the log entry but the function still reports success.
				If Not target.EOF Then
					mSAFConnect.WriteLog(LogActionEnum.saLogUpdate, Me.SAFType, CType(ParamsValue(params, "TargetID"), Integer), Me.SAFType & " Aggregated/Updated", CType(target.Field("code"), String), 0)
				End If
			End If
			Return True
		Else
			Return False
		End If
	End Function

	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		' params is ByRef, so a set created here is handed back to the caller; pID is stored as an
		' "ID" entry, the same group that AggregateRecords loops over.
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
		End If
		' Option Compare Text makes this match case-insensitive, so "aggregaterecords" is also
		' routed to AggregateRecords.
		Select Case name
			Case "AggregateRecords"
				Return AggregateRecords(params)
			Case Else
				' Any other command goes to the inner object with pID 0, because any ID has
				' already been placed in params.
				Return mData.Execute(name, params, 0)
		End Select
	End Function

	Private Sub InitFields()
		Dim mFields As ISAFFields
		Dim mField As ISAFField

		mFields = mData.Fields
		' The field list is rebuilt from scratch each time; the twelve fields are added in the
		' order below.
		mFields.Clear()
		mField = mFields.newField
		With mField
			.Name = "ID"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.xETAutoIncrement) = True
			.Attributes(ISAFFieldAttributeEnum.xETHidden) = True
			.IndexType = IndexTypeEnum.SAFPrimaryIndex
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.SAFLong
			.Attributes(ISAFFieldAttributeEnum.xETHidden) = True
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "RECORD_STATE"
			.FType = SAFDataType.SAFChar
			.Size = 1
			.Attributes(ISAFFieldAttributeEnum.xETNoEditable) = True
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "TS"
			.FType = SAFDataType.SAFDateTime
			.Attributes(ISAFFieldAttributeEnum.xETHidden) = True
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "NAME"
			.FType = SAFDataType.SAFChar
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.xETMandatory) = True
			.Attributes(ISAFFieldAttributeEnum.xETNoEditable) = True
			.IndexType = IndexTypeEnum.SAFNonUniqueIndex
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "DXCODE"
			.FType = SAFDataType.SAFChar
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.xETMandatory) = True
			.Attributes(ISAFFieldAttributeEnum.xETNoEditable) = True
			.IndexType = IndexTypeEnum.SAFUniqueIndex
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "CONTENTQUANTITY"
			.FType = SAFDataType.SAFCurrency
			.Attributes(ISAFFieldAttributeEnum.xETNoEditable) = True
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "CODE"
			.FType = SAFDataType.SAFChar
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.xETMandatory) = True
			.Attributes(ISAFFieldAttributeEnum.xETNoEditable) = True
			.IndexType = IndexTypeEnum.SAFUniqueIndex
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "IDGRARTICLE"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.xETHidden) = True
			.Attributes(ISAFFieldAttributeEnum.xETReadOnly) = True
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "IDGRUNIT"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.xETHidden) = True
			.Attributes(ISAFFieldAttributeEnum.xETReadOnly) = True
		End With
		mFields.Add(mField)
		' GRARTICLE and GRUNIT are lookup links whose LinkProperty maps the linked object's ID to
		' this row's IDGRARTICLE or IDGRUNIT column.
		mField = mFields.newField
		With mField
			.Name = "GRARTICLE"
			.FType = SAFDataType.SAFObject
			.LinkObject = "GRARTICLE"
			.LinkAttributes = LinkAttributeEnum.xLALookup
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRARTICLE"
			End With
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "GRUNIT"
			.FType = SAFDataType.SAFObject
			.LinkObject = "GRUNIT"
			.LinkAttributes = LinkAttributeEnum.xLALookup
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRUNIT"
			End With
		End With
		mFields.Add(mField)
		' SAFType ("GRBarCode") names the same table in the SQL built by AggregateRecords.
		mData.Query = "SELECT * FROM GRBARCODE"
	End Sub

	Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
		Get
			Return "GRBarCode"
		End Get
	End Property

	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		Return mData.Init
	End Function

	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		Dim mOK As Boolean = mData.AddNew
		OnAddNew()
		Return mOK
	End Function

	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		' An empty DXCode is generated by GetDXCode; a filled one is replaced by Code only when
		' the GDocument/UpdateRegisterXML user option is on.
		If IsDBNull(mData.field("DXCode")) OrElse CStr(mData.field("DXCode")) = "" Then
			mData.field("DXCode") = GetDXCode(mData, "")
		Else
			If CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
				mData.field("DXCode") = mData.Field("Code")
			End If
		End If

		mData.Field("TS") = Now()
		' Clears bit &H100 and keeps the rest: 261 (&H105) Xor &H100 = 5, and 261 And 5 = 5; for 5
		' the Xor gives 261 and 5 And 261 stays 5.
		mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor &H100)

		' A non-empty result means a unique field clashes. The pending edit is then cancelled and
		' the message is stored on both the inner object and the wrapper. The method returns False
		' without saving.
		Dim mErrMsg As String = CheckUniqueFields(mData)
		If mErrMsg <> "" Then
			ISAFObject_CancelUpdate()
			mData.Attributes(ISAFObjectAttributeEnum.saBufferUpdate) = False
			mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription) = mErrMsg
			mErrorDescription = mErrMsg
			Return False
		End If
		Return mData.Update
	End Function

	Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		Return mData.CancelUpdate
	End Function

	Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
		Return mData.Delete
	End Function

	''' <summary>
	''' The navigation, count, requery, find, structure and row-fetch members below pass straight
	''' through to mData.
	''' </summary>
	Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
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

	Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
		Get
			Return mData.Count
		End Get
	End Property

	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Return mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saFindFirst) As Boolean Implements ISAFObject.Find
		Return mData.Find(vFind, direction)
	End Function

	Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		Return mData.ChangeStructure(newFields)
	End Function

	Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			Return mData.LinkProperty
		End Get
	End Property

	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		Return mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			Return mData.Fields
		End Get
	End Property

	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			Return mData.Field(pIndex)
		End Get
		Set(ByVal value As Object)
			' Object references other than strings are assigned directly, so a dotted name with an
			' object value is not split.
			If IsReference(value) AndAlso Not TypeOf (value) Is String Then
				mData.Field(pIndex) = value
			ElseIf InStr(1, pIndex, ".", vbBinaryCompare) > 0 Then
				mData.Attributes(ISAFObjectAttributeEnum.saQueryUpdate) = True
				Dim ipos As Integer = InStr(1, pIndex, ".", vbBinaryCompare)
				Dim ofield As ISAFObject = mData.Field(Left(pIndex, ipos - 1))
				ofield.Field(Mid(pIndex, ipos + 1)) = value
			Else
				mData.Field(pIndex) = value
			End If
		End Set
	End Property

	Private Property ISAFObject_Order() As String Implements ISAFObject.Order
		Get
			Return mData.Order
		End Get
		Set(ByVal value As String)
			mData.Order = value
		End Set
	End Property

	Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
		Get
			Return mData.Filter
		End Get
		Set(ByVal value As String)
			mData.Filter = value
		End Set
	End Property

	Private Property ISAFObject_Query() As String Implements ISAFObject.Query
		Get
			Return mData.Query
		End Get
		Set(ByVal value As String)
			mData.Query = value
		End Set
	End Property

	Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
		Get
			Return mData.BOF
		End Get
	End Property

	Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
		Get
			Return mData.EOF
		End Get
	End Property

	Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			Return mData.Bookmark
		End Get
		Set(ByVal value As Object)
			mData.Bookmark = value
		End Set
	End Property

	Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			' These cases are answered by the wrapper; any other index is read from mData.
			Select Case index
				Case ISAFObjectAttributeEnum.saIndexes
					' The index layout mirrors the IndexType settings in InitFields, and the table
					' is clustered on IDGRArticle.
					Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
					ParamsValue(params, "Clustered") = "IDGRArticle"
					ParamsValue(params, "Primary") = "ID"
					ParamsValue(params, "I_GRBarCode_NAME", "Field_1") = "NAME"
					ParamsValue(params, "U_GRBarCode_DXCODE", "Unique") = True
					ParamsValue(params, "U_GRBarCode_DXCODE", "Field_1") = "DXCODE"
					ParamsValue(params, "U_GRBarCode_CODE", "Unique") = True
					ParamsValue(params, "U_GRBarCode_CODE", "Field_1") = "CODE"
					Return params
				Case ISAFObjectAttributeEnum.saLinkedBOs
					' Upper bounds are inclusive, so this is 8 rows of 3 columns: linked object
					' type, its IDGRBARCODE foreign key column, and True.
					Dim mObjects(7, 2)
					mObjects(0, 0) = "GDDraftRow"
					mObjects(0, 1) = "IDGRBARCODE"
					mObjects(0, 2) = True
					mObjects(1, 0) = "GUDocumentRow"
					mObjects(1, 1) = "IDGRBARCODE"
					mObjects(1, 2) = True
					mObjects(2, 0) = "PDInvoiceRow"
					mObjects(2, 1) = "IDGRBARCODE"
					mObjects(2, 2) = True
					mObjects(3, 0) = "PDOrderRow"
					mObjects(3, 1) = "IDGRBARCODE"
					mObjects(3, 2) = True
					mObjects(4, 0) = "SDInvoiceRow"
					mObjects(4, 1) = "IDGRBARCODE"
					mObjects(4, 2) = True
					mObjects(5, 0) = "SDOrderRow"
					mObjects(5, 1) = "IDGRBARCODE"
					mObjects(5, 2) = True
					mObjects(6, 0) = "SDSupplyRow"
					mObjects(6, 1) = "IDGRBARCODE"
					mObjects(6, 2) = True
					mObjects(7, 0) = "DDStoreDRow"
					mObjects(7, 1) = "IDGRBARCODE"
					mObjects(7, 2) = True
					Return mObjects
				Case ISAFObjectAttributeEnum.saErrorDescription
					Return mErrorDescription
				Case ISAFObjectAttributeEnum.saDoBeginTrans
					Return False
				Case ISAFObjectAttributeEnum.saIsTemplate
					Return False
				Case ISAFObjectAttributeEnum.saObjectClass
					Return 3016
				Case Else
					Return mData.Attributes(index)
			End Select
		End Get
		Set(ByVal value As Object)
			' Every set goes to mData, so setting saErrorDescription here changes the inner
			' object's value, not the one this getter returns.
			mData.Attributes(index) = value
		End Set
	End Property

	Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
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
			' Only the first assignment creates and initialises mData; later assignments replace
			' mSAFConnect but leave the inner object with the connection it was first given.
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property

	Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			Return mParent
		End Get
		Set(ByVal value As ISAFObject)
			' The value is only stored; mData's own Parent stays this wrapper.
			mParent = value
		End Set
	End Property
End Class
