' GRProject is a COM-visible business object for project records that wraps a generic inner object
' obtained from the connection and forwards most calls to it. Assigning SAFConnect creates that
' inner object, points it back at this wrapper and defines the field layout, so it must happen
' before any other member is used, because nearly all of them dereference mData. The wrapper adds
' its own behaviour on top: a rule that Code must not be blank, extra work in Update, two locally
' handled Execute commands, and fixed index and linked-object tables from Attributes. Option
' Compare Text makes the string comparisons below, including Select Case on command names,
' case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
<System.Runtime.InteropServices.ProgId("GRProject_NET.GRProject")>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class GRProject
    Implements ISAFObject

#Region " Class Data Members "

    ''' <summary>
    ''' Connection assigned through the SAFConnect property; used here for translations, audit
    ''' level, logging, user options and for creating mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the fields and records and does the real data work; it stays Nothing
    ''' until SAFConnect is first assigned, and is created only once.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text, written by IsValid and by a rejected Update and read back through
    ''' Attributes(saErrorDescription); a later success does not clear it.
    ''' </summary>
    Private mErrorDescription As String = ""

#End Region

#Region " Interface ISAFBusObject Implementation "

#Region " Functions "

    ''' <summary>
    ''' Checks run in a fixed order: the inner object's own validity first, then an empty position
    ''' counts as valid, and only then is Code required. The first failing check sets
    ''' mErrorDescription and decides the result.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' Check if is Valid
            If mData.IsValid = False Then
                ' Copies the inner object's message so that Attributes(saErrorDescription) on this
                ' wrapper reports it.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription)
                IsValid = False
            ElseIf mData.EOF Then
                ' With no current record there is no Code to check, so an empty set passes.
                IsValid = True
            ElseIf IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message is the translated field name followed directly by the translated
                ' error text, with nothing inserted between them.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault)
                IsValid = False
            Else
                IsValid = True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Always returns True, boxed as Object because no return type is declared; Execute routes the
    ''' "AfterUpdate" command here, and params has no effect on the result.
    ''' </summary>
    Private Function AfterUpdate(ByRef params As ISAFParams)
        AfterUpdate = True
    End Function

    ''' <summary>
    ''' Reads each ID entry under "ID" in params and hands mData, that ID and the full params to
    ''' AggrRec. A failure on one ID does not stop the loop, so every remaining ID is still tried,
    ''' but the overall result becomes False. Only when all calls succeed is the optional audit log
    ''' written and True returned.
    ''' </summary>
    Private Function AggregateRecords(ByRef params As ISAFParams)

        Dim lOk As Boolean = True
        Dim lId As Int32
        Dim SAFParams As ISAFParams
        Dim target As ISAFObject

        For Each SAFParams In ParamsObject(params, "ID")
            ' An empty key reads the value held by the entry itself rather than a named child.
            lId = ParamsValue(SAFParams, "")
            ' IDs of zero are skipped; they neither fail nor count as aggregated.
            If lId <> 0 Then
                If Not AggrRec(mData, lId, params) Then
                    lOk = False
                End If
            End If
        Next

        If lOk Then
            ' Logging happens only when the audit level returned for this object type is full; any
            ' lower level skips the log and the result is still True.
            If mSAFConnect.GetAudit(0, "REGISTER", Me.SAFType, 0, SAFAuditEnum.SAFAuditFull) = SAFAuditEnum.SAFAuditFull Then ' Loghiamo le modifiche
                ' CInt followed by CStr puts plain integer text into the SQL, so a TargetID of
                ' "42" gives "SELECT Code FROM GRProject WHERE ID=42"; a non-numeric TargetID
                ' makes CInt throw.
                target = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.SAFType & " WHERE ID=" & CStr(CInt(ParamsValue(params, "TargetID"))), "", "", "", SAFRecordSetType.saReadOnly)
                ' No log entry is written when the target ID matches no record.
                If Not target.EOF Then
                    mSAFConnect.WriteLog(LogActionEnum.saLogUpdate, Me.SAFType, ParamsValue(params, "TargetID"), Me.SAFType & " Aggregated/Updated", target.Field("code"), 0)
                End If
            End If
            AggregateRecords = True
        Else
            AggregateRecords = False
        End If

    End Function

    ' Execute
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        ' When the caller passes no params a new set is created, and because params is ByRef the
        ' caller receives it. Any nonzero pID, including a negative one, is treated as True and
        ' stored under "ID" / "1"; a pID of zero adds nothing.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID Then ParamsValue(params, "ID", "1") = pID
        End If

        ' Under Option Compare Text, "aggregaterecords" selects the same branch as
        ' "AggregateRecords".
        Select Case name
            Case "AfterUpdate" ' AL POSTO DI BEFORE UPDATE
                Return AfterUpdate(params)
            Case "AggregateRecords"
                Return AggregateRecords(params)
            Case Else
                ' Every other command goes to mData with the same params; pID is passed as 0
                ' because any ID was already placed in params above.
                Return mData.Execute(name, params, 0)
        End Select

    End Function

    ''' <summary>
    ''' Rebuilds mData's field list from scratch and sets its base query. It is called only from the
    ''' SAFConnect setter, when mData is first created. Field names here must match the index names
    ''' in Attributes(saIndexes) and the names read by IsValid and Update.
    ''' </summary>
    Private Sub InitFields()
        Dim dbField As ISAFField
        Dim objOwnFields As ISAFFields
        objOwnFields = mData.Fields

        ' Clearing first means a second call replaces the layout instead of appending duplicate
        ' fields.
        objOwnFields.Clear()

        ' Defines all fields
        dbField = objOwnFields.newField()
        ' ID is the primary key. It is auto-updated, and its value is what the linked-object
        ' fields below pass to their children.
        With dbField
            .Name = "ID"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.saFDAutoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.saFDSystemField) = True
            .IndexType = IndexTypeEnum.SAFPrimaryIndex
        End With
        objOwnFields.Add(dbField)
        dbField = objOwnFields.newField()
        With dbField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.saFDSystemField) = True
        End With
        objOwnFields.Add(dbField)
        dbField = objOwnFields.newField()
        With dbField
            .Name = "RECORD_STATE"
            .FType = SAFDataType.SAFChar
            .Size = 1
            ' RECORD_STATE is a single character that may be blank.
            .Attributes(ISAFFieldAttributeEnum.saFDBlankValue) = True
        End With
        objOwnFields.Add(dbField)
        dbField = objOwnFields.newField()
        With dbField
            .Name = "TS"
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.saFDSystemField) = True
        End With
        objOwnFields.Add(dbField)
        dbField = objOwnFields.newField()
        With dbField
            .Name = "NAME"
            .FType = SAFDataType.SAFChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saFDNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.saFDBlankValue) = True
            ' The non-unique index on NAME corresponds to I_GRProject_NAME in
            ' Attributes(saIndexes).
            .IndexType = IndexTypeEnum.SAFNonUniqueIndex
        End With
        objOwnFields.Add(dbField)
        dbField = objOwnFields.newField()
        With dbField
            .Name = "EXPORTCODE"
            .FType = SAFDataType.SAFChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saFDNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.saFDBlankValue) = True
        End With
        objOwnFields.Add(dbField)
        dbField = objOwnFields.newField()
        With dbField
            .Name = "DXCODE"
            .FType = SAFDataType.SAFChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saFDNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.saFDBlankValue) = True
            ' DXCODE is unique, and Update fills it when it is blank before saving; it corresponds
            ' to U_GRProject_DXCODE.
            .IndexType = IndexTypeEnum.SAFUniqueIndex
        End With
        objOwnFields.Add(dbField)
        dbField = objOwnFields.newField()
        With dbField
            .Name = "CODE"
            .FType = SAFDataType.SAFChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saFDNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.saFDBlankValue) = True
            ' CODE is unique and must also be non-empty according to IsValid; it corresponds to
            ' U_GRProject_CODE.
            .IndexType = IndexTypeEnum.SAFUniqueIndex
        End With
        objOwnFields.Add(dbField)
        dbField = objOwnFields.newField()
        With dbField
            .Name = "CATEGORY"
            .FType = SAFDataType.SAFChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saFDNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.saFDBlankValue) = True
        End With
        objOwnFields.Add(dbField)
        dbField = objOwnFields.newField()
        With dbField
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.saFDSystemField) = True
            ' IDGRCOMPANY is marked as the parent ID and is the local value the GRCOMPANY link
            ' below reads.
            .Attributes(ISAFFieldAttributeEnum.saFDParentID) = True
        End With
        objOwnFields.Add(dbField)
        dbField = objOwnFields.newField()
        With dbField
            .Name = "GRCOMPANY"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.saLink11
            ' The link pairs the company's ID with this record's IDGRCOMPANY, making it a
            ' one-to-one lookup of the owning company.
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        objOwnFields.Add(dbField)
        dbField = objOwnFields.newField()
        With dbField
            .Name = "GRPROJECTCATREL"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRPROJECTCATREL"
            ' The project category links are one-to-many, matched on IDGRPROJECT = this ID, and
            ' flagged as a member relation with auto-delete.
            .LinkAttributes = LinkAttributeEnum.saLink1N Or LinkAttributeEnum.saMemberrelation Or LinkAttributeEnum.saAutoDelete
            .LinkQuery = "IDGRPROJECT=<?>"
            With .LinkProperty
                .Name = "IDGRPROJECT"
                .Value = "ID"
            End With
        End With
        objOwnFields.Add(dbField)
        dbField = objOwnFields.newField()
        With dbField
            .Name = "GRCOMMENT"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRCOMMENT"
            ' Comments use the same one-to-many member relation as categories but without
            ' saAutoDelete.
            .LinkAttributes = LinkAttributeEnum.saLink1N Or LinkAttributeEnum.saMemberrelation
            .LinkQuery = "IDGRPROJECT=<?>"
            With .LinkProperty
                .Name = "IDGRPROJECT"
                .Value = "ID"
            End With
        End With
        objOwnFields.Add(dbField)
        dbField = objOwnFields.newField()
        With dbField
            .Name = "GDOCUMENT"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GDOCUMENT"
            ' Documents are a plain one-to-many link, with neither the member-relation flag nor
            ' auto-delete.
            .LinkAttributes = LinkAttributeEnum.saLink1N
            .LinkQuery = "IDGRPROJECT=<?>"
            With .LinkProperty
                .Name = "IDGRPROJECT"
                .Value = "ID"
            End With
        End With
        objOwnFields.Add(dbField)


        ' Setting the base query last means it applies to the field list built above.
        mData.Query = "SELECT * FROM GRPROJECT"

    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' This fixed type name is also used as the table name in AggregateRecords' SQL and as
            ' the audit and log type.
            SAFType = "GRProject"
        End Get
    End Property

    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew()
    End Function

    ''' <summary>
    ''' Prepares the current record before saving. DXCode is generated when blank; otherwise, if the
    ''' user option UpdateRegisterXML is on, DXCode is overwritten with Code. The routine then
    ''' stamps TS, clears bit 256 of SYS_FLAGS and fills a blank ExportCode. Only then are unique
    ''' fields checked, so generated codes are included in that check.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now()
        ' x And (x Xor 256) clears only bit 256. For example, 260 Xor 256 = 4 and 260 And 4 = 4;
        ' for 4, which lacks the bit, 4 Xor 256 = 260 and 4 And 260 = 4, so the value is
        ' unchanged.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256) 'SysBATCH imports
        If IsDBNull(mData.Field("ExportCode")) OrElse CStr(mData.Field("ExportCode")) = "" Then
            mData.Field("ExportCode") = GetDXCode(mData, "")
        End If
        Dim ErrMsg As String
        ' A non-empty string from CheckUniqueFields means a conflict, and the record is not saved.
        ErrMsg = CheckUniqueFields(mData)
        If ErrMsg <> "" Then
            ' On a conflict the pending edits are cancelled, buffer updating is turned off, and
            ' the message is stored both on mData and locally, so either object reports it. The
            ' method returns False without calling mData.Update.
            CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saBufferUpdate) = False
            mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription) = ErrMsg
            mErrorDescription = ErrMsg
            Return False
        Else
            Update = mData.Update()
        End If
    End Function

    ''' <summary>
    ''' This and the navigation members below forward unchanged to mData and return its result, so
    ''' they fail if SAFConnect was never assigned.
    ''' </summary>
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete()
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count()
        End Get
    End Property

    ''' <summary>
    ''' The defaults ask for member objects to be requeried, without deep or local querying, unless
    ''' the caller overrides them.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saFindFirst) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

#End Region

#Region " Properties "

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' A rows value of -1 and the remaining defaults are forwarded as they are; their meaning
        ' belongs to mData.GetRows.
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The setter chooses one of three paths. Object references are assigned directly. A name with
    ''' a dot is routed into a linked object. Anything else is assigned directly as well.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)

            ' Strings are reference types, so they are excluded here so that dotted names such as
            ' "GRCOMPANY.CODE" reach the next branch.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.Attributes(ISAFObjectAttributeEnum.saQueryUpdate) = True
                Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim lField As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                lField.Field(Mid(pIndex, pos + 1)) = value
            Else
                mData.Field(pIndex) = value
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order()
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter()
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

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' The getter answers six attributes here and passes all others to mData. The setter always
    ''' writes to mData, so setting saErrorDescription does not change what this getter returns; the
    ''' getter reads mErrorDescription instead.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.saIndexes
                    Dim lparams As ISAFParams
                    lparams = mSAFConnect.Parent.newISAFParams()
                    ' Index definitions are keyed by index name, and each index lists its fields
                    ' as Field_1, Field_2 and so on. The names and fields match the IndexType
                    ' settings in InitFields.
                    ParamsValue(lparams, "Clustered") = "ID"
                    ParamsValue(lparams, "Primary") = "ID"
                    ParamsValue(lparams, "I_GRProject_NAME", "Field_1") = "NAME"
                    ParamsValue(lparams, "U_GRProject_DXCODE", "Unique") = True
                    ParamsValue(lparams, "U_GRProject_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(lparams, "U_GRProject_CODE", "Unique") = True
                    ParamsValue(lparams, "U_GRProject_CODE", "Field_1") = "CODE"
                    ' Insert here indexes other or personalize Cluster index
                    Return lparams
                Case ISAFObjectAttributeEnum.saLinkedBOs
                    ' Each row holds an object type name, that type's column that stores a project
                    ' ID, and a Boolean flag. ReDim(54, 2) gives rows 0 to 54, so 55 rows, and its
                    ' bound must be raised when a row is added. Several types appear twice, with
                    ' separate debit and credit columns or sender and receiver columns.
                    Dim linkedBOs(,) As Object
                    ReDim linkedBOs(54, 2)
                    linkedBOs(0, 0) = "GRProjectCatRel"
                    linkedBOs(0, 1) = "IDGRPROJECT"
                    linkedBOs(0, 2) = False
                    linkedBOs(1, 0) = "CADocRow"
                    linkedBOs(1, 1) = "IDSENDERPROJECT"
                    linkedBOs(1, 2) = True
                    linkedBOs(2, 0) = "CADocRow"
                    linkedBOs(2, 1) = "IDRECEIVERPROJECT"
                    linkedBOs(2, 2) = True
                    linkedBOs(3, 0) = "CPReportRow"
                    linkedBOs(3, 1) = "IDGRPROJECT"
                    linkedBOs(3, 2) = False
                    linkedBOs(4, 0) = "CPSummaryRow"
                    linkedBOs(4, 1) = "IDGRPROJECT"
                    linkedBOs(4, 2) = False
                    linkedBOs(5, 0) = "GDDraftRow"
                    linkedBOs(5, 1) = "IDGRPROJECT"
                    linkedBOs(5, 2) = True
                    linkedBOs(6, 0) = "GUDocumentRow"
                    linkedBOs(6, 1) = "IDGRPROJECT"
                    linkedBOs(6, 2) = True
                    linkedBOs(7, 0) = "GRComment"
                    linkedBOs(7, 1) = "IDGRPROJECT"
                    linkedBOs(7, 2) = False
                    linkedBOs(8, 0) = "GDocument"
                    linkedBOs(8, 1) = "IDGRPROJECT"
                    linkedBOs(8, 2) = True
                    linkedBOs(9, 0) = "BBookingRow"
                    linkedBOs(9, 1) = "IDD_GRPROJECT"
                    linkedBOs(9, 2) = True
                    linkedBOs(10, 0) = "BBookingRow"
                    linkedBOs(10, 1) = "IDC_GRPROJECT"
                    linkedBOs(10, 2) = True
                    linkedBOs(11, 0) = "BDBookingORow"
                    linkedBOs(11, 1) = "IDD_GRPROJECT"
                    linkedBOs(11, 2) = True
                    linkedBOs(12, 0) = "BDBookingORow"
                    linkedBOs(12, 1) = "IDC_GRPROJECT"
                    linkedBOs(12, 2) = True
                    linkedBOs(13, 0) = "BTBookingRow"
                    linkedBOs(13, 1) = "IDD_GRPROJECT"
                    linkedBOs(13, 2) = False
                    linkedBOs(14, 0) = "BTBookingRow"
                    linkedBOs(14, 1) = "IDC_GRPROJECT"
                    linkedBOs(14, 2) = False
                    linkedBOs(15, 0) = "BPBookingRow"
                    linkedBOs(15, 1) = "IDD_GRPROJECT"
                    linkedBOs(15, 2) = False
                    linkedBOs(16, 0) = "BPBookingRow"
                    linkedBOs(16, 1) = "IDC_GRPROJECT"
                    linkedBOs(16, 2) = False
                    linkedBOs(17, 0) = "BQClosingRelation"
                    linkedBOs(17, 1) = "IDGRPROJECT"
                    linkedBOs(17, 2) = True
                    linkedBOs(18, 0) = "BQClosingRelationRow"
                    linkedBOs(18, 1) = "IDGRPROJECT"
                    linkedBOs(18, 2) = True
                    linkedBOs(19, 0) = "BPBalanceRow"
                    linkedBOs(19, 1) = "IDGRPROJECT"
                    linkedBOs(19, 2) = False
                    linkedBOs(20, 0) = "BPDaybookRow"
                    linkedBOs(20, 1) = "IDD_GRPROJECT"
                    linkedBOs(20, 2) = False
                    linkedBOs(21, 0) = "BPDaybookRow"
                    linkedBOs(21, 1) = "IDC_GRPROJECT"
                    linkedBOs(21, 2) = False
                    linkedBOs(22, 0) = "BPFlowRow"
                    linkedBOs(22, 1) = "IDGRPROJECT"
                    linkedBOs(22, 2) = False
                    linkedBOs(23, 0) = "BPGLedgerRow"
                    linkedBOs(23, 1) = "IDGRPROJECT"
                    linkedBOs(23, 2) = False
                    linkedBOs(24, 0) = "BPGLedgerRow"
                    linkedBOs(24, 1) = "IDCORRESPGRPROJECT"
                    linkedBOs(24, 2) = False
                    linkedBOs(25, 0) = "MPReportRow"
                    linkedBOs(25, 1) = "IDGRPROJECT"
                    linkedBOs(25, 2) = False
                    linkedBOs(26, 0) = "VDVoucherAddEntry"
                    linkedBOs(26, 1) = "IDD_GRPROJECT"
                    linkedBOs(26, 2) = True
                    linkedBOs(27, 0) = "VDVoucherAddEntry"
                    linkedBOs(27, 1) = "IDC_GRPROJECT"
                    linkedBOs(27, 2) = True
                    linkedBOs(28, 0) = "VDVoucherRow"
                    linkedBOs(28, 1) = "IDGRPROJECT"
                    linkedBOs(28, 2) = True
                    linkedBOs(29, 0) = "PDInvoiceRow"
                    linkedBOs(29, 1) = "IDGRPROJECT"
                    linkedBOs(29, 2) = True
                    linkedBOs(30, 0) = "PDOrderRow"
                    linkedBOs(30, 1) = "IDGRPROJECT"
                    linkedBOs(30, 2) = True
                    linkedBOs(31, 0) = "SDInvoiceRow"
                    linkedBOs(31, 1) = "IDGRPROJECT"
                    linkedBOs(31, 2) = True
                    linkedBOs(32, 0) = "SDOrderRow"
                    linkedBOs(32, 1) = "IDGRPROJECT"
                    linkedBOs(32, 2) = True
                    linkedBOs(33, 0) = "SDSupplyRow"
                    linkedBOs(33, 1) = "IDGRPROJECT"
                    linkedBOs(33, 2) = True
                    linkedBOs(34, 0) = "GDContract"
                    linkedBOs(34, 1) = "IDGRPROJECT"
                    linkedBOs(34, 2) = True
                    linkedBOs(35, 0) = "GDContractRow"
                    linkedBOs(35, 1) = "IDGRPROJECT"
                    linkedBOs(35, 2) = True
                    linkedBOs(36, 0) = "GPCReportRow"
                    linkedBOs(36, 1) = "IDGRPROJECT"
                    linkedBOs(36, 2) = False
                    linkedBOs(37, 0) = "DDStoreDRow"
                    linkedBOs(37, 1) = "IDGRPROJECT"
                    linkedBOs(37, 2) = True
                    linkedBOs(38, 0) = "WRPayAccount"
                    linkedBOs(38, 1) = "IDGRPROJECT"
                    linkedBOs(38, 2) = True
                    linkedBOs(39, 0) = "WRPayHoldback"
                    linkedBOs(39, 1) = "IDGRPROJECT"
                    linkedBOs(39, 2) = True
                    linkedBOs(40, 0) = "WRPerson"
                    linkedBOs(40, 1) = "IDGRPROJECT"
                    linkedBOs(40, 2) = True
                    linkedBOs(41, 0) = "WRPersonAccount"
                    linkedBOs(41, 1) = "IDGRPROJECT"
                    linkedBOs(41, 2) = True
                    linkedBOs(42, 0) = "WRPersonHoldback"
                    linkedBOs(42, 1) = "IDGRPROJECT"
                    linkedBOs(42, 2) = True
                    linkedBOs(43, 0) = "WDocumentRow"
                    linkedBOs(43, 1) = "IDGRPROJECT"
                    linkedBOs(43, 2) = True
                    linkedBOs(44, 0) = "WQReportRow"
                    linkedBOs(44, 1) = "IDGRPROJECT"
                    linkedBOs(44, 2) = False
                    linkedBOs(45, 0) = "WPStatementRow"
                    linkedBOs(45, 1) = "IDGRPROJECT"
                    linkedBOs(45, 2) = False
                    linkedBOs(46, 0) = "WPPersonRows"
                    linkedBOs(46, 1) = "IDGRPROJECT"
                    linkedBOs(46, 2) = False
                    linkedBOs(47, 0) = "WPPayrollTaxRow"
                    linkedBOs(47, 1) = "IDGRPROJECT"
                    linkedBOs(47, 2) = False
                    linkedBOs(48, 0) = "WPReportRow"
                    linkedBOs(48, 1) = "IDGRPROJECT"
                    linkedBOs(48, 2) = False
                    linkedBOs(49, 0) = "WRScheduleDoc"
                    linkedBOs(49, 1) = "IDGRPROJECT"
                    linkedBOs(49, 2) = True
                    linkedBOs(50, 0) = "WRScheduleRecRow"
                    linkedBOs(50, 1) = "IDGRPROJECT"
                    linkedBOs(50, 2) = True
                    linkedBOs(51, 0) = "WRShiftRow"
                    linkedBOs(51, 1) = "IDGRPROJECT"
                    linkedBOs(51, 2) = True
                    linkedBOs(52, 0) = "GRArtCompletion"
                    linkedBOs(52, 1) = "IDGRPROJECT"
                    linkedBOs(52, 2) = True
                    linkedBOs(53, 0) = "GRArtCompletionRow"
                    linkedBOs(53, 1) = "IDGRPROJECT"
                    linkedBOs(53, 2) = True
                    linkedBOs(54, 0) = "GRObjectCatRel"
                    linkedBOs(54, 1) = "IDGRPROJECT"
                    linkedBOs(54, 2) = True

                    Return linkedBOs
                Case ISAFObjectAttributeEnum.saErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.saDoBeginTrans
                    ' Returning False means no transaction is requested for this object.
                    Return False   ' TRUE for security beginTrans Mode
                ' GRProject never reports itself as a template.
                Case ISAFObjectAttributeEnum.saIsTemplate
                    Return False
                Case ISAFObjectAttributeEnum.saObjectClass
                    Return 29
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            mData.Attributes(index) = value
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                ' On the first assignment the inner object is created from this connection and its
                ' Parent is set to this wrapper before fields are defined. Later assignments
                ' replace only mSAFConnect; mData keeps the connection it was given first.
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' The value is only stored; mData's parent stays this wrapper regardless.
            mParent = value
        End Set
    End Property

#End Region

#End Region

End Class
