' Wraps a generic data object, obtained from the connection, as the COM-visible object for
' department categories. Nearly every member forwards to that inner object, and this class adds
' the field layout, validation, a record-aggregation command, a unique-field check before saving,
' and fixed answers for some attributes. The SAFConnect setter must run first, because it creates
' the inner object, points it back here and builds its fields; until then every forwarding member
' would hit Nothing. IsValid and a refused Update keep their message in a private field that the
' saErrorDescription attribute returns. Option Compare Text makes every string comparison in the
' file ignore case, including the Select Case on command names.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFUnManagedObjectNS
Imports Mellaria.SAF.XMLReporting.ISAFReportingNS
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.MemoryStreamNS.IMemoryStreamNS
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' Exposed to COM with ISAFObject as its default interface and no generated class interface, and
''' every member is Private, so callers reach this object only through ISAFObject.
''' </summary>
<ClassInterface(ClassInterfaceType.None), _
 ComVisible(True), _
 ProgId("GRDepartmentCat_NET.GRDepartmentCat"), _
 ComDefaultInterface(GetType(ISAFObject))> _
Public Class GRDepartmentCat

    Implements ISAFObject

    ''' <summary>
    ''' Connection given through the SAFConnect setter; used for translation, queries, audit checks,
    ''' user options and logging.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the records, fields and query; created on the first SAFConnect
    ''' assignment and not replaced afterwards.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Last message from IsValid or a refused Update. Passing checks never clear it, so after a
    ''' failure it keeps the old text until another failure overwrites it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Checks run in order and stop at the first failure: the inner object's own validation, then
    ''' an empty record set passes, then Code must be filled, then the category-name rule. Each
    ''' failure leaves its message in mErrorDescription.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            'Default
            If Not mData.IsValid Then
                ' The description is copied because reading saErrorDescription on this object
                ' returns mErrorDescription, not the data object's text.
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription))
                IsValid = False
                Exit Property
            End If

            ' With no current record there is no field to read, so the object counts as valid.
            If mData.EOF Then
                IsValid = True
                Exit Property
            End If

            ' OrElse stops before CStr when Code is DBNull, which CStr cannot convert.
            If IsDBNull(mData.field("Code")) _
            OrElse CStr(mData.field("Code")) = "" Then
                ' The message is the translated field name followed directly by the translated
                ' must-have-a-value text, with no separator added.
                mErrorDescription = mSAFConnect.Parent.Translate("Code") _
                    & mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                IsValid = False
                Exit Property
            End If

            Dim objectRS As ISAFObject
            Dim tn As String
            ' For SAFType "GRDepartmentCat" (15 characters) this gives "GRDepartment", so the
            ' query below names tables GRDepartmentCatRel and GRDepartmentCat and columns
            ' IDGRDepartment and IDGRDepartmentCat. The trim depends on SAFType ending in three
            ' extra characters.
            tn = Left(SAFType, Len(SAFType) - 3) 'Remove the Cat from the SAFType
            ' A record may be linked to several categories, but not to two with the same Category
            ' text. The query takes the records linked to this category and returns any that are
            ' linked more than once to categories with this Category value. An empty or null
            ' Category skips the check.
            If Not IsDBNull(mData.field("Category")) AndAlso Trim(mData.field("Category")) <> "" Then
                'Check that no record is linked to two categories with the same name
                objectRS = mSAFConnect.Parent.InitObject( _
                    "select top 1 A.ID" & tn & ", B.Category" _
                    & vbCrLf & "from " & tn & "CatRel A with (nolock) inner join " & tn & "Cat B with (nolock) on A.ID" _
                        & tn & "Cat=B.ID" _
                        & vbCrLf & "where B.Category=N'" & Replace(Trim(mData.field("Category")), "'", "''") & "'" _
                            & vbCrLf & "      and A.ID" & tn & " in (select ID" & tn & " from " & tn & "CatRel where ID" & tn & "Cat=" _
                            & CType(mData.field("ID"), String) & ")" _
                            & vbCrLf & "group by A.ID" & tn & ", B.Category" _
                            & vbCrLf & "having Count(*)>1", "", "", "", SAFRecordSetType.saReadOnly)
                ' Any returned row means some linked record would have two categories with this
                ' name. Top 1 is enough because only existence matters.
                If Not objectRS.EOF Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_CatName") _
                       & " " & mSAFConnect.Parent.Translate("Err_CatRel")
                    IsValid = False
                    Exit Property
                End If
            End If

            IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' Calls AggrRec once for each entry under the "ID" node of params, reading each entry's value
    ''' with an empty key as the source record ID, and skips zero IDs. A failed merge clears cOK but
    ''' the loop goes on, so every source is still tried. For entries 7, 0 and 9, AggrRec runs for 7
    ''' and 9 only. The result is True only if none failed.
    ''' </summary>
    Private Function AggregateRecords(ByRef params As ISAFParams)
        Dim sourceID As Integer
        Dim cOK As Boolean = True
        Dim childParams As ISAFParams
        Dim target As ISAFObject

        For Each childParams In ServFunctions.SAFServFunctions.ParamsObject(params, "ID")
            sourceID = CInt(ServFunctions.SAFServFunctions.ParamsValue(childParams, ""))

            If sourceID <> 0 Then
                If Not ServFunctions.SAFServFunctions.AggrRec(mData, sourceID, params) Then cOK = False
            End If
        Next

        If cOK = True Then
            ' A log entry is written only when the audit level for this type is full and the row
            ' named by the "TargetID" param exists; the entry carries that row's Code. A missing
            ' target writes no log but still returns True.
            If mSAFConnect.GetAudit(0, "REGISTER", SAFType, 0, SAFAuditEnum.SAFAuditFull) = SAFAuditEnum.SAFAuditFull Then
                target = mSAFConnect.Parent.InitObject("SELECT Code FROM " & SAFType & " WHERE ID=" & CInt(ServFunctions.SAFServFunctions.ParamsValue(params, "TargetID")), "", "", "", SAFRecordSetType.saReadOnly)
                If Not target.EOF Then
                    mSAFConnect.WriteLog(LogActionEnum.saLogUpdate, SAFType, CInt(ServFunctions.SAFServFunctions.ParamsValue(params, "TargetID")), SAFType & " Aggregated/Updated", CStr(target.field("code")))
                End If
            End If
            AggregateRecords = True
            Exit Function
        End If

        AggregateRecords = False 'If not ok

    End Function

    ''' <summary>
    ''' When no params are passed, a new set is made. A nonzero pID is stored as entry "1" under
    ''' "ID", which is the layout AggregateRecords reads. So Execute("AggregateRecords", , 42)
    ''' merges record 42, and because params is ByRef the caller gets the created set back. A zero
    ''' pID leaves the set empty, so nothing is merged but True is still returned.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If

        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
            ' Any other command name goes unchanged to the inner object with the same params.
            Case Else
                Return mData.Execute(name, params)
        End Select

    End Function

    ''' <summary>
    ''' Clears the inner field list first, so a repeat call rebuilds rather than appends. It then
    ''' adds nine field definitions and sets the base query last. Names and index types here must
    ''' stay in line with the saIndexes attribute, which names ID, NAME, DXCODE and CODE.
    ''' </summary>
    Private Sub InitFields()


        Dim newField As ISAFField

        With mData.Fields
            .Clear()


            newField = .newField
            With newField
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.sysFLDREQUIRED) = True
                .Attributes(ISAFFieldAttributeEnum.sysFLDUPDATABLE) = True
                ' ID is the only primary-index field; both the category query in IsValid and the
                ' link field below join on it.
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(newField)


            newField = .newField
            With newField
                ' Update clears bit 256 of this value on every save.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.sysFLDUPDATABLE) = True
            End With
            .Add(newField)


            newField = .newField
            With newField
                .Name = "RECORD_STATE"
                .FType = SAFDataType.SAFChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.sysFLDBROWSABLE) = True
            End With
            .Add(newField)


            newField = .newField
            With newField
                ' Update stamps this with the current time on every save.
                .Name = "TS"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.sysFLDUPDATABLE) = True
            End With
            .Add(newField)


            newField = .newField
            With newField
                .Name = "NAME"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sysFLDINDEXABLE) = True
                .Attributes(ISAFFieldAttributeEnum.sysFLDBROWSABLE) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With
            .Add(newField)


            newField = .newField
            With newField
                .Name = "DXCODE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sysFLDINDEXABLE) = True
                .Attributes(ISAFFieldAttributeEnum.sysFLDBROWSABLE) = True
                ' DXCODE and CODE are unique, matching the unique indexes given
                ' under saIndexes.
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(newField)


            newField = .newField
            With newField
                .Name = "CODE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sysFLDINDEXABLE) = True
                .Attributes(ISAFFieldAttributeEnum.sysFLDBROWSABLE) = True
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(newField)


            newField = .newField
            With newField
                .Name = "CATEGORY"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sysFLDINDEXABLE) = True
                .Attributes(ISAFFieldAttributeEnum.sysFLDBROWSABLE) = True
            End With
            .Add(newField)


            newField = .newField
            With newField
                ' Object-typed field whose value is a linked GRDEPARTMENTCATREL object. The link
                ' property ties that object's IDGRDEPARTMENTCAT column to this record's ID field.
                .Name = "GRDEPARTMENTCATREL"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRDEPARTMENTCATREL"
                .LinkAttributes = LinkAttributeEnum.sysLINKATTBROWSABLE + LinkAttributeEnum.sysLINKATTEXTERNAL + LinkAttributeEnum.sysLINKATTUPDATABLE
                .LinkQuery = "IDGRDEPARTMENTCAT=<?>"
                With .LinkProperty
                    .Name = "IDGRDEPARTMENTCAT"
                    .Value = "ID"
                End With
            End With
            .Add(newField)

        End With

        mData.Query = "SELECT * FROM GRDEPARTMENTCAT"

    End Sub

    ''' <summary>
    ''' Type name used to build table names in IsValid and AggregateRecords and as the type in audit
    ''' and log calls.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
    Get
        SAFType = "GRDepartmentCat"
    End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    ''' <summary>
    ''' Before saving, this fills DXCode when it is blank, or copies Code into it when the
    ''' UpdateRegisterXML user option is on. It then stamps TS and clears bit 256 of SYS_FLAGS: for
    ''' 261, 261 Xor 256 is 5 and 261 And 5 is 5; for 5, 5 Xor 256 is 261 and 5 And 261 is still 5.
    ''' Other bits are kept. Only a passing unique check reaches mData.Update.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        'Verify if the code is filled
        If IsDBNull(mData.field("DXCode")) OrElse CStr(mData.field("DXCode")) = "" Then
            mData.field("DXCode") = ServFunctions.SAFServFunctions.GetDXCode(mData, "")
        ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
            mData.field("DXCode") = mData.field("Code") 'during the time a udate is made to the code there is no uniqueness of this field. In sysDocS it is unique in sysDocX
        End If

        'Update the Revision
        mData.field("TS") = Now
        'remove the FLG_COMPLETE
        mData.Field("SYS_FLAGS") = CInt(mData.field("SYS_FLAGS")) And (CInt(mData.field("SYS_FLAGS")) Xor 256)

        ' An empty result means no unique field clashes; any other text is kept as the error
        ' message.
        Dim s As String = ServFunctions.SAFServFunctions.CheckUniqueFields(mData)
        If s <> "" Then
            ' On a unique-field clash the pending edit is cancelled, buffered update is switched
            ' off, and the message is left on the data object before returning False.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saBufferUpdate) = False
            mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription) = s
            mErrorDescription = s
            ISAFObject_Update = False
            Exit Function
        End If

        ISAFObject_Update = mData.Update
    End Function

    ''' <summary>
    ''' From here on most members forward unchanged to mData. Only Field, Attributes, SAFConnect and
    ''' Parent add logic of their own.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
    Get
        ISAFObject_Count = mData.Count
    End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saFindFirst) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.changeStructure
        ISAFObject_ChangeStructure = mData.changeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
    Get
        ISAFObject_LinkProperty = mData.LinkProperty
    End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal Rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.getRows
        ISAFObject_GetRows = mData.getRows(Rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
    Get
        ISAFObject_Fields = mData.Fields
    End Get
    End Property

    ''' <summary>
    ''' Object values other than strings are passed as references. A dotted name such as
    ''' "Link.Field" is split at the first dot, so "A.B.C" sets field "B.C" on sub-object A, with
    ''' saQueryUpdate turned on first. Plain values are set as values.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
        ISAFObject_Field = mData.Field(pIndex)
    End Get
    Set(ByVal Value As Object)
        ' IsReference is true for reference-type values. Strings are excluded here so a string
        ' value still reaches the dotted-name test below.
        If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
            mData.Field(pIndex) = Value
        ElseIf InStr(1, pIndex, ".") > 0 Then
            mData.Attributes(ISAFObjectAttributeEnum.saQueryUpdate) = True

            Dim p As Integer
            Dim pObject As ISAFObject

            p = InStr(1, pIndex, ".")
            ' The part before the first dot names an object-typed field such as
            ' GRDEPARTMENTCATREL. The rest is passed on whole, so any deeper dots are resolved by
            ' that sub-object.
            pObject = mData.Field(Left(pIndex, p - 1))
            pObject.Field(Mid(pIndex, p + 1)) = Value
        Else
            mData.Field(pIndex) = Value
        End If
    End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
    Get
        ISAFObject_Order = mData.Order
    End Get
    Set(ByVal Value As String)
        mData.Order = Value
    End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
    Get
        ISAFObject_Filter = mData.Filter
    End Get
    Set(ByVal Value As String)
        mData.Filter = Value
    End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
    Get
        ISAFObject_Query = mData.Query
    End Get
    Set(ByVal Value As String)
        mData.Query = Value
    End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
    Get
        ISAFObject_BOF = mData.BOF
    End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
    Get
        ISAFObject_EOF = mData.EOF
    End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
    Get
        ISAFObject_Bookmark = mData.Bookmark
    End Get
    Set(ByVal Value As Object)
        mData.Bookmark = Value
    End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
        ' Only the getter has special cases. The setter forwards every index to mData, so setting
        ' saErrorDescription or saDoBeginTrans changes the inner object but not what these cases
        ' return.
        Select Case index
            ' Describes indexes grouped by index name, with Field_1 as the first column: ID is
            ' both clustered and primary, NAME has a plain index, and DXCODE and CODE each have a
            ' unique one.
            Case ISAFObjectAttributeEnum.saIndexes
                Dim param As ISAFParams
                param = mSAFConnect.Parent.newISAFParams
                ServFunctions.SAFServFunctions.ParamsValue(param, "Clustered") = "ID"
                ServFunctions.SAFServFunctions.ParamsValue(param, "Primary") = "ID"
                ServFunctions.SAFServFunctions.ParamsValue(param, "I_GRDepartmentCat_NAME", "Field_1") = "NAME"
                ServFunctions.SAFServFunctions.ParamsValue(param, "U_GRDepartmentCat_DXCODE", "Unique") = True
                ServFunctions.SAFServFunctions.ParamsValue(param, "U_GRDepartmentCat_DXCODE", "Field_1") = "DXCODE"
                ServFunctions.SAFServFunctions.ParamsValue(param, "U_GRDepartmentCat_CODE", "Unique") = True
                ServFunctions.SAFServFunctions.ParamsValue(param, "U_GRDepartmentCat_CODE", "Field_1") = "CODE"
                Return param
            'Relationships for Cascade Delete
            Case ISAFObjectAttributeEnum.saLinkedBOs
                'Cascade(0,0) sub object (String)
                'Cascade(0,1) field for reference (String)
                'Cascade(0,2) true or false depending if you want or not to the system to check if the cascade
                '   object is instantiated (Boolean)
                Dim Cascade(6, 2) As Object
                ' The array bounds 6 and 2 give seven rows and three columns. All seven dependent
                ' types link back through the same IDGRDEPARTMENTCAT column, and the instantiation
                ' check is off for each.
                Cascade(0, 0) = "GRDepartmentCatRel"
                Cascade(0, 1) = "IDGRDEPARTMENTCAT"
                Cascade(0, 2) = False
                Cascade(1, 0) = "BPBalance"
                Cascade(1, 1) = "IDGRDEPARTMENTCAT"
                Cascade(1, 2) = False
                Cascade(2, 0) = "BPDaybook"
                Cascade(2, 1) = "IDGRDEPARTMENTCAT"
                Cascade(2, 2) = False
                Cascade(3, 0) = "BPFlow"
                Cascade(3, 1) = "IDGRDEPARTMENTCAT"
                Cascade(3, 2) = False
                Cascade(4, 0) = "BPGLedger"
                Cascade(4, 1) = "IDGRDEPARTMENTCAT"
                Cascade(4, 2) = False
                Cascade(5, 0) = "VPInvoicesMadeOut"
                Cascade(5, 1) = "IDGRDEPARTMENTCAT"
                Cascade(5, 2) = False
                Cascade(6, 0) = "VPSettlements"
                Cascade(6, 1) = "IDGRDEPARTMENTCAT"
                Cascade(6, 2) = False
                Return Cascade
            ' Only IsValid and a refused Update set this text. Until then, it is empty.
            Case ISAFObjectAttributeEnum.saErrorDescription
                Return mErrorDescription
            ' Always False, whatever value was set through the setter.
            Case ISAFObjectAttributeEnum.saDoBeginTrans
                Return False
            Case ISAFObjectAttributeEnum.saIsTemplate
                Return False
            Case ISAFObjectAttributeEnum.saObjectClass
                ' Fixed class number returned as is, without asking mData.
                Return 3031
            Case Else
                ' Every other attribute is read from the inner object.
                ISAFObject_Attributes = mData.Attributes(index)
        End Select
    End Get

    Set(ByVal Value As Object)
        mData.Attributes(index) = Value
    End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
    Get
        ISAFObject_Tag = mData.Tag
    End Get
    Set(ByVal Value As Object)
        mData.Tag = Value
    End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
    Get
        ISAFObject_SAFConnect = mSAFConnect
    End Get
    Set(ByVal Value As ISAFConnect)
        mSAFConnect = Value

        ' The inner object is created only on the first assignment. Later assignments change
        ' mSAFConnect, but the inner object keeps the connection it was given then.
        If mData Is Nothing Then
            mData = mSAFConnect.GetISAFObjectImpl
            ' Points the inner object back at this wrapper before its connection and fields are
            ' set.
            mData.Parent = Me
            mData.SAFConnect = mSAFConnect
            'Init the fields
            InitFields()
        End If
    End Set
    End Property

    ''' <summary>
    ''' Stores and returns the parent as given; the inner object's own Parent stays set to this
    ''' wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
    Get
        ISAFObject_Parent = mParent
    End Get
    Set(ByVal Value As ISAFObject)
        'Set the Parent
        mParent = Value
    End Set
    End Property

End Class
