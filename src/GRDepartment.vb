' Implements a COM-visible department business object that wraps a generic ISAFObject from the
' connection and forwards most members to it, adding department-specific validation, saving,
' record merging and metadata. Assigning SAFConnect creates the inner object once, sets its Parent
' to this wrapper and builds the field list and base query through InitFields, so SAFConnect must
' be set before any other member, because nearly all of them dereference mData. IsValid, Update
' and the Attributes getter share mErrorDescription, which holds the latest local error text.
' Option Compare Text makes string comparisons here case-insensitive, including the command names
' matched in Execute.
Option Compare Text
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients reach the
''' Private members only through ISAFObject, and the ProgId is the name they use to create the
''' object.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ProgId("GRDepartment_NET.GRDepartment")> _
Public Class GRDepartment
    Implements ISAFObject

    ''' <summary>
    ''' Connection supplied through the SAFConnect setter, used for translation, user options, audit
    ''' settings, logging and creating params.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the records and field definitions, and that receives every
    ''' call not handled here.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by Parent only, with no other use in this class.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Local error text, written by IsValid and by a refused Update and read through the
    ''' saErrorDescription attribute.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' Errors from the generic object take precedence, and their text is copied so that
            ' saErrorDescription on this object returns it.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription)
                Return False
            End If

            ' At EOF there is no current record, so the Code check below has nothing to test and
            ' the object counts as valid.
            If mData.EOF Then
                Return True
            End If

            ' OrElse keeps a DBNull Code from being compared with an empty string, and either case
            ' fails validation.
            If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                ' The message is the translated field label followed by the translated error text,
                ' each looked up in the current language with the default language as fallback.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault) & _
                                    mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault)
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Has no return type, so it returns Object, and it always succeeds; it is reached only through
    ''' Execute under the name "AfterUpdate".
    ''' </summary>
    Private Function AfterUpdate(ByRef params As ISAFParams)
        Return True
    End Function
    ''' <summary>
    ''' Merges each source record listed in the "ID" params group into mData through AggrRec, then
    ''' writes an audit log entry for the target when auditing is full. Returns True only if every
    ''' merge succeeded.
    ''' </summary>
    Private Function AggregateRecords(ByRef params As ISAFParams)
        Dim sourceID As Integer, target As ISAFObject
        Dim bAggregated As Boolean = True
        For Each pi As ISAFParams In SAFServFunctions.ParamsObject(params, "ID")
            sourceID = SAFServFunctions.ParamsValue(pi)
            ' A source ID of 0 is skipped, so IDs 5, 0 and 7 lead to AggrRec calls for 5 and 7
            ' only.
            If sourceID Then
                ' And does not short-circuit, so the remaining sources are still merged after one
                ' fails, while the overall result stays False.
                bAggregated = bAggregated And SAFServFunctions.AggrRec(mData, sourceID, params)
            End If
        Next
        If (bAggregated) Then
            ' Logging depends on the audit level for this object type, and a failed merge skips it
            ' along with the True result.
            If (mSAFConnect.GetAudit(0, "REGISTER", SAFType) = SAFAuditEnum.SAFAuditFull) Then
                ' The table name is SAFType, and CInt makes a non-numeric TargetID raise an error
                ' instead of entering the SQL text.
                target = mSAFConnect.Parent.InitObject("SELECT Code FROM " & SAFType & " WHERE ID=" _
                                                & CInt(SAFServFunctions.ParamsValue(params, "TargetID")))
                ' If the target row is missing, no log entry is written, but the merge still
                ' reports success.
                If Not target.EOF Then
                    mSAFConnect.WriteLog(LogActionEnum.saLogUpdate, SAFType, SAFServFunctions.ParamsValue(params, "TargetID"),
                               SAFType & " Aggregated/Updated", target.Field("code"))
                End If
            End If
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Dispatches named commands, handling two locally and passing all others to the inner object.
    ''' params is ByRef, so params created here are returned to the caller.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String,
                                            Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing,
                                            Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' A nonzero pID is stored under "ID"/"1", the same "ID" group that AggregateRecords
            ' iterates, so a call with only an ID still names one source record.
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Because of Option Compare Text, "aggregaterecords" selects the same branch as
        ' "AggregateRecords".
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "AggregateRecords"
                Return AggregateRecords(params)
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Replaces the inner object's field list with the department schema and sets the base query.
    ''' It runs once, from the first SAFConnect assignment.
    ''' </summary>
    Private Sub InitFields()
        ' Clearing first means the fields added below are the only ones defined, whatever the
        ' inner object held before.
        With mData.Fields
            .Clear()
            Dim fld As ISAFField 'NO_TRANSLATE
            fld = .newField()
            With fld
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFCanBeNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFCanBeNull) = True
                ' ID is the primary index, matching the "Primary" and "Clustered" entries that the
                ' saIndexes attribute reports.
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFCanBeNull) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "RECORD_STATE"
                .FType = SAFDataType.SAFChar
                .Size = 1
                ' Single-character record state whose value is marked as automatic, not set by
                ' this class.
                .Attributes(ISAFFieldAttributeEnum.SAFAutoValue) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "TS"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFCanBeNull) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "SAFINDEX"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFIsCompute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAutoValue) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "NAME"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFIsCompute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAutoValue) = True
                ' The non-unique index on NAME corresponds to the I_GRDepartment_NAME entry in
                ' saIndexes.
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "EXPORTCODE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFIsCompute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAutoValue) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "DXCODE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFIsCompute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAutoValue) = True
                ' DXCODE is unique, which is why Update fills it before CheckUniqueFields runs; it
                ' matches U_GRDepartment_DXCODE in saIndexes.
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "CODE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFIsCompute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAutoValue) = True
                ' CODE is unique as well, and IsValid rejects a record whose Code is null or
                ' empty.
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "IDBRACCOUNT"
                .FType = SAFDataType.SAFInteger
                ' Holds the bank account ID that the BRACCOUNT link field below resolves through
                ' its LinkProperty.
                .Attributes(ISAFFieldAttributeEnum.SAFHasProperty) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRelation) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "GRDEPARTMENTCATREL"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRDEPARTMENTCATREL"
                ' Child category relations are never inserted or deleted automatically, but
                ' FullAutoUpdate is set here, unlike the other child links below.
                .LinkAttributes = LinkAttributeEnum.SAFLink_NoAutoDelete + LinkAttributeEnum.SAFLink_NoAutoInsert + LinkAttributeEnum.SAFLink_FullAutoUpdate
                ' Each child link pairs this query with a LinkProperty that maps the child column
                ' IDGRDEPARTMENT to this object's ID field.
                .LinkQuery = "IDGRDEPARTMENT=<?>"
                With .LinkProperty
                    .Name = "IDGRDEPARTMENT"
                    .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "GDOCUMENT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GDOCUMENT"
                .LinkAttributes = LinkAttributeEnum.SAFLink_NoAutoDelete + LinkAttributeEnum.SAFLink_NoAutoInsert
                .LinkQuery = "IDGRDEPARTMENT=<?>"
                With .LinkProperty
                    .Name = "IDGRDEPARTMENT"
                    .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "WRPERSON"
                .FType = SAFDataType.SAFObject
                .LinkObject = "WRPERSON"
                .LinkAttributes = LinkAttributeEnum.SAFLink_NoAutoDelete + LinkAttributeEnum.SAFLink_NoAutoInsert
                .LinkQuery = "IDGRDEPARTMENT=<?>"
                With .LinkProperty
                    .Name = "IDGRDEPARTMENT"
                    .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "WRSCHEDULEDOC"
                .FType = SAFDataType.SAFObject
                .LinkObject = "WRSCHEDULEDOC"
                .LinkAttributes = LinkAttributeEnum.SAFLink_NoAutoDelete + LinkAttributeEnum.SAFLink_NoAutoInsert
                .LinkQuery = "IDGRDEPARTMENT=<?>"
                With .LinkProperty
                    .Name = "IDGRDEPARTMENT"
                    .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "BRACCOUNT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "BRACCOUNT"
                ' This link points the other way: the linked BRACCOUNT row's ID is matched against
                ' this record's IDBRACCOUNT.
                .LinkAttributes = LinkAttributeEnum.SAFGenericCode
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNT"
                End With
            End With
            .Add(fld)
        End With
        ' Base query over the whole table. Filter, Order and Requery then work on the inner object
        ' from this query.
        mData.Query = "SELECT * FROM GRDEPARTMENT"
    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Used as the audit key, as the table name in the AggregateRecords query and in the
            ' log entry text.
            Return "GRDepartment"
        End Get
    End Property

    ''' <summary>
    ''' Init and the record and navigation members that follow pass straight through to the inner
    ''' object and return its result.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()

    End Function

    ''' <summary>
    ''' Fills derived fields, stamps the record, checks uniqueness and only then saves through the
    ''' inner object. On a uniqueness conflict it cancels the edit and returns False.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update
        ' An empty DXCode is generated. A DXCode that is already set is overwritten with Code only
        ' when the user option UpdateRegisterXML is on.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData)
        Else
            If CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If

        mData.Field("TS") = System.DateTime.Now 'get the system timestamp

        ' Clears bit &H100 and keeps every other bit, so 0x105 becomes 0x005.
        mData.Field("SYS_FLAGS") = mData.Field("SYS_FLAGS") And Not &H100

        ' ExportCode is generated the same way as DXCode, but only when empty, and no option
        ' overwrites it.
        If IsDBNull(mData.Field("ExportCode")) OrElse CStr(mData.Field("ExportCode")) = "" Then
            mData.Field("ExportCode") = SAFServFunctions.GetDXCode(mData)
        End If
        ' An empty message means no unique field conflicts. The check runs after the generated
        ' codes are filled in, so they are checked as well.
        Dim strMsg = SAFServFunctions.CheckUniqueFields(mData)
        If strMsg <> "" Then
            CancelUpdate()
            ' The error is stored after CancelUpdate, so callers read this message through
            ' saErrorDescription.
            mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription) = strMsg
            mErrorDescription = strMsg
            ' Turns off buffered updating on the inner object when the save is refused.
            mData.Attributes(ISAFObjectAttributeEnum.saBufferUpdate) = False
            Return False
        End If
        ' Only reached when the uniqueness check passed, and it returns the inner object's save
        ' result.
        Return mData.Update()

    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' start is passed unchanged, so its meaning as a starting position is decided by the inner
    ''' object.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saFindFirst) As Boolean Implements ISAFObject.Find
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

    ''' <summary>
    ''' Rows defaults to -1, and the inner object decides how that value is handled.
    ''' </summary>
    Private Function GetRows(Optional ByVal Rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(Rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter reads from the inner object. The setter also accepts a dotted path that targets a
    ''' field of a linked object.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object references, other than strings, are assigned by reference. Strings and values
            ' are set as values.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' Only the first dot splits the path: for "BRACCOUNT.CODE", aux is 10, the linked
                ' object comes from field "BRACCOUNT" and its field "CODE" receives the value.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Set before the linked field is written, so the inner object records that the
                    ' change went through a linked object.
                    mData.Attributes(ISAFObjectAttributeEnum.saQueryUpdate) = True
                    Dim aux As Integer = InStr(1, pIndex, ".")
                    CType(mData.Field(Left(pIndex, aux - 1)), ISAFObject).Field(Mid(pIndex, aux + 1)) = Value
                Else
                    mData.Field(pIndex) = Value
                End If
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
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
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Answers some attributes locally and forwards all others, and every attribute set, to the
    ''' inner object. Setting saErrorDescription therefore does not change what its getter returns
    ''' here.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.saIndexes
                    ' Builds a params description of the physical indexes: clustered and primary
                    ' on ID, non-unique on NAME, and unique on DXCODE and CODE, matching the index
                    ' types in InitFields.
                    Dim physical As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(physical, "Clustered") = "ID" 'NO_TRANSLATE
                    SAFServFunctions.ParamsValue(physical, "Primary") = "ID" 'NO_TRANSLATE
                    SAFServFunctions.ParamsValue(physical, "I_GRDepartment_NAME", "Field_1") = "NAME" 'NO_TRANSLATE
                    SAFServFunctions.ParamsValue(physical, "U_GRDepartment_DXCODE", "Unique") = True 'NO_TRANSLATE
                    SAFServFunctions.ParamsValue(physical, "U_GRDepartment_DXCODE", "Field_1") = "DXCODE" 'NO_TRANSLATE
                    SAFServFunctions.ParamsValue(physical, "U_GRDepartment_CODE", "Unique") = True 'NO_TRANSLATE
                    SAFServFunctions.ParamsValue(physical, "U_GRDepartment_CODE", "Field_1") = "CODE" 'NO_TRANSLATE
                    Return physical
                Case ISAFObjectAttributeEnum.saLinkedBOs
                    ' Each row names a business object type, its column that holds a department ID
                    ' and a Boolean flag. Some types appear twice, once per department column,
                    ' such as debit and credit columns.
                    Dim links(,) As Object = { _
                           {"GRBankAccount", "IDGRDEPARTMENT", True}, _
                           {"GRBank", "IDGRDEPARTMENT", True}, _
                           {"GRDepartmentCatRel", "IDGRDEPARTMENT", False}, _
                           {"CADocRow", "IDSENDERDEPARTMENT", True}, _
                           {"CADocRow", "IDRECEIVERDEPARTMENT", True}, _
                           {"CPReportRow", "IDGRDEPARTMENT", False}, _
                           {"CPSummaryRow", "IDGRDEPARTMENT", False}, _
                           {"GDDraftRow", "IDGRDEPARTMENT", True}, _
                           {"GUDocumentRow", "IDGRDEPARTMENT", True}, _
                           {"GDocument", "IDGRDEPARTMENT", True}, _
                           {"BBookingRow", "IDD_GRDEPARTMENT", True}, _
                           {"BBookingRow", "IDC_GRDEPARTMENT", True}, _
                           {"BDBookingORow", "IDD_GRDEPARTMENT", True}, _
                           {"BDBookingORow", "IDC_GRDEPARTMENT", True}, _
                           {"BTBookingRow", "IDD_GRDEPARTMENT", False}, _
                           {"BTBookingRow", "IDC_GRDEPARTMENT", False}, _
                           {"BPBookingRow", "IDD_GRDEPARTMENT", False}, _
                           {"BPBookingRow", "IDC_GRDEPARTMENT", False}, _
                           {"BQClosingRelation", "IDGRDEPARTMENT", True}, _
                           {"BQClosingRelationRow", "IDGRDEPARTMENT", True}, _
                           {"BPBalanceRow", "IDGRDEPARTMENT", False}, _
                           {"BPDaybookRow", "IDD_GRDEPARTMENT", False}, _
                           {"BPDaybookRow", "IDC_GRDEPARTMENT", False}, _
                           {"BPFlowRow", "IDGRDEPARTMENT", False}, _
                           {"BPGLedgerRow", "IDGRDEPARTMENT", False}, _
                           {"BPGLedgerRow", "IDCORRESPGRDEPARTMENT", False}, _
                           {"VDVoucherAddEntry", "IDD_GRDEPARTMENT", True}, _
                           {"VDVoucherAddEntry", "IDC_GRDEPARTMENT", True}, _
                           {"VDVoucherRow", "IDGRDEPARTMENT", True}, _
                           {"PDInvoiceRow", "IDGRDEPARTMENT", True}, _
                           {"PDOrderRow", "IDGRDEPARTMENT", True}, _
                           {"SDInvoiceRow", "IDGRDEPARTMENT", True}, _
                           {"SDOrderRow", "IDGRDEPARTMENT", True}, _
                           {"SDSupplyRow", "IDGRDEPARTMENT", True}, _
                           {"GDContract", "IDGRDEPARTMENT", True}, _
                           {"GDContractRow", "IDGRDEPARTMENT", True}, _
                           {"GPCReportRow", "IDGRDEPARTMENT", False}, _
                           {"DDStoreDRow", "IDGRDEPARTMENT", True}, _
                           {"WRPayAccount", "IDGRDEPARTMENT", True}, _
                           {"WRPayHoldback", "IDGRDEPARTMENT", True}, _
                           {"WRPerson", "IDGRDEPARTMENT", True}, _
                           {"WRPersonAccount", "IDGRDEPARTMENT", True}, _
                           {"WRPersonHoldback", "IDGRDEPARTMENT", True}, _
                           {"WDocumentRow", "IDGRDEPARTMENT", True}, _
                           {"WQReportRow", "IDGRDEPARTMENT", False}, _
                           {"WPStatementRow", "IDGRDEPARTMENT", False}, _
                           {"WPPersonRows", "IDGRDEPARTMENT", False}, _
                           {"WPPayrollTaxRow", "IDGRDEPARTMENT", False}, _
                           {"WPReportRow", "IDGRDEPARTMENT", False}, _
                           {"WRScheduleRecRow", "IDGRDEPARTMENT", True}, _
                           {"WRScheduleDoc", "IDGRDEPARTMENT", True}, _
                           {"WRScheduleDoc", "IDEXPENSEDEPARTMENT", True}, _
                           {"WRShiftRow", "IDGRDEPARTMENT", True}, _
                           {"VRCashDesk", "IDGRDEPARTMENT", True}, _
                           {"GRArtCompletion", "IDGRDEPARTMENT", True}, _
                           {"GRArtCompletionRow", "IDGRDEPARTMENT", True}}
                    Return links
                ' Returns this object's own message, which is set by IsValid and by a refused
                ' Update.
                Case ISAFObjectAttributeEnum.saErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.saDoBeginTrans
                    ' This object reports that it does not request its own transaction.
                    Return False
                Case ISAFObjectAttributeEnum.saIsTemplate
                    Return False
                Case ISAFObjectAttributeEnum.saObjectClass
                    ' Fixed class number reported for this object type.
                    Return 25
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            mData.Attributes(index) = Value
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' Later assignments replace only this reference. The inner object keeps the connection
            ' it received on creation.
            mSAFConnect = Value
            ' Creation happens only once, so InitFields does not rebuild the field list on later
            ' connection changes.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Pointing the inner object's Parent at this wrapper lets it call back into the
                ' department logic, not only its generic behaviour.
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
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
