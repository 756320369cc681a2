Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

<ComVisible(True)> _
<ProgId("GRArticle_NET.GRArticle")> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ClassInterface(ClassInterfaceType.None)> _
Partial Public Class GRArticle
    Implements ISAFObject
    ''' <summary>
    ''' The framework connection. It is used for translations, params creation, SQL execution, user
    ''' options, audit and logging. Assigning it through ISAFObject_SAFConnect is what creates
    ''' mData, so it must be set before any other member is used.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The generic object that does the record work. Almost every ISAFObject member here forwards
    ''' to it; this class adds article validation, update rules, named commands, schema and
    ''' metadata. It is Nothing until SAFConnect is first assigned.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent supplied by the caller through ISAFObject_Parent. It is kept apart from mData.Parent,
    ''' which is set to this instance.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Message returned by Attributes(saErrorDescription). IsValid and a failed Update write it.
    ''' Neither resets it when they succeed, so it holds the last message written.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private Sub OnDelete()


    End Sub

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' Validation stops at the first failure, in this order: mData's own validity, then an
            ' EOF check, then Code, then Name. When mData is invalid, its error description is
            ' copied here so that Attributes(saErrorDescription) reports it. At EOF there is no
            ' current row to inspect, so the result is True. A missing value produces the
            ' translated field label followed by the translated Err_MustHaveAValue text, both
            ' passed to Translate with saLanguageCurrent and saLanguageDefault.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription)
                Return False
            End If
            If mData.EOF Then Return True

            ' OrElse means the string comparison is reached only when the field is not DBNull. A
            ' value made only of spaces is not "" and passes.
            If IsDBNull(mData.Field("Code")) OrElse (mData.Field("Code") = "") Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault)
                Return False
            End If

            ' Same rule for Name. It is checked only after Code passes, so a row missing both
            ' reports only the Code message.
            If IsDBNull(mData.Field("Name")) OrElse (mData.Field("Name") = "") Then
                mErrorDescription = mSAFConnect.Parent.Translate("Name", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault)
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Reading passes the name straight to mData. Writing takes one of three routes. An object
    ''' value (any reference type except String) is stored as is. A name containing a dot is treated
    ''' as a path into a linked object. Anything else is a plain field write.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' IsReference is also True for strings, hence the explicit String exclusion. A String
            ' value with a dotted name therefore still takes the path branch.
            If IsReference(value) And Not (TypeOf value Is String) Then
                mData.Field(pIndex) = value
              Else
                ' Binary comparison makes the dot search exact, independent of Option Compare
                ' Text.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' mData is marked with saQueryUpdate before the nested write. The owning
                    ' object therefore carries the flag whenever a value is written through a
                    ' linked path.
                    mData.Attributes(ISAFObjectAttributeEnum.saQueryUpdate) = True
                    ' Only the first dot splits the name. For "GRUNIT.Code", ind is 7, so
                    ' Left(pIndex, 6) is "GRUNIT" and Mid(pIndex, 8) is "Code". For "A.B.C", the
                    ' text "B.C" is passed on unchanged to the linked object's own Field setter.
                    Dim ind As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    ' The part before the dot must name a field that yields an ISAFObject, such as
                    ' one of the SAFObject link fields declared in InitFields.
                    Dim S As ISAFObject = mData.Field(Left(pIndex, ind - 1))
                    S.Field(Mid(pIndex, ind + 1)) = value
                  Else
                    mData.Field(pIndex) = value
                End If
            End If
        End Set
    End Property

Private Function CountCost(ByRef params As ISAFParams)
Return Nothing
End Function

Private Function AfterUpdate(ByRef params As ISAFParams)
Return Nothing
End Function

''' <summary>
''' Calls AggrRec on mData once for each nonzero ID sub-param, passing the whole params along. It
''' returns True if at least one call returned True. It returns False otherwise, including when no
''' IDs were given. If full auditing is configured for REGISTER on this type, one log entry is then
''' written against TargetID.
''' </summary>
Private Function AggregateRecords(ByRef params As ISAFParams)
Dim pRes As Object = False
' Each "ID" entry is its own ISAFParams, whose unnamed value is the ID. For example, IDs 5, 0 and
' 9 lead to two AggrRec calls, for 5 and 9.
For Each param As ISAFParams In ParamsObject(params, "ID")
Dim id As Integer = ParamsValue(param, "")
If (id <> 0) Then
	If (AggrRec(mData, id, params)) Then
		pRes = True
	End If
End If
Next
' The audit check runs after the loop whatever pRes ended up as.
If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType, 0, SAFAuditEnum.SAFAuditFull) = SAFAuditEnum.SAFAuditFull Then
' CStr(CInt(...)) turns TargetID into a whole number before it goes into the SQL. A TargetID of 42
' gives "SELECT Code FROM GRArticle WHERE ID=42". Only Code is selected, because the log entry
' needs nothing else.
Dim target As ISAFObject = mSAFConnect.Parent.InitObject("SELECT Code FROM " & ISAFObject_SAFType & " WHERE ID=" & CStr(CInt(ParamsValue(params, "TargetID"))), "", "", "", SAFRecordSetType.saReadOnly)
' If TargetID matches no row, no log entry is written.
If Not target.EOF Then
	' The log text is the type name followed by " Aggregated/Updated", and the Code just read is
	' attached.
	mSAFConnect.WriteLog(LogActionEnum.saLogUpdate, ISAFObject_SAFType, ParamsValue(params, "TargetID"), ISAFObject_SAFType & " Aggregated/Updated", target.Field("code"), 0)
End If
End If

Return pRes
End Function

    ''' <summary>
    ''' Recomputes LastCost for a chosen set of articles in two SQL statements. The first marks the
    ''' set by writing FindLastCost=1 on every article matched by the filter built here. The second
    ''' gives each marked article the unit cost of its newest qualifying store document row and
    ''' clears the mark. Callback notifications bracket the work. The result is True only if no
    ''' error reached parsError, and the first ID is copied to ReturnID.
    ''' </summary>
    Private Function FindLastCost(ByRef params As ISAFParams)

        ' filter becomes a WHERE condition on alias A, and fromStr becomes the FROM clause of the
        ' marking statement. Both stay empty unless a branch below sets them.
        Dim filter As String = ""
        Dim filterF As String
        Dim fromStr As String = ""
        Dim pCallBack As ISAFCallback = Nothing
        Dim id As Integer
        Dim tmpTable As String = "" 'ID_temporary_table'
        ' Any error from here on jumps to parsError. That label is also reached by falling through
        ' on success, and the error number captured there decides the return value.
        On Error GoTo parsError
        ' CallBack is optional. Every notification below is guarded, so the method runs the same
        ' without one.
        If params.Exists("CallBack") Then
            pCallBack = ParamsValue(params, "CallBack")
        End If
        If Not pCallBack Is Nothing Then
            pCallBack.Notify(1001, enuSAFNotifies.enuSAFInitProgress, "", 5)
        End If
        If Not pCallBack Is Nothing Then pCallBack.Notify(1001, enuSAFNotifies.enuSAFSetMessage, "", Nothing)
        ' Without a Filter param, the set comes from the ID list. IDs 12, 0 and 40 build ",12,40",
        ' and Mid(filter, 2) drops the leading comma to give "A.ID IN(12,40)". If there are no
        ' IDs, or every ID is 0, filter stays empty and nothing is marked.
        If IsNothing(ParamsValue(params, "Filter")) Then
            For Each param As ISAFParams In ParamsObject(params, "ID")
                id = ParamsValue(param, "")
                If (id <> 0) Then
                    filter = filter + "," + CStr(id)
                End If
            Next
            If filter <> "" Then
                filter = "A.ID IN(" & Mid(filter, 2) & ")"
            End If
        Else
            ' A non-empty filter is first handed to ParseFields. On success, ParseFields fills
            ' From and Where in pPom and returns a condition that is combined into filter below.
            filterF = Trim(ParamsValue(params, "Filter"))
            If filterF <> "" Then
                ' The "0=1" condition loads no rows. The object exists only so that ParseFields
                ' can be called through its Execute.
                Dim sObj As ISAFObject = mSAFConnect.Parent.InitObject("GRArticle", "", "0=1", "", SAFRecordSetType.SAFKeyset)
                Dim pPom As ISAFParams = mSAFConnect.Parent.newISAFParams
                ParamsValue(pPom, "SelectQuery") = filterF
                ' Error trapping switches to Resume Next so a ParseFields failure shows up in
                ' Err.Number instead of jumping away. The jump to parsError is restored after both
                ' branches.
                On Error Resume Next
                Dim ret As String = sObj.Execute("ParseFields", pPom, 0)
                ' Fallback when ParseFields raises: filterF is applied directly as the filter of a
                ' read-only GRArticle object, and the matching IDs are collected into an IN list,
                ' as in the ID-param path. Matches 3 and 7 give "A.ID IN(3,7)". No match leaves
                ' filter empty, so nothing is marked.
                If Err.Number <> 0 Then
                    Err.Clear()
                    sObj = mSAFConnect.Parent.InitObject("GRArticle", "", filterF, "ID", SAFRecordSetType.saReadOnly)
                    Do While Not sObj.EOF
                        filter = filter & "," & CStr(sObj.Field("ID"))
                        sObj.NextRec()
                    Loop
                    If filter <> "" Then
                        filter = "A.ID IN(" & Mid(filter, 2) & ")"
                    End If
                Else
                    ' The parsed From replaces the default "GRArticle A". The marking statement is
                    ' "UPDATE A ... FROM fromStr", so a parsed From must still define alias A.
                    fromStr = ParamsValue(pPom, "From")
                    Dim where As String = ParamsValue(pPom, "Where")

                    If (where = "") AndAlso (ret = "") Then
                        'Ovdje je u svakom slučaju samo jedna tabela. Nema potrebe da se iz filtera pravi temporary table'
                        'i podešava 'From' ... To zavrsi u prvom cursor-ju (prvi primjer iz code-a)'
                    ElseIf where = "" Then
                        ' When Where is empty, the returned condition is used alone; otherwise the
                        ' two are joined with AND. When both are empty, filter stays empty and the
                        ' marking statement does not run.
                        filter = ret

                    Else
                        filter = where + " AND " + ret
                    End If
                End If
                On Error GoTo parsError
            Else
                ' A Filter of only blanks marks every article, because "1=1" matches all rows of
                ' GRArticle A.
                filter = "1=1"
            End If
        End If
        ' Marking step. Articles that already carry FindLastCost=1 are not unmarked here. The next
        ' UPDATE processes them too, even when filter is empty and nothing new was marked.
        If filter <> "" Then
            ' The default FROM names the alias A that both "UPDATE A" and the "A.ID IN(...)"
            ' conditions rely on.
            If fromStr = "" Then
                fromStr = "GRArticle A"
            End If

mSAFConnect.ExecuteSQL("UPDATE A SET FindLastCost=1 FROM " & fromStr & " WHERE " & filter, SQLExecuteEnum.SQLExecuteQuery)
        End If

        ' An optional per-user extra condition on documents, stored as FindLastCostFilter.
        ' "GDocument." prefixes are rewritten to "D.", the alias GDocument has in the query below,
        ' so "GDocument.X=1" becomes " AND D.X=1". Replace compares case-sensitively by default,
        ' so only the exact prefix "GDocument." is rewritten.
        Dim sue As String = Trim(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GRArticle", "FindLastCostFilter", "", False))
        If sue <> "" Then
            sue = " AND " & Replace(sue, "GDocument.", "D.")
        End If

        If Not pCallBack Is Nothing Then
            pCallBack.Notify(1001, enuSAFNotifies.enuSAFSetMessage, "", Nothing)
        End If

        Dim sTestCost As String
        ' Decides which document rows count as a cost source. By default, only PDReceiptD rows
        ' with a nonzero AmountBase count. With the DDProduction FindLastCost user option on,
        ' DDMovement rows from DDProduction documents are accepted as well, and for those
        ' AmountBase may be zero.
        If mSAFConnect.GetUserOption(mSAFConnect.UserID, "DDProduction", "FindLastCost", 0, False) Then
            sTestCost = " and ((D.RefType=N'PDReceiptD' and R.AmountBase<>0) or (D.RefType=N'DDMovement' and D.DocName=N'DDProduction'))"
        Else
            sTestCost = " and D.RefType=N'PDReceiptD' and R.AmountBase<>0"
        End If

        ' For each marked article, the subquery ranks its qualifying rows newest first, by DocDate
        ' and then TS, and the join keeps rank 1. Unit cost is Cost/BaseQuantity rounded to four
        ' places: Cost 125 with BaseQuantity 8 gives 15.625, and Cost 10 with BaseQuantity 3 gives
        ' 3.3333. BaseQuantity<>0 keeps the division defined, and only rows without an
        ' IDSenderStore qualify. An article with no qualifying row keeps its old LastCost through
        ' isnull. Every marked article gets FindLastCost reset to 0.
        Dim sQuery As String = "update A" & vbCrLf & _
        "set LastCost=isnull(X.Cost,A.LastCost), FindLastCost=0" & vbCrLf & _
        "from GRArticle A" & vbCrLf & _
        "    left join(" & vbCrLf & _
        "            select R.IDGRArticle, round(R.Cost/R.BaseQuantity,4) as Cost" & vbCrLf & _
        "                , ROW_NUMBER() OVER(PARTITION BY R.IDGRArticle ORDER BY D.DocDate desc, D.TS desc) as Rowno" & vbCrLf & _
        "            from GDocument D with (nolock)" & vbCrLf & _
        "                inner join DDStoreDRow R with (nolock) on D.ID=R.IDDoc" & vbCrLf & _
        "            where R.IDSenderStore is null" & sue & sTestCost & " and R.BaseQuantity<>0" & vbCrLf & _
        "            ) X on A.ID=X.IDGRArticle and X.Rowno=1" & vbCrLf & _
        "where A.FindLastCost=1"
        ' This statement passes SQLExecuteNoLog together with SQLExecuteQuery. The marking
        ' statement passes SQLExecuteQuery alone.
        mSAFConnect.ExecuteSQL(sQuery, SQLExecuteEnum.SQLExecuteNoLog Or SQLExecuteEnum.SQLExecuteQuery)


        ' After the cost update, the connection's ISAFConnect_LastTS attribute is set to the type
        ' name "GRArticle".
        mSAFConnect.Attributes(ISAFConnectAttributeEnum.ISAFConnect_LastTS) = "GRArticle"

        If Not pCallBack Is Nothing Then
            pCallBack.Notify(1001, enuSAFNotifies.enuSAFSetMessage, "", Nothing)
        End If
' Reached both by falling through after success and by an error jump. Err.Number is 0 in the first
' case, so lastError alone tells the outcome. The Resume Next that follows keeps the closing steps
' from raising again.
parsError:
        Dim lastError As Integer = Err.Number
        On Error Resume Next
        If Trim(tmpTable) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpTable & "', N'U') IS NOT NULL DROP TABLE " & tmpTable, SQLExecuteEnum.SQLExecuteNoLog Or SQLExecuteEnum.SQLExecuteQuery)
        End If
        ' The closing message and progress notifications are sent on success and failure alike.
        If Not pCallBack Is Nothing Then
            pCallBack.Notify(1001, enuSAFNotifies.enuSAFSetMessage, "", Nothing)
            pCallBack.Notify(1001, enuSAFNotifies.enuSAFProgress, "", Nothing)
        End If

        ' ReturnID receives the first ID entry, indexed from 1, so a caller can read it back from
        ' the same ByRef params. With no ID entries, ReturnID is not written.
        If ParamsCount(params, "ID") > 0 Then
            ParamsValue(params, "ReturnID") = ParamsValue(params, "ID", 1)
        End If

        Return lastError = 0

    End Function

''' <summary>
''' Entry point for named commands. When the caller passes no params, a fresh set is created and a
''' nonzero pID is stored as its first ID. Because params is ByRef, the caller receives that set and
''' can read outputs such as ReturnID. When params is given, pID is ignored.
''' </summary>
Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
If params Is Nothing Then
params = mSAFConnect.Parent.newISAFParams
If pID <> 0 Then
	ParamsValue(params, "ID", 1) = pID
End If
End If
' Option Compare Text makes these name matches case-insensitive, so "findlastcost" also runs
' FindLastCost. The four names listed here are handled by this class and never reach
' mData.Execute.
Select Case name
Case "AfterUpdate"
	Return AfterUpdate(params)
Case "AggregateRecords"
	Return AggregateRecords(params)
Case "FindLastCost"
	Return FindLastCost(params)
Case "CountCost"
	Return CountCost(params)
End Select
' Any other name goes to mData with pID 0, since a pID was already put into params above.
Return mData.Execute(name, params, 0)
End Function


    ''' <summary>
    ''' Rebuilds the schema on mData from scratch: Clear drops earlier definitions, then each field
    ''' is made by newField, set up inside With fld, and added. Plain columns come first, then the
    ''' SAFObject fields that describe links. The index settings here match the list in
    ''' Attributes(saIndexes): ID primary, CODE and DXCODE unique, and nine ID columns non-unique.
    ''' Both places have to change together.
    ''' </summary>
    Private Sub InitFields()
        Dim fld As ISAFField
        With mData.Fields
            .Clear()
            fld = .newField : With fld
                ' ID is both the key and the primary index. saIndexes also names it as the
                ' clustered index.
                .Name = "ID"
                .FType = SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Key) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Unique) = True
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "SYS_FLAGS"
                .FType = SAFLong
                 .Attributes(ISAFFieldAttributeEnum.ISAFField_Unique) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "RECORD_STATE"
                .FType = SAFChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "ACTIVE"
                .FType = SAFChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "ALTQMULTIPLIER"
                .FType = SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "ARTICLETYPE"
                .FType = SAFChar
                .Size = 1
                ' ARTICLETYPE is the only field in this schema with a DefaultValue, a single
                ' character to fit Size 1.
                .DefaultValue = "G"
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "CATEGORY"
                .FType = SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Searchable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                ' CODE is Optional at schema level although IsValid rejects an empty Code. The
                ' requirement is enforced there, while the unique index here covers duplicates.
                .Name = "CODE"
                .FType = SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Searchable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "COMPLETIONTYPEIN"
                .FType = SAFChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "COMPLETIONTYPEOUT"
                .FType = SAFChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "CONTENTQUANTITY"
                .FType = SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "COST"
                .FType = SAFDouble
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "COUNTCOST"
                .FType = SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "COUNTRY"
                .FType = SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Searchable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "DESCRIPTION"
                .FType = SAFMemo
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                ' Update fills an empty DXCODE through GetDXCode before its uniqueness check, so
                ' this unique index also applies to generated values.
                .Name = "DXCODE"
                .FType = SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Searchable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "EXPORTCODE"
                .FType = SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Searchable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "FILELINK"
                .FType = SAFChar
                .Size = 255
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                ' FindLastCost sets this flag to 1 to mark articles, then resets it to 0 on the
                ' rows it recomputes.
                .Name = "FINDLASTCOST"
                .FType = SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                ' FindLastCost overwrites this with the rounded unit cost of the newest qualifying
                ' store row. The old value stays when no such row exists.
                .Name = "LASTCOST"
                .FType = SAFDouble
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "MNQUANTITY"
                .FType = SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "NAME"
                .FType = SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Searchable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "NAME_ENG"
                .FType = SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Searchable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "NETMASS"
                .FType = SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "PACKAGEPRICE"
                .FType = SAFDouble
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "QUANTITYTYPE"
                .FType = SAFChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "SAFETYSTOCK"
                .FType = SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "SAFINDEX"
                .FType = SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Searchable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "TAREMULTIPLIER"
                .FType = SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Optional) = True
            End With : .Add(fld)

            fld = .newField : With fld
                ' Update sets TS to Now() on every save.
                .Name = "TS"
                .FType = SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Unique) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "IDGRUNIT"
                .FType = SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Unique) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_ForeignKey) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "IDDRSTORE"
                .FType = SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Unique) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_ForeignKey) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "IDGRARTICLEPRICECAT"
                .FType = SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Unique) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "IDGRCOMPANY"
                .FType = SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Unique) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "IDEXPENSEACCOUNT"
                .FType = SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Unique) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "IDSTOREACCOUNT"
                .FType = SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Unique) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "IDREALACCOUNT"
                .FType = SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Unique) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "IDREALEXPENSEACCOUNT"
                .FType = SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Unique) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "IDPACKAGEARTICLE"
                .FType = SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Unique) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "IDMASTERARTICLE"
                .FType = SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Unique) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "IDGRTAX"
                .FType = SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Unique) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_ForeignKey) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "IDDRINTRCNCODE"
                .FType = SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Unique) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_ForeignKey) = True
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "IDSAFFILE"
                .FType = SAFInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_Unique) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With : .Add(fld)

            ' Link fields have FType SAFObject. LinkObject names the other object, and LinkQuery
            ' is a condition with a <?> slot. LinkProperty pairs the other object's column (Name)
            ' with this object's column (Value). Here, GRBARCODE rows whose IDGRARTICLE equals
            ' this article's ID are the members.
            fld = .newField : With fld
                .Name = "GRBARCODE"
                .FType = SAFObject
                .LinkObject = "GRBARCODE"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery _
                 Or LinkAttributeEnum.LinkDeep
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            ' Referenced links point the other way. This one selects the GRUNIT row whose ID
            ' equals this article's IDGRUNIT. Each LinkReferenced field pairs with an ID column
            ' declared above.
            fld = .newField : With fld
                .Name = "GRUNIT"
                .FType = SAFObject
                .LinkObject = "GRUNIT"
                .LinkAttributes = LinkAttributeEnum.LinkReferenced
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRUNIT"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "GRARTICLECATREL"
                .FType = SAFObject
                .LinkObject = "GRARTICLECATREL"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery _
                 Or LinkAttributeEnum.LinkDeep _
                 Or LinkAttributeEnum.LinkCanAdd
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "GRARTCOMPLETION"
                .FType = SAFObject
                .LinkObject = "GRARTCOMPLETION"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery _
                 Or LinkAttributeEnum.LinkDeep
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "DRSTORE"
                .FType = SAFObject
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.LinkReferenced
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "GRPRICELISTREL"
                .FType = SAFObject
                .LinkObject = "GRPRICELISTREL"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery _
                 Or LinkAttributeEnum.LinkDeep _
                 Or LinkAttributeEnum.LinkCanAdd
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "GRCPRICELISTREL"
                .FType = SAFObject
                .LinkObject = "GRCPRICELISTREL"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery _
                 Or LinkAttributeEnum.LinkDeep _
                 Or LinkAttributeEnum.LinkCanAdd
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "GRARTICLEPRICECAT"
                .FType = SAFObject
                .LinkObject = "GRARTICLEPRICECAT"
                .LinkAttributes = LinkAttributeEnum.LinkReferenced
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLEPRICECAT"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "GRCOMPANY"
                .FType = SAFObject
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.LinkReferenced
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "GRCOMMENT"
                .FType = SAFObject
                .LinkObject = "GRCOMMENT"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery _
                 Or LinkAttributeEnum.LinkDeep
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            ' SUBSTITUTES and GRARTICLESUBST both read GRARTICLESUBST, through IDSUBSTARTICLE and
            ' IDGRARTICLE respectively. Of the two, only SUBSTITUTES carries LinkCanAdd.
            fld = .newField : With fld
                .Name = "SUBSTITUTES"
                .FType = SAFObject
                .LinkObject = "GRARTICLESUBST"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery _
                 Or LinkAttributeEnum.LinkDeep _
                 Or LinkAttributeEnum.LinkCanAdd
                .LinkQuery = "IDSUBSTARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDSUBSTARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "GRARTICLESUBST"
                .FType = SAFObject
                .LinkObject = "GRARTICLESUBST"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery _
                 Or LinkAttributeEnum.LinkDeep
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            ' Four account links target the same BRACCOUNT object, each through its own ID column.
            fld = .newField : With fld
                .Name = "EXPENSEACCOUNT"
                .FType = SAFObject
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.LinkReferenced
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEXPENSEACCOUNT"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "STOREACCOUNT"
                .FType = SAFObject
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.LinkReferenced
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSTOREACCOUNT"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "REALACCOUNT"
                .FType = SAFObject
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.LinkReferenced
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDREALACCOUNT"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "REALEXPENSEACCOUNT"
                .FType = SAFObject
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.LinkReferenced
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDREALEXPENSEACCOUNT"
                End With
            End With : .Add(fld)

            ' Self-links come in pairs. PAARTICLE lists the articles whose IDPACKAGEARTICLE is
            ' this ID, while PACKAGEARTICLE follows this article's own IDPACKAGEARTICLE. MAARTICLE
            ' and MASTERARTICLE do the same with IDMASTERARTICLE.
            fld = .newField : With fld
                .Name = "PAARTICLE"
                .FType = SAFObject
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery
                .LinkQuery = "IDPACKAGEARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDPACKAGEARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "PACKAGEARTICLE"
                .FType = SAFObject
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.LinkReferenced
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPACKAGEARTICLE"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "MAARTICLE"
                .FType = SAFObject
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery
                .LinkQuery = "IDMASTERARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDMASTERARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "MASTERARTICLE"
                .FType = SAFObject
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.LinkReferenced
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMASTERARTICLE"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "GRTAX"
                .FType = SAFObject
                .LinkObject = "GRTAX"
                .LinkAttributes = LinkAttributeEnum.LinkReferenced
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTAX"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "DRINTRCNCODE"
                .FType = SAFObject
                .LinkObject = "DRINTRCNCODE"
                .LinkAttributes = LinkAttributeEnum.LinkReferenced
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRINTRCNCODE"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "GRCLASSROW"
                .FType = SAFObject
                .LinkObject = "GRCLASSROW"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            ' MRBOM is the only link here flagged LinkGetSelect, and it is declared without
            ' LinkMemberQuery.
            fld = .newField : With fld
                .Name = "MRBOM"
                .FType = SAFObject
                .LinkObject = "MRBOM"
                .LinkAttributes = LinkAttributeEnum.LinkDeep _
                 Or LinkAttributeEnum.LinkGetSelect
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "SDORDERROW"
                .FType = SAFObject
                .LinkObject = "SDORDERROW"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "MRROUTEARTREL"
                .FType = SAFObject
                .LinkObject = "MRROUTEARTREL"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery _
                 Or LinkAttributeEnum.LinkDeep
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "DCURPOSBALANCE"
                .FType = SAFObject
                .LinkObject = "DCURPOSBALANCE"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery _
                 Or LinkAttributeEnum.LinkDeep
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "DRPACKAGEART"
                .FType = SAFObject
                .LinkObject = "DRPACKAGEART"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery _
                 Or LinkAttributeEnum.LinkDeep
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "DRPOSITIONARTCAT"
                .FType = SAFObject
                .LinkObject = "DRPOSITIONARTCAT"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery _
                 Or LinkAttributeEnum.LinkDeep
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "PDINVOICEROW"
                .FType = SAFObject
                .LinkObject = "PDINVOICEROW"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "PDORDERROW"
                .FType = SAFObject
                .LinkObject = "PDORDERROW"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "SDINVOICEROW"
                .FType = SAFObject
                .LinkObject = "SDINVOICEROW"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "DDSTOREDROW"
                .FType = SAFObject
                .LinkObject = "DDSTOREDROW"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "DCURBALANCESTORE"
                .FType = SAFObject
                .LinkObject = "DCURBALANCESTORE"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery _
                 Or LinkAttributeEnum.LinkDeep
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "SAFFILE"
                .FType = SAFObject
                .LinkObject = "SAFFILE"
                .LinkAttributes = LinkAttributeEnum.LinkReferenced
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFFILE"
                End With
            End With : .Add(fld)

            fld = .newField : With fld
                .Name = "DRSTOCKRESERVE"
                .FType = SAFObject
                .LinkObject = "DRSTOCKRESERVE"
                .LinkAttributes = LinkAttributeEnum.LinkMemberQuery
                .LinkQuery = "IDGRARTICLE=<?>"
                With .LinkProperty
                    .Name = "IDGRARTICLE"
                    .Value = "ID"
                End With
            End With : .Add(fld)

        End With
        ' The base query is set only after all fields have been added.
        mData.Query = "SELECT * FROM GRARTICLE"
    End Sub

    ''' <summary>
    ''' A fixed type name. AggregateRecords uses it for the audit check, the lookup query and the
    ''' log entry.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "GRArticle"
        End Get
    End Property

    ''' <summary>
    ''' Init, AddNew and the other pass-through members below return whatever mData returns. This
    ''' class keeps no record state of its own.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function

    ''' <summary>
    ''' Prepares codes and system columns, checks uniqueness, then saves through mData. The order
    ''' matters: DXCode and ExportCode are filled before CheckUniqueFields, so generated values are
    ''' checked too. On a conflict, the pending edit is cancelled and False is returned without
    ''' calling mData.Update.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' An empty DXCode is generated by GetDXCode. A non-empty one is overwritten with Code when
        ' the GDocument UpdateRegisterXML option, read for user 0, is on; otherwise it is kept.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        Else
            If mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If

        mData.Field("TS") = Now()
        ' Clears bit value 256 of SYS_FLAGS and keeps every other bit, since x And (x Xor 256)
        ' removes only that bit. For 260: 260 Xor 256 = 4, and 260 And 4 = 4. For 4: 4 Xor 256 =
        ' 260, and 4 And 260 = 4.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)

        ' ExportCode is generated only when empty. Unlike DXCode, it is never replaced from Code.
        If IsDBNull(mData.Field("ExportCode")) OrElse CStr(mData.Field("ExportCode")) = "" Then
            mData.Field("ExportCode") = GetDXCode(mData, "")
        End If
        ' CheckUniqueFields returns a non-empty description when a unique field clashes. The text
        ' is stored both on mData and in mErrorDescription, so either source reports it.
        Dim fields As String = CheckUniqueFields(mData)
        If fields <> "" Then
            ' Cancelling first discards the pending edit, including the TS, SYS_FLAGS and
            ' generated codes set above. saBufferUpdate is switched off afterwards.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saBufferUpdate) = False
            mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription) = fields
            mErrorDescription = fields
            Return False
        End If
        ' On success the result of mData.Update is returned, and mErrorDescription is left as it
        ' was.
        Return mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    ''' <summary>
    ''' OnDelete runs before the row is removed through mData.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        OnDelete()
        Return mData.Delete
    End Function

    ''' <summary>
    ''' Navigation members forward their arguments unchanged. A start of Nothing reaches mData as
    ''' Nothing.
    ''' </summary>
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

    ''' <summary>
    ''' Omitted arguments arrive at mData with the defaults declared here: memberQuery True, deep
    ''' False, localQuery False.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal VFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saFindFirst) As Boolean Implements ISAFObject.Find
        Return mData.Find(VFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' rows defaults to -1 and includeBookmarks to True. Both are passed through, so mData decides
    ''' what -1 means.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''' <summary>
    ''' This is mData's own collection, so changes made through it alter the schema InitFields
    ''' built.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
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

    ''' <summary>
    ''' Assigning Query replaces the "SELECT * FROM GRARTICLE" set at the end of InitFields.
    ''' </summary>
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
    ''' The getter answers six attributes itself and forwards the rest. The setter forwards every
    ''' index to mData, including those the getter answers itself.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Index description returned as params. ID is clustered and primary.
                ' U_GRArticle_CODE and U_GRArticle_DXCODE are flagged Unique. The nine I_ entries
                ' carry no Unique flag and each list one foreign-key column as Field_1.
                Case ISAFObjectAttributeEnum.saIndexes
                    Dim S As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(S, "Clustered") = "ID"
                    ParamsValue(S, "Primary") = "ID"
                    ParamsValue(S, "U_GRArticle_CODE", "Unique") = True
                    ParamsValue(S, "U_GRArticle_CODE", "Field_1") = "CODE"
                    ParamsValue(S, "U_GRArticle_DXCODE", "Unique") = True
                    ParamsValue(S, "U_GRArticle_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(S, "I_GRArticle_IDGRARTICLEPRICECAT", "Field_1") = "IDGRARTICLEPRICECAT"
                    ParamsValue(S, "I_GRArticle_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    ParamsValue(S, "I_GRArticle_IDEXPENSEACCOUNT", "Field_1") = "IDEXPENSEACCOUNT"
                    ParamsValue(S, "I_GRArticle_IDSTOREACCOUNT", "Field_1") = "IDSTOREACCOUNT"
                    ParamsValue(S, "I_GRArticle_IDREALACCOUNT", "Field_1") = "IDREALACCOUNT"
                    ParamsValue(S, "I_GRArticle_IDREALEXPENSEACCOUNT", "Field_1") = "IDREALEXPENSEACCOUNT"
                    ParamsValue(S, "I_GRArticle_IDPACKAGEARTICLE", "Field_1") = "IDPACKAGEARTICLE"
                    ParamsValue(S, "I_GRArticle_IDMASTERARTICLE", "Field_1") = "IDMASTERARTICLE"
                    ParamsValue(S, "I_GRArticle_IDSAFFILE", "Field_1") = "IDSAFFILE"
                    Return S
                ' Each row of S names another object type that refers to an article. Column 0 is
                ' the type, column 1 its referring column, and column 2 a Boolean flag. ReDim
                ' S(86, 2) gives rows 0 to 86, 87 in all, and every row is filled below. Adding a
                ' type means raising 86 and filling the new row. A type appears once per referring
                ' column, as CADocRow and VDVoucherRow do.
                Case ISAFObjectAttributeEnum.saLinkedBOs
                    Dim S(,) As Object
                    ReDim S(86, 2)
                    S(0, 0) = "GRBarCode"
                    S(0, 1) = "IDGRARTICLE"
                    S(0, 2) = False
                    S(1, 0) = "GRArticleCatRel"
                    S(1, 1) = "IDGRARTICLE"
                    S(1, 2) = False
                    S(2, 0) = "GRArtCompletion"
                    S(2, 1) = "IDGRARTICLE"
                    S(2, 2) = False
                    S(3, 0) = "GRArtCompletionRow"
                    S(3, 1) = "IDGRARTICLE"
                    S(3, 2) = True
                    S(4, 0) = "GRPriceListRel"
                    S(4, 1) = "IDGRARTICLE"
                    S(4, 2) = False
		S(5, 0) = "GRCPriceListRel"
		S(5, 1) = "IDGRARTICLE"
                    S(5, 2) = False
                    S(6, 0) = "GRComment"
                    S(6, 1) = "IDGRARTICLE"
                    S(6, 2) = False
                    S(7, 0) = "GRArticleSubst"
                    S(7, 1) = "IDSUBSTARTICLE"
                    S(7, 2) = False
                    S(8, 0) = "GRArticleSubst"
                    S(8, 1) = "IDGRARTICLE"
                    S(8, 2) = False
                    ' GRArticle refers to itself through IDPACKAGEARTICLE and IDMASTERARTICLE, the
                    ' same columns the self-links in InitFields use.
                    S(9, 0) = "GRArticle"
                    S(9, 1) = "IDPACKAGEARTICLE"
                    S(9, 2) = True
                    S(10, 0) = "GRArticle"
                    S(10, 1) = "IDMASTERARTICLE"
                    S(10, 2) = True
		S(11, 0) = "GRTax"
                    S(11, 1) = "IDTAXCLASS"
                    S(11, 2) = True
                    S(12, 0) = "GRClassRow"
                    S(12, 1) = "IDGRARTICLE"
                    S(12, 2) = True
		S(13, 0) = "CADocument"
                    S(13, 1) = "IDGRARTICLE"
                    S(13, 2) = True
                    S(14, 0) = "CADocRow"
                    S(14, 1) = "IDSENDERARTICLE"
                    S(14, 2) = True
                    S(15, 0) = "CADocRow"
                    S(15, 1) = "IDRECEIVERARTICLE"
                    S(15, 2) = True
                    S(16, 0) = "CPReportRow"
                    S(16, 1) = "IDGRARTICLE"
                    S(16, 2) = False
                    S(17, 0) = "CPSummaryRow"
                    S(17, 1) = "IDGRARTICLE"
                    S(17, 2) = False
		S(18, 0) = "GDDraftRow"
                    S(18, 1) = "IDGRARTICLE"
                    S(18, 2) = True
                    S(19, 0) = "GUDocumentRow"
                    S(19, 1) = "IDGRARTICLE"
                    S(19, 2) = True
                    S(20, 0) = "BBookingRow"
                    S(20, 1) = "IDGRARTICLE"
                    S(20, 2) = True
                    S(21, 0) = "BDBookingORow"
                    S(21, 1) = "IDGRARTICLE"
                    S(21, 2) = True
                    S(22, 0) = "BTBookingRow"
                    S(22, 1) = "IDGRARTICLE"
                    S(22, 2) = False
                    S(23, 0) = "BPBookingRow"
                    S(23, 1) = "IDGRARTICLE"
                    S(23, 2) = False
                    S(24, 0) = "BQClosingRelationRow"
                    S(24, 1) = "IDGRARTICLE"
                    S(24, 2) = True
                    S(25, 0) = "BPBalanceRow"
                    S(25, 1) = "IDGRARTICLE"
                    S(25, 2) = False
                    S(26, 0) = "BPDaybookRow"
                    S(26, 1) = "IDGRARTICLE"
                    S(26, 2) = False
                    S(27, 0) = "BPFlowRow"
                    S(27, 1) = "IDGRARTICLE"
                    S(27, 2) = False
                    S(28, 0) = "BPGLedgerRow"
                    S(28, 1) = "IDGRARTICLE"
                    S(28, 2) = False
                    S(29, 0) = "BPGLedgerRow"
                    S(29, 1) = "IDCORRESPGRARTICLE"
                    S(29, 2) = False
                    S(30, 0) = "MRBOM"
                    S(30, 1) = "IDGRARTICLE"
                    S(30, 2) = False
                    S(31, 0) = "MRBOMRow"
                    S(31, 1) = "IDGRARTICLE"
                    S(31, 2) = True
                    S(32, 0) = "SDOrderRow"
                    S(32, 1) = "IDGRARTICLE"
                    S(32, 2) = True
                    S(33, 0) = "MOFillOrder"
                    S(33, 1) = "IDGRARTICLE"
                    S(33, 2) = True
                    S(34, 0) = "MOFillOrder"
                    S(34, 1) = "IDPRODARTICLE"
                    S(34, 2) = True
                    S(35, 0) = "MROperation"
                    S(35, 1) = "IDGRARTICLE"
                    S(35, 2) = True
                    S(36, 0) = "MOOrder"
                    S(36, 1) = "IDGRARTICLE"
                    S(36, 2) = True
                    S(37, 0) = "MOOperation"
                    S(37, 1) = "IDGRARTICLE"
                    S(37, 2) = True
                    S(38, 0) = "MOMaterial"
                    S(38, 1) = "IDGRARTICLE"
                    S(38, 2) = True
                    S(39, 0) = "MOBOM"
                    S(39, 1) = "IDGRARTICLE"
                    S(39, 2) = True
                    S(40, 0) = "MRRouteArtRel"
                    S(40, 1) = "IDGRARTICLE"
                    S(40, 2) = False
                    S(41, 0) = "MPReportRow"
                    S(41, 1) = "IDGRARTICLE"
                    S(41, 2) = False
                    S(42, 0) = "MPReportRow"
                    S(42, 1) = "IDMATERIAL"
                    S(42, 2) = False
                    S(43, 0) = "MPReportOperation"
                    S(43, 1) = "IDMATERIAL"
                    S(43, 2) = False
                    S(44, 0) = "VDVoucherAddEntry"
                    S(44, 1) = "IDGRARTICLE"
                    S(44, 2) = True
                    S(45, 0) = "VDVoucherRow"
                    S(45, 1) = "IDGRARTICLE"
                    S(45, 2) = True
                    S(46, 0) = "VDVoucherRow"
                    S(46, 1) = "IDRATEDIFFARTICLE"
                    S(46, 2) = True
                    S(47, 0) = "VDVoucherRow"
                    S(47, 1) = "IDAPPROXDIFFARTICLE"
                    S(47, 2) = True
                    S(48, 0) = "ERPersonSupplies"
                    S(48, 1) = "IDGRARTICLE"
                    S(48, 2) = True
                    S(49, 0) = "EPPersonRow"
                    S(49, 1) = "IDGRARTICLE"
                    S(49, 2) = False
                    S(50, 0) = "DCurPosBalance"
                    S(50, 1) = "IDGRARTICLE"
                    S(50, 2) = False
                    S(51, 0) = "DRPackageArt"
                    S(51, 1) = "IDGRARTICLE"
                    S(51, 2) = False
                    S(52, 0) = "DRPositionArtCat"
                    S(52, 1) = "IDGRARTICLE"
                    S(52, 2) = False
                    S(53, 0) = "DOPositionRow"
                    S(53, 1) = "IDGRARTICLE"
                    S(53, 2) = True
                    S(54, 0) = "PDInvoiceRow"
                    S(54, 1) = "IDGRARTICLE"
                    S(54, 2) = True
                    S(55, 0) = "PDOrderRow"
                    S(55, 1) = "IDGRARTICLE"
                    S(55, 2) = True
                    S(56, 0) = "SDInvoiceRow"
                    S(56, 1) = "IDGRARTICLE"
                    S(56, 2) = True
                    S(57, 0) = "SPShipmentRow"
                    S(57, 1) = "IDGRARTICLE"
                    S(57, 2) = False
                    S(58, 0) = "SDSupplyRow"
                    S(58, 1) = "IDGRARTICLE"
                    S(58, 2) = True
                    S(59, 0) = "GDContract"
                    S(59, 1) = "IDGRARTICLE"
                    S(59, 2) = True
                    S(60, 0) = "GDContractRow"
                    S(60, 1) = "IDGRARTICLE"
                    S(60, 2) = True
                    S(61, 0) = "GRObjectCatRow"
                    S(61, 1) = "IDGRARTICLE"
                    S(61, 2) = True
                    S(62, 0) = "GPCReportRow"
                    S(62, 1) = "IDGRARTICLE"
                    S(62, 2) = False
                    S(63, 0) = "DDStoreDRow"
                    S(63, 1) = "IDGRARTICLE"
                    S(63, 2) = True
                    S(64, 0) = "DCurDRStockReserve"
                    S(64, 1) = "IDGRARTICLE"
                    S(64, 2) = True
                    S(65, 0) = "DCurBalanceStore"
                    S(65, 1) = "IDGRARTICLE"
                    S(65, 2) = False
                    S(66, 0) = "DBalanceStore"
                    S(66, 1) = "IDGRARTICLE"
                    S(66, 2) = True
                    S(67, 0) = "DPAMovementRow"
                    S(67, 1) = "IDGRARTICLE"
                    S(67, 2) = False
                    S(68, 0) = "DPAMovementAmount"
                    S(68, 1) = "IDGRARTICLE"
                    S(68, 2) = False
                    S(69, 0) = "DPInventoryBRow"
                    S(69, 1) = "IDGRARTICLE"
                    S(69, 2) = False
                    S(70, 0) = "DPRevaluationRow"
                    S(70, 1) = "IDGRARTICLE"
                    S(70, 2) = False
                    S(71, 0) = "DPSRPredictionRow"
                    S(71, 1) = "IDGRARTICLE"
                    S(71, 2) = False
                    S(72, 0) = "WRPayAccount"
                    S(72, 1) = "IDGRARTICLE"
                    S(72, 2) = True
                    S(73, 0) = "WRPayHoldback"
                    S(73, 1) = "IDGRARTICLE"
                    S(73, 2) = True
                    S(74, 0) = "WRPersonAccount"
                    S(74, 1) = "IDGRARTICLE"
                    S(74, 2) = True
                    S(75, 0) = "WRPersonHoldback"
                    S(75, 1) = "IDGRARTICLE"
                    S(75, 2) = True
                    S(76, 0) = "WDocumentRow"
                    S(76, 1) = "IDGRARTICLE"
                    S(76, 2) = True
                    S(77, 0) = "WQReportRow"
                    S(77, 1) = "IDGRARTICLE"
                    S(77, 2) = False
                    S(78, 0) = "WPStatementRow"
                    S(78, 1) = "IDGRARTICLE"
                    S(78, 2) = False
                    S(79, 0) = "WPPersonRows"
                    S(79, 1) = "IDGRARTICLE"
                    S(79, 2) = False
                    S(80, 0) = "WPReportRow"
                    S(80, 1) = "IDGRARTICLE"
                    S(80, 2) = False
                    S(81, 0) = "WRScheduleDoc"
                    S(81, 1) = "IDGRARTICLE"
                    S(81, 2) = True
                    S(82, 0) = "WRScheduleRecRow"
                    S(82, 1) = "IDGRARTICLE"
                    S(82, 2) = True
                    S(83, 0) = "WRShiftRow"
                    S(83, 1) = "IDGRARTICLE"
                    S(83, 2) = True
                    S(84, 0) = "MOCompletion"
                    S(84, 1) = "IDGRARTICLE"
                    S(84, 2) = True
                    S(85, 0) = "DRStockReserve"
                    S(85, 1) = "IDGRARTICLE"
                    S(85, 2) = True
                    S(86, 0) = "GRObjectCatRel"
                    S(86, 1) = "IDGRARTICLE"
                    S(86, 2) = True
                    Return S
                ' Returns the locally kept message rather than mData's, so callers see what
                ' IsValid or Update wrote.
                Case ISAFObjectAttributeEnum.saErrorDescription
                    Return mErrorDescription
                ' saDoBeginTrans, saIsTemplate and saObjectClass are answered with fixed values
                ' here instead of mData's.
                Case ISAFObjectAttributeEnum.saDoBeginTrans
                    Return False
                Case ISAFObjectAttributeEnum.saIsTemplate
                    Return True
                Case ISAFObjectAttributeEnum.saObjectClass
                    Return 35
                ' Every other attribute comes from mData.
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
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates mData from the connection, points its Parent back here, gives
    ''' it the same connection and builds the schema. Later assignments only replace mSAFConnect.
    ''' mData keeps the connection it got the first time, and InitFields does not run again.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored locally only. mData.Parent stays set to this instance.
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
