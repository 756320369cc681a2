Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Xunit

''' <summary>
''' One test a job of the business objects, each opened by InitObject on a fresh store.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' The fourteen type names the tests loop over; each is opened by name through Store.Open, and
    ''' the first test requires each one to report that same name as its SAFType.
    ''' </summary>
    Public Shared ReadOnly Types As String() = {"GRProject", "GRArticle", "GRArticleCat", "GRArticlePriceCat", "GRBarCode", "GRCPriceList", "GRDepartment", "GRDepartmentCat", "GRPriceList", "GRPriceListRel", "GRProjectCat", "GRTax", "GRUnit", "DRStore"}
    ''' <summary>
    ''' The types with a Code, DXCode and TS (all but GRPriceListRel).
    ''' </summary>
    Public Shared ReadOnly CodeTypes As String() = Types.Where(Function(t) t <> "GRPriceListRel").ToArray()

    ''' <summary>
    ''' The asserts compare this text word for word, so any change to an error message's wording
    ''' breaks them.
    ''' </summary>
    Private Shared Function ErrorOf(ByVal obj As ISAFObject) As String
        Return CStr(obj.Attributes(ISAFObjectAttributeEnum.saErrorDescription))
    End Function

    <Fact>
    Public Sub EveryTypeOpensAsItsClassOverItsTable()
        Dim s As New Store
        For Each type In Types
            Dim obj = s.Open(type)
            Assert.Equal(type, obj.SAFType)
            Assert.True(obj.EOF)
            Assert.True(obj.AddNew())
            Assert.Equal(0L, CLng(obj.Field("SYS_FLAGS")))
            ' Open also takes a SELECT in place of a type name; the alias N names the column that
            ' Field reads.
            Assert.Equal(0L, CLng(s.Open("SELECT COUNT(*) AS N FROM " & type).Field("N")))
        Next
    End Sub

    <Fact>
    Public Sub SaveGeneratesCodesStampsTimeAndClearsBit256()
        Dim s As New Store
        For Each type In CodeTypes
            Dim id = s.Add(type, "CODE", "C1", "NAME", "N1", "SYS_FLAGS", 263, "DXCODE", DBNull.Value)
            Dim row = s.Open(type, "ID=" & id)
            Assert.Equal(7L, CLng(row.Field("SYS_FLAGS")))
            Assert.Equal(32, CStr(row.Field("DXCODE")).Length)
            Assert.False(IsDBNull(row.Field("TS")))
        Next
        ' Only these five types are expected to fill a null EXPORTCODE, again with 32 characters.
        For Each type In {"GRProject", "GRArticle", "GRDepartment", "GRTax", "DRStore"}
            Assert.Equal(32, CStr(s.Read(type, s.Add(type, "CODE", "C2", "NAME", "N2", "EXPORTCODE", DBNull.Value), "EXPORTCODE")).Length)
        Next
        ' ID 1 is taken to be the GRProject record the first loop added to the fresh store; its TS
        ' must fall within the last minute.
        Assert.InRange(CDate(s.Read("GRProject", 1, "TS")), Now.AddMinutes(-1), Now)
    End Sub

    <Fact>
    Public Sub SecondRecordWithTheSameCodeIsRefused()
        Dim s As New Store
        For Each type In CodeTypes
            s.Add(type, "CODE", "C1", "NAME", "N1")
            ' The filter 0=1 matches no row, so the object opens empty and AddNew starts a record
            ' without loading the table; later tests use the same filter.
            Dim obj = s.Open(type, "0=1")
            obj.AddNew()
            obj.Field("CODE") = "C1"
            obj.Field("NAME") = "N2"
            Assert.True(obj.IsValid)
            Assert.False(obj.Update())
            Assert.Contains("CODE = 'C1'", ErrorOf(obj))
            Assert.False(obj.IsValid)
            Assert.Equal(1, s.Open(type).Count)
        Next
    End Sub

    <Fact>
    Public Sub UpdateRegisterXMLCopiesCodeIntoDXCodeOnResave()
        Dim s As New Store
        For Each type In CodeTypes
            Dim id = s.Add(type, "CODE", "C1", "NAME", "N1")
            Dim generated = s.Read(type, id, "DXCODE")
            Dim obj = s.Open(type, "ID=" & id)
            Assert.True(obj.Update())
            Assert.Equal(CStr(generated), CStr(s.Read(type, id, "DXCODE")))
        Next
        s.Add("SAF_USEROPTION", "USERID", 0, "OBJECTNAME", "GDocument", "OPTIONNAME", "UpdateRegisterXML", "VALUE", 1)
        For Each type In CodeTypes
            Assert.True(s.Open(type, "ID=1").Update())
            Assert.Equal("C1", CStr(s.Read(type, 1, "DXCODE")))
        Next
    End Sub

    <Fact>
    Public Sub ValidateRefusesMissingValuesDuplicateCategoriesAndCircularPriceLists()
        Dim s As New Store
        For Each type In CodeTypes
            Dim obj = s.Open(type, "0=1")
            obj.AddNew()
            ' An empty new record must fail on Code first; the article below, given a code, then
            ' fails on Name, so Code is checked before Name.
            Assert.False(obj.IsValid)
            Assert.Equal("Code must have a value", ErrorOf(obj))
        Next
        Dim article = s.Open("GRArticle", "0=1")
        article.AddNew()
        article.Field("CODE") = "A1"
        Assert.False(article.IsValid)
        Assert.Equal("Name must have a value", ErrorOf(article))

        ' Each type has a category table named type & "Cat" and a link table named type &
        ' "CatRel", whose columns are "ID" & type and "ID" & type & "Cat". Record 7 is linked to
        ' both categories named Colour, which makes K1 invalid. Record 2 is linked to K1 alone,
        ' and K1 is valid before any link exists. The record IDs 7 and 2 need no matching row.
        For Each type In {"GRArticle", "GRDepartment", "GRProject"}
            Dim first = s.Add(type & "Cat", "CODE", "K1", "CATEGORY", "Colour")
            Dim second = s.Add(type & "Cat", "CODE", "K2", "CATEGORY", "Colour")
            Assert.True(s.Open(type & "Cat", "ID=" & first).IsValid)
            s.Add(type & "CatRel", "ID" & type, 7, "ID" & type & "Cat", first)
            s.Add(type & "CatRel", "ID" & type, 7, "ID" & type & "Cat", second)
            s.Add(type & "CatRel", "ID" & type, 2, "ID" & type & "Cat", first)
            Dim cat = s.Open(type & "Cat", "ID=" & first)
            Assert.False(cat.IsValid)
            Assert.Equal("Category name used twice: a record is linked to two categories of this name", ErrorOf(cat))
        Next

        ' The child points at the parent through IDFIRST. Setting the parent's IDFIRST to the
        ' child closes a two-step loop, and IsValid must catch it without any Update.
        Dim parent = s.Add("GRPriceList", "CODE", "L1")
        Dim child = s.Add("GRPriceList", "CODE", "L2", "IDFIRST", parent)
        Assert.True(s.Open("GRPriceList", "ID=" & child).IsValid)
        Dim list = s.Open("GRPriceList", "ID=" & parent)
        list.Field("IDFIRST") = child
        Assert.False(list.IsValid)
        Assert.Equal("Circular relation: the parent points back at this price list", ErrorOf(list))
    End Sub

    <Fact>
    Public Sub BrowseMovesFindsFiltersAndReadsRows()
        Dim s As New Store
        For Each code In {"C", "A", "B"}
            s.Add("GRUnit", "CODE", code)
        Next
        Dim units = s.Open("GRUnit", "", "CODE")
        Assert.Equal(3, units.Count)
        Assert.Equal("A", CStr(units.Field("CODE")))
        Assert.True(units.NextRec())
        Dim mark = units.Bookmark
        Assert.True(units.LastRec())
        Assert.Equal("C", CStr(units.Field("CODE")))
        Assert.True(units.PrevRec())
        Assert.Equal("B", CStr(units.Field("CODE")))
        ' From B, the first NextRec reaches C and the second runs past the end, so the AndAlso is
        ' False and the cursor sits at EOF.
        Assert.False(units.NextRec() AndAlso units.NextRec())
        Assert.True(units.EOF)
        units.Bookmark = mark
        Assert.Equal("B", CStr(units.Field("CODE")))
        Assert.True(units.FirstRec())
        ' Finding CODE = 'C' gives ID 1. A failed Find leaves EOF, and Move with offset 1 from
        ' start 0 then lands on the second row in CODE order, B.
        Assert.True(units.Find("CODE = 'C'"))
        Assert.Equal(1, CInt(units.Field("ID")))
        Assert.False(units.Find("CODE = 'Z'"))
        Assert.True(units.EOF)
        Assert.True(units.Move(1, 0))
        Assert.Equal("B", CStr(units.Field("CODE")))

        units.Filter = "CODE <> 'A'"
        units.Order = "CODE DESC"
        Assert.True(units.Requery())
        Assert.Equal(2, units.Count)
        ' The filter drops A and the descending order gives C(1), B(3). GetRows indexes as (field,
        ' row), so rows(0, 0) and rows(0, 1) are the two codes, and rows(1, 1) is B's ID, 3.
        ' Reading every row leaves the cursor at EOF.
        Dim rows = CType(units.GetRows(-1, Nothing, {"CODE", "ID"}), Object(,))
        Assert.Equal({"C", "B"}, {CStr(rows(0, 0)), CStr(rows(0, 1))})
        Assert.Equal(3L, CLng(rows(1, 1)))
        Assert.True(units.EOF)
    End Sub

    <Fact>
    Public Sub DottedNameSetsTheLinkedRecordsField()
        Dim s As New Store
        Dim unit = s.Add("GRUnit", "CODE", "KG", "NAME", "Kilo")
        Dim article = s.Open("GRArticle", "0=1")
        article.AddNew()
        article.Field("CODE") = "A1"
        article.Field("NAME") = "Apple"
        article.Field("IDGRUNIT") = unit
        article.Field("GRUNIT.NAME") = "Kilogram"
        Assert.True(article.Update())
        Assert.Equal("Kilogram", CStr(s.Read("GRUnit", unit, "NAME")))
        Assert.Equal(unit, CInt(s.Read("GRArticle", CInt(article.Field("ID")), "IDGRUNIT")))
    End Sub

    <Fact>
    Public Sub DeletingAPriceListFirstDetachesDocumentRowsBeforeTheCutoff()
        Dim s As New Store
        For Each begin In {#1/1/2025#, #1/1/2024#, #1/1/2026#}
            s.Add("BRAccountingYear", "AccYearBegin", begin)
        Next
        ' The third-newest year begins on 1 January 2024, so documents before 2 January lose the link.
        Dim old = s.Add("GDocument", "DocDate", #1/1/2024#)
        Dim kept = s.Add("GDocument", "DocDate", #1/2/2024#)
        Dim list = s.Add("GRPriceList", "CODE", "L1")
        Dim clist = s.Add("GRCPriceList", "CODE", "C1")
        ' Only rows whose document is dated before the cutoff lose their price list links. The old
        ' DDStoreDRow loses both the IDGRPriceList and IDGRCPriceList links, while the kept rows
        ' keep theirs. Both deletes must still succeed, although the kept rows go on pointing at
        ' the deleted lists.
        Dim oldLink = s.Add("L_SDOrder", "IDRef", old, "IDGRPriceList", list)
        Dim keptLink = s.Add("L_SDOrder", "IDRef", kept, "IDGRPriceList", list)
        Dim oldRow = s.Add("DDStoreDRow", "IDDoc", old, "IDGRPriceList", list, "IDGRCPriceList", clist)
        Dim keptRow = s.Add("SDOrderRow", "IDDoc", kept, "IDGRPriceList", list, "IDGRCPriceList", clist)

        Assert.True(s.Open("GRPriceList", "ID=" & list).Delete())
        Assert.True(s.Open("GRCPriceList", "ID=" & clist).Delete())
        Assert.Equal(0, s.Open("GRPriceList").Count + s.Open("GRCPriceList").Count)
        Assert.True(IsDBNull(s.Read("L_SDOrder", oldLink, "IDGRPriceList")))
        Assert.Equal(list, CInt(s.Read("L_SDOrder", keptLink, "IDGRPriceList")))
        Assert.True(IsDBNull(s.Read("DDStoreDRow", oldRow, "IDGRPriceList")))
        Assert.True(IsDBNull(s.Read("DDStoreDRow", oldRow, "IDGRCPriceList")))
        Assert.Equal(clist, CInt(s.Read("SDOrderRow", keptRow, "IDGRCPriceList")))
    End Sub

    <Fact>
    Public Sub MergeMovesReferencesDeletesTheMergedRecordAndLogs()
        Dim s As New Store
        For Each type In CodeTypes.Where(Function(t) t <> "GRArticlePriceCat")
            s.Add("SAF_AUDIT", "GROUPNAME", "REGISTER", "OBJECTNAME", type, "LEVEL", 4)
            Dim merged = s.Add(type, "CODE", "M1", "NAME", "N")
            Dim target = s.Add(type, "CODE", "T1", "NAME", "N")
            Dim obj = s.Open(type, "ID=" & target)
            Assert.True(CBool(obj.Execute("AggregateRecords", s.Params({merged}, "TargetID", target))))
            Dim left = s.Open(type)
            Assert.Equal(1, left.Count)
            Assert.Equal("T1", CStr(left.Field("CODE")))
            Dim log = s.Open("SAF_LOG", "", "ID DESC")
            Assert.Equal({type, "T1"}, {CStr(log.Field("OBJECTNAME")), CStr(log.Field("CODE"))})
            Assert.Equal(target, CInt(log.Field("RECORDID")))
        Next
        Dim project = s.Add("GRProject", "CODE", "P1"), into = s.Add("GRProject", "CODE", "P2")
        Dim rel = s.Add("GRProjectCatRel", "IDGRProject", project)
        ' The object is opened on the whole table. Only the moved reference is checked: the
        ' GRProjectCatRel row must now point at the target, which requires GRProject's dependents
        ' to list that table and column.
        s.Open("GRProject").Execute("AggregateRecords", s.Params({project}, "TargetID", into))
        Assert.Equal(into, CInt(s.Read("GRProjectCatRel", rel, "IDGRProject")))
    End Sub

    <Fact>
    Public Sub AfterUpdateIsAnsweredAndOtherNamesGoToTheInnerObject()
        Dim s As New Store
        Assert.True(CBool(s.Open("GRProject").Execute("AfterUpdate")))
        Assert.True(CBool(s.Open("GRDepartment").Execute("AfterUpdate")))
        Assert.Null(s.Open("DRStore").Execute("AfterUpdate"))
        Assert.Null(s.Open("GRArticle").Execute("AfterUpdate"))
        Assert.Null(s.Open("GRArticle").Execute("CountCost"))
        For Each type In Types
            Assert.True(CBool(s.Open(type).Execute("UpdateTableStruc")))
        Next
        Assert.Throws(Of NotSupportedException)(Function() s.Open("GRTax").Execute("AfterUpdate"))
    End Sub

    <Fact>
    Public Sub FindLastCostTakesTheNewestReceiptCostPerBaseQuantity()
        Dim s As New Store
        Dim listed = s.Add("GRArticle", "CODE", "A1", "NAME", "N", "LASTCOST", 7)
        Dim filtered = s.Add("GRArticle", "CODE", "A2", "NAME", "N", "LASTCOST", 7)
        Dim untouched = s.Add("GRArticle", "CODE", "A3", "NAME", "N", "LASTCOST", 7)
        Dim receipt1 = s.Add("GDocument", "DocDate", #1/1/2026#, "RefType", "PDReceiptD")
        Dim receipt2 = s.Add("GDocument", "DocDate", #2/1/2026#, "RefType", "PDReceiptD")
        Dim movement = s.Add("GDocument", "DocDate", #3/1/2026#, "RefType", "DDMovement")
        ' Each row is doc, article, cost, base quantity. For A1, the receipts give 100/10 = 10 in
        ' January and 90/3 = 30 in February. The March row costs 50 but is a DDMovement, not a
        ' PDReceiptD, so the expected LASTCOST is 30, the newest receipt.
        For Each row In {({receipt1, listed, 100, 10}), ({receipt2, listed, 90, 3}), ({movement, listed, 50, 1}), ({receipt1, filtered, 12, 4}), ({receipt1, untouched, 5, 1})}
            s.Add("DDStoreDRow", "IDDoc", row(0), "IDGRArticle", row(1), "Cost", row(2), "BaseQuantity", row(3), "AmountBase", row(2))
        Next

        Dim byID = s.Params({listed})
        Assert.True(CBool(s.Open("GRArticle").Execute("FindLastCost", byID)))
        Assert.Equal(listed, CInt(ParamsValue(byID, "ReturnID")))
        Assert.Equal(30.0, CDbl(s.Read("GRArticle", listed, "LASTCOST")))
        Assert.False(CBool(s.Read("GRArticle", listed, "FINDLASTCOST")))
        Assert.Equal(7.0, CDbl(s.Read("GRArticle", filtered, "LASTCOST")))

        ' By filter, only A2 is recosted, to 12/4 = 3. A3 keeps 7 although its receipt would give
        ' 5, and no ReturnID is set.
        Dim byFilter = s.Params({}, "Filter", "CODE='A2'")
        Assert.True(CBool(s.Open("GRArticle").Execute("FindLastCost", byFilter)))
        Assert.Null(ParamsValue(byFilter, "ReturnID"))
        Assert.Equal(3.0, CDbl(s.Read("GRArticle", filtered, "LASTCOST")))
        Assert.Equal(7.0, CDbl(s.Read("GRArticle", untouched, "LASTCOST")))

        ' A stored filter that names a missing column must make FindLastCost answer False instead
        ' of throwing.
        s.Add("SAF_USEROPTION", "USERID", 0, "OBJECTNAME", "GRArticle", "OPTIONNAME", "FindLastCostFilter", "VALUE", "GDocument.NoSuchColumn=1")
        Assert.False(CBool(s.Open("GRArticle").Execute("FindLastCost", s.Params({listed}))))
    End Sub

    <Fact>
    Public Sub UpdateViewGivesTheNearestLevelsPrice()
        Dim s As New Store
        ' The chain runs bottom to middle to top through IDFIRST. Bottom has no price of its own,
        ' so it must take middle's 8, not top's 10, which gives 10, 8, 8 in ID order.
        Dim top = s.Add("GRPriceList", "CODE", "L1")
        Dim middle = s.Add("GRPriceList", "CODE", "L2", "IDFIRST", top)
        Dim bottom = s.Add("GRPriceList", "CODE", "L3", "IDFIRST", middle)
        Dim article = s.Add("GRArticle", "CODE", "A1", "NAME", "N")
        s.Add("GRPriceListRel", "IDGRPRICELIST", top, "IDGRARTICLE", article, "PRICE", 10)
        s.Add("GRPriceListRel", "IDGRPRICELIST", middle, "IDGRARTICLE", article, "PRICE", 8)
        s.Add("GRArticleCatRel", "IDGRArticle", article, "IDGRArticleCat", 5)

        Assert.True(CBool(s.Open("GRPriceList").Execute("UpdateTableStruc", s.Params({}, "Action", "Update_View"))))
        Dim prices = s.Open("SELECT idgrpricelist, price, idsrcpricelist FROM SQPriceList5", "", "idgrpricelist")
        Assert.Equal(3, prices.Count)
        ' With a single field the (field, row) array has one row of values, so Cast lists the
        ' prices in row order.
        Assert.Equal({10.0, 8.0, 8.0}, CType(prices.GetRows(-1, Nothing, "price"), Object(,)).Cast(Of Object).Select(Function(price) CDbl(price)))
        Assert.Equal(5, CInt(s.Open("SELECT idgrpricelist, idgrarticlecat FROM SQCatPriceList5", "idgrpricelist=" & bottom).Field("idgrarticlecat")))
    End Sub

    <Fact>
    Public Sub NewBarCodeStartsWithContentQuantityOne()
        Dim barCode = New Store().Open("GRBarCode")
        barCode.AddNew()
        Assert.Equal(1.0, CDbl(barCode.Field("CONTENTQUANTITY")))
    End Sub

    <Fact>
    Public Sub EveryTypeListsItsIndexesAndDependents()
        Dim s As New Store
        For Each type In Types
            Dim obj = s.Open(type)
            Dim indexes = obj.Attributes(ISAFObjectAttributeEnum.saIndexes)
            Assert.Equal("ID", CStr(ParamsValue(indexes, "Primary")))
            If type <> "GRPriceListRel" Then Assert.True(CBool(ParamsValue(indexes, "U_" & type & "_CODE", "Unique")))
            Dim dependents = CType(obj.Attributes(ISAFObjectAttributeEnum.saLinkedBOs), Object(,))
            For row = 0 To dependents.GetUpperBound(0)
                Assert.StartsWith("ID", CStr(dependents(row, 1)), StringComparison.OrdinalIgnoreCase)
                Assert.IsType(Of Boolean)(dependents(row, 2))
            Next
        Next
    End Sub

End Class
