' Exposes the GRCPriceList table to COM clients as an ISAFObject by wrapping a generic record
' object (mData) that the connection supplies, and forwarding almost every navigation, query and
' field call to it. The wrapper adds the table's column and link schema, a required Code check,
' DXCode, timestamp and flag handling before saving, unique-field checking, clearing of older
' document-row references before a delete, and a record-aggregation command with audit logging.
' SAFConnect must be assigned first, because that setter creates mData and builds the schema, and
' every other member dereferences mData. Option Compare Text makes string equality and Select Case
' matching in this file case-insensitive.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None together with ComDefaultInterface means COM clients see only ISAFObject,
''' so the Private members below are reachable solely through that interface, under the registered
''' ProgId.
''' </summary>
<ComVisible(True)> _
<ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgIdAttribute("GRCPriceList_NET.GRCPriceList")> _
Public Class GRCPriceList
    Implements SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Connection set through the SAFConnect property; it also supplies mData and is used for SQL
    ''' execution, translations, user options, audit settings and logging.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner generic record object that holds the rows and receives every call this class does not
    ''' handle itself; it stays Nothing until SAFConnect is first assigned.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    Private mParent As SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Message returned for the saErrorDescription attribute, which this class answers itself
    ''' instead of asking mData; IsValid and Update fill it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Runs before the row is deleted so that document rows dated before a cutoff no longer point
    ''' at this price list. The cutoff is one day after the start of the third-newest accounting
    ''' year: with years beginning Y3 &gt; Y2 &gt; Y1, the two NextRec calls step past Y3 and Y2,
    ''' and DateInit becomes Y1 plus one day.
    ''' </summary>
    Private Sub OnDelete()

        Dim DateInit As Date
        Dim i As ISAFObject
        ' Read-only and sorted newest first, so the record position directly gives the ordinal of
        ' the accounting year.
        i = mSAFConnect.Parent.InitObject("SELECT AccYearBegin FROM BRAccountingYear ORDER BY AccYearBegin DESC", "", "", "", SAFRecordSetType.saReadOnly)
        With i
            If Not .EOF Then
                .NextRec
                If Not .EOF Then
                    .NextRec
                    If Not .EOF Then
                        DateInit = CDate(.Field("AccYearBegin")).AddDays(1)
                    End If
                End If
            End If
        End With
        ' With fewer than three accounting years, DateInit keeps the default Date value, which is
        ' earlier than this bound, so no rows are changed.
        If DateInit > #1/1/1900# Then
            ' The ID goes through CInt before it is concatenated, so only a number enters the SQL
            ' text. Only these three row tables are cleared here; SDSupply and SDSupplyRow, which
            ' saLinkedBOs also lists, are not touched.
            mSAFConnect.ExecuteSQL("UPDATE R SET IDGRCPriceList=NULL from SDOrderRow R, GDocument D WHERE D.ID=R.IDDoc AND R.IDGRCPriceList=" & CInt(mData.Field("ID")) & " AND D.DocDate<" & SAFServFunctions.SQLDate(DateInit, False, False), SQLExecuteEnum.SQL_EXECUTE_DEFAULT)
            mSAFConnect.ExecuteSQL("UPDATE R SET IDGRCPriceList=NULL from DDStoreDRow R, GDocument D WHERE D.ID=R.IDDoc AND R.IDGRCPriceList=" & CInt(mData.Field("ID")) & " AND D.DocDate<" & SAFServFunctions.SQLDate(DateInit, False, False), SQLExecuteEnum.SQL_EXECUTE_DEFAULT)
            mSAFConnect.ExecuteSQL("UPDATE R SET IDGRCPriceList=NULL from SDInvoiceRow R, GDocument D WHERE D.ID=R.IDDoc AND R.IDGRCPriceList=" & CInt(mData.Field("ID")) & " AND D.DocDate<" & SAFServFunctions.SQLDate(DateInit, False, False), SQLExecuteEnum.SQL_EXECUTE_DEFAULT)
        End If
    End Sub

    ' Interface ISAFObject
    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get

            ' The inner object's own validation runs first, and its message is copied into
            ' mErrorDescription because the saErrorDescription getter reads only that field.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription)
                Return False
            End If

            ' An empty record set, or a position past the end, has no current row to check, so it
            ' counts as valid.
            If mData.EOF Then
                Return True
            End If

            ' The null check comes first because CStr on DBNull would fail; OrElse stops
            ' evaluation before that conversion runs.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message is the translated field name followed directly by the translated
                ' error text, with no separator added here.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault)
                Return False
            End If

            Return True

        End Get
    End Property

    ''' <summary>
    ''' Merges every source record listed under the "ID" group of params into the target through
    ''' AggrRec, then writes an audit log entry for the target if full auditing is set for this
    ''' type. It returns True only when every AggrRec call succeeded.
    ''' </summary>
    Private Function AggregateRecords(ByRef params As ISAFParams) As Object

        Dim res As Boolean = True
        Dim sourceID As Integer
        Dim myParams As ISAFParams
        Dim target As ISAFObject

        For Each myParams In SAFServFunctions.ParamsObject(params, "ID")
            sourceID = SAFServFunctions.ParamsValue(myParams, "")
            ' Entries whose value is zero are skipped and do not affect the result.
            If sourceID <> 0 Then
                ' The call is placed before AndAlso so that it still runs for every source after
                ' an earlier failure; with res first, short-circuiting would skip the remaining
                ' sources.
                res = SAFServFunctions.AggrRec(mData, sourceID, params) AndAlso res
            End If
        Next myParams

        If res Then
            If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType, 0, SAFAuditEnum.SAFAuditFull) = SAFAuditEnum.SAFAuditFull Then
                ' The target ID comes from the "TargetID" entry of params, and its Code is read
                ' only to label the log entry.
                target = mSAFConnect.Parent.InitObject("SELECT Code FROM " & ISAFObject_SAFType & " WHERE ID=" & CInt(SAFServFunctions.ParamsValue(params, "TargetID")), "", "", "", SAFRecordSetType.saReadOnly)
                ' If the target row is not found, nothing is logged, yet the method still returns
                ' True.
                If Not target.EOF Then
                    mSAFConnect.WriteLog(LogActionEnum.saLogUpdate, ISAFObject_SAFType, CInt(SAFServFunctions.ParamsValue(params, "TargetID")), ISAFObject_SAFType & " Aggregated/Updated", target.Field("code"), 0)
                End If
            End If
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' When params is omitted, a fresh params object is created and pID is stored under "ID", "1",
    ''' which places a single ID in the group that AggregateRecords iterates. Because params is
    ''' ByRef, the caller gets that object back. If params is supplied, pID is ignored.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If (pID <> 0) Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Select Case name
            ' Under Option Compare Text, this name matches regardless of letter case.
            Case "AggregateRecords"
                Return AggregateRecords(params)

            Case Else
                ' Any other command goes to the inner object with pID 0, since pID has already
                ' been folded into params above.
                Return mData.Execute(name, params, 0)

        End Select

    End Function

    ''' <summary>
    ''' Rebuilds the inner object's schema from an empty field list, so it must run only once per
    ''' mData. Field order follows the order of the Add calls, and the base query is set last.
    ''' </summary>
    Private Sub InitFields()

        Dim myField As ISAFField
        Dim localFields As ISAFFields

        localFields = mData.Fields
        localFields.Clear()

        ' field: ID
        myField = localFields.newField
        With myField
            .Name = "ID"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.KEY) = True
            .Attributes(ISAFFieldAttributeEnum.READ_ONLY) = True
            .IndexType = IndexTypeEnum.SAFPrimaryIndex
        End With
        localFields.Add(myField)

        ' field: SYS_FLAGS
        myField = localFields.newField
        With myField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.READ_ONLY) = True
        End With
        localFields.Add(myField)

        ' field: RECORD_STATE
        myField = localFields.newField
        With myField
            .Name = "RECORD_STATE"
            .FType = SAFDataType.SAFChar
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.NOT_COMPARABLE) = True
        End With
        localFields.Add(myField)

        ' field: BEGINDATE
        myField = localFields.newField
        With myField
            .Name = "BEGINDATE"
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.NOT_COMPARABLE) = True
        End With
        localFields.Add(myField)

        ' field: CODE
        myField = localFields.newField
        With myField
            .Name = "CODE"
            .FType = SAFDataType.SAFChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.NOT_NULL) = True
            .Attributes(ISAFFieldAttributeEnum.NOT_COMPARABLE) = True
            ' CODE and DXCODE each have a unique index. These match the U_ entries reported under
            ' saIndexes.
            .IndexType = IndexTypeEnum.SAFUniqueIndex
        End With
        localFields.Add(myField)

        ' field: DXCODE
        myField = localFields.newField
        With myField
            .Name = "DXCODE"
            .FType = SAFDataType.SAFChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.NOT_NULL) = True
            .Attributes(ISAFFieldAttributeEnum.NOT_COMPARABLE) = True
            .IndexType = IndexTypeEnum.SAFUniqueIndex
        End With
        localFields.Add(myField)

        ' field : ENDDATE
        myField = localFields.newField
        With myField
            .Name = "ENDDATE"
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.NOT_COMPARABLE) = True
        End With
        localFields.Add(myField)

        ' field: ISBRUTO
        myField = localFields.newField
        With myField
            .Name = "ISBRUTO"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.NOT_COMPARABLE) = True
        End With
        localFields.Add(myField)

        ' field: ISCERTIFIED
        myField = localFields.newField
        With myField
            .Name = "ISCERTIFIED"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.NOT_COMPARABLE) = True
        End With
        localFields.Add(myField)

        ' field: NAME
        myField = localFields.newField
        With myField
            .Name = "NAME"
            .FType = SAFDataType.SAFChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.NOT_NULL) = True
            .Attributes(ISAFFieldAttributeEnum.NOT_COMPARABLE) = True
            .IndexType = IndexTypeEnum.SAFNonUniqueIndex
        End With
        localFields.Add(myField)

        ' field: TS
        myField = localFields.newField
        With myField
            .Name = "TS"
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.READ_ONLY) = True
        End With
        localFields.Add(myField)

        ' field: VALIDFORALL
        myField = localFields.newField
        With myField
            .Name = "VALIDFORALL"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.NOT_COMPARABLE) = True
        End With
        localFields.Add(myField)

        ' field: VALIDFORALLEXCEPTIONS
        myField = localFields.newField
        With myField
            .Name = "VALIDFORALLEXCEPTIONS"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.NOT_COMPARABLE) = True
        End With
        localFields.Add(myField)

        ' field: IDGRPRICELIST
        myField = localFields.newField
        With myField
            .Name = "IDGRPRICELIST"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.READ_ONLY) = True
            .Attributes(ISAFFieldAttributeEnum.RELATION) = True
            .IndexType = IndexTypeEnum.SAFNonUniqueIndex
        End With
        localFields.Add(myField)

        ' field: IDGRCURRENCY
        myField = localFields.newField
        With myField
            .Name = "IDGRCURRENCY"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.READ_ONLY) = True
            .Attributes(ISAFFieldAttributeEnum.RELATION) = True
        End With
        localFields.Add(myField)

        ' field: GRCPRICELCOMPANY
        myField = localFields.newField
        With myField
            .Name = "GRCPRICELCOMPANY"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRCPRICELCOMPANY"
            .LinkAttributes = LinkAttributeEnum.LINK_OWNER + LinkAttributeEnum.LINK_DEEP_QUERY + LinkAttributeEnum.LINK_MEMBER_QUERY
            .LinkQuery = "IDGRCPRICELIST=<?>"
            With .LinkProperty
                .Name = "IDGRCPRICELIST"
                .Value = "ID"
            End With
        End With
        localFields.Add(myField)

        ' field: GRCPRICELISTREL
        myField = localFields.newField
        With myField
            .Name = "GRCPRICELISTREL"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRCPRICELISTREL"
            .LinkAttributes = LinkAttributeEnum.LINK_OWNER + LinkAttributeEnum.LINK_DEEP_QUERY + LinkAttributeEnum.LINK_MEMBER_QUERY
            .LinkQuery = "IDGRCPRICELIST=<?>"
            With .LinkProperty
                .Name = "IDGRCPRICELIST"
                .Value = "ID"
            End With
        End With
        localFields.Add(myField)

        ' field: GRPRICELIST
        myField = localFields.newField
        With myField
            .Name = "GRPRICELIST"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRPRICELIST"
            .LinkAttributes = LinkAttributeEnum.LINK_LAZY_INIT
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPRICELIST"
            End With
        End With
        localFields.Add(myField)

        ' field: GRCURRENCY
        myField = localFields.newField
        With myField
            .Name = "GRCURRENCY"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LinkAttributeEnum.LINK_LAZY_INIT
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        localFields.Add(myField)

        mData.Query = "SELECT * FROM GRCPRICELIST"

    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' This string is also used as the table name in AggregateRecords' lookup and as the
            ' type name in its audit calls.
            Return "GRCPriceList"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        ' An empty DXCode is generated by GetDXCode. A DXCode that is already set is replaced by
        ' Code only when the UpdateRegisterXML user option is on; otherwise it is kept.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If

        mData.Field("TS") = Now
        ' x And (x Xor 256) clears only bit 256 and keeps the others: 260 Xor 256 = 4 and 260 And
        ' 4 = 4, while 4 Xor 256 = 260 and 4 And 260 = 4.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)

        ' A non-empty return is the message describing the conflict; an empty string means no
        ' unique field clashes.
        Dim uniqueField As String = SAFServFunctions.CheckUniqueFields(mData)
        If uniqueField <> "" Then
            ' On a conflict the pending edit is cancelled and buffered update is switched off
            ' before the message is stored, so the row is not left half-saved, and the caller gets
            ' False without mData.Update running.
            Call ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saBufferUpdate) = False
            mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription) = uniqueField
            ' The message is also kept here because the saErrorDescription getter of this class
            ' reads mErrorDescription, not the value just set on mData.
            mErrorDescription = uniqueField
            Return False
        Else
            Return mData.Update()
        End If

    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete

        ' The reference clearing runs before the delete and is not undone if mData.Delete then
        ' returns False.
        OnDelete()
        Return mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saFindFirst) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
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
    ''' The getter passes the name unchanged, so only the setter splits dotted names.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object references other than strings are assigned with Field. Plain values are
            ' set through Field too.
            If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name such as "A.B" sets saQueryUpdate, then writes "B" on the object held
                ' in field "A". Only the first dot splits the name, so later dots pass to the
                ' sub-object.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.Attributes(ISAFObjectAttributeEnum.saQueryUpdate) = True
                    Dim i As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim tr As ISAFObject = mData.Field(Left$(pIndex, i - 1))
                    ' For "GRCURRENCY.CODE" the first dot is at position 11, so the field
                    ' "GRCURRENCY" is fetched and "CODE" is written on the returned object.
                    tr.Field(Mid$(pIndex, i + 1)) = Value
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
    ''' A small set of attributes is answered here, and every other index falls through to mData.
    ''' The setter forwards everything, so writing saErrorDescription does not change what this
    ''' getter returns.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            ' These index names match the fields given SAFUniqueIndex or SAFNonUniqueIndex in
            ' InitFields, so the two must be kept in step.
            If index = ISAFObjectAttributeEnum.saIndexes Then
                Dim myParams As ISAFParams = mSAFConnect.Parent.newISAFParams
                SAFServFunctions.ParamsValue(myParams, "Clustered") = "ID"
                SAFServFunctions.ParamsValue(myParams, "Primary") = "ID"
                SAFServFunctions.ParamsValue(myParams, "U_GRCPriceList_CODE", "Unique") = True
                SAFServFunctions.ParamsValue(myParams, "U_GRCPriceList_CODE", "Field_1") = "CODE"
                SAFServFunctions.ParamsValue(myParams, "U_GRCPriceList_DXCODE", "Unique") = True
                SAFServFunctions.ParamsValue(myParams, "U_GRCPriceList_DXCODE", "Field_1") = "DXCODE"
                SAFServFunctions.ParamsValue(myParams, "I_GRCPriceList_NAME", "Field_1") = "NAME"
                SAFServFunctions.ParamsValue(myParams, "I_GRCPriceList_IDGRPRICELIST", "Field_1") = "IDGRPRICELIST"
                Return myParams
            End If

            If index = ISAFObjectAttributeEnum.saLinkedBOs Then
                ' Seven rows of three columns: the linked object name, the column in it that
                ' points back to this price list, and a flag that is False for the two owned child
                ' tables and True for the document and supply tables.
                Dim myArray(6, 2) As Object
                myArray(0, 0) = "GRCPriceLCompany" : myArray(0, 1) = "IDGRCPRICELIST" : myArray(0, 2) = False
                myArray(1, 0) = "GRCPriceListRel" : myArray(1, 1) = "IDGRCPRICELIST" : myArray(1, 2) = False
                myArray(2, 0) = "SDInvoiceRow" : myArray(2, 1) = "IDGRCPRICELIST" : myArray(2, 2) = True
                myArray(3, 0) = "SDOrderRow" : myArray(3, 1) = "IDGRCPRICELIST" : myArray(3, 2) = True
                myArray(4, 0) = "SDSupply" : myArray(4, 1) = "IDGRCPRICELIST" : myArray(4, 2) = True
                myArray(5, 0) = "SDSupplyRow" : myArray(5, 1) = "IDGRCPRICELIST" : myArray(5, 2) = True
                myArray(6, 0) = "DDStoreDRow" : myArray(6, 1) = "IDGRCPRICELIST" : myArray(6, 2) = True
                Return myArray
            End If

            If index = ISAFObjectAttributeEnum.saErrorDescription Then
                Return mErrorDescription
            End If

            ' saDoBeginTrans and saIsTemplate are fixed at False for this type, whatever the inner
            ' object holds.
            If index = ISAFObjectAttributeEnum.saDoBeginTrans Then
                Return False
            End If

            If index = ISAFObjectAttributeEnum.saIsTemplate Then
                Return False
            End If

            ' Fixed class number reported for this type; it is not stored in mData.
            If index = ISAFObjectAttributeEnum.saObjectClass Then
                Return 3109
            End If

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

    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            ' The inner object is created only on the first assignment: its Parent points back to
            ' this wrapper, it receives the connection, and the schema is built. Later assignments
            ' update only mSAFConnect, so mData keeps the connection it was given first.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me

                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If

        End Set
    End Property

    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            ' Only stored here and not passed on, since mData.Parent must stay pointing at this
            ' wrapper.
            mParent = Value
        End Set
    End Property

End Class
