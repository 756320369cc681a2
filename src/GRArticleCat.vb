' Wraps a generic data object supplied by the connection as a COM-visible business object for
' article categories, forwarding most ISAFObject calls to it and adding its own behaviour on top.
' Setting SAFConnect creates the inner object and declares the field schema, so that must happen
' before any other member is used. IsValid, Update and the Field setter add validation and
' stamping before they delegate. Execute routes "AggregateRecords" to a local routine that merges
' records and writes an audit entry, and sends every other command to the inner object. The
' Attributes getter answers index, linked-object and class questions locally. Option Compare Text
' makes all string comparisons here case-insensitive, including the Select Case on command names
' and the empty-string tests.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<ComVisible(True), ClassInterface(ClassInterfaceType.None), ProgId("GRArticleCat_NET.GRArticleCat"), ComDefaultInterface(GetType(ISAFObject))> _
Public Class GRArticleCat
    Implements ISAFObject

    ''' <summary>
    ''' Connection handed in through the SAFConnect setter; Translate, InitObject, newISAFParams,
    ''' audit and user options are all reached through it.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the records and does the real work; created once, on the
    ''' first SAFConnect assignment, and never replaced afterwards.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; the inner object's own Parent is set to
    ''' this wrapper instead.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last validation or uniqueness message; read back through the saErrorDescription attribute.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Checks run in order and the first failure wins: the inner object's own validity, then a
    ''' non-empty Code, then the duplicate-category test; each failure stores a message in
    ''' mErrorDescription.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The inner object's error text is copied locally, because the Attributes getter
            ' answers saErrorDescription from mErrorDescription and not from mData.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription)
                Return False
            End If
            ' With no current record there is nothing to check, so the object counts as valid.
            If mData.EOF Then Return True
            If IsDBNull(mData.Field("Code")) _
            OrElse CStr(mData.Field("Code")) = "" Then
                ' The message is built from two translations joined with no separator, the field
                ' caption followed by the "must have a value" text.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault) + mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault)
                Return False
            End If

            Dim data As ISAFObject
            ' Strips the last three characters of the type name, so "GRArticleCat" (12 characters)
            ' gives "GRArticle"; the query then uses tables GRArticleCatRel and GRArticleCat and
            ' columns IDGRArticle and IDGRArticleCat.
            Dim objName As String = Left(ISAFObject_SAFType, Len(ISAFObject_SAFType) - 3)

            ' The duplicate-name check is skipped when Category is null or blank after trimming.
            If Not IsDBNull(mData.Field("Category")) AndAlso Trim(mData.Field("Category")) <> "" Then
                ' Looks for an article that is linked to this category's ID and also holds two or
                ' more links to categories whose stored Category equals the trimmed value. For
                ' example, if article 7 is linked to categories 3 and 5 and both are stored as
                ' "Colour", the group count is 2 and validation fails. Single quotes are doubled
                ' so the value stays inside the N'' literal, and the comparison uses stored rows,
                ' not unsaved ones.
                data = mSAFConnect.Parent.InitObject("select top 1 A.ID" _
                    + objName + ", B.Category" & _
                    vbNewLine + "from " + objName + "CatRel A with (nolock)" & _
                    " inner join " + objName + "Cat B with (nolock)" & _
                    " on A.ID" + objName + "Cat=B.ID" & _
                    vbNewLine + "where B.Category=N'" + Replace(Trim(mData.Field("Category")), "'", "''") + "'" & _
                    vbNewLine + "      and A.ID" + objName + " in (select ID" + objName & _
                    " from " + objName + "CatRel where ID" + objName + "Cat=" & _
                    mData.Field("ID") & ")" + vbNewLine + "group by A.ID" + objName & _
                    ", B.Category" & vbNewLine + "having Count(*)>1", "", "", "", SAFRecordSetType.saReadOnly)
                ' Any returned row is a conflict; an empty result lets validation reach the final
                ' True.
                If Not data.EOF Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_CatName", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault) + " " + _
                        mSAFConnect.Parent.Translate("Err_CatRel", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault)

                    Return False
                End If
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Merges records: every non-zero ID listed under the "ID" entry of params goes to AggrRec with
    ''' the full params. A failure is recorded, but the loop carries on with the remaining IDs. The
    ''' audit entry is written only when every call succeeded. Returns True on full success and
    ''' False otherwise.
    ''' </summary>
    Private Function AggregateRecords(ByRef params As ISAFParams)
        '1. AggregRec for every record ID from params
        Dim ResultOK As Boolean = True
        ' Each child of the "ID" entry holds one record ID as its unnamed value; Execute builds
        ' exactly this shape when it is given only a pID.
        For Each rParam As ISAFParams In SAFServFunctions.ParamsObject(params, "ID")
            ' The value is converted to Integer, and zero entries are skipped by the test below.
            Dim ID As Integer = SAFServFunctions.ParamsValue(rParam, "")
            If ID <> 0 Then _
                If Not SAFServFunctions.AggrRec(mData, ID, params) Then _
                    ResultOK = False
        Next rParam

        '2. Log the update of TargetID from params
        If ResultOK Then
            ' The log entry is written only when the audit level for this type is full; at any
            ' other level the method still returns True.
            If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType, 0, SAFAuditEnum.SAFAuditFull) = SAFAuditEnum.SAFAuditFull Then
                ' Reads the Code of the record named by TargetID so the log entry can carry it. If
                ' that record is not found, nothing is logged, but the result is still True.
                Dim target As ISAFObject = mSAFConnect.Parent.InitObject( _
                    "SELECT Code FROM " + ISAFObject_SAFType + " WHERE ID=" & _
                    CInt(SAFServFunctions.ParamsValue(params, "TargetID")), "", "", "", SAFRecordSetType.saReadOnly)
                If Not target.EOF Then _
                    mSAFConnect.WriteLog( _
                        LogActionEnum.saLogUpdate, ISAFObject_SAFType, _
                        SAFServFunctions.ParamsValue(params, "TargetID"), ISAFObject_SAFType + " Aggregated/Updated", _
                        target.Field("code"), 0)
            End If
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' When the caller passes no params, a new set is created and, for a non-zero pID, filled as
    ''' ID/"1" = pID. Because params is ByRef, the caller receives the new object. Unknown commands
    ''' go to the inner object with pID 0, since any ID is already inside params. Because of Option
    ''' Compare Text, "aggregaterecords" in any letter case also matches.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then _
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
            Case Else
                Return mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the inner object's field list from empty and sets its base query; it is called only
    ''' once, when the inner object is first created. Field order here is the order in which the
    ''' fields are added to the collection.
    ''' </summary>
    Private Sub InitFields()
        Dim F As ISAFField
        With mData.Fields
            .Clear()
            F = .newField
            With F
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.saFldInsert) = True
                .Attributes(ISAFFieldAttributeEnum.saFldUpdate) = True
                ' ID is the primary index; the saIndexes attribute below also names it as primary
                ' and clustered key.
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.saFldUpdate) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "RECORD_STATE"
                .FType = SAFDataType.SAFChar
                ' RECORD_STATE is a single character wide.
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.saFldType) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "TS"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.saFldUpdate) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "NAME"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saFldMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.saFldType) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' Five levels of order/name pairs (L5 down to L1) follow the same pattern: a
                ' big-integer order and a mandatory 127-character name.
                .Name = "L5ORDER"
                .FType = SAFDataType.SAFBigInt
                .Attributes(ISAFFieldAttributeEnum.saFldType) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "L5NAME"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saFldMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.saFldType) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "L4ORDER"
                .FType = SAFDataType.SAFBigInt
                .Attributes(ISAFFieldAttributeEnum.saFldType) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "L4NAME"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saFldMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.saFldType) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "L3ORDER"
                .FType = SAFDataType.SAFBigInt
                .Attributes(ISAFFieldAttributeEnum.saFldType) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "L3NAME"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saFldMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.saFldType) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "L2ORDER"
                .FType = SAFDataType.SAFBigInt
                .Attributes(ISAFFieldAttributeEnum.saFldType) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "L2NAME"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saFldMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.saFldType) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "L1ORDER"
                .FType = SAFDataType.SAFBigInt
                .Attributes(ISAFFieldAttributeEnum.saFldType) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "L1NAME"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saFldMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.saFldType) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "DXCODE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saFldMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.saFldType) = True
                ' DXCODE and CODE are both marked unique; Update checks them through
                ' CheckUniqueFields before saving, and saIndexes declares a matching unique index
                ' for each.
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "CODE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saFldMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.saFldType) = True
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "CATEGORY"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saFldMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.saFldType) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GRARTICLECATREL"
                ' Object-typed field that exposes the linked GRArticleCatRel rows. Its query fills
                ' the <?> placeholder from the link property, which maps the child's
                ' IDGRARTICLECAT to this record's ID; the dotted-name branch of the Field setter
                ' writes into it.
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRARTICLECATREL"
                .LinkAttributes = LinkAttributeEnum.saLinkAll Or _
                                  LinkAttributeEnum.saLinkMaster
                .LinkQuery = "IDGRARTICLECAT=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLECAT"
                    .Value = "ID"
                End With
            End With
            .Add(F)
        End With
        ' Loads every column of GRARTICLECAT, unfiltered; Filter, Order and Requery are passed to
        ' the inner object as they are given.
        mData.Query = "SELECT * FROM GRARTICLECAT"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "GRArticleCat"
        End Get
    End Property

    ''' <summary>
    ''' Init and the navigation and record members that follow pass straight through to the inner
    ''' object and add no logic of their own.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function 'Init

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function 'AddNew

    ''' <summary>
    ''' Prepares the buffer before saving. An empty DXCode is generated; otherwise the user option
    ''' may copy Code into it. TS and SYS_FLAGS are then stamped. The uniqueness check runs last, so
    ''' a generated DXCode is checked too.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now()
        ' Clears only the 256 bit and keeps all the others: for 300 (256 + 44), 300 Xor 256 = 44
        ' and 300 And 44 = 44; for 44, 44 Xor 256 = 300 and 44 And 300 = 44, so the value is
        ' unchanged.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)

        ' A non-empty message means a unique field clashes with an existing record; an empty
        ' string lets the save go ahead.
        Dim msg As String = SAFServFunctions.CheckUniqueFields(mData)
        If msg <> "" Then
            ' The pending edit is discarded before the error is reported, so the buffered changes,
            ' including the new TS and DXCode, are lost. The message is stored on both the inner
            ' object and this wrapper.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saBufferUpdate) = False
            mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription) = msg
            mErrorDescription = msg
            Return False
        End If

        Return mData.Update()
    End Function 'Update

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function 'CancelUpdate

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function 'Delete

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function 'Move


    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function 'FirstRec

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function 'LastRec

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function 'PrevRec

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function 'NextRec

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count()
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function 'Requery

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saFindFirst) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function 'ChangeStructure

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function 'GetRows

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter reads straight from the inner object, while the setter has three cases. Object
    ''' references other than strings are stored directly. Strings are tested apart because they are
    ''' references too. A dotted name such as "GRARTICLECATREL.IDGRARTICLE" is split at its first
    ''' dot (position 16) into the link field and the child field. The child object is then updated,
    ''' and the saQueryUpdate attribute is set on the inner object.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                mData.Attributes(ISAFObjectAttributeEnum.saQueryUpdate) = True
                Dim pos As Integer = InStr(1, pIndex, ".")
                Dim data As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                data.Field(Mid(pIndex, pos + 1)) = Value
            Else
                mData.Field(pIndex) = Value
            End If
        End Set
    End Property


    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property


    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property


    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF()
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF()
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark()
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark() = Value
        End Set
    End Property

    ''' <summary>
    ''' Some attribute reads are answered here, while every write goes to the inner object. A value
    ''' set for one of the locally answered attributes therefore doesn't change what this getter
    ''' returns.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' The clustered and primary key is ID. DXCODE and CODE each get their own unique
                ' index, which matches their SAFUniqueIndex fields.
                Case ISAFObjectAttributeEnum.saIndexes
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "U_GRArticleCat_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_GRArticleCat_DXCODE", "Field_1") = "DXCODE"
                    SAFServFunctions.ParamsValue(params, "U_GRArticleCat_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_GRArticleCat_CODE", "Field_1") = "CODE"
                    Return params
                Case ISAFObjectAttributeEnum.saLinkedBOs
                    ' Sixteen rows of three columns (indexes 0–15 by 0–2): the linked object's
                    ' type, its foreign-key column, which is IDGRARTICLECAT in every row, and a
                    ' Boolean flag that the calling code reads.
                    Dim foreignKeys(,) As Object
                    ReDim foreignKeys(15, 2)
                    foreignKeys(0, 0) = "GRArticleCatRel"
                    foreignKeys(0, 1) = "IDGRARTICLECAT"
                    foreignKeys(0, 2) = False
                    foreignKeys(1, 0) = "GDDraftRow"
                    foreignKeys(1, 1) = "IDGRARTICLECAT"
                    foreignKeys(1, 2) = True
                    foreignKeys(2, 0) = "GUDocumentRow"
                    foreignKeys(2, 1) = "IDGRARTICLECAT"
                    foreignKeys(2, 2) = True
                    foreignKeys(3, 0) = "BPBalance"
                    foreignKeys(3, 1) = "IDGRARTICLECAT"
                    foreignKeys(3, 2) = False
                    foreignKeys(4, 0) = "BPDaybook"
                    foreignKeys(4, 1) = "IDGRARTICLECAT"
                    foreignKeys(4, 2) = False
                    foreignKeys(5, 0) = "BPFlow"
                    foreignKeys(5, 1) = "IDGRARTICLECAT"
                    foreignKeys(5, 2) = False
                    foreignKeys(6, 0) = "BPGLedger"
                    foreignKeys(6, 1) = "IDGRARTICLECAT"
                    foreignKeys(6, 2) = False
                    foreignKeys(7, 0) = "MOBOM"
                    foreignKeys(7, 1) = "IDGRARTICLECAT"
                    foreignKeys(7, 2) = True
                    foreignKeys(8, 0) = "MRBOMRow"
                    foreignKeys(8, 1) = "IDGRARTICLECAT"
                    foreignKeys(8, 2) = True
                    foreignKeys(9, 0) = "PDInvoiceRow"
                    foreignKeys(9, 1) = "IDGRARTICLECAT"
                    foreignKeys(9, 2) = True
                    foreignKeys(10, 0) = "PDOrderRow"
                    foreignKeys(10, 1) = "IDGRARTICLECAT"
                    foreignKeys(10, 2) = True
                    foreignKeys(11, 0) = "SDInvoiceRow"
                    foreignKeys(11, 1) = "IDGRARTICLECAT"
                    foreignKeys(11, 2) = True
                    foreignKeys(12, 0) = "SDOrderRow"
                    foreignKeys(12, 1) = "IDGRARTICLECAT"
                    foreignKeys(12, 2) = True
                    foreignKeys(13, 0) = "SDSupplyRow"
                    foreignKeys(13, 1) = "IDGRARTICLECAT"
                    foreignKeys(13, 2) = True
                    foreignKeys(14, 0) = "DDStoreDRow"
                    foreignKeys(14, 1) = "IDGRARTICLECAT"
                    foreignKeys(14, 2) = True
                    foreignKeys(15, 0) = "SPTurnover"
                    foreignKeys(15, 1) = "IDGRARTICLECAT"
                    foreignKeys(15, 2) = False
                    Return foreignKeys
                Case ISAFObjectAttributeEnum.saErrorDescription
                    ' Returns the message set by the last failed IsValid check or refused Update;
                    ' it is not cleared when a later check passes.
                    Return mErrorDescription
                ' These three attributes are fixed answers that ignore the inner object's values.
                Case ISAFObjectAttributeEnum.saDoBeginTrans
                    Return False
                Case ISAFObjectAttributeEnum.saIsTemplate
                    Return False
                Case ISAFObjectAttributeEnum.saObjectClass
                    Return 1910
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            mData.Attributes(index) = Value
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag()
        End Get
        Set(ByVal Value As Object)
            mData.Tag() = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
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
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class 'GRArticleCat
