' Exposes a project-category business object to COM clients through the ISAFObject interface by
' wrapping a generic implementation object taken from the connection and forwarding most members
' to it. Setting SAFConnect must come first, because it creates that inner object, links it back
' to this class and defines the GRPROJECTCAT field layout and base query, and nearly every other
' member dereferences it. Local behaviour is added in a few places. IsValid checks the code and
' looks for duplicate category names on related projects. Update fills DXCode, stamps TS, clears
' one flag bit and checks unique fields. Execute routes AggregateRecords to a local merge routine,
' and Attributes answers index, linked-type and class queries itself. Error text from validation
' and update is kept in one field and read back through the error-description attribute.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' The ProgID is how COM clients create the class. ClassInterfaceType.None stops an automatic class
''' interface from being generated, so clients see only ISAFObject, which is also the declared
''' default interface.
''' </summary>
<System.Runtime.InteropServices.ProgID("GRProjectCat_NET.GRProjectCat")>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class GRProjectCat
    Implements ISAFObject

    'local variable(s) to hold property value(s)
    Private mSAFConnect As ISAFConnect 'local copy
    ''' <summary>
    ''' The inner implementation object. It is created lazily in the SAFConnect setter, and until
    ''' then every delegating member would fail on a null reference.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' This is only stored and returned by the Parent property. It is not the object that
    ''' mData.Parent points to, which is always this instance.
    ''' </summary>
    Private mParent As ISAFObject 'local copy
    ''' <summary>
    ''' Holds the last error from IsValid or Update. The Attributes getter returns it for
    ''' saErrorDescription instead of asking mData.
    ''' </summary>
    Private mErrorDescription As String = ""

#Region "ISAFObject_IsValid"
    ''' <summary>
    ''' The checks run in order and stop at the first that decides. An invalid inner object copies
    ''' its error text and fails. An empty recordset (EOF) counts as valid, so field reads never run
    ''' past the end. A null or empty Code fails. Otherwise a non-empty Category triggers the
    ''' duplicate-category query.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' When the inner object's own validation fails, its error text is copied here so that
            ' callers reading saErrorDescription on this object see the same message.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription)
                ISAFObject_IsValid = False
            ElseIf mData.EOF Then
                ISAFObject_IsValid = True
            ElseIf IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message is the translated field caption followed directly by the translated
                ' "must have a value" text, with no separator added.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault)
                ISAFObject_IsValid = False
            Else
                Dim defClass As ISAFObject
                ' Drops the last three characters of the type name. For "GRProjectCat" this gives
                ' "GRProject", so the query reads GRProjectCatRel and GRProjectCat and joins on
                ' IDGRProject and IDGRProjectCat.
                Dim ClassName As String = Left(Me.ISAFObject_SAFType, Len(Me.ISAFObject_SAFType) - 3)
                ' Category must be present and non-blank after trimming. Otherwise the category
                ' check is skipped and the record is valid.
                If Not IsDBNull(mData.Field("Category")) AndAlso Trim(mData.Field("Category")) <> "" Then
                    ' Takes every project linked to this record's ID through the relation table.
                    ' For each one, it counts that project's category links whose Category equals
                    ' this record's trimmed Category, and returns a row when the count exceeds
                    ' one. Single quotes in the Category are doubled so the value stays inside the
                    ' N'...' literal.
                    defClass = mSAFConnect.Parent.InitObject("select top 1 A.ID" & ClassName & ", B.Category" & vbCrLf & "from " & ClassName & "CatRel A with (nolock) inner join " & ClassName & "Cat B with (nolock) on A.ID" & ClassName & "Cat=B.ID" & vbCrLf & "where B.Category=N'" & Replace(Trim(mData.Field("Category")), "'", "''") & "'" & vbCrLf & "      and A.ID" & ClassName & " in (select ID" & ClassName & " from " & ClassName & "CatRel where ID" & ClassName & "Cat=" & CStr(mData.Field("ID")) & ")" & vbCrLf & "group by A.ID" & ClassName & ", B.Category" & vbCrLf & "having Count(*)>1", "", "", "", SAFRecordSetType.saReadOnly)
                    ' Any returned row means some project would hold two categories with the same
                    ' Category. Returning here skips the True assignment below.
                    If Not defClass.EOF Then
                        mErrorDescription = mSAFConnect.Parent.Translate("Err_CatName", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault) & " " & mSAFConnect.Parent.Translate("Err_CatRel", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault)
                        Return False
                    End If
                End If
                ISAFObject_IsValid = True

            End If
        End Get
    End Property
#End Region
    ''' <summary>
    ''' There is no declared return type, so the result is an Object holding True or False. Each
    ''' "ID" entry in params is merged into the current record through AggrRec. A failed merge marks
    ''' the result False, but the loop still processes the remaining IDs.
    ''' </summary>
    Private Function AggregateRecords(ByRef params As ISAFParams)

        Dim sourceID As Integer
        Dim target As ISAFObject
        Dim returnValue As Boolean = True
        Dim oParam As ISAFParams
        ' ParamsObject yields the entries grouped under "ID". Execute fills this group with a
        ' single "1" entry when it builds params from pID.
        For Each oParam In SAFServFunctions.ParamsObject(params, "ID")
            sourceID = SAFServFunctions.ParamsValue(oParam, "")
            ' The Integer is used as a Boolean here, so a zero ID is skipped without counting as a
            ' failure.
            If sourceID Then
                ' The full params object is passed on with each call, not just the single entry.
                If Not SAFServFunctions.AggrRec(mData, sourceID, params) Then
                    returnValue = False
                End If
            End If
        Next

        ' The audit entry is written only when every merge succeeded.
        If returnValue Then
            ' A log entry is written only when the returned audit level equals SAFAuditFull. Any
            ' lower level skips the lookup and the log but still returns True.
            If mSAFConnect.GetAudit(0, "REGISTER", Me.ISAFObject_SAFType, 0, SAFAuditEnum.SAFAuditFull) = SAFAuditEnum.SAFAuditFull Then
                ' TargetID must convert with CInt, and its row is read only to get its Code for
                ' the log text.
                target = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.ISAFObject_SAFType & " WHERE ID=" & CInt(SAFServFunctions.ParamsValue(params, "TargetID")), "", "", "", SAFRecordSetType.saReadOnly)
                ' If the target row is missing, nothing is logged, and the method still returns
                ' True.
                If Not target.EOF Then mSAFConnect.WriteLog(LogActionEnum.saLogUpdate, Me.ISAFObject_SAFType, SAFServFunctions.ParamsValue(params, "TargetID"), Me.ISAFObject_SAFType & " Aggregated/Updated", target.Field("code"), 0)
            End If
            AggregateRecords = True
        Else
            AggregateRecords = False
        End If
    End Function

#Region "ISAFObject_Execute"
    ''' <summary>
    ''' params is ByRef, so when the caller passes nothing, the newly built params object goes back
    ''' to the caller. pID is used only in that case. When params is supplied, pID is ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' A zero pID leaves the new params empty. A non-zero pID is stored as the "1" entry
            ' under "ID", which AggregateRecords then iterates.
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Option Compare Text makes this Select Case ignore letter case, so "aggregaterecords"
        ' also reaches the local routine.
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
            Case Else
                ' Every other command name goes to the inner object with pID fixed to 0. Any ID
                ' must therefore travel inside params.
                Return mData.Execute(name, params, 0)
        End Select
    End Function
#End Region

#Region "InitFields"
    ''' <summary>
    ''' Clear runs first so that a repeated call rebuilds the schema without duplicating fields. The
    ''' field and index definitions here should stay in step with the saIndexes answer in
    ''' Attributes, which names the same NAME, DXCODE, CODE and IDFIRST indexes.
    ''' </summary>
    Private Sub InitFields()
        Dim Field As ISAFField
        With mData.Fields
            .Clear()
            Field = .newField
            With Field
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ATT_MUSTENTER) = True
                .Attributes(ISAFFieldAttributeEnum.ATT_UNIQUE) = True
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ATT_UNIQUE) = True
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "RECORD_STATE"
                .FType = SAFDataType.SAFChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ATT_MUSTSPECIFY) = True
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "TS"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.ATT_UNIQUE) = True
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "NAME"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ATT_INDEX) = True
                .Attributes(ISAFFieldAttributeEnum.ATT_MUSTSPECIFY) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "DXCODE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ATT_INDEX) = True
                .Attributes(ISAFFieldAttributeEnum.ATT_MUSTSPECIFY) = True
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "CODE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ATT_INDEX) = True
                .Attributes(ISAFFieldAttributeEnum.ATT_MUSTSPECIFY) = True
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "CATEGORY"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ATT_INDEX) = True
                .Attributes(ISAFFieldAttributeEnum.ATT_MUSTSPECIFY) = True
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDFIRST"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ATT_UNIQUE) = True
                .Attributes(ISAFFieldAttributeEnum.ATT_NULLABLE) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With
            .Add(Field)

            Field = .newField
            With Field
                ' The relation rows are linked by composition with master delete. <?> in the link
                ' query takes the value named by LinkProperty, which is this record's ID, matched
                ' against IDGRPROJECTCAT.
                .Name = "GRPROJECTCATREL"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRPROJECTCATREL"
                .LinkAttributes = LinkAttributeEnum.LATT_COMPOSITION Or LinkAttributeEnum.LATT_MASTER_DELETE Or LinkAttributeEnum.LATT_USEringQuery
                .LinkQuery = "IDGRPROJECTCAT=<?>"
                With .LinkProperty
                    .Name = "IDGRPROJECTCAT"
                    .Value = "ID"
                End With
            End With
            .Add(Field)

            Field = .newField
            With Field
                ' NEXT and FIRST link the table to itself through IDFIRST. NEXT finds rows whose
                ' IDFIRST equals this ID, and FIRST finds the row whose ID equals this IDFIRST.
                .Name = "NEXT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRPROJECTCAT"
                .LinkAttributes = LinkAttributeEnum.LATT_OWNER_RECURSIVE Or LinkAttributeEnum.LATT_USEringQuery
                .LinkQuery = "IDFIRST=<?>"
                With .LinkProperty
                    .Name = "IDFIRST"
                    .Value = "ID"
                End With
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "FIRST"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRPROJECTCAT"
                .LinkAttributes = LinkAttributeEnum.LATT_MEMBER_RECURSIVE Or LinkAttributeEnum.LATT_USEringQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDFIRST"
                End With
            End With
            .Add(Field)

        End With

        ' The base query is set after the fields, and Init or Requery on mData runs against it.
        mData.Query = "SELECT * FROM GRPROJECTCAT"

    End Sub
#End Region

#Region "ISAFObject_SAFType"
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Besides naming the type, this string supplies table names. AggregateRecords uses it
            ' as a table name directly, and IsValid strips its last three characters, so renaming
            ' it changes the SQL both build.
            ISAFObject_SAFType = "GRProjectCat"
        End Get
    End Property
#End Region

#Region "ISAFObject_Init"
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ' mData's base query and fields are already set once SAFConnect has been assigned, so Init
        ' only asks the inner object to load.
        ISAFObject_Init = mData.Init()
    End Function
#End Region

#Region "ISAFObject_AddNew"
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function
#End Region

#Region "ISAFObject_Update"
    ''' <summary>
    ''' This prepares the row and then either saves it through mData.Update or cancels the edit when
    ''' unique fields clash.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' An empty DXCode is generated. The user option that copies Code into DXCode applies only
        ' when DXCode already has a value.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now
        ' Clears bit value 256 and keeps all other bits. For example, 257 Xor 256 is 1, and 257
        ' And 1 is 1. With 5, 5 Xor 256 is 261, and 5 And 261 is still 5.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)
        ' Runs after DXCode, TS and SYS_FLAGS are set, so the unique check sees the values that
        ' would be saved.
        Dim strError As String = SAFServFunctions.CheckUniqueFields(mData)
        If strError <> "" Then
            ' The edit is cancelled before the attributes are written, so the error text set below
            ' is not lost by the cancel. The same text is kept both on mData and locally.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saBufferUpdate) = False
            mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription) = strError
            mErrorDescription = strError
            Return False
        Else
            Return mData.Update()
        End If
    End Function
#End Region

#Region "ISAFObject_CancelUpdate"
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function
#End Region

#Region "ISAFObject_Delete"
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ' Delete goes straight to the inner object. Cascades to linked rows come from the link
        ' attributes set in InitFields, not from code here.
        ISAFObject_Delete = mData.Delete()
    End Function
#End Region

#Region "ISAFObject_Move"
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' off and start are passed through unchanged. Positioning rules are those of the inner
        ' object.
        ISAFObject_Move = mData.Move(off, start)
    End Function
#End Region

#Region "ISAFObject_FirstRec"
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function
#End Region

#Region "ISAFObject_LastRec"
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function
#End Region

#Region "ISAFObject_PrevRec"
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function
#End Region

#Region "ISAFObject_NextRec"
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function
#End Region

#Region "ISAFObject_Count"
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property
#End Region

#Region "ISAFObject_Requery"
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' The three flags are forwarded as given. By default, member queries are requeried but not
        ' deep ones.
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
#End Region

#Region "ISAFObject_Find"
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saFindFirst) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function
#End Region

#Region "ISAFObject_ChangeStructure"
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ' A new field set given here replaces the layout built by InitFields on the inner object.
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function
#End Region

#Region "ISAFObject_LinkProperty"
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property
#End Region

#Region "ISAFObject_GetRows"
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
#End Region

#Region "ISAFObject_Fields"
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property
#End Region

#Region "ISAFObject_Field"
    ''' <summary>
    ''' The getter is a plain read from mData. Dotted names are not split on read and are passed to
    ''' mData as they are.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(value As Object)
            ' Objects other than strings are assigned as references. Plain values are set
            ' as values.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                ' Non-string objects are assigned as references straight to the inner field, and
                ' no dot parsing is done even if pIndex contains a dot.
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                'Assignement done with the "dot" syntax (in VBScript)
                mData.Attributes(ISAFObjectAttributeEnum.saQueryUpdate) = True
                ' Only the first dot splits the path. For example, "FIRST.Name" sets Name on the
                ' object held in FIRST, and linked objects are set to be updated too.
                Dim i As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' Only one level is resolved here. Any further dots stay in the remaining name and
                ' are handled by the sub-object's own Field setter.
                Dim rsub As ISAFObject
                ' The part before the dot must name a field holding an object, such as NEXT, FIRST
                ' or GRPROJECTCATREL. Otherwise the assignment to an ISAFObject fails.
                rsub = mData.Field(Left(pIndex, i - 1))
                rsub.Field(Mid(pIndex, i + 1)) = value
            Else
                ' Strings and other plain values with no dot in the name are set on the inner
                ' field directly, without marking a query update.
                mData.Field(pIndex) = value
            End If
        End Set
    End Property
#End Region

#Region "ISAFObject_Order"
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property
#End Region

#Region "ISAFObject_Filter"
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property
#End Region

#Region "ISAFObject_Query"
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property
#End Region

#Region "ISAFObject_BOF"
    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property
#End Region

#Region "ISAFObject_EOF"
    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property
#End Region

#Region "ISAFObject_Bookmark"
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property
#End Region

#Region "ISAFObject_Attribute"
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Only the cases listed below are answered locally. Every other attribute index is
            ' read from mData.
            Select Case index
                Case ISAFObjectAttributeEnum.saIndexes
                    ' Describes the indexes as named params. ID is both the clustered and primary
                    ' key. DXCODE and CODE carry Unique=True, while the NAME and IDFIRST entries
                    ' give only their column.
                    Dim params = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "I_GRProjectCat_NAME", "Field_1") = "NAME"
                    SAFServFunctions.ParamsValue(params, "U_GRProjectCat_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_GRProjectCat_DXCODE", "Field_1") = "DXCODE"
                    SAFServFunctions.ParamsValue(params, "U_GRProjectCat_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_GRProjectCat_CODE", "Field_1") = "CODE"
                    SAFServFunctions.ParamsValue(params, "I_GRProjectCat_IDFIRST", "Field_1") = "IDFIRST"
                    Return params
                Case ISAFObjectAttributeEnum.saLinkedBOs
                    ' Declared with bounds 7 and 2, so it has 8 rows of 3 columns: type name,
                    ' linking column, and a flag. Only the self-reference through IDFIRST has the
                    ' flag set to True.
                    Dim cascadeImplementedElements(7, 2)
                    cascadeImplementedElements(0, 0) = "GRProjectCatRel"
                    cascadeImplementedElements(0, 1) = "IDGRPROJECTCAT"
                    cascadeImplementedElements(0, 2) = False
                    cascadeImplementedElements(1, 0) = "BPBalance"
                    cascadeImplementedElements(1, 1) = "IDGRPROJECTCAT"
                    cascadeImplementedElements(1, 2) = False
                    cascadeImplementedElements(2, 0) = "BPDaybook"
                    cascadeImplementedElements(2, 1) = "IDGRPROJECTCAT"
                    cascadeImplementedElements(2, 2) = False
                    cascadeImplementedElements(3, 0) = "BPFlow"
                    cascadeImplementedElements(3, 1) = "IDGRPROJECTCAT"
                    cascadeImplementedElements(3, 2) = False
                    cascadeImplementedElements(4, 0) = "BPGLedger"
                    cascadeImplementedElements(4, 1) = "IDGRPROJECTCAT"
                    cascadeImplementedElements(4, 2) = False
                    cascadeImplementedElements(5, 0) = "VPInvoicesMadeOut"
                    cascadeImplementedElements(5, 1) = "IDGRPROJECTCAT"
                    cascadeImplementedElements(5, 2) = False
                    cascadeImplementedElements(6, 0) = "VPSettlements"
                    cascadeImplementedElements(6, 1) = "IDGRPROJECTCAT"
                    cascadeImplementedElements(6, 2) = False
                    cascadeImplementedElements(7, 0) = "GRProjectCat"
                    cascadeImplementedElements(7, 1) = "IDFIRST"
                    cascadeImplementedElements(7, 2) = True
                    Return cascadeImplementedElements

                Case ISAFObjectAttributeEnum.saErrorDescription
                    ' Returns the local error text, not mData's. Errors that are set only on mData
                    ' through the setter below will not show here.
                    Return mErrorDescription

                Case ISAFObjectAttributeEnum.saDoBeginTrans
                    Return False

                Case ISAFObjectAttributeEnum.saIsTemplate
                    Return False

                Case ISAFObjectAttributeEnum.saObjectClass
                    Return 3044

                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Every attribute write goes to mData, including saErrorDescription. That write does
            ' not change mErrorDescription, so the getter keeps returning the local text.
            mData.Attributes(index) = Value
        End Set
    End Property
#End Region

#Region "ISAFObject_Value"
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ' The Tag is stored on the inner object, so it is shared with anything else holding
            ' mData.
            ISAFObject_Tag = mData.Tag
        End Get
        Set(value As Object)
            mData.Tag = value
        End Set
    End Property
#End Region

#Region "ISAFObject_SAFConnect"
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(value As ISAFConnect)
            ' The first assignment builds mData in a fixed order: create it, link it back to this
            ' class, give it the connection, then build fields, because InitFields works on an
            ' already connected object. Later assignments replace only mSAFConnect, and mData
            ' keeps the connection it was first given.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
#End Region

#Region "ISAFObject_Parent"
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            ' This is only stored here. Nothing else in this class reads mParent.
            mParent = Value
        End Set
    End Property
#End Region

End Class
