' Implements a COM-visible price-list business object that wraps a generic record object obtained
' from the connection and forwards most navigation, field and persistence calls to it. Setting
' SAFConnect must come first: it creates the inner object, makes this class its parent and defines
' the field schema, links and base query, and every other member works through that inner object.
' On top of it the class adds its own rules: validation of the code and of the IDFirst link, key
' and timestamp upkeep on Update, clearing of older document references before Delete, record
' merging with audit logging, and creation of price views that resolve prices through up to five
' chained lists. Option Compare Text makes string comparisons in this file case-insensitive,
' including the command names in Execute and the Action check.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.Runtime.InteropServices
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
<ProgId("GRPriceList_NET.GRPriceList")> _
<ComDefaultInterface(GetType(ISAFObject))> _
Partial Public Class GRPriceList
    Implements ISAFObject

    '*****************************************************************
    '**   Private
    '*****************************************************************
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic record object that holds the rows and does the real work. It is Nothing until
    ''' SAFConnect is first assigned, so every member that touches it needs the connection set
    ''' beforehand.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Owner given through the Parent property. It is kept apart from mData.Parent, which always
    ''' points back at this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Message returned for saErrorDescription by the Attributes getter. Only IsValid and Update
    ''' write it, and a later successful call does not clear it.
    ''' </summary>
    Private mErrorDescription As String = ""


    ''' <summary>
    ''' Before a list is deleted, clears its references from document lines and rows dated before a
    ''' cutoff derived from the accounting years. Delete runs it before the record itself is
    ''' removed.
    ''' </summary>
    Private Sub OnDelete()
        Dim oDataTmp As ISAFObject
        Dim dDat As Date
        ' Accounting years are read newest first, so the loop below lands on the third-newest
        ' year.
        oDataTmp = mSAFConnect.Parent.InitObject("SELECT AccYearBegin FROM BRAccountingYear ORDER BY AccYearBegin DESC", "", "", "", SAFRecordSetType.saReadOnly)
        With oDataTmp
            If Not (.EOF) Then
                .NextRec()
                If Not (.EOF) Then
                    .NextRec()
                    If Not (.EOF) Then
                        ' With year begins A > B > C in that order, the cutoff becomes C plus one
                        ' day. If there are fewer than three years, dDat keeps the default Date
                        ' value.
                        dDat = DateAdd(DateInterval.Day, 1, CDate(.Field("AccYearBegin")))
                    End If
                End If
            End If
        End With
        ' The default Date is earlier than this bound, so with fewer than three accounting years
        ' nothing is cleared.
        If dDat > CDate("1/1/1900") Then
            ' Only these nine tables are touched. The other tables listed under saLinkedBOs keep
            ' their references to this list.
            mSAFConnect.ExecuteSQL("UPDATE L SET IDGRPriceList=NULL from L_SDOrder L, GDocument D WHERE D.ID=L.IDRef AND L.IDGRPriceList=" & CInt(mData.Field("ID")) & " AND D.DocDate<" & SQLDate(dDat), SQLExecuteEnum.SQLExecuteNoLog)
            mSAFConnect.ExecuteSQL("UPDATE L  SET IDGRPriceList=NULL from L_SDConsignmD L, GDocument D WHERE D.ID=L.IDRef AND L.IDGRPriceList=" & CInt(mData.Field("ID")) & " AND D.DocDate<" & SQLDate(dDat), SQLExecuteEnum.SQLExecuteNoLog)
            mSAFConnect.ExecuteSQL("UPDATE L  SET IDGRPriceList=NULL from L_SDInvoice L, GDocument D WHERE D.ID=L.IDRef AND L.IDGRPriceList=" & CInt(mData.Field("ID")) & " AND D.DocDate<" & SQLDate(dDat), SQLExecuteEnum.SQLExecuteNoLog)
            mSAFConnect.ExecuteSQL("UPDATE L  SET IDGRPriceList=NULL from L_PDOrder L, GDocument D WHERE D.ID=L.IDRef AND L.IDGRPriceList=" & CInt(mData.Field("ID")) & " AND D.DocDate<" & SQLDate(dDat), SQLExecuteEnum.SQLExecuteNoLog)
            mSAFConnect.ExecuteSQL("UPDATE L  SET IDGRPriceList=NULL from L_PDReceiptD L, GDocument D WHERE D.ID=L.IDRef AND L.IDGRPriceList=" & CInt(mData.Field("ID")) & " AND D.DocDate<" & SQLDate(dDat), SQLExecuteEnum.SQLExecuteNoLog)
            mSAFConnect.ExecuteSQL("UPDATE L  SET IDGRPriceList=NULL from L_PDInvoice L, GDocument D WHERE D.ID=L.IDRef AND L.IDGRPriceList=" & CInt(mData.Field("ID")) & " AND D.DocDate<" & SQLDate(dDat), SQLExecuteEnum.SQLExecuteNoLog)
            ' Row tables link to the header through IDDoc, while the L_ tables above use IDRef.
            mSAFConnect.ExecuteSQL("UPDATE R  SET IDGRPriceList=NULL from SDOrderRow R, GDocument D WHERE D.ID=R.IDDoc AND R.IDGRPriceList=" & CInt(mData.Field("ID")) & " AND D.DocDate<" & SQLDate(dDat), SQLExecuteEnum.SQLExecuteNoLog)
            mSAFConnect.ExecuteSQL("UPDATE R  SET IDGRPriceList=NULL from DDStoreDRow R, GDocument D WHERE D.ID=R.IDDoc AND R.IDGRPriceList=" & CInt(mData.Field("ID")) & " AND D.DocDate<" & SQLDate(dDat), SQLExecuteEnum.SQLExecuteNoLog)
            mSAFConnect.ExecuteSQL("UPDATE R  SET IDGRPriceList=NULL from SDInvoiceRow R, GDocument D WHERE D.ID=R.IDDoc AND R.IDGRPriceList=" & CInt(mData.Field("ID")) & " AND D.DocDate<" & SQLDate(dDat), SQLExecuteEnum.SQLExecuteNoLog)
        End If

    End Sub
    ''' <summary>
    ''' Reports whether the current record may be saved. On failure it leaves the reason in
    ''' mErrorDescription for callers that read saErrorDescription.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not (mData.IsValid) Then
                ' The inner object's message is copied so that saErrorDescription reports it from
                ' this class.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription)
                Return False
            End If
            ' With no current record there is nothing to check, so the object counts as valid.
            If mData.EOF Then Return True
            ' A code that is NULL or empty is rejected, and the message is built from the
            ' translated field name followed by the translated error text.
            If IsDBNull(mData.Field("Code")) OrElse CType(mData.Field("Code"), String) = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault)
                Return False
            End If
            ' A nonzero IDFirst is taken as True, so the link check runs only when this list is
            ' based on another one.
            If CInt(mData.Field("IDFirst")) Then
                Dim oDataTmp As ISAFObject
                oDataTmp = mSAFConnect.Parent.InitObject("GRPriceList", "", "ID=" & CType(mData.Field("IDFirst"), String), "", SAFRecordSetType.SAFReadWrite)
                ' Rejects the case where the referenced list's IDFirst points back to this record,
                ' so that two lists are not each other's base. Only the one linked record is read.
                If Not (oDataTmp.EOF) AndAlso CInt(oDataTmp.Field("IDFirst")) = CInt(mData.Field("ID")) Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_RelationObject", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault) & mSAFConnect.Parent.Translate("GRPriceList", SAFLanguageEnum.saLanguageCurrent, SAFLanguageEnum.saLanguageDefault)
                    Return False
                End If
                oDataTmp = Nothing
            End If
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Merges the records whose IDs are listed under the "ID" entry of params, using the shared
    ''' AggrRec helper with the full params. Returns True only if every merge succeeded.
    ''' </summary>
    Private Function AggregateRecords(ByRef params As ISAFParams)
        Dim lID As Integer, bSuccess As Boolean = True
        Dim parms As ISAFParams
        For Each parms In Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsObject(params, "ID")
            lID = Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(parms, "")
            ' An ID of zero is treated as False and skipped. A failed merge only clears bSuccess,
            ' so the loop still tries the remaining IDs.
            If lID Then
                If Not Mellaria.SAF.ServFunctions.SAFServFunctions.AggrRec(mData, lID, params) Then
                    bSuccess = False
                End If
            End If
        Next
        If bSuccess Then
            ' The audit entry is written only when auditing for this type is set to full. It is
            ' logged against TargetID from params and carries that record's code.
            If mSAFConnect.GetAudit(0, "REGISTER", Me.SAFType) = SAFAuditEnum.SAFAuditFull Then
                Dim target As ISAFObject
                ' SAFType supplies the table name, so the lookup reads this object's own table.
                target = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.SAFType & " WHERE ID=" & CInt(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(params, "TargetID")), "", "", "", SAFRecordSetType.saReadOnly)
                If Not (target.EOF) Then
                    mSAFConnect.WriteLog(LogActionEnum.saLogUpdate, Me.SAFType, Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(params, "TargetID"), Me.SAFType & " Aggregated/Updated", CType(target.Field("code"), String), 0)
                End If
            End If
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Rebuilds three database views when Action is "Update_View", then always passes the request
    ''' on to the inner object. The views must be created in this order because each one reads the
    ''' one before it.
    ''' </summary>
    Private Function UpdateTableStruc(ByRef params As ISAFParams)
        Dim parms As ISAFParams
        If Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(params, "Action") = "Update_View" Then
            parms = mSAFConnect.Parent.newISAFParams()
            ' Builds one row for each pair of list pl and price row pr, where pr belongs to pl
            ' itself (level 1) or to a list 1 to 4 steps up pl's IDFirst chain (levels 2 to 5).
            ' Example: C has IDFirst B, B has IDFirst A, and only A prices article X; this gives
            ' the row (X, list C, source A, level 3). Chains longer than five lists do not
            ' contribute.
            SAFServFunctions.ParamsValue(parms, "Name") = "SQPriceList5Union"
            SAFServFunctions.ParamsValue(parms, "Select") = "SELECT pr.id, pr.price, pr.idgrarticle, pl.id as idgrpricelist, pl.id as idsrcpricelist, 1 as plevel, pr.idgrunit " & _
                                                            "FROM grpricelistrel pr inner join grpricelist pl on pr.idgrpricelist=pl.id " & _
                                                                "UNION " & _
                                                            "SELECT pr.id, pr.price, pr.idgrarticle, pl.id as idgrpricelist, pl1.id as idsrcpricelist, 2 as plevel, pr.idgrunit " & _
                                                            "FROM (grpricelistrel pr inner join grpricelist pl1 on pr.idgrpricelist=pl1.id) inner join grpricelist pl on pl.idfirst=pl1.id " & _
                                                                "UNION " & _
                                                            "SELECT pr.id, pr.price, pr.idgrarticle, pl.id as idgrpricelist, pl2.id as idsrcpricelist, 3 as plevel, pr.idgrunit " & _
                                                            "FROM ((grpricelistrel pr inner join grpricelist pl2 on pr.idgrpricelist=pl2.id) inner join grpricelist pl1 on pl1.idfirst=pl2.id) inner join grpricelist pl on pl.idfirst=pl1.id " & _
                                                                "UNION " & _
                                                            "SELECT pr.id, pr.price, pr.idgrarticle, pl.id as idgrpricelist, pl3.id as idsrcpricelist, 4 as plevel, pr.idgrunit " & _
                                                            "FROM (((grpricelistrel pr inner join grpricelist pl3 on pr.idgrpricelist=pl3.id) inner join grpricelist pl2 on pl2.idfirst=pl3.id) inner join grpricelist pl1 on pl1.idfirst=pl2.id) inner join grpricelist pl on pl.idfirst=pl1.id " & _
                                                                "UNION " & _
                                                            "SELECT pr.id, pr.price, pr.idgrarticle, pl.id as idgrpricelist, pl4.id as idsrcpricelist, 5 as plevel, pr.idgrunit " & _
                                                            "FROM ((((grpricelistrel pr inner join grpricelist pl4 on pr.idgrpricelist=pl4.id) inner join grpricelist pl3 on pl3.idfirst=pl4.id) inner join grpricelist pl2 on pl2.idfirst=pl3.id) inner join grpricelist pl1 on pl1.idfirst=pl2.id) inner join grpricelist pl on pl.idfirst=pl1.id"
            mSAFConnect.Execute("CreateView", parms)
            parms = mSAFConnect.Parent.newISAFParams()
            SAFServFunctions.ParamsValue(parms, "Name") = "SQPriceList5"
            ' For each article and list, keeps only the rows at the lowest level, so the nearest
            ' list in the chain that prices the article wins. In the example, if B also priced X,
            ' B's level-2 row would beat A's level-3 row. Several rows for the same article at
            ' that level, such as different units, are all kept.
            SAFServFunctions.ParamsValue(parms, "Select") = "SELECT p5u.id, p5u.id AS idgrpricelistrel, p5u.price, p5u.idsrcpricelist, p5u.idgrarticle, p5u.idgrpricelist, p5u.idgrunit " & _
                                                            "FROM sqpricelist5union p5u INNER JOIN (select  min (p5.plevel) as plevel, p5.idgrarticle, p5.idgrpricelist from sqpricelist5union p5 group by p5.idgrarticle, p5.idgrpricelist) p5l " & _
                                                            "ON (p5u.plevel=p5l.plevel) AND (p5u.idgrarticle=p5l.idgrarticle) AND (p5u.idgrpricelist=p5l.idgrpricelist)"
            mSAFConnect.Execute("CreateView", parms)
            parms = mSAFConnect.Parent.newISAFParams()
            SAFServFunctions.ParamsValue(parms, "Name") = "SQCatPriceList5"
            ' The left join keeps articles that belong to no category, with NULL category columns.
            ' An article in several categories gives one row per category.
            SAFServFunctions.ParamsValue(parms, "Select") = "SELECT pr.id, pr.id AS idgrpricelistrel, pr.idsrcpricelist, pr.price, pr.idgrarticle, pr.idgrpricelist, cr.idgrarticlecat, cr.id AS idgrarticlecatrel, pr.idgrunit " & _
                                                            "FROM sqpricelist5 pr LEFT JOIN grarticlecatrel cr ON pr.idgrarticle=cr.idgrarticle"
            mSAFConnect.Execute("CreateView", parms)
        End If
        Return mData.Execute("UpdateTableStruc", params)
    End Function
    ''' <summary>
    ''' Dispatches named commands: two are handled here and all others go to the inner object.
    ''' Because params is ByRef, a params object created here is handed back to the caller.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' A nonzero pID is stored as entry "1" under "ID", which is the shape AggregateRecords
            ' loops over. Execute("AggregateRecords", , 5) therefore merges record 5.
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

    '*****************************************************************
    '**   ISAFObject implementation
    '*****************************************************************
    Private Sub InitFields()
        Dim mFields As ISAFFields
        Dim pField As ISAFField
        mFields = mData.Fields
        With mFields
            .Clear()
            pField = .newField
            With pField
                ' Primary key, read-only and primary-indexed. Its value fills the <?> placeholder
                ' of most link fields below.
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(pField)
            pField = .newField
            With pField
                ' Only Update writes this, and it clears bit 256 on each save.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "RECORD_STATE"
                .FType = SAFDataType.SAFChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFTemporary) = True
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "WITHOUTPRICECUT"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFTemporary) = True
            End With
            .Add(pField)
            pField = .newField
            With pField
                ' Update sets this to the current time on each save.
                .Name = "TS"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "NAME"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SAFTemporary) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "ISBRUTO"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFTemporary) = True
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "ENDDATE"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFTemporary) = True
            End With
            .Add(pField)
            pField = .newField
            With pField
                ' Unique like CODE. Update fills it when it is empty, or copies CODE into it when
                ' the user option is on.
                .Name = "DXCODE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SAFTemporary) = True
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(pField)
            pField = .newField
            With pField
                ' Declared mandatory and unique here, and also checked for emptiness in IsValid.
                ' The index types here match the indexes listed under saIndexes in Attributes.
                .Name = "CODE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SAFTemporary) = True
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "BEGINDATE"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFTemporary) = True
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "IDGRCURRENCY"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(pField)
            pField = .newField
            With pField
                ' Holds the ID of the list this one is based on. The FIRST and NEXT links, the
                ' IsValid check and the price views all follow this column.
                .Name = "IDFIRST"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With
            .Add(pField)
            pField = .newField
            With pField
                ' In the read links below, the named column of the linked object is matched to
                ' this record's ID. For example, companies are selected where IDGRPRICELIST equals
                ' this list's ID.
                .Name = "GRCOMPANY"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.SAFReadLink
                .LinkQuery = "IDGRPRICELIST=<?>"
                With .LinkProperty
                    .Name = "IDGRPRICELIST"
                    .Value = "ID"
                End With
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "PRICELPCOMPANY"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.SAFReadLink
                .LinkQuery = "IDGRPRICELISTP=<?>"
                With .LinkProperty
                    .Name = "IDGRPRICELISTP"
                    .Value = "ID"
                End With
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "PRICELCCOMPANY"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.SAFReadLink
                .LinkQuery = "IDGRPRICELISTC=<?>"
                With .LinkProperty
                    .Name = "IDGRPRICELISTC"
                    .Value = "ID"
                End With
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "GRPRICECATREL"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRPRICECATREL"
                .LinkAttributes = LinkAttributeEnum.SAFReadColl
                .LinkQuery = "IDGRPRICELIST=<?>"
                With .LinkProperty
                    .Name = "IDGRPRICELIST"
                    .Value = "ID"
                End With
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "GRARTICLEPRICECAT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRARTICLEPRICECAT"
                .LinkAttributes = LinkAttributeEnum.SAFReadLink
                .LinkQuery = "IDGRPRICELIST=<?>"
                With .LinkProperty
                    .Name = "IDGRPRICELIST"
                    .Value = "ID"
                End With
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "GRCOMPANYPRICECAT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRCOMPANYPRICECAT"
                .LinkAttributes = LinkAttributeEnum.SAFReadLink
                .LinkQuery = "IDGRPRICELIST=<?>"
                With .LinkProperty
                    .Name = "IDGRPRICELIST"
                    .Value = "ID"
                End With
            End With
            .Add(pField)
            pField = .newField
            With pField
                ' Member link going the other way: the currency whose ID equals this record's
                ' IDGRCURRENCY.
                .Name = "GRCURRENCY"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = LinkAttributeEnum.SAFMemberLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCURRENCY"
                End With
            End With
            .Add(pField)
            pField = .newField
            With pField
                ' Lists whose IDFIRST equals this list's ID, meaning the lists based on this one.
                .Name = "NEXT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRPRICELIST"
                .LinkAttributes = LinkAttributeEnum.SAFReadLink
                .LinkQuery = "IDFIRST=<?>"
                With .LinkProperty
                    .Name = "IDFIRST"
                    .Value = "ID"
                End With
            End With
            .Add(pField)
            pField = .newField
            With pField
                ' The single list this one's IDFIRST points to.
                .Name = "FIRST"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRPRICELIST"
                .LinkAttributes = LinkAttributeEnum.SAFMemberLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDFIRST"
                End With
            End With
            .Add(pField)
            pField = .newField
            With pField
                ' The only link here opened read-write as a collection: the price rows whose
                ' IDGRPRICELIST is this list.
                .Name = "GRPRICELISTREL"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRPRICELISTREL"
                .LinkAttributes = LinkAttributeEnum.SAFReadWrite Or LinkAttributeEnum.SAFReadColl
                .LinkQuery = "IDGRPRICELIST=<?>"
                With .LinkProperty
                    .Name = "IDGRPRICELIST"
                    .Value = "ID"
                End With
            End With
            .Add(pField)
        End With
        mData.Query = "SELECT * FROM GRPRICELIST"
    End Sub

    ''' <summary>
    ''' Type name used as the table name in AggregateRecords' lookup and as the object type in its
    ''' audit check and log entry.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "GRPriceList"
        End Get
    End Property

    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function

    ''' <summary>
    ''' Prepares key, timestamp and flag columns, checks uniqueness, and only then writes through
    ''' the inner object. The values it sets are discarded by CancelUpdate if the check fails.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update
        ' An empty or NULL DXCode is always generated. An existing one is overwritten with Code
        ' only when the user option "UpdateRegisterXML" is on.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData)
        ElseIf CBool(mSAFConnect.GetUserOption(, "GDocument", "UpdateRegisterXML", 0, False)) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now()
        ' x And (x Xor 256) clears bit 256 and keeps the others. For example, 257 Xor 256 = 1 and
        ' 257 And 1 = 1, while 1 Xor 256 = 257 and 1 And 257 = 1.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)

        Dim strMsg As String
        ' Uniqueness is checked before the write. On a clash the edit is cancelled, the message is
        ' left in saErrorDescription for the caller, and False is returned without writing.
        strMsg = SAFServFunctions.CheckUniqueFields(mData)
        If strMsg <> "" Then
            CancelUpdate()
            ' Buffering is switched off and the message is also put on the inner object, so both
            ' this class and mData report the clash.
            mData.Attributes(ISAFObjectAttributeEnum.saBufferUpdate) = False
            mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription) = strMsg
            mErrorDescription = strMsg
            Return False
        End If
        Return mData.Update
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    ''' <summary>
    ''' Clears references in the older documents first and then deletes through the inner object.
    ''' The clearing runs before the delete, whatever its result.
    ''' </summary>
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        OnDelete()
        Return mData.Delete
    End Function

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

    Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter reads straight through. The setter can also reach into a linked object through a
    ''' dotted name.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object values other than strings are assigned as they are, without the dotted-name
            ' handling.
            If IsReference(Value) AndAlso Not (TypeOf (Value) Is String) Then
                mData.Field(pIndex) = Value
            Else
                ' Splits at the first dot only. "GRCURRENCY.CODE" gives i = 11, so CODE is set on
                ' the object held in field GRCURRENCY. Any further dots stay in the remainder and
                ' go to that object's own Field setter.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Marks the inner object so that the change made through the linked object
                    ' counts as a query update.
                    mData.Attributes(ISAFObjectAttributeEnum.saQueryUpdate) = True
                    Dim i As Integer
                    i = InStr(1, pIndex, ".")
                    Dim oData As SAFTypeLibNET.ISAFObject
                    oData = mData.Field(Left(pIndex, i - 1))
                    oData.Field(Mid(pIndex, i + 1)) = Value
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
    ''' The getter answers several attributes itself and defers the rest to the inner object. The
    ''' setter forwards every attribute, so setting saErrorDescription here does not change what the
    ''' getter returns.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Index definitions for this table: ID is both clustered and primary, NAME and
                ' IDFIRST get plain indexes, and DXCODE and CODE get unique ones, matching the
                ' field index types in InitFields.
                Case ISAFObjectAttributeEnum.saIndexes
                    Dim oParams As ISAFParams
                    oParams = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(oParams, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(oParams, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(oParams, "I_GRPriceList_NAME", "Field_1") = "NAME"
                    SAFServFunctions.ParamsValue(oParams, "U_GRPriceList_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(oParams, "U_GRPriceList_DXCODE", "Field_1") = "DXCODE"
                    SAFServFunctions.ParamsValue(oParams, "U_GRPriceList_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(oParams, "U_GRPriceList_CODE", "Field_1") = "CODE"
                    SAFServFunctions.ParamsValue(oParams, "I_GRPriceList_IDFIRST", "Field_1") = "IDFIRST"
                    Return oParams
                Case ISAFObjectAttributeEnum.saLinkedBOs
                    ' ReDim dep(26, 2) gives 27 rows of three entries: object name, referencing
                    ' column and a flag. GRCompanyPriceCat appears twice, once for each of its two
                    ' columns.
                    Dim dep(,) As Object
                    ReDim dep(26, 2)
                    dep(0, 0) = "GRCompany"
                    dep(0, 1) = "IDGRPRICELIST"
                    dep(0, 2) = True
                    dep(1, 0) = "GRCompany"
                    dep(1, 1) = "IDGRPRICELISTP"
                    dep(1, 2) = True
                    dep(2, 0) = "GRCompany"
                    dep(2, 1) = "IDGRPRICELISTC"
                    dep(2, 2) = True
                    dep(3, 0) = "GRPriceCatRel"
                    dep(3, 1) = "IDGRPRICELIST"
                    dep(3, 2) = False
                    dep(4, 0) = "GRArticlePriceCat"
                    dep(4, 1) = "IDGRPRICELIST"
                    dep(4, 2) = True
                    dep(5, 0) = "GRCompanyPriceCat"
                    dep(5, 1) = "IDGRPRICELIST"
                    dep(5, 2) = True
                    dep(6, 0) = "GRPriceList"
                    dep(6, 1) = "IDFIRST"
                    dep(6, 2) = True
                    dep(7, 0) = "GRPriceListRel"
                    dep(7, 1) = "IDGRPRICELIST"
                    dep(7, 2) = False
                    dep(8, 0) = "DRStore"
                    dep(8, 1) = "IDCOMPLPRICELIST"
                    dep(8, 2) = True
                    dep(9, 0) = "DRStore"
                    dep(9, 1) = "IDGRPRICELIST"
                    dep(9, 2) = True
                    dep(10, 0) = "GDDraft"
                    dep(10, 1) = "IDGRPRICELIST"
                    dep(10, 2) = True
                    dep(11, 0) = "GUDocument"
                    dep(11, 1) = "IDGRPRICELIST"
                    dep(11, 2) = True
                    dep(12, 0) = "PDInvoice"
                    dep(12, 1) = "IDGRPRICELIST"
                    dep(12, 2) = True
                    dep(13, 0) = "PDOrder"
                    dep(13, 1) = "IDGRPRICELIST"
                    dep(13, 2) = True
                    dep(14, 0) = "SDInvoice"
                    dep(14, 1) = "IDGRPRICELIST"
                    dep(14, 2) = True
                    dep(15, 0) = "SDInvoiceRow"
                    dep(15, 1) = "IDGRPRICELIST"
                    dep(15, 2) = True
                    dep(16, 0) = "SDOrder"
                    dep(16, 1) = "IDGRPRICELIST"
                    dep(16, 2) = True
                    dep(17, 0) = "SDOrderRow"
                    dep(17, 1) = "IDGRPRICELIST"
                    dep(17, 2) = True
                    dep(18, 0) = "SDSupply"
                    dep(18, 1) = "IDGRPRICELIST"
                    dep(18, 2) = True
                    dep(19, 0) = "SDSupplyRow"
                    dep(19, 1) = "IDGRPRICELIST"
                    dep(19, 2) = True
                    dep(20, 0) = "GDContract"
                    dep(20, 1) = "IDGRPRICELIST"
                    dep(20, 2) = True
                    dep(21, 0) = "SDConsignmD"
                    dep(21, 1) = "IDGRPRICELIST"
                    dep(21, 2) = True
                    dep(22, 0) = "DDStoreDRow"
                    dep(22, 1) = "IDGRPRICELIST"
                    dep(22, 2) = True
                    dep(23, 0) = "PDReceiptD"
                    dep(23, 1) = "IDGRPRICELIST"
                    dep(23, 2) = True
                    dep(24, 0) = "DPInventoryB"
                    dep(24, 1) = "IDGRPRICELIST"
                    dep(24, 2) = False
                    dep(25, 0) = "GRCPriceList"
                    dep(25, 1) = "IDGRPRICELIST"
                    dep(25, 2) = True
                    dep(26, 0) = "GRCompanyPriceCat"
                    dep(26, 1) = "IDBASEPRICELIST"
                    dep(26, 2) = True
                    Return dep
                Case ISAFObjectAttributeEnum.saErrorDescription
                    ' The wrapper's own message is returned, not the inner object's, so it
                    ' reflects the last failure in IsValid or Update.
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.saDoBeginTrans
                    Return False
                Case ISAFObjectAttributeEnum.saIsTemplate
                    Return False
                Case ISAFObjectAttributeEnum.saObjectClass
                    Return 3035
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

    ''' <summary>
    ''' The first assignment creates the inner object, points its parent at this wrapper, passes on
    ''' the connection and builds the fields. Later assignments replace only mSAFConnect and leave
    ''' mData and its connection unchanged.
    ''' </summary>
    Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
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
    ''' Stored only here and not passed to mData, whose parent remains this wrapper.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
