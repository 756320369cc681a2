' A tax-rate record object for COM clients that wraps an inner ISAFObject (mData) and passes most
' members straight through to it. Setting SAFConnect must come first: that setter creates mData
' once and builds its field list, and nearly every other member dereferences mData. On top of the
' pass-through, the class adds a required-Code check in IsValid, fills in generated codes and a
' timestamp before Update, runs a uniqueness check, and answers AggregateRecords through Execute.
' It also returns fixed index, linked-object and class answers from Attributes. IsValid and Update
' share the error text in mErrorDescription, which the Attributes getter returns. Option Compare
' Text makes the = tests and Select Case matches in this file case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients reach this
''' class only through ISAFObject, so every Private member here is callable only through that
''' interface.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("GRTax_NET.GRTax")> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class GRTax
    Implements ISAFObject

    ''' <summary>
    ''' Set through the SAFConnect property. It is also used for translation, audit level, logging,
    ''' user options and new parameter objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Holds the records and does navigation and storage. It stays Nothing until SAFConnect is
    ''' first set.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned here. The inner object's Parent is set to this wrapper, not to this
    ''' value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Only IsValid and a failed Update write this, and nothing in this class resets it to an empty
    ''' string, so it keeps the last message written.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Three outcomes: a failure of the inner object wins, no current record counts as valid, and
    ''' otherwise Code must be present. The message is the translated "Code" text joined directly to
    ''' the translated "Err_MustHaveAValue" text, with no separator added here.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                ' Attributes(saErrorDescription) on this class returns mErrorDescription rather
                ' than mData's error, so the inner message is copied here to make it visible to
                ' callers.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription)
                Return False
            ElseIf mData.EOF Then
                ' At EOF there is no current record to check, so an empty set or a position past
                ' the end is valid.
                Return True
            End If

            ' OrElse matters here: CStr is reached only when the value is not DBNull, and CStr on
            ' DBNull would throw.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault) & _
                        mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault)
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Merges each listed record into the record given by TargetID through AggrRec, and then may
    ''' log the change. The result is True if at least one AggrRec call succeeded, and False if the
    ''' ID group is empty or every entry is zero or fails. The audit step runs either way.
    ''' </summary>
    Private Function AggregateRecords(ByRef params As SAFParamsTypeLib.ISAFParams) As Object

        ' Held as Object because Execute returns Object, so the caller receives a boxed Boolean.
        Dim result As Object = False

        For Each params_ As SAFParamsTypeLib.ISAFParams In ServFunctions.SAFServFunctions.ParamsObject(params, "ID")
            Dim ID As Integer
            ' Each child of the ID group carries one record ID. The value is converted to Integer
            ' so that a zero entry can be skipped below.
            ID = ServFunctions.SAFServFunctions.ParamsValue(params_, "")
            If ID <> 0 Then
                ' The whole params set is passed, not the single child, so AggrRec also sees
                ' TargetID and any other options.
                If ServFunctions.SAFServFunctions.AggrRec(mData, ID, params) Then
                    result = True
                End If
            End If
        Next

        ' Logging happens only when the audit level for this type comes back as full. Lower levels
        ' skip the extra query.
        If mSAFConnect.GetAudit(0, "REGISTER", SAFType, 0, SAFAuditEnum.SAFAuditFull) = SAFAuditEnum.SAFAuditFull Then
            Dim target As ISAFObject
            ' CInt forces TargetID to a whole number before it goes into the SQL text. For
            ' example, a TargetID of "12" gives "SELECT Code FROM GRTax WHERE ID=12", and a
            ' non-numeric value throws here.
            target = mSAFConnect.Parent.InitObject("SELECT Code FROM " & SAFType & " WHERE ID=" & CInt(ServFunctions.SAFServFunctions.ParamsValue(params, "TargetID")), "", "", "", SAFRecordSetType.saReadOnly)
            ' If no row has the target ID, nothing is logged and the earlier result is still
            ' returned.
            If Not target.EOF Then
                mSAFConnect.WriteLog(LogActionEnum.saLogUpdate, SAFType, ServFunctions.SAFServFunctions.ParamsValue(params, "TargetID"), SAFType & " Aggregated/Updated", target.Field("code"), 0)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' When params is omitted, a fresh set is created and a nonzero pID is stored as child "1" of
    ''' the "ID" group, which is the group AggregateRecords iterates. Because params is ByRef, a
    ''' caller's Nothing variable receives the new set. When params is supplied, pID is ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If Not pID = 0 Then
                ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Under Option Compare Text, names such as "aggregaterecords" also match.
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
        End Select
        ' The inner object gets pID 0 because any ID has already been put into params above.
        Return mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Builds the field list from scratch. Clear prevents duplicate fields if this runs again. The
    ''' index types set here must stay in line with the index list returned for
    ''' saIndexes.
    ''' </summary>
    Private Sub InitFields()
        ' Field order is the order of the Add calls. Link fields come after the ID columns they
        ' read from.
        Dim field As ISAFField

        With mData.Fields()
            .Clear()

            ' ID is autonumbered and calculated, and it is the primary index. saIndexes names it
            ' as both clustered and primary.
            field = .newField()
            With field
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeAutonumber) = True
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeCalculated) = True
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(field)


            ' Update clears one bit of this value on every save; the arithmetic is traced there.
            field = .newField()
            With field
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeCalculated) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "RECORD_STATE"
                .FType = SAFDataType.SAFChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeSysFields) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "BACKPERCENT"
                .FType = SAFDataType.SAFDouble
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeSysFields) = True
            End With
            .Add(field)

            ' The CODE value must be unique, and IsValid also rejects it when it is null or empty.
            field = .newField()
            With field
                .Name = "CODE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeSysFields) = True
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "CODE_ENG"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeSysFields) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "DESCRIPTION"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeSysFields) = True
            End With
            .Add(field)

            ' DXCODE is unique too. Update generates it when empty, and may overwrite it with
            ' CODE, before the uniqueness check runs.
            field = .newField()
            With field
                .Name = "DXCODE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeSysFields) = True
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "E_INVOICE"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeSysFields) = True
            End With
            .Add(field)

            ' Marked required, but Update generates a value when it is empty, so callers may leave
            ' it blank.
            field = .newField()
            With field
                .Name = "EXPORTCODE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeSysFields) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "NAME"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeSysFields) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "NAME_ENG"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeSysFields) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "SAFINDEX"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeCalculated) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "TAXCOMMENTP"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeSysFields) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "TAXCOMMENTS"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeSysFields) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "TAXPERCENT"
                .FType = SAFDataType.SAFDouble
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeSysFields) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "TAXRATES"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeSysFields) = True
            End With
            .Add(field)

            ' Update stamps TS with the local time on every save.
            field = .newField()
            With field
                .Name = "TS"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeCalculated) = True
            End With
            .Add(field)

            ' This ID column and the next two may be null, and each has a non-unique index. Each
            ' one feeds a matching object field below.
            field = .newField()
            With field
                .Name = "IDTAXPAYER"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeNull) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "IDTAXCLASS"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeNull) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "IDTAXACCOUNT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.sbiFieldAttributeNull) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With
            .Add(field)

            ' TAXPAYER is not a stored column. It opens a GRCOMPANY object through the query
            ' "ID=<?>", where the ID placeholder takes its value from the IDTAXPAYER column. The
            ' TAXCLASS and TAXACCOUNT fields below follow the same pattern. Setting
            ' "TAXPAYER.NAME" through Field writes into this linked object.
            field = .newField()
            With field
                .Name = "TAXPAYER"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.sbiTypeFastExecute
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDTAXPAYER"
                End With
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "TAXCLASS"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.sbiTypeFastExecute
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDTAXCLASS"
                End With
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "TAXACCOUNT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.sbiTypeFastExecute
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDTAXACCOUNT"
                End With
            End With
            .Add(field)


        End With

        ' The query is set after the field list is built. A later Query assignment through this
        ' class replaces it.
        mData.Query = "SELECT * FROM GRTAX"

    End Sub

    ''' <summary>
    ''' Also supplies the table name and log type in AggregateRecords, so a change here changes the
    ''' SQL there too.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "GRTax"
        End Get
    End Property

    ''' <summary>
    ''' The fields already exist at this point because the SAFConnect setter built them. Init only
    ''' delegates.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    ''' <summary>
    ''' Steps run in order: fill or refresh DXCode, stamp TS, clear a SYS_FLAGS bit, and fill
    ''' ExportCode. Only then is uniqueness checked, so generated values are checked as well. On a
    ''' clash, the edit is cancelled and False is returned without calling the inner Update.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update

        ' The user option is checked only for a record that already has a DXCode. An empty one is
        ' always generated instead.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = ServFunctions.SAFServFunctions.GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If

        mData.Field("TS") = Now()
        ' X And (X Xor 256) clears bit value 256 and keeps every other bit. For example, 260 Xor
        ' 256 = 4, and 260 And 4 = 4. A value of 4 stays 4.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)

        If IsDBNull(mData.Field("ExportCode")) OrElse CStr(mData.Field("ExportCode")) = "" Then
            ' zadáme kód pro export a importovani zpet do SAFu
            mData.Field("ExportCode") = ServFunctions.SAFServFunctions.GetDXCode(mData, "")
        End If

        ' A non-empty return is the error text itself. An empty string means no duplicate was
        ' found.
        Dim ret As String = ServFunctions.SAFServFunctions.CheckUniqueFields(mData)
        If ret <> "" Then
            ' CancelUpdate goes through this class's own method. The message is stored on the
            ' inner object and in mErrorDescription, because the Attributes getter here answers
            ' saErrorDescription from the field, not from mData.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saBufferUpdate) = False
            mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription) = ret
            mErrorDescription = ret
            Return False
        End If

        Return mData.Update
    End Function

    ''' <summary>
    ''' This and the navigation, count, requery, find, structure and row members below pass their
    ''' arguments to mData unchanged and add no checks of their own.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' off and start are passed on as given, including a Nothing start.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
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

    ''' <summary>
    ''' The getter passes the whole name to mData. The setter chooses a path by value and name:
    ''' object values, including DBNull, are set directly; names containing a dot are split at the
    ''' first dot; anything else is set directly.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is True for strings, so they are excluded here and can take the dotted
            ' path.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.Attributes(ISAFObjectAttributeEnum.saQueryUpdate) = True
                ' For "TAXPAYER.NAME", pos is 9, Left gives "TAXPAYER" and Mid gives "NAME". With
                ' "A.B.C", field "A" receives "B.C" on its own object.
                Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                CType(mData.Field(Left(pIndex, pos - 1)), ISAFObject).Field(Mid(pIndex, pos + 1)) = Value
            Else
                mData.Field(pIndex) = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query store nothing in this class. They read and write mData directly.
    ''' </summary>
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
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' The index, dependency, error, transaction, template and class-number answers are fixed by
    ''' this class. Every other attribute comes from the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' A new params set is built on every read. ID is clustered and primary, CODE and
                ' DXCODE each get a unique index, and NAME and the three link IDs get plain
                ' indexes. Index names use a U_ or I_ prefix plus "GRTax_" and the column.
                Case ISAFObjectAttributeEnum.saIndexes
                    Dim params As SAFParamsTypeLib.ISAFParams
                    params = mSAFConnect.Parent.newISAFParams()
                    ServFunctions.SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "U_GRTax_CODE", "Unique") = True
                    ServFunctions.SAFServFunctions.ParamsValue(params, "U_GRTax_CODE", "Field_1") = "CODE"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "U_GRTax_DXCODE", "Unique") = True
                    ServFunctions.SAFServFunctions.ParamsValue(params, "U_GRTax_DXCODE", "Field_1") = "DXCODE"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRTax_NAME", "Field_1") = "NAME"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRTax_IDTAXPAYER", "Field_1") = "IDTAXPAYER"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRTax_IDTAXCLASS", "Field_1") = "IDTAXCLASS"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRTax_IDTAXACCOUNT", "Field_1") = "IDTAXACCOUNT"
                    Return params
                Case ISAFObjectAttributeEnum.saLinkedBOs
                    ' VB array bounds are inclusive, so this gives 29 rows by 3 columns. Each row
                    ' holds an object name, the column in it that holds this record's ID, and a
                    ' Boolean. Adding a row means raising the first bound. GDDraftRow,
                    ' PDInvoiceRow and BPGLedgerRow each appear twice, with different columns.
                    Dim res(28, 2)
                    res(0, 0) = "GRCompany"
                    res(0, 1) = "IDGRTAX"
                    res(0, 2) = True
                    res(1, 0) = "GRArticle"
                    res(1, 1) = "IDGRTAX"
                    res(1, 2) = True
                    res(2, 0) = "CADocRow"
                    res(2, 1) = "IDGRTAX"
                    res(2, 2) = True
                    res(3, 0) = "GDDraftRow"
                    res(3, 1) = "IDGRTAX"
                    res(3, 2) = True
                    res(4, 0) = "GDDraftRow"
                    res(4, 1) = "IDRETAILTAX"
                    res(4, 2) = True
                    res(5, 0) = "GUDocumentRow"
                    res(5, 1) = "IDGRTAX"
                    res(5, 2) = True
                    res(6, 0) = "GDocument"
                    res(6, 1) = "IDGRTAX"
                    res(6, 2) = True
                    res(7, 0) = "BBookingRow"
                    res(7, 1) = "IDGRTAX"
                    res(7, 2) = True
                    res(8, 0) = "BDBookingORow"
                    res(8, 1) = "IDGRTAX"
                    res(8, 2) = True
                    res(9, 0) = "BTBookingRow"
                    res(9, 1) = "IDGRTAX"
                    res(9, 2) = False
                    res(10, 0) = "BPBookingRow"
                    res(10, 1) = "IDGRTAX"
                    res(10, 2) = False
                    res(11, 0) = "BQClosingRelationRow"
                    res(11, 1) = "IDGRTAX"
                    res(11, 2) = True
                    res(12, 0) = "BPBalanceRow"
                    res(12, 1) = "IDGRTAX"
                    res(12, 2) = False
                    res(13, 0) = "BPDaybookRow"
                    res(13, 1) = "IDGRTAX"
                    res(13, 2) = False
                    res(14, 0) = "BPFlowRow"
                    res(14, 1) = "IDGRTAX"
                    res(14, 2) = False
                    res(15, 0) = "BPGLedgerRow"
                    res(15, 1) = "IDGRTAX"
                    res(15, 2) = False
                    res(16, 0) = "BPGLedgerRow"
                    res(16, 1) = "IDCORRESPGRTAX"
                    res(16, 2) = False
                    res(17, 0) = "VDVoucherAddEntry"
                    res(17, 1) = "IDGRTAX"
                    res(17, 2) = True
                    res(18, 0) = "PDInvoiceRow"
                    res(18, 1) = "IDGRTAX"
                    res(18, 2) = True
                    res(19, 0) = "PDInvoiceRow"
                    res(19, 1) = "IDRETAILTAX"
                    res(19, 2) = True
                    res(20, 0) = "PDOrderRow"
                    res(20, 1) = "IDGRTAX"
                    res(20, 2) = True
                    res(21, 0) = "SDInvoiceRow"
                    res(21, 1) = "IDGRTAX"
                    res(21, 2) = True
                    res(22, 0) = "SDOrderRow"
                    res(22, 1) = "IDGRTAX"
                    res(22, 2) = True
                    res(23, 0) = "SDSupplyRow"
                    res(23, 1) = "IDGRTAX"
                    res(23, 2) = True
                    res(24, 0) = "GDContract"
                    res(24, 1) = "IDGRTAX"
                    res(24, 2) = True
                    res(25, 0) = "GDContractRow"
                    res(25, 1) = "IDGRTAX"
                    res(25, 2) = True
                    res(26, 0) = "GPCReportRow"
                    res(26, 1) = "IDGRTAX"
                    res(26, 2) = False
                    res(27, 0) = "DDStoreDRow"
                    res(27, 1) = "IDGRTAX"
                    res(27, 2) = True
                    res(28, 0) = "GDTax"
                    res(28, 1) = "IDGRTAX"
                    res(28, 2) = True
                    Return res
                Case ISAFObjectAttributeEnum.saErrorDescription
                    ' This holds the message set by IsValid or by a failed Update.
                    Return mErrorDescription
                ' These answers are fixed, whatever the inner object reports.
                Case ISAFObjectAttributeEnum.saDoBeginTrans
                    Return False
                Case ISAFObjectAttributeEnum.saIsTemplate
                    Return False
                Case ISAFObjectAttributeEnum.saObjectClass
                    Return 43
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Every write goes to mData, including saErrorDescription. Such a write does not
            ' change mErrorDescription, which the getter above returns.
            mData.Attributes(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Tag is kept on the inner object, not in this class.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the first assignment creates the inner object, points its Parent at this wrapper, hands
    ''' it the connection and builds the fields. Later assignments replace only mSAFConnect, so
    ''' mData keeps the connection it was first given.
    ''' </summary>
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

    ''' <summary>
    ''' Not forwarded to mData, whose Parent stays this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
