' Acts as a COM-visible business object for a table of units that wraps an inner ISAFObject
' supplied by the connection and forwards most members to it. Assigning SAFConnect creates that
' inner object and defines its fields, so it must happen before any other member is used, because
' they all dereference mData. Update fills DXCODE, stamps TS, clears one flag bit and checks
' unique fields before saving, and Execute routes AggregateRecords to a local merge followed by an
' audit log entry. Option Compare Text makes the file's string comparisons and Select Case on
' names case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices

''' <summary>
''' ClassInterfaceType.None stops COM from generating a class interface, so COM clients reach this
''' class through ISAFObject, its default interface, under the given ProgId.
''' </summary>
<ClassInterface(ClassInterfaceType.None), _
ComVisible(True), _
ProgId("GRUnit_NET.GRUnit"), _
ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))> _
Public Class GRUnit
    Implements SAFTypeLibNET.ISAFObject

    'member variables
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner object created by the SAFConnect setter; every forwarded member uses it, so it is
    ''' Nothing until a connection is assigned.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Held only for the Parent property; the inner object's own Parent is always this wrapper,
    ''' whatever is stored here.
    ''' </summary>
    Private mParent As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Written by IsValid and by a failed unique check in Update, and returned by
    ''' Attributes(saErrorDescription); nothing resets it, so an old message stays after later
    ''' successful calls.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <exclude />
    Private Sub OnInsert()

    End Sub

    'property objects
    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            ' Checks run in order: inner validity first, then no current record, then the Code
            ' value; the first failing check sets the message and ends the check.
            With mData
                If Not .IsValid Then
                    ' Copies the inner object's message so that Attributes(saErrorDescription) on
                    ' this wrapper returns the same text.
                    mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saErrorDescription)
                    Return False
                End If

                ' With no current record there is no Code to check, so the object counts as valid.
                If .EOF Then
                    Return True
                End If

                'Valid only if neither NULL nor equal to EMPTY_STRING
                If IsDBNull(.Field("Code")) OrElse CStr(.Field("Code")) = "" Then
                    ' The message joins the translated field label and the translated error text
                    ' with no separator between them.
                    mErrorDescription = mSAFConnect.Parent.Translate("Code") & mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                    Return False
                End If

                Return True
            End With
        End Get
    End Property

#Region "AggregateRecords"
    ''' <summary>
    ''' Enumerates the "ID" entries of params and calls AggrRec once for each nonzero ID; the result
    ''' is True if any call returned True and stays False otherwise, including when there are no
    ''' entries. For IDs 5, 0 and 7, only 5 and 7 are passed to AggrRec, and the result is True if
    ''' either call succeeds. The audit step runs whatever the result.
    ''' </summary>
    Private Function AggregateRecords(ByRef params As SAFParamsTypeLib.ISAFParams) As Object
        Dim result As Object = False
        Dim sourceID As Integer

        For Each pParams As SAFParamsTypeLib.ISAFParams In _
          ServFunctions.SAFServFunctions.ParamsObject(params, "ID")

            ' Reads each entry's own value, the one under an empty name, into an Integer; a value
            ' that does not convert to Integer throws here.
            sourceID = ServFunctions.SAFServFunctions.ParamsValue(pParams, "")

            ' Zero is skipped, which is also the value Execute treats as "no ID given".
            If (sourceID <> 0) Then
                If ServFunctions.SAFServFunctions.AggrRec(mData, sourceID, params) Then result = True
            End If
        Next

        ' A log entry is written only when the audit level for this type is full; any other level
        ' leaves nothing logged.
        Select Case mSAFConnect.GetAudit(, "REGISTER", Me.SAFType)
            Case SAFTypeLibNET.SAFAuditEnum.SAFAuditFull
                ' TargetID is passed through CInt and then CStr, so the SQL text holds only an
                ' integer; a non-numeric TargetID throws before any query runs.
                Dim target As SAFTypeLibNET.ISAFObject = _
                    mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.SAFType & " WHERE ID=" & _
                                          CStr(CInt(ServFunctions.SAFServFunctions.ParamsValue(params, "TargetID"))))

                ' The log entry is written only when the target row exists, and it records that
                ' row's code.
                If Not target.EOF Then
                    mSAFConnect.WriteLog(SAFTypeLibNET.LogActionEnum.saLogUpdate, _
                                    Me.SAFType, _
                                    ServFunctions.SAFServFunctions.ParamsValue(params, "TargetID"), _
                                    Me.SAFType & " Aggregated/Updated", _
                                    target.Field("code"))
                End If
        End Select

        Return result
    End Function
#End Region

    ''' <summary>
    ''' When no params are passed, a fresh set is created and, for a nonzero pID, pID is stored as
    ''' item "1" under "ID", the key that AggregateRecords enumerates. Because params is ByRef, the
    ''' caller gets back the created object.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If (Not pID = 0) Then
                ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' Because of Option Compare Text, "aggregaterecords" in any letter case also selects the
        ' local merge.
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)

            Case Else
                ' Every other command goes to the inner object, with the params object that may
                ' have just been created.
                Return mData.Execute(name, params)
        End Select

    End Function

#Region "Init Fields"
    ''' <summary>
    ''' Clears and rebuilds the inner object's field list and then sets its base query; the
    ''' SAFConnect setter calls it once, when the inner object is created. The order of the Add
    ''' calls fixes the field order.
    ''' </summary>
    Private Sub InitFields()
        Dim pfields As SAFTypeLibNET.ISAFFields
        Dim pfield As SAFTypeLibNET.ISAFField

        With mData
            pfields = .Fields
            pfields.Clear()

            'ID
            pfield = pfields.newField
            With pfield
                .Name = "ID"
                .FType = SAFTypeLibNET.SAFDataType.SAFInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrNotNull) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrIndexed) = True
                ' ID is the primary key, matching the "Primary" and "Clustered" entries that
                ' Attributes(saIndexes) reports.
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFPrimaryIndex
            End With
            pfields.Add(pfield)

            'SYS_FLAGS
            pfield = pfields.newField
            With pfield
                .Name = "SYS_FLAGS"
                ' Update clears bit 256 of this value on every save.
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrIndexed) = True
            End With
            pfields.Add(pfield)

            'RECORD_STATE
            pfield = pfields.newField
            With pfield
                .Name = "RECORD_STATE"
                .FType = SAFTypeLibNET.SAFDataType.SAFChar
                .Size = 1
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrPopulated) = True
            End With
            pfields.Add(pfield)

            'WHOLENUMBER
            pfield = pfields.newField
            With pfield
                .Name = "WHOLENUMBER"
                .FType = SAFTypeLibNET.SAFDataType.SAFDouble
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrPopulated) = True
            End With
            pfields.Add(pfield)

            'TS
            pfield = pfields.newField
            With pfield
                .Name = "TS"
                .FType = SAFTypeLibNET.SAFDataType.SAFDateTime
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrIndexed) = True
            End With
            pfields.Add(pfield)

            'SAFINDEX
            pfield = pfields.newField
            With pfield
                .Name = "SAFINDEX"
                .FType = SAFTypeLibNET.SAFDataType.SAFChar
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrUnique) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrIndexed) = True
            End With
            pfields.Add(pfield)

            'RELATION
            pfield = pfields.newField
            With pfield
                .Name = "RELATION"
                .FType = SAFTypeLibNET.SAFDataType.SAFBigInt
                ' New rows start with RELATION at 1.
                .DefaultValue = "1"
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrPopulated) = True
            End With
            pfields.Add(pfield)

            'NAME_ENG
            pfield = pfields.newField
            With pfield
                .Name = "NAME_ENG"
                .FType = SAFTypeLibNET.SAFDataType.SAFChar
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrUnique) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrPopulated) = True
            End With
            pfields.Add(pfield)

            'NAME
            pfield = pfields.newField
            With pfield
                .Name = "NAME"
                .FType = SAFTypeLibNET.SAFDataType.SAFChar
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrUnique) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrPopulated) = True
                ' This index type and the I_GRUnit_NAME entry in saIndexes both describe a
                ' non-unique index on NAME.
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNonUniqueIndex
            End With
            pfields.Add(pfield)

            'DXCODE
            pfield = pfields.newField
            With pfield
                .Name = "DXCODE"
                .FType = SAFTypeLibNET.SAFDataType.SAFChar
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrUnique) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrPopulated) = True
                ' The unique index here matches U_GRUnit_DXCODE, which saIndexes reports with
                ' Unique set; both must be changed together.
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFUniqueIndex
            End With
            pfields.Add(pfield)

            'CODE_ENG
            pfield = pfields.newField
            With pfield
                .Name = "CODE_ENG"
                .FType = SAFTypeLibNET.SAFDataType.SAFChar
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrUnique) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrPopulated) = True
            End With
            pfields.Add(pfield)

            'CODE
            pfield = pfields.newField
            With pfield
                .Name = "CODE"
                .FType = SAFTypeLibNET.SAFDataType.SAFChar
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrUnique) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrPopulated) = True
                ' Matches U_GRUnit_CODE in saIndexes, so the two definitions must stay in step.
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFUniqueIndex
            End With
            pfields.Add(pfield)

            'IDFIRST
            pfield = pfields.newField
            With pfield
                .Name = "IDFIRST"
                .FType = SAFTypeLibNET.SAFDataType.SAFInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrIndexed) = True
                ' IDFIRST holds the ID of another GRUNIT row; the NEXT and FIRST link fields below
                ' both rely on it.
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAttrForeignKey) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNonUniqueIndex
            End With
            pfields.Add(pfield)

            'NEXT
            pfield = pfields.newField
            With pfield
                ' NEXT links to the GRUNIT rows whose IDFIRST equals this row's ID; LinkProperty
                ' pairs IDFIRST on those rows with ID on this one, the same pair that LinkQuery
                ' uses.
                .Name = "NEXT"
                .FType = SAFTypeLibNET.SAFDataType.SAFObject
                .LinkObject = "GRUNIT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkTypeOneToMany
                .LinkQuery = "IDFIRST=<?>"
                With .LinkProperty
                    .Name = "IDFIRST"
                    .Value = "ID"
                End With
            End With
            pfields.Add(pfield)

            'FIRST
            pfield = pfields.newField
            With pfield
                ' FIRST is the reverse link: the single GRUNIT row whose ID equals this row's
                ' IDFIRST. A dotted name such as "FIRST.CODE" given to the Field setter reaches
                ' that row.
                .Name = "FIRST"
                .FType = SAFTypeLibNET.SAFDataType.SAFObject
                .LinkObject = "GRUNIT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkTypeManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDFIRST"
                End With
            End With
            pfields.Add(pfield)

            ' The base query is set after all fields are added, on the same inner object.
            .Query = "SELECT * FROM GRUNIT"

        End With

    End Sub
#End Region

#Region "ISAFObject Members"

    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' Besides identifying the type, this value is the table name in the AggregateRecords
            ' SQL and the type name in its audit lookup and log entry.
            Return "GRUnit"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Return mData.AddNew
    End Function

    ''' <summary>
    ''' Steps run in a fixed order: fill DXCODE, set TS and clear the flag, check unique fields,
    ''' then call the inner update, then the insert hook. WasInsert is read first so that the hook
    ''' depends on the state before saving.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        Dim result As Boolean
        Dim WasInsert As Boolean = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saIsNewRecord)
        Dim ReturnMessage As String

        'Update DXCODE
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then '     If DXCode field is EMPTY_STRING....
            ' An empty or null DXCODE is filled from GetDXCode before the unique check, so the
            ' generated value is checked too.
            mData.Field("DXCode") = ServFunctions.SAFServFunctions.GetDXCode(mData) '    ...Get DXCode value
        Else '                                    If DXCode field is NOT EMPTY_STRING...
            ' A non-empty DXCODE is replaced by CODE only while this user option is on; the
            ' default of 0 leaves it unchanged.
            If mSAFConnect.GetUserOption(, "GDocument", "UpdateRegisterXML", 0) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If

        'Update (and Clear flags) Timestamp
        mData.Field("TS") = Now
        ' x And (x Xor 256) clears bit 256 and keeps every other bit: 511 becomes 511 And 255 =
        ' 255, while 5 stays 5 And 261 = 5. CInt throws for values outside the Integer range.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)

        'PREEVENT
        ReturnMessage = ServFunctions.SAFServFunctions.CheckUniqueFields(mData)
        ' A non-empty message cancels the edit, turns off saBufferUpdate and stores the message on
        ' both the inner object and this wrapper, then returns False without calling the inner
        ' update.
        If ReturnMessage <> "" Then
            ISAFObject_CancelUpdate()
            mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saBufferUpdate) = False
            mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saErrorDescription) = ReturnMessage
            mErrorDescription = ReturnMessage
            Return False
        End If

        ' OnInsert below runs for a new record whether this result is True or False.
        result = mData.Update

        'POSTEVENT
        If WasInsert Then OnInsert()

        Return result
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' Move and the other navigation members forward their arguments to the inner object unchanged.
    ''' </summary>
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
    ''' The getter forwards the name as given; only the setter interprets dotted names.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string objects are passed through Field. Strings and value types are
            ' set as values, because COM treats strings as values and not as object references.
            If IsReference(value) AndAlso TypeOf value IsNot String Then
                ' Object references other than strings are assigned under the full name, with no
                ' handling of dots.
                mData.Field(pIndex) = value
            Else

                ' A dotted name splits at its first dot: for "FIRST.CODE", the inner
                ' Field("FIRST") gives the linked object and its Field("CODE") receives the value.
                ' saQueryUpdate is set on the inner object first, and any further dots are passed
                ' on to the linked object as part of the remaining name.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saQueryUpdate) = True
                    Dim posc As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim link As SAFTypeLibNET.ISAFObject = mData.Field(Left(pIndex, posc - 1))
                    link.Field(Mid(pIndex, posc + 1)) = value
                Else
                    mData.Field(pIndex) = value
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

    Private Property ISAFObject_BookMark() As Object Implements SAFTypeLibNET.ISAFObject.BookMark
        Get
            Return mData.BookMark
        End Get
        Set(ByVal Value As Object)
            mData.BookMark = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter answers a few attributes here and forwards the rest, while the setter always
    ''' forwards; so setting saErrorDescription changes the inner object, not the mErrorDescription
    ''' that this getter returns.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saIndexes
                    ' A new params object is built on each call: ID is primary and clustered, and
                    ' each named index lists its field as Field_1, with Unique added for DXCODE
                    ' and CODE. It must agree with the index settings in InitFields.
                    Dim params As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams
                    ServFunctions.SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRUnit_NAME", "Field_1") = "NAME"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "U_GRUnit_DXCODE", "Unique") = True
                    ServFunctions.SAFServFunctions.ParamsValue(params, "U_GRUnit_DXCODE", "Field_1") = "DXCODE"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "U_GRUnit_CODE", "Unique") = True
                    ServFunctions.SAFServFunctions.ParamsValue(params, "U_GRUnit_CODE", "Field_1") = "CODE"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRUnit_IDFIRST", "Field_1") = "IDFIRST"
                    Return params

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saLinkedBOs
                    ' The bounds 33 and 2 give 34 rows of three untyped columns: object type, the
                    ' field in that type that holds a unit ID, and a Boolean. Rows 27 and 30 hold
                    ' False and all the others True. Some types appear twice with different
                    ' fields, and row 7 is this type through IDFIRST. Adding a row requires
                    ' raising the first bound.
                    Dim pCases(33, 2)
                    pCases(0, 0) = "GRArticle" : pCases(0, 1) = "IDGRUNIT" : pCases(0, 2) = True
                    pCases(1, 0) = "GRArtCompletionRow" : pCases(1, 1) = "IDGRUNIT" : pCases(1, 2) = True
                    pCases(2, 0) = "DRIntrCNCode" : pCases(2, 1) = "IDGRUNIT" : pCases(2, 2) = True
                    pCases(3, 0) = "GRBarCode" : pCases(3, 1) = "IDGRUNIT" : pCases(3, 2) = True
                    pCases(4, 0) = "GRCPriceListRel" : pCases(4, 1) = "IDGRUNIT" : pCases(4, 2) = True
                    pCases(5, 0) = "GRPriceListRel" : pCases(5, 1) = "IDGRUNIT" : pCases(5, 2) = True
                    pCases(6, 0) = "GRClassRow" : pCases(6, 1) = "IDGRUNIT" : pCases(6, 2) = True
                    pCases(7, 0) = "GRUnit" : pCases(7, 1) = "IDFIRST" : pCases(7, 2) = True
                    pCases(8, 0) = "CADocRow" : pCases(8, 1) = "IDGRUNIT" : pCases(8, 2) = True
                    pCases(9, 0) = "CRCapitalAssets" : pCases(9, 1) = "IDGRUNIT" : pCases(9, 2) = True
                    pCases(10, 0) = "GDDraftRow" : pCases(10, 1) = "IDGRUNIT" : pCases(10, 2) = True
                    pCases(11, 0) = "GUDocumentRow" : pCases(11, 1) = "IDGRUNIT" : pCases(11, 2) = True
                    pCases(12, 0) = "MOFillOrder" : pCases(12, 1) = "IDGRUNIT" : pCases(12, 2) = True
                    pCases(13, 0) = "MOFillOrder" : pCases(13, 1) = "IDSETUPUNIT" : pCases(13, 2) = True
                    pCases(14, 0) = "MROperation" : pCases(14, 1) = "IDGRUNIT" : pCases(14, 2) = True
                    pCases(15, 0) = "MROperation" : pCases(15, 1) = "IDSETUPUNIT" : pCases(15, 2) = True
                    pCases(16, 0) = "MOBOM" : pCases(16, 1) = "IDGRUNIT" : pCases(16, 2) = True
                    pCases(17, 0) = "MOMaterial" : pCases(17, 1) = "IDGRUNIT" : pCases(17, 2) = True
                    pCases(18, 0) = "MRBOMRow" : pCases(18, 1) = "IDGRUNIT" : pCases(18, 2) = True
                    pCases(19, 0) = "DRPosition" : pCases(19, 1) = "IDGRUNIT" : pCases(19, 2) = True
                    pCases(20, 0) = "DRPosition" : pCases(20, 1) = "IDWEIGHTUNIT" : pCases(20, 2) = True
                    pCases(21, 0) = "DRPackage" : pCases(21, 1) = "IDGRUNIT" : pCases(21, 2) = True
                    pCases(22, 0) = "DRPackage" : pCases(22, 1) = "IDWEIGHTUNIT" : pCases(22, 2) = True
                    pCases(23, 0) = "PDInvoiceRow" : pCases(23, 1) = "IDGRUNIT" : pCases(23, 2) = True
                    pCases(24, 0) = "PDOrderRow" : pCases(24, 1) = "IDGRUNIT" : pCases(24, 2) = True
                    pCases(25, 0) = "SDInvoiceRow" : pCases(25, 1) = "IDGRUNIT" : pCases(25, 2) = True
                    pCases(26, 0) = "SDOrderRow" : pCases(26, 1) = "IDGRUNIT" : pCases(26, 2) = True
                    pCases(27, 0) = "SPShipmentRow" : pCases(27, 1) = "IDGRUNIT" : pCases(27, 2) = False
                    pCases(28, 0) = "SDSupplyRow" : pCases(28, 1) = "IDGRUNIT" : pCases(28, 2) = True
                    pCases(29, 0) = "GDContractRow" : pCases(29, 1) = "IDGRUNIT" : pCases(29, 2) = True
                    pCases(30, 0) = "GPCReportRow" : pCases(30, 1) = "IDGRUNIT" : pCases(30, 2) = False
                    pCases(31, 0) = "DDStoreDRow" : pCases(31, 1) = "IDGRUNIT" : pCases(31, 2) = True
                    pCases(32, 0) = "MRWorkCentreOp" : pCases(32, 1) = "IDGRUNIT" : pCases(32, 2) = True
                    pCases(33, 0) = "MRWorkCentreOp" : pCases(33, 1) = "IDSETUPUNIT" : pCases(33, 2) = True
                    Return pCases

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saErrorDescription
                    ' Returns the text set by IsValid or by a failed unique-field check.
                    Return mErrorDescription

                ' These three values are fixed here and never read from the inner object.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saDoBeginTrans
                    Return False

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saIsTemplate
                    Return False

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saObjectClass
                    Return 37

                Case Else
                    Return mData.Attributes(index)
            End Select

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
    ''' The first assignment creates the inner object from the connection, sets this wrapper as its
    ''' parent, gives it the connection and then defines its fields, in that order. Later
    ''' assignments replace only mSAFConnect; the existing inner object keeps the connection it was
    ''' given first.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            If IsNothing(mData) Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stores and returns the value; nothing else in this class reads mParent.
    ''' </summary>
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
