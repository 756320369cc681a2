Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Xunit

''' <summary>
''' The rules, branches and error paths that the jobs rest on.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub UniqueCheckPassesTheRecordItselfAndARefusedEditLeavesTheStoredRow()
        Dim s As New Store
        Dim first = s.Add("GRTax", "CODE", "T1")
        Dim second = s.Add("GRTax", "CODE", "T2")
        ' The first record is saved unchanged and must pass, so the unique check does not count a
        ' record against its own stored row.
        Assert.True(s.Open("GRTax", "ID=" & first).Update())

        Dim tax = s.Open("GRTax", "ID=" & second)
        ' Lowercase "t1" must still clash with the stored "T1", so the check ignores case.
        tax.Field("CODE") = "t1"
        Assert.False(tax.Update())
        Assert.False(tax.IsValid)
        Assert.Contains("CODE = 't1'", CStr(tax.Attributes(ISAFObjectAttributeEnum.saErrorDescription)))
        ' After the refused Update, both the object's field and the stored row read "T2" again.
        Assert.Equal("T2", CStr(tax.Field("CODE")))
        Assert.Equal("T2", CStr(s.Read("GRTax", second, "CODE")))
    End Sub

    <Fact>
    Public Sub ValidationPassesAnEmptySetAndSkipsTheCategoryQueryForABlankOrNullCategory()
        Dim s As New Store
        Assert.True(s.Open("GRProject").IsValid)
        Dim first = s.Add("GRArticleCat", "CODE", "K1")
        Dim second = s.Add("GRArticleCat", "CODE", "K2")
        ' Each pair is (article, category): article 1 links to both categories and article 2 only
        ' to the first, so the first category has two links and must still validate.
        For Each pair In {({1, first}), ({1, second}), ({2, first})}
            s.Add("GRArticleCatRel", "IDGRArticle", pair(0), "IDGRArticleCat", pair(1))
        Next
        Assert.True(s.Open("GRArticleCat", "ID=" & first).IsValid)
        For Each type In {"GRArticleCat", "GRDepartmentCat", "GRProjectCat"}
            Dim id = s.Add(type, "CODE", "K3")
            ' This nulls CATEGORY on every row of the table. Validation must still pass, which the
            ' test name ties to skipping the category query.
            s.Connect.ExecuteSQL("UPDATE " & type & " SET CATEGORY=NULL")
            Assert.True(s.Open(type, "ID=" & id).IsValid)
        Next
    End Sub

    <Fact>
    Public Sub MergeWithTheTargetInTheListFailsUnlessAnyMergeCounts()
        Dim s As New Store
        For Each type In {"GRProject", "GRArticle"}
            ' The SAF_AUDIT row registers the type at level 4. The SAF_LOG checks after the loop
            ' count the rows written for these types.
            s.Add("SAF_AUDIT", "GROUPNAME", "REGISTER", "OBJECTNAME", type, "LEVEL", 4)
            Dim merged = s.Add(type, "CODE", "M", "NAME", "N")
            Dim target = s.Add(type, "CODE", "T", "NAME", "N")
            ' The ID list holds the target as well as the merged record. For both types one record
            ' remains afterwards, yet only GRArticle returns True.
            Dim result = s.Open(type).Execute("AggregateRecords", s.Params({merged, target}, "TargetID", target))
            Assert.Equal(1, s.Open(type).Count)
            Assert.Equal(type = "GRArticle", CBool(result))
        Next
        ' GRProject merges all or logs nothing; GRArticle reports and logs any merge that worked.
        Assert.Equal("GRArticle", CStr(s.Open("SAF_LOG").Field("OBJECTNAME")))
        Assert.Equal(1, s.Open("SAF_LOG").Count)
    End Sub

    <Fact>
    Public Sub FewerThanThreeAccountingYearsDetachNothingOnDelete()
        Dim s As New Store
        s.Add("BRAccountingYear", "AccYearBegin", #1/1/2025#)
        s.Add("BRAccountingYear", "AccYearBegin", #1/1/2026#)
        Dim list = s.Add("GRPriceList", "CODE", "L1")
        ' The document is dated before both accounting years. With only two years, the delete
        ' still leaves IDGRPriceList on the order unchanged.
        Dim link = s.Add("L_SDOrder", "IDRef", s.Add("GDocument", "DocDate", #1/1/2020#), "IDGRPriceList", list)
        Assert.True(s.Open("GRPriceList", "ID=" & list).Delete())
        Assert.Equal(list, CInt(s.Read("L_SDOrder", link, "IDGRPriceList")))
    End Sub

    <Fact>
    Public Sub FindLastCostTakesAPassedIDAndAnEmptyFilterMeansEveryArticle()
        Dim s As New Store
        Dim first = s.Add("GRArticle", "CODE", "A1", "NAME", "N")
        Dim second = s.Add("GRArticle", "CODE", "A2", "NAME", "N")
        Dim receipt = s.Add("GDocument", "DocDate", #1/1/2026#, "RefType", "PDReceiptD")
        ' Cost and AmountBase are equal on each row, so the expected costs are 8 / 2 = 4 here and
        ' 9 / 3 = 3 on the next row.
        s.Add("DDStoreDRow", "IDDoc", receipt, "IDGRArticle", first, "Cost", 8, "BaseQuantity", 2, "AmountBase", 8)
        s.Add("DDStoreDRow", "IDDoc", receipt, "IDGRArticle", second, "Cost", 9, "BaseQuantity", 3, "AmountBase", 9)

        Dim created As ISAFParams = Nothing
        ' The only ID passed is first, so created comes back with ReturnID set to first. Only that
        ' article gets a cost, and the second stays 0.
        s.Open("GRArticle").Execute("FindLastCost", created, first)
        Assert.Equal(first, CInt(ParamsValue(created, "ReturnID")))
        Assert.Equal({4.0, 0.0}, {CDbl(s.Read("GRArticle", first, "LASTCOST")), CDbl(s.Read("GRArticle", second, "LASTCOST"))})

        ' No IDs and an empty Filter string mean every article, so the second article now gets 3.
        s.Open("GRArticle").Execute("FindLastCost", s.Params({}, "Filter", ""))
        Assert.Equal(3.0, CDbl(s.Read("GRArticle", second, "LASTCOST")))
    End Sub

    <Fact>
    Public Sub UpdateTableStrucWithoutUpdateViewMakesNoViews()
        Dim s As New Store
        Assert.True(CBool(s.Open("GRPriceList").Execute("UpdateTableStruc", s.Params({}))))
        ' Without an UpdateView parameter no SQPriceList5 view is made, so opening a query on it
        ' throws.
        Assert.ThrowsAny(Of Exception)(Function() s.Open("SELECT * FROM SQPriceList5"))
    End Sub

End Class
