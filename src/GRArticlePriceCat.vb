' Provides a COM-visible business object for the GRARTICLEPRICECAT table by wrapping a generic
' ISAFObject implementation that it obtains from the connection. Almost every member forwards to
' that inner object. The class adds its own field schema, the validity check on Code, the index
' and linked-object metadata, and extra steps when saving. Setting SAFConnect is the step that
' creates the inner object and builds its fields, so it must come before any member that touches
' mData. Option Compare Text makes the string comparisons below case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterface None together with ComDefaultInterface means COM clients see only ISAFObject;
''' every member below is Private and can be reached only through that interface.
''' </summary>
<ProgId("GRArticlePriceCat_NET.GRArticlePriceCat")>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(ISAFObject))>
Public Class GRArticlePriceCat
	Implements ISAFObject

	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' The inner implementation holds the fields, records, cursor and persistence; it is created
	''' once, in the SAFConnect setter.
	''' </summary>
	Private mData As ISAFObject
	Private mParent As ISAFObject
	''' <summary>
	''' The Attributes getter returns this value for saErrorDescription instead of the inner
	''' object's.
	''' </summary>
	Private mErrorDescription As String = ""

#Region " Mandatory ISAFObject properties and methods implementation "

	' ----------------------------------------------------------
	Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
		' ----------------------------------------------------------
		Get
			' The inner object's own validity is checked first, and its error text is copied so
			' that callers reading saErrorDescription see it.
			If Not (mData.IsValid) Then
				mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription))
				Return False
			End If

			' At EOF there is no current record to check, so the object counts as valid.
			If mData.EOF Then Return True

			' Null and empty Code are both rejected; the message joins the translated field label
			' and the translated must-have-a-value text with no separator.
			If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
				mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault)
				Return False
			End If

			Return True
		End Get
	End Property

	' ----------------------------------------------------------
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		' ----------------------------------------------------------
		If params Is Nothing Then
			' Params is ByRef, so the caller gets back the newly created params object.
			params = mSAFConnect.Parent.newISAFParams
			' The Integer is used as a Boolean, so an ID is stored only when pID is nonzero; with
			' pID = 0 the params stay empty.
			If pID Then ParamsValue(params, "ID", "1") = pID
		End If

		' The inner call always receives 0 as its ID, because any ID from pID has already been
		' placed in params.
		Return mData.Execute(name, params, 0)
	End Function

	' ----------------------------------------------------------
	Private Sub InitFields()
	' ----------------------------------------------------------
		Dim fld As ISAFField

		' The schema is cleared and rebuilt here; the SAFConnect setter calls this once, right
		' after the inner object is created.
		With mData.Fields
			.Clear()

			' ----- Primary Key -----
			fld = .newField()
			With fld
				.Name = "ID"
				.FType = SAFDataType.SAFInteger
				.Attributes(ISAFFieldAttributeEnum.SAF_FA_PRIMARYKEY) = True
				.Attributes(ISAFFieldAttributeEnum.SAF_FA_COMMONREADONLY) = True
				.IndexType = IndexTypeEnum.SAFPrimaryIndex
			End With
			.Add(fld)

			' ----- SYS_FLAGS -----
			fld = .newField()
			With fld
				.Name = "SYS_FLAGS"
				.FType = SAFDataType.SAFLong
				.Attributes(ISAFFieldAttributeEnum.SAF_FA_COMMONREADONLY) = True
			End With
			.Add(fld)

			' ----- RECORD_STATE -----
			fld = .newField()
			With fld
				.Name = "RECORD_STATE"
				.FType = SAFDataType.SAFChar
				.Size = 1
				.Attributes(ISAFFieldAttributeEnum.SAF_FA_DEFAULT) = True
			End With
			.Add(fld)

			' ----- TS -----
			fld = .newField()
			With fld
				.Name = "TS"
				.FType = SAFDataType.SAFDateTime
				.Attributes(ISAFFieldAttributeEnum.SAF_FA_COMMONREADONLY) = True
			End With
			.Add(fld)
			
			' ----- NAME -----
			fld = .newField()
			With fld
				.Name = "NAME"
				.FType = SAFDataType.SAFChar
				.Size = 127
				.Attributes(ISAFFieldAttributeEnum.SAF_FA_LOCALIZEDREQUEST) = True
				.Attributes(ISAFFieldAttributeEnum.SAF_FA_DEFAULT) = True
			End With
			.Add(fld)
			
			' ----- DXCODE -----
			fld = .newField()
			With fld
				.Name = "DXCODE"
				.FType = SAFDataType.SAFChar
				.Size = 127
				.Attributes(ISAFFieldAttributeEnum.SAF_FA_LOCALIZEDREQUEST) = True
				.Attributes(ISAFFieldAttributeEnum.SAF_FA_DEFAULT) = True
				' This unique index, and the one on CODE, must agree with the U_ entries returned
				' for saIndexes in Attributes.
				.IndexType = IndexTypeEnum.SAFUniqueIndex
			End With
			.Add(fld)
			
			' ----- CODE -----
			fld = .newField()
			With fld
				.Name = "CODE"
				.FType = SAFDataType.SAFChar
				.Size = 127
				.Attributes(ISAFFieldAttributeEnum.SAF_FA_LOCALIZEDREQUEST) = True
				.Attributes(ISAFFieldAttributeEnum.SAF_FA_DEFAULT) = True
				.IndexType = IndexTypeEnum.SAFUniqueIndex
			End With
			.Add(fld)

			' ----- IDGRPRICELIST -----
			fld = .newField()
			With fld
				.Name = "IDGRPRICELIST"
				.FType = SAFDataType.SAFInteger
				.Attributes(ISAFFieldAttributeEnum.SAF_FA_COMMONREADONLY) = True
				.Attributes(ISAFFieldAttributeEnum.SAF_FA_MANDATORY) = True
				' Mandatory and indexed; this column is the key that the GRPRICELIST aggregation
				' link below resolves against.
				.IndexType = IndexTypeEnum.SAFNonUniqueIndex
			End With
			.Add(fld)

			' ----- GRARTICLE -----
			fld = .newField()
			With fld
				.Name = "GRARTICLE"
				.FType = SAFDataType.SAFObject
				.LinkObject = "GRARTICLE"
				' GRARTICLE rows are composed children: their IDGRARTICLEPRICECAT column is paired
				' through LinkProperty with this record's ID.
				.LinkAttributes = LinkAttributeEnum.SAF_LA_COMPOSITION + LinkAttributeEnum.SAF_LA_SERVERPARAM
				.LinkQuery = "IDGRARTICLEPRICECAT=<?>"
				With .LinkProperty
					.Name = "IDGRARTICLEPRICECAT"
					.Value = "ID"
				End With
			End With
			.Add(fld)

			' ----- GRPRICECATREL -----
			fld = .newField()
			With fld
				.Name = "GRPRICECATREL"
				.FType = SAFDataType.SAFObject
				.LinkObject = "GRPRICECATREL"
				' This link matches the GRARTICLE one except that it also carries the SAF_LA_LOCAL
				' flag.
				.LinkAttributes = LinkAttributeEnum.SAF_LA_COMPOSITION + LinkAttributeEnum.SAF_LA_SERVERPARAM + LinkAttributeEnum.SAF_LA_LOCAL
				.LinkQuery = "IDGRARTICLEPRICECAT=<?>"
				With .LinkProperty
					.Name = "IDGRARTICLEPRICECAT"
					.Value = "ID"
				End With
			End With
			.Add(fld)

			' ----- GRPRICELIST -----
			fld = .newField()
			With fld
				.Name = "GRPRICELIST"
				.FType = SAFDataType.SAFObject
				.LinkObject = "GRPRICELIST"
				' This link points the other way: this record's IDGRPRICELIST is matched against
				' the price list's ID.
				.LinkAttributes = LinkAttributeEnum.SAF_LA_OBJECTAGGREGATION
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDGRPRICELIST"
				End With
			End With
			.Add(fld)
		End With

		mData.Query = "SELECT * FROM GRARTICLEPRICECAT"

	End Sub

	' ----------------------------------------------------------
	Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
	' ----------------------------------------------------------
		Get
			Return "GRArticlePriceCat"
		End Get
	End Property

	''' <summary>
	''' Init relies on the fields built by InitFields, so SAFConnect must already have been set.
	''' </summary>
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		Return mData.Init
	End Function

	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		Return mData.AddNew
	End Function

	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		Dim rs As String

		' An empty or null DXCode is generated by GetDXCode; the user option is consulted only
		' when DXCode already has a value, and in that case it copies Code over DXCode.
		If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
			mData.Field("DXCode") = GetDXCode(mData, "")
		ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
			mData.Field("DXCode") = mData.Field("Code")
		End If
		mData.Field("TS") = Now
		' Clears only bit 256: for 260 (256 + 4), 260 Xor 256 = 4 and 260 And 4 = 4; for 4, 4 Xor
		' 256 = 260 and 4 And 260 = 4, so the value is unchanged.
		mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)

		' CheckUniqueFields returns an empty string on success and an error message otherwise.
		rs = CheckUniqueFields(mData)
		If Not rs = "" Then
			' On a uniqueness failure the edit is cancelled, buffered updating is switched off,
			' and the message is stored both on the inner object and locally; mData.Update is
			' never reached.
			ISAFObject_CancelUpdate()
			mData.Attributes(ISAFObjectAttributeEnum.saBufferUpdate) = False
			mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription) = rs
			mErrorDescription = rs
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

	Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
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

	Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			Return mData.LinkProperty
		End Get
	End Property

	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		Return mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			Return mData.Fields
		End Get
	End Property


	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			Return mData.Field(pIndex)
		End Get
		Set(ByVal value As Object)
			' Object references other than strings are assigned by reference. Strings and plain
			' values go through Field as values.
			If IsReference(value) AndAlso Not TypeOf value Is String Then
				mData.Field(pIndex) = value
			Else
				' A dotted name such as "GRPRICELIST.NAME" is split at the first dot, and
				' everything after that dot is set on the linked object's field; for example
				' "A.B.C" sets "B.C" on field "A".
				If InStr(1, pIndex, ".") > 0 Then
					' The saQueryUpdate flag is set on this object before the linked object is
					' changed.
					mData.Attributes(ISAFObjectAttributeEnum.saQueryUpdate) = True
					Dim nPos As Integer = InStr(1, pIndex, ".")
					Dim obj As ISAFObject = mData.Field(Left(pIndex, nPos - 1))
					obj.Field(Mid(pIndex, nPos + 1)) = value
				Else
					mData.Field(pIndex) = value
				End If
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

	''' <summary>
	''' The getter overrides a few attributes with values fixed in this class and forwards the rest
	''' to the inner object.
	''' </summary>
	Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Select Case index
				Case ISAFObjectAttributeEnum.saIndexes
					' These unique indexes on DXCODE and CODE match the SAFUniqueIndex types
					' declared in InitFields, so change both places together.
					Dim ix As ISAFParams = mSAFConnect.Parent.newISAFParams
					ParamsValue(ix, "Clustered") = "ID"
					ParamsValue(ix, "Primary") = "ID"
					ParamsValue(ix, "U_GRArticlePriceCat_DXCODE", "Unique") = True
					ParamsValue(ix, "U_GRArticlePriceCat_DXCODE", "Field_1") = "DXCODE"
					ParamsValue(ix, "U_GRArticlePriceCat_CODE", "Unique") = True
					ParamsValue(ix, "U_GRArticlePriceCat_CODE", "Field_1") = "CODE"
					ParamsValue(ix, "I_GRArticlePriceCat_IDGRPRICELIST", "Field_1") = "IDGRPRICELIST"
					Return ix
				Case ISAFObjectAttributeEnum.saLinkedBOs
					' Two rows by three columns: the linked object name, its key column, and a
					' flag that is True for GRArticle and False for GRPriceCatRel.
					Dim bd(1, 2) As Object
					bd(0, 0) = "GRArticle"
					bd(0, 1) = "IDGRARTICLEPRICECAT"
					bd(0, 2) = True
					bd(1, 0) = "GRPriceCatRel"
					bd(1, 1) = "IDGRARTICLEPRICECAT"
					bd(1, 2) = False
					Return bd
				Case ISAFObjectAttributeEnum.saErrorDescription
					Return mErrorDescription
				Case ISAFObjectAttributeEnum.saDoBeginTrans
					' Reports False for saDoBeginTrans here instead of asking the inner object.
					Return False
				Case ISAFObjectAttributeEnum.saIsTemplate
					Return False
				Case ISAFObjectAttributeEnum.saObjectClass
					Return 3029
				Case Else
					Return mData.Attributes(index)
			End Select
		End Get
		Set(ByVal value As Object)
			' Every set goes straight to the inner object, so setting saErrorDescription does not
			' change the mErrorDescription value that the getter returns.
			mData.Attributes(index) = value
		End Set
	End Property

	' ----------------------------------------------------------
	Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
	' ----------------------------------------------------------
		Get
			Return mData.Tag
		End Get
		Set(ByVal value As Object)
			mData.Tag = value
		End Set
	End Property

	Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			Return mSAFConnect
		End Get
		Set(ByVal value As ISAFConnect)
			mSAFConnect = value
			' The inner object is created only on the first assignment; later assignments replace
			' mSAFConnect, but the inner object keeps the connection it was given here.
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				' The inner object's Parent is set to this wrapper.
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				' Fields are built only after the inner object has its connection.
				InitFields()
			End If
		End Set
	End Property

	Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			Return mParent
		End Get
		Set(ByVal Value As ISAFObject)
			' The value is only stored and is not passed on to the inner object.
			mParent = Value
		End Set
	End Property

#End Region

End Class
