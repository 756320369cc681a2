' Wraps an inner ISAFObject (mData) that the connection supplies, and exposes it to COM as a store
' record type with its own schema, validation, save rules and metadata. The first assignment to
' SAFConnect creates mData and builds the field list, so it must come before any other member,
' because they all dereference mData. Most members pass straight through to mData. IsValid and
' Update add checks, and Update fills generated codes and flags before saving. Attributes answers
' index, linked-type and error queries itself. Execute handles AfterUpdate and AggregateRecords
' here and forwards other names to mData. Option Compare Text makes every "=" string test and
' Select Case in this file case-insensitive.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients reach this
''' class only through ISAFObject. That is why every implementing member can be Private and still be
''' callable under the ProgId.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("DRStore_NET.DRStore")> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ComVisible(True)> _
Public Class DRStore
    Implements ISAFObject

    ''' <summary>
    ''' Assigned through the SAFConnect property. It supplies the Parent services (Translate,
    ''' newISAFParams, InitObject), audit levels, logging and user options used throughout the
    ''' class.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Stays Nothing until SAFConnect is first set. Every delegating member reads it, so calling
    ''' any of them earlier raises a NullReferenceException.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property only. mData's own Parent is this wrapper, not
    ''' this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the last message set by IsValid or Update, and Attributes returns it for
    ''' saErrorDescription. Nothing in this class resets it after a later success, so an old message
    ''' stays until another failure overwrites it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Validation runs in three steps. mData's own checks come first, an empty recordset passes,
    ''' and then the current row must have a Code. Only the failing branches write
    ''' mErrorDescription.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                ' mData's message is copied into this object's field, because
                ' Attributes(saErrorDescription) reads mErrorDescription and never asks mData.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription)
                Return False
            End If
            ' With no current row there is no Code to check, so an empty or exhausted recordset
            ' counts as valid.
            If mData.EOF Then Return True
            ' OrElse keeps CStr from running on DBNull. A Code of spaces passes, because only the
            ' exact empty string fails.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message is the translated field label followed directly by the translated
                ' error text. No separator is inserted here.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault)
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Intercepted by Execute, so an "AfterUpdate" call returns Nothing and never reaches
    ''' mData.Execute. params is left untouched.
    ''' </summary>
    Private Function AfterUpdate(ByRef params As SAFParamsTypeLib.ISAFParams)
        Return Nothing
    End Function

    ''' <summary>
    ''' Declared without a return type, so the result is an Object holding a Boolean. It is True
    ''' when at least one AggrRec call reported success. An audit log entry may follow for the
    ''' target record.
    ''' </summary>
    Private Function AggregateRecords(ByRef params As SAFParamsTypeLib.ISAFParams)
        Dim res = False
        Dim Item As ISAFParams
        Dim sourceID As Integer
        ' Each item under "ID" carries one source record ID as its unnamed value. Execute's
        ' single-ID path writes a lone pID under "ID"/"1", which this loop then visits as one
        ' item.
        For Each Item In ParamsObject(params, "ID")
            ' The value is converted implicitly to Integer. Nothing becomes 0, and a non-numeric
            ' string raises a cast error that ends the loop.
            sourceID = ParamsValue(Item, "")
            ' The Integer is used as a condition, so only zero is skipped and negative IDs are
            ' still passed on.
            If sourceID Then
                ' res only ever turns True. For IDs 5, 0 and 7 where AggrRec fails for 5 and
                ' succeeds for 7, ID 0 is skipped and the result is True.
                If AggrRec(mData, sourceID, params) Then res = True
            End If
        Next
        ' The log entry is written only when the audit level for REGISTER on this type equals
        ' SAFAuditFull. Any lower level skips the lookup query entirely.
        If mSAFConnect.GetAudit(0, "REGISTER", Me.SAFType, 0, SAFAuditEnum.SAFAuditFull) = SAFAuditEnum.SAFAuditFull Then
            Dim tmpTargetID As Integer = 0
            ' If TargetID is missing or not an integer, TryParse leaves tmpTargetID at 0 and the
            ' lookup asks for ID=0. Parsing first means only an integer literal reaches the SQL
            ' text below.
            Integer.TryParse(CStr(ParamsValue(params, "TargetID")), tmpTargetID)
            ' SAFType supplies the table name. Only Code is selected, because the log entry needs
            ' nothing else from the target.
            Dim target As ISAFObject = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.SAFType & " WHERE ID=" & tmpTargetID, "", "", "", SAFRecordSetType.saReadOnly)
            ' When no row matches the target ID, nothing is logged, even though the records may
            ' already have been aggregated.
            If Not target.EOF Then
                ' The record key logged is TargetID as passed in, not the parsed tmpTargetID. The
                ' target's Code becomes the descriptive value.
                mSAFConnect.WriteLog(LogActionEnum.saLogUpdate, Me.SAFType, ParamsValue(params, "TargetID"), Me.SAFType & " Aggregated/Updated", target.Field("code"), 0)
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' params is ByRef. When the caller passes Nothing, a new params object is created and handed
    ''' back through the caller's variable.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, _
            Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, _
            Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' pID is folded into params only when it is nonzero and no params came in. Supplied
            ' params make pID ignored here.
            If pID Then ParamsValue(params, "ID", "1") = pID
        End If
        ' Matching is case-insensitive under Option Compare Text, so "aggregaterecords" also
        ' reaches the local handler.
        Select Case name
            Case "AfterUpdate" : Return AfterUpdate(params)
            Case "AggregateRecords" : Return AggregateRecords(params)
        End Select
        ' pID is passed as 0 because any ID the caller gave has already been copied into params
        ' above.
        Return mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Rebuilds mData's whole schema. The order is system columns (ID, SYS_FLAGS, RECORD_STATE, TS,
    ''' SAFINDEX), then code columns, then foreign-key IDs, then SAFObject link fields. Each link
    ''' field names a target type, a query with a "&lt;?&gt;" slot and a property that pairs a
    ''' target column (Name) with a column of this record (Value). Called once, when SAFConnect
    ''' first creates mData.
    ''' </summary>
    Private Sub InitFields()
        Dim newField As ISAFField
        With mData.Fields
            ' Clearing first means the list holds exactly the fields added below, whatever mData
            ' started with.
            .Clear()
            newField = .newField
            With newField
                ' Unique primary index on ID. This matches the "Primary" and "Clustered" entries
                ' that Attributes(saIndexes) reports.
                .Name = "ID" : .FType = SAFDataType.SAFInteger : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeUnique) = True : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeIndex) = True : .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(newField)
            newField = .newField
            With newField
                ' Update clears the 256 bit of this value on every save.
                .Name = "SYS_FLAGS" : .FType = SAFDataType.SAFLong : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeIndex) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "RECORD_STATE" : .FType = SAFDataType.SAFChar : .Size = 1 : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeUTF8) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                ' Update overwrites this with Now on every save.
                .Name = "TS" : .FType = SAFDataType.SAFDouble : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeIndex) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "SAFINDEX" : .FType = SAFDataType.SAFChar : .Size = 127 : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeVirtual) = True : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeIndex) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "NAME" : .FType = SAFDataType.SAFChar : .Size = 127 : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeVirtual) = True : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeUTF8) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "EXPORTCODE" : .FType = SAFDataType.SAFChar : .Size = 127 : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeVirtual) = True : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeUTF8) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                ' Unique, and reported as U_DRStore_DXCODE by saIndexes. When blank, Update fills
                ' it from GetDXCode before the uniqueness check.
                .Name = "DXCODE" : .FType = SAFDataType.SAFChar : .Size = 127 : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeVirtual) = True : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeUTF8) = True : .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(newField)
            newField = .newField
            With newField
                ' Unique index, reported as U_DRStore_CODE. IsValid rejects a row whose CODE is
                ' null or empty.
                .Name = "CODE" : .FType = SAFDataType.SAFChar : .Size = 127 : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeVirtual) = True : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeUTF8) = True : .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(newField)

            newField = .newField
            With newField
                ' Holds the key that the COMPLPRICELIST link field below uses to reach its price
                ' list.
                .Name = "IDCOMPLPRICELIST" : .FType = SAFDataType.SAFInteger : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeIndex) = True : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeCached) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "IDGRPRICELIST" : .FType = SAFDataType.SAFInteger : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeIndex) = True : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeCached) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                ' Non-unique index, reported as I_DRStore_IDGRCOMPANY, with no Unique entry. The
                ' GRCOMPANY link field resolves through this key.
                .Name = "IDGRCOMPANY" : .FType = SAFDataType.SAFInteger : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeIndex) = True : .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeCached) = True : .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With
            .Add(newField)


            newField = .newField
            With newField
                ' Child rows of DRSTORECATREL whose IDDRSTORE equals this record's ID. It is the
                ' only link here that combines the Members flag with Extended and Multiple.
                .Name = "DRSTORECATREL" : .FType = SAFDataType.SAFObject : .LinkObject = "DRSTORECATREL" : .LinkAttributes = LinkAttributeEnum.LinkAttributeExtended Or LinkAttributeEnum.LinkAttributeMembers Or LinkAttributeEnum.LinkAttributeMultiple : .LinkQuery = "IDDRSTORE=<?>" : With .LinkProperty : .Name = "IDDRSTORE" : .Value = "ID" : End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                ' COMPLPRICELIST and GRPRICELIST both target the GRPRICELIST type. They differ
                ' only in which local column (IDCOMPLPRICELIST or IDGRPRICELIST) fills the ID
                ' slot, and both are read-only.
                .Name = "COMPLPRICELIST" : .FType = SAFDataType.SAFObject : .LinkObject = "GRPRICELIST" : .LinkAttributes = LinkAttributeEnum.LinkAttributeReadOnly : .LinkQuery = "ID=<?>" : With .LinkProperty : .Name = "ID" : .Value = "IDCOMPLPRICELIST" : End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "GRPRICELIST" : .FType = SAFDataType.SAFObject : .LinkObject = "GRPRICELIST" : .LinkAttributes = LinkAttributeEnum.LinkAttributeReadOnly : .LinkQuery = "ID=<?>" : With .LinkProperty : .Name = "ID" : .Value = "IDGRPRICELIST" : End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                ' GRCOMMENT, GDOCUMENT, DCURBALANCESTORE and DRSTOCKRESERVE all follow one
                ' pattern: many rows of the target whose IDDRSTORE equals this record's ID. They
                ' differ only in their attribute flags.
                .Name = "GRCOMMENT" : .FType = SAFDataType.SAFObject : .LinkObject = "GRCOMMENT" : .LinkAttributes = LinkAttributeEnum.LinkAttributeExtended Or LinkAttributeEnum.LinkAttributeMultiple : .LinkQuery = "IDDRSTORE=<?>" : With .LinkProperty : .Name = "IDDRSTORE" : .Value = "ID" : End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "GDOCUMENT" : .FType = SAFDataType.SAFObject : .LinkObject = "GDOCUMENT" : .LinkAttributes = LinkAttributeEnum.LinkAttributeMultiple : .LinkQuery = "IDDRSTORE=<?>" : With .LinkProperty : .Name = "IDDRSTORE" : .Value = "ID" : End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "DCURBALANCESTORE" : .FType = SAFDataType.SAFObject : .LinkObject = "DCURBALANCESTORE" : .LinkAttributes = LinkAttributeEnum.LinkAttributeExtended Or LinkAttributeEnum.LinkAttributeMultiple : .LinkQuery = "IDDRSTORE=<?>" : With .LinkProperty : .Name = "IDDRSTORE" : .Value = "ID" : End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                ' Read-only single lookup of GRCOMPANY by ID, fed from IDGRCOMPANY.
                .Name = "GRCOMPANY" : .FType = SAFDataType.SAFObject : .LinkObject = "GRCOMPANY" : .LinkAttributes = LinkAttributeEnum.LinkAttributeReadOnly : .LinkQuery = "ID=<?>" : With .LinkProperty : .Name = "ID" : .Value = "IDGRCOMPANY" : End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "DRSTOCKRESERVE" : .FType = SAFDataType.SAFObject : .LinkObject = "DRSTOCKRESERVE" : .LinkAttributes = LinkAttributeEnum.LinkAttributeMultiple : .LinkQuery = "IDDRSTORE=<?>" : With .LinkProperty : .Name = "IDDRSTORE" : .Value = "ID" : End With
            End With
            .Add(newField)

        End With
        ' The base query is set only after the schema is complete.
        mData.Query = "SELECT * FROM DRSTORE"
    End Sub

    ''' <summary>
    ''' Used as the table name in AggregateRecords' lookup SQL and as the type name for audit and
    ''' log calls, so changing it changes all three.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return "DRStore"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    ''' <summary>
    ''' Save steps run in this order: fill or refresh DXCode, stamp TS, clear flag bit 256, fill
    ''' ExportCode, then check uniqueness. Generated codes are therefore part of the uniqueness
    ''' check. mData.Update runs only when no conflict is found.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        ' A blank DXCode is always generated, even when the option below is on. The copy from Code
        ' happens only when DXCode already has a value.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now
        ' The expression x And (x Xor 256) clears only bit 256. For x=257 it gives 257 And 1 = 1.
        ' For x=3 it gives 3 And 259 = 3. SYS_FLAGS must hold a number, because CInt on DBNull
        ' raises an exception before anything is saved.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)
        ' Filled independently of DXCode by its own GetDXCode call, and only when blank. An
        ' existing ExportCode is never replaced.
        If IsDBNull(mData.Field("ExportCode")) OrElse CStr(mData.Field("ExportCode")) = "" Then
            mData.Field("ExportCode") = GetDXCode(mData, "")
        End If
        ' An empty result means no unique-field conflict. Any other text is the message to report.
        Dim tmpStr = CheckUniqueFields(mData)
        If tmpStr <> "" Then
            ' Cancelling the edit also discards the generated codes, the TS stamp and the flag
            ' change made above. mData's saBufferUpdate is then switched off.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saBufferUpdate) = False
            ' The message goes into mData's attributes and this object's, where the caller of
            ' Update can read it.
            mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription) = tmpStr
            mErrorDescription = tmpStr
            Return False
        End If
        Return mData.Update()
    End Function

    ''' <summary>
    ''' Also called by Update when a uniqueness conflict aborts a save.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.saFindFirst) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads always go straight to mData. Writes of string or value-type data take a dotted name as
    ''' a path into a linked object. For example, "GRCOMPANY.Name" gives tmpInd=10, the link field
    ''' "GRCOMPANY" and the inner field "Name".
    ''' </summary>
    Private Property ISAFObject_field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Strings are reference types, so they are excluded explicitly. That sends them, like
            ' numbers and dates, through the dotted-path check, while other reference values
            ' (objects, arrays) are assigned as given.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' InStr is 1-based and returns 0 when there is no dot. Only the first dot splits
                ' the name, so "A.B.C" writes "B.C" into the object held in field A.
                If InStr(1, pIndex, ".") > 0 Then
                    ' saQueryUpdate is switched on in mData before the linked object is changed.
                    mData.Attributes(ISAFObjectAttributeEnum.saQueryUpdate) = True
                    Dim tmpInd As Integer = InStr(1, pIndex, ".")
                    ' The prefix must name a field whose value is an ISAFObject, such as one of
                    ' the SAFObject link fields. Any other value fails on this assignment.
                    Dim tmpOb As ISAFObject = mData.Field(Left(pIndex, tmpInd - 1))
                    tmpOb.Field(Mid(pIndex, tmpInd + 1)) = Value
                Else
                    mData.Field(pIndex) = Value
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter answers several attributes here and delegates the rest. The setter always
    ''' delegates, so setting saErrorDescription changes only mData's copy, while reading it still
    ''' returns mErrorDescription.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index
                ' Describes the indexes as a params tree. Entries for DXCODE and CODE carry
                ' Unique=True, and IDGRCOMPANY has only its column. This mirrors the index
                ' settings in InitFields, so the two need to be changed together.
                Case ISAFObjectAttributeEnum.saIndexes
                    Dim params As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "U_DRStore_DXCODE", "Unique") = True
                    ParamsValue(params, "U_DRStore_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(params, "U_DRStore_CODE", "Unique") = True
                    ParamsValue(params, "U_DRStore_CODE", "Field_1") = "CODE"
                    ParamsValue(params, "I_DRStore_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    Return params
                Case ISAFObjectAttributeEnum.saLinkedBOs
                    ' Bounds (82, 2) are inclusive, which gives 83 rows of three columns each. A
                    ' row holds a type name, the column in that type that holds a store ID, and a
                    ' Boolean flag. A new row needs the first bound raised, otherwise the
                    ' assignment is out of range.
                    Dim params(82, 2)
                    params(0, 0) = "GRArtCompletionRow"
                    params(0, 1) = "IDDRSTORE"
                    params(0, 2) = True

                    params(1, 0) = "GRArticle"
                    params(1, 1) = "IDDRSTORE"
                    params(1, 2) = True

                    params(2, 0) = "GRArtCompletion"
                    params(2, 1) = "IDDRSTORE"
                    params(2, 2) = True

                    params(3, 0) = "DRStoreCatRel"
                    params(3, 1) = "IDDRSTORE"
                    params(3, 2) = False

                    params(4, 0) = "CPReportRow"
                    params(4, 1) = "IDDRSTORE"
                    params(4, 2) = False

                    params(5, 0) = "GDDraftRow"
                    params(5, 1) = "IDDRSTORE"
                    params(5, 2) = True

                    params(6, 0) = "GUDocumentRow"
                    params(6, 1) = "IDDRSTORE"
                    params(6, 2) = True

                    params(7, 0) = "GRComment"
                    params(7, 1) = "IDDRSTORE"
                    params(7, 2) = False

                    params(8, 0) = "GDocument"
                    params(8, 1) = "IDDRSTORE"
                    params(8, 2) = True

                    ' A type that refers to a store through more than one column, here IDD_DRSTORE
                    ' and IDC_DRSTORE, gets one row per column.
                    params(9, 0) = "BBookingRow"
                    params(9, 1) = "IDD_DRSTORE"
                    params(9, 2) = True

                    params(10, 0) = "BBookingRow"
                    params(10, 1) = "IDC_DRSTORE"
                    params(10, 2) = True

                    params(11, 0) = "BDBookingORow"
                    params(11, 1) = "IDD_DRSTORE"
                    params(11, 2) = True

                    params(12, 0) = "BDBookingORow"
                    params(12, 1) = "IDC_DRSTORE"
                    params(12, 2) = True

                    params(13, 0) = "BTBookingRow"
                    params(13, 1) = "IDD_DRSTORE"
                    params(13, 2) = False

                    params(14, 0) = "BTBookingRow"
                    params(14, 1) = "IDC_DRSTORE"
                    params(14, 2) = False

                    params(15, 0) = "BPBookingRow"
                    params(15, 1) = "IDD_DRSTORE"
                    params(15, 2) = False

                    params(16, 0) = "BPBookingRow"
                    params(16, 1) = "IDC_DRSTORE"
                    params(16, 2) = False

                    params(17, 0) = "BQClosingRelation"
                    params(17, 1) = "IDDRSTORE"
                    params(17, 2) = True

                    params(18, 0) = "BQClosingRelationRow"
                    params(18, 1) = "IDDRSTORE"
                    params(18, 2) = True

                    params(19, 0) = "BPBalanceRow"
                    params(19, 1) = "IDDRSTORE"
                    params(19, 2) = False

                    params(20, 0) = "BPDaybookRow"
                    params(20, 1) = "IDD_DRSTORE"
                    params(20, 2) = False

                    params(21, 0) = "BPDaybookRow"
                    params(21, 1) = "IDC_DRSTORE"
                    params(21, 2) = False

                    params(22, 0) = "BPFlowRow"
                    params(22, 1) = "IDDRSTORE"
                    params(22, 2) = False

                    params(23, 0) = "BPGLedgerRow"
                    params(23, 1) = "IDDRSTORE"
                    params(23, 2) = False

                    params(24, 0) = "BPGLedgerRow"
                    params(24, 1) = "IDCORRESPDRSTORE"
                    params(24, 2) = False

                    params(25, 0) = "MOFillOrder"
                    params(25, 1) = "IDPRODSTORE"
                    params(25, 2) = True

                    params(26, 0) = "MOFillOrder"
                    params(26, 1) = "IDDRSTORE"
                    params(26, 2) = True

                    params(27, 0) = "MROperation"
                    params(27, 1) = "IDDRSTORE"
                    params(27, 2) = True

                    params(28, 0) = "MRBOMRow"
                    params(28, 1) = "IDDRSTORE"
                    params(28, 2) = True

                    params(29, 0) = "MOOrder"
                    params(29, 1) = "IDDRSTORE"
                    params(29, 2) = True

                    params(30, 0) = "MOOperation"
                    params(30, 1) = "IDDRSTORE"
                    params(30, 2) = True

                    params(31, 0) = "MOMaterial"
                    params(31, 1) = "IDDRSTORE"
                    params(31, 2) = True

                    params(32, 0) = "MOBOM"
                    params(32, 1) = "IDDRSTORE"
                    params(32, 2) = True

                    params(33, 0) = "MRRouteArtRel"
                    params(33, 1) = "IDDRSTORE"
                    params(33, 2) = True

                    params(34, 0) = "VDVoucherAddEntry"
                    params(34, 1) = "IDD_DRSTORE"
                    params(34, 2) = True

                    params(35, 0) = "VDVoucherAddEntry"
                    params(35, 1) = "IDC_DRSTORE"
                    params(35, 2) = True

                    params(36, 0) = "VDVoucherRow"
                    params(36, 1) = "IDDRSTORE"
                    params(36, 2) = True

                    params(37, 0) = "ERPersonSupplies"
                    params(37, 1) = "IDSENDERSTORE"
                    params(37, 2) = True

                    params(38, 0) = "ERPersonSupplies"
                    params(38, 1) = "IDRECEIVERSTORE"
                    params(38, 2) = True

                    params(39, 0) = "DRPosition"
                    params(39, 1) = "IDDRSTORE"
                    params(39, 2) = True

                    params(40, 0) = "DPPositionReport"
                    params(40, 1) = "IDDRSTORE"
                    params(40, 2) = False

                    params(41, 0) = "PDInvoiceRow"
                    params(41, 1) = "IDDRSTORE"
                    params(41, 2) = True

                    params(42, 0) = "PDOrderRow"
                    params(42, 1) = "IDDRSTORE"
                    params(42, 2) = True

                    params(43, 0) = "PDOrderRow"
                    params(43, 1) = "IDSENDERSTORE"
                    params(43, 2) = True

                    params(44, 0) = "PDOrder"
                    params(44, 1) = "IDSENDERSTORE"
                    params(44, 2) = True

                    params(45, 0) = "SDInvoiceRow"
                    params(45, 1) = "IDDRSTORE"
                    params(45, 2) = True

                    params(46, 0) = "SDOrderRow"
                    params(46, 1) = "IDDRSTORE"
                    params(46, 2) = True

                    params(47, 0) = "SPShipmentRow"
                    params(47, 1) = "IDDRSTORE"
                    params(47, 2) = False

                    params(48, 0) = "SPShipmentRow"
                    params(48, 1) = "IDSENDERSTORE"
                    params(48, 2) = False

                    params(49, 0) = "SDSupplyRow"
                    params(49, 1) = "IDDRSTORE"
                    params(49, 2) = True

                    params(50, 0) = "GDContract"
                    params(50, 1) = "IDDRSTORE"
                    params(50, 2) = True

                    params(51, 0) = "GDContractRow"
                    params(51, 1) = "IDDRSTORE"
                    params(51, 2) = True

                    params(52, 0) = "GPCReportRow"
                    params(52, 1) = "IDDRSTORE"
                    params(52, 2) = False

                    params(53, 0) = "DDStoreDRow"
                    params(53, 1) = "IDSENDERSTORE"
                    params(53, 2) = True

                    params(54, 0) = "DDStoreDRow"
                    params(54, 1) = "IDRECEIVERSTORE"
                    params(54, 2) = True

                    params(55, 0) = "DDMovement"
                    params(55, 1) = "IDSENDERSTORE"
                    params(55, 2) = True

                    params(56, 0) = "DCurDRStockReserve"
                    params(56, 1) = "IDDRSTORE"
                    params(56, 2) = True

                    params(57, 0) = "DCurBalanceStore"
                    params(57, 1) = "IDDRSTORE"
                    params(57, 2) = False

                    params(58, 0) = "DBalanceStore"
                    params(58, 1) = "IDDRSTORE"
                    params(58, 2) = True

                    params(59, 0) = "DPAMovementAmount"
                    params(59, 1) = "IDDRSTORE"
                    params(59, 2) = False

                    params(60, 0) = "DPAMovementRow"
                    params(60, 1) = "IDDRSTORE"
                    params(60, 2) = False

                    params(61, 0) = "DPRevaluationRow"
                    params(61, 1) = "IDDRSTORE"
                    params(61, 2) = False

                    params(62, 0) = "DPSRPredictionRow"
                    params(62, 1) = "IDDRSTORE"
                    params(62, 2) = False

                    params(63, 0) = "WRPayAccount"
                    params(63, 1) = "IDDRSTORE"
                    params(63, 2) = True

                    params(64, 0) = "WRPayHoldback"
                    params(64, 1) = "IDDRSTORE"
                    params(64, 2) = True

                    params(65, 0) = "WRPerson"
                    params(65, 1) = "IDDRSTORE"
                    params(65, 2) = True

                    params(66, 0) = "WRPersonAccount"
                    params(66, 1) = "IDDRSTORE"
                    params(66, 2) = True

                    params(67, 0) = "WRPersonHoldback"
                    params(67, 1) = "IDDRSTORE"
                    params(67, 2) = True

                    params(68, 0) = "WDocumentRow"
                    params(68, 1) = "IDDRSTORE"
                    params(68, 2) = True

                    params(69, 0) = "WQReportRow"
                    params(69, 1) = "IDDRSTORE"
                    params(69, 2) = False

                    params(70, 0) = "WPStatementRow"
                    params(70, 1) = "IDDRSTORE"
                    params(70, 2) = False

                    params(71, 0) = "WPPersonRows"
                    params(71, 1) = "IDDRSTORE"
                    params(71, 2) = False

                    params(72, 0) = "WPPayrollTaxRow"
                    params(72, 1) = "IDDRSTORE"
                    params(72, 2) = False

                    params(73, 0) = "WPReportRow"
                    params(73, 1) = "IDDRSTORE"
                    params(73, 2) = False

                    params(74, 0) = "WRScheduleDoc"
                    params(74, 1) = "IDDRSTORE"
                    params(74, 2) = True

                    params(75, 0) = "WRScheduleRecRow"
                    params(75, 1) = "IDDRSTORE"
                    params(75, 2) = True

                    params(76, 0) = "WRShiftRow"
                    params(76, 1) = "IDDRSTORE"
                    params(76, 2) = True

                    params(77, 0) = "DPInventoryBRow"
                    params(77, 1) = "IDDRSTORE"
                    params(77, 2) = False

                    params(78, 0) = "DPInventoryBRow"
                    params(78, 1) = "IDRECEIVERSTORE"
                    params(78, 2) = False

                    params(79, 0) = "CADocRow"
                    params(79, 1) = "IDSENDERSTORE"
                    params(79, 2) = True

                    params(80, 0) = "CADocRow"
                    params(80, 1) = "IDRECEIVERSTORE"
                    params(80, 2) = True

                    params(81, 0) = "DRStockReserve"
                    params(81, 1) = "IDDRSTORE"
                    params(81, 2) = True

                    params(82, 0) = "MOCompletion"
                    params(82, 1) = "IDDRSTORE"
                    params(82, 2) = True

                    Return params
                ' Returns this wrapper's message, not mData's. Errors that only mData recorded
                ' show here only after IsValid has copied them.
                Case ISAFObjectAttributeEnum.saErrorDescription
                    Return mErrorDescription
                ' These three attributes return fixed values no matter what mData holds.
                Case ISAFObjectAttributeEnum.saDoBeginTrans
                    Return False
                Case ISAFObjectAttributeEnum.saIsTemplate
                    Return False
                Case ISAFObjectAttributeEnum.saObjectClass
                    Return 39
            End Select
            ' Every other attribute, including any set through this property, comes from mData.
            Return mData.Attributes(index)
        End Get
        Set(ByVal Value As Object)
            mData.Attributes(index) = Value
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates mData, links it back to this wrapper and to the connection, and
    ''' builds the schema. Later assignments replace only mSAFConnect, and mData keeps the
    ''' connection it was given first.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The wrapper becomes mData's parent before InitFields runs, so the schema is
                ' built on an object that is already fully wired.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stores the value for callers. No method in this class reads mParent.
    ''' </summary>
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
