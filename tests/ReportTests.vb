Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Xunit

''' <summary>
''' Checks MakeReport on a GPCReport: which contract rows give report rows, how each row's quantity
''' and unit price are found, and what ends the run with an error in ErrDescription. The helpers
''' build a company with a price list, contracts that begin 1 Jan 2026 and a January report. They
''' run MakeReport with the report's ID as ID/1, and Line finds the report row made from one
''' contract row. Results are read back from GPCReportRow and from the params, where ReturnID holds
''' the report's ID on success.
''' </summary>
Public Class ReportTests

    ''' <summary>A company whose price list sells one article at a price.</summary>
    Private Function NewCompany(ByVal host As Host, ByVal article As Integer, ByVal price As Double, ParamArray priceList() As Object) As Integer
        ' The priceList fields go to the price list itself, such as IDGRCurrency. The article's
        ' price applies from 1 Jan 2025, before every period tested.
        Dim list As Integer = host.Add("GRPriceList", priceList)
        host.Add("GRPriceListRel", "IDGRPriceList", list, "IDGRArticle", article, "Price", price, "BeginDate", #1/1/2025#)
        Return host.Add("GRCompany", "Name", "Co", "IDGRPriceList", list)
    End Function

    Private Function NewContract(ByVal host As Host, ByVal company As Integer, ParamArray fields() As Object) As Integer
        ' Extra fields come after the defaults and Add sets them in order, so a repeated name such
        ' as BeginDate overrides the default.
        Return host.Add("GDContract", New Object() {"IDGRCompany", company, "IDPartner", company, "BeginDate", #1/1/2026#}.Concat(fields).ToArray())
    End Function

    ''' <summary>Runs MakeReport on a new January 2026 report and returns its params.</summary>
    Private Function January(ByVal host As Host, ByRef report As Integer, ParamArray fields() As Object) As ISAFParams
        ' Each call adds a new report, so calling January again with the same variable gives fresh
        ' rows to look up.
        report = host.Add("GPCReport", New Object() {"BeginPeriod", #1/1/2026#, "EndPeriod", #1/31/2026#}.Concat(fields).ToArray())
        Dim params As ISAFParams = host.Params({report})
        host.Open("GPCReport", "ID=" & report).Execute("MakeReport", params)
        Return params
    End Function

    ''' <summary>Quantity, UnitPrice and Amount of the report row made from a contract row, or Nothing.</summary>
    Private Function Line(ByVal host As Host, ByVal report As Integer, ByVal row As Integer) As Double()
        ' A report row is matched by its report and by the contract row it came from.
        Dim r As ISAFObject = host.Open("GPCReportRow", "IDGPCReport=" & report & " AND IDGDContractRow=" & row)
        If r.EOF Then Return Nothing
        Return {CDbl(r.Field("Quantity")), CDbl(r.Field("UnitPrice")), CDbl(r.Field("Amount"))}
    End Function

    <Fact>
    Public Sub AFixedQuantityIsPricedFromTheContractsListElseTheCompanysNetOfTaxWhereBruto()
        Dim host As New Host()
        Dim article As Integer = host.Add("GRArticle", "Code", "A")
        Dim tax As Integer = host.Add("GRTax", "TaxPercent", 20)
        Dim company As Integer = NewCompany(host, article, 10)
        Dim bruto As Integer = host.Add("GRPriceList", "IsBruto", 1)
        host.Add("GRPriceListRel", "IDGRPriceList", bruto, "IDGRArticle", article, "Price", 18, "BeginDate", #1/1/2025#)
        ' r1's contract has no price list, so the company's list gives 10, and 3 × 10 = 30.
        Dim r1 As Integer = host.Add("GDContractRow", "IDGDContract", NewContract(host, company), "IDGRArticle", article, "Quantity", 3, "Name", "r1")
        ' r2's contract has a bruto list at 18 and a 20% tax, so the price is taken net of tax: 18
        ' / 1.2 = 15, and 2 × 15 = 30.
        Dim r2 As Integer = host.Add("GDContractRow", "IDGDContract", NewContract(host, company, "IDGRPriceList", bruto), "IDGRArticle", article, "Quantity", 2, "IDGRTax", tax)
        Dim report As Integer
        Dim params As ISAFParams = January(host, report)
        Assert.Equal(report, ParamsValue(params, "ReturnID"))
        Assert.Null(ParamsValue(params, "ErrDescription"))
        Assert.Equal({3.0, 10, 30}, Line(host, report, r1))
        Assert.Equal({2.0, 15, 30}, Line(host, report, r2))
        ' The report row takes the article's Code.
        Assert.Equal("A", CStr(host.Open("GPCReportRow", "IDGDContractRow=" & r1).Field("Code")))
    End Sub

    <Fact>
    Public Sub ADevicesReadingsInThePeriodTimesItsRatioGiveTheQuantity()
        Dim host As New Host()
        Dim article As Integer = host.Add("GRArticle", "Code", "A")
        Dim contract As Integer = NewContract(host, NewCompany(host, article, 10))
        Dim device As Integer = host.Add("GDContractDevice", "IDGDContract", contract, "Ratio", 2, "BeginDate", #1/1/2026#)
        host.Add("GDContractRecord", "IDGDContractDevice", device, "RecordDate", #1/10/2026#, "Quantity", 5)
        host.Add("GDContractRecord", "IDGDContractDevice", device, "RecordDate", #1/20/2026#, "Quantity", 7)
        ' This reading is dated 10 Feb, outside January, so it is left out.
        host.Add("GDContractRecord", "IDGDContractDevice", device, "RecordDate", #2/10/2026#, "Quantity", 100)
        Dim row As Integer = host.Add("GDContractRow", "IDGDContract", contract, "IDGRArticle", article, "IDGDContractDevice", device)
        Dim report As Integer
        January(host, report)
        ' (5 + 7) × ratio 2 = 24 units at 10 gives 240. The contract row itself has no Quantity.
        Assert.Equal({24.0, 10, 240}, Line(host, report, row))
    End Sub

    <Fact>
    Public Sub AnObjectCategoryRowsQuantityIsSharedByItsRowsInProportion()
        Dim host As New Host()
        Dim article As Integer = host.Add("GRArticle", "Code", "A")
        Dim company As Integer = NewCompany(host, article, 10)
        ' Without records, the category row's own Quantity of 100 is shared. Rows of 1 and 3 get
        ' 100 × 1/4 = 25 and 100 × 3/4 = 75.
        Dim own As Integer = host.Add("GRObjectCatRow", "Quantity", 100)
        ' With records, the January reading of 20 times ratio 2 gives 40, not the row's 100.
        ' Shared 1:3, that is 10 and 30.
        Dim recorded As Integer = host.Add("GRObjectCatRow", "Quantity", 100, "Ratio", 2)
        host.Add("GRObjectCatRecord", "IDGRObjectCatRow", recorded, "RecordDate", #1/15/2026#, "Quantity", 20)
        host.Add("GRObjectCatRecord", "IDGRObjectCatRow", recorded, "RecordDate", #2/15/2026#, "Quantity", 500)
        Dim rows As New List(Of Integer)
        For Each category As Integer In {own, recorded}
            rows.Add(host.Add("GDContractRow", "IDGDContract", NewContract(host, company), "IDGRArticle", article, "IDGRObjectCatRow", category, "Quantity", 1))
            rows.Add(host.Add("GDContractRow", "IDGDContract", NewContract(host, company), "IDGRArticle", article, "IDGRObjectCatRow", category, "Quantity", 3))
        Next
        Dim report As Integer
        January(host, report)
        Assert.Equal({25.0, 10, 250}, Line(host, report, rows(0)))
        Assert.Equal({75.0, 10, 750}, Line(host, report, rows(1)))
        Assert.Equal({10.0, 10, 100}, Line(host, report, rows(2)))
        Assert.Equal({30.0, 10, 300}, Line(host, report, rows(3)))
    End Sub

    <Fact>
    Public Sub RowsAndContractsOutsideThePeriodOrTheReportsFiltersAreLeftOut()
        Dim host As New Host()
        Dim article As Integer = host.Add("GRArticle", "Code", "A")
        Dim company As Integer = NewCompany(host, article, 10)
        Dim category As Integer = host.Add("GRObjectCat", "Code", "CAT")
        Dim inside As Integer = NewContract(host, company, "IDGRObjectCat", category)
        Dim kept As Integer = host.Add("GDContractRow", "IDGDContract", inside, "IDGRArticle", article, "Quantity", 1)
        ' This row ended before the period began.
        Dim ended As Integer = host.Add("GDContractRow", "IDGDContract", inside, "IDGRArticle", article, "Quantity", 1, "EndDate", #12/31/2025#)
        ' This row's contract begins after the period.
        Dim later As Integer = host.Add("GDContractRow", "IDGDContract", NewContract(host, company, "BeginDate", #3/1/2026#), "IDGRArticle", article, "Quantity", 1)
        Dim other As Integer = host.Add("GDContractRow", "IDGDContract", NewContract(host, company), "IDGRArticle", article, "Quantity", 1)
        Dim report As Integer
        January(host, report)
        Assert.NotNull(Line(host, report, kept))
        Assert.NotNull(Line(host, report, other))
        Assert.Null(Line(host, report, ended))
        Assert.Null(Line(host, report, later))

        ' GDContractIDs limits the report to the listed contracts, given as text.
        January(host, report, "GDContractIDs", CStr(inside))
        Assert.NotNull(Line(host, report, kept))
        Assert.Null(Line(host, report, other))
        ' A report's IDGRObjectCat keeps only contracts of that category, and other has none.
        January(host, report, "IDGRObjectCat", category)
        Assert.NotNull(Line(host, report, kept))
        Assert.Null(Line(host, report, other))
    End Sub

    <Fact>
    Public Sub APriceInAnotherCurrencyIsConvertedAtItsRateAndAMissingRateIsAnError()
        Dim host As New Host()
        host.SetOption("GRCurrency", "BaseCurrency", 1)
        host.Add("GRCurrencyRate", "IDGRCurrency", 2, "RateDate", #1/1/2026#, "Rate", 4)
        Dim article As Integer = host.Add("GRArticle", "Code", "A")
        ' The company's list is in currency 1, the base, and the contract is in currency 2 at rate
        ' 4, so 10 / 4 = 2.5 and 2 × 2.5 = 5.
        Dim company As Integer = NewCompany(host, article, 10, "IDGRCurrency", 1)
        Dim row As Integer = host.Add("GDContractRow", "IDGDContract", NewContract(host, company, "IDGRCurrency", 2), "IDGRArticle", article, "Quantity", 2)
        Dim report As Integer
        January(host, report)
        Assert.Equal({2.0, 2.5, 5}, Line(host, report, row))

        ' Currency 3 has no rate, so the whole run ends with Err_CurRateMissing.
        host.Add("GDContractRow", "IDGDContract", NewContract(host, company, "IDGRCurrency", 3), "IDGRArticle", article, "Quantity", 2)
        Assert.Equal("Err_CurRateMissing", CStr(ParamsValue(January(host, report), "ErrDescription")))
    End Sub

    <Fact>
    Public Sub AReportThatMatchesNoContractWritesNothingAndSaysErrNoContract()
        Dim host As New Host()
        Dim report As Integer
        ' No contract has ID 999.
        Dim params As ISAFParams = January(host, report, "GDContractIDs", "999")
        Assert.Null(ParamsValue(params, "ReturnID"))
        Assert.Equal("Err_NoContract", CStr(ParamsValue(params, "ErrDescription")))
        Assert.Equal(0, host.Scalar("SELECT COUNT(*) AS V FROM GPCReportRow"))
    End Sub

    <Fact>
    Public Sub MakeReportEndsInMesReportErrorWithoutAReportAPeriodOrAFormulaEngine()
        Dim host As New Host()
        Dim report As ISAFObject = host.Open("GPCReport", "0=1")
        Dim params As ISAFParams = host.Params({})
        ' The params hold no ID.
        report.Execute("MakeReport", params)
        Assert.Equal("Mes_ReportError", CStr(ParamsValue(params, "ErrDescription")))
        params = host.Params({42})
        ' 42 names no report.
        report.Execute("MakeReport", params)
        Assert.Equal("Mes_ReportError", CStr(ParamsValue(params, "ErrDescription")))
        ' Raw SQL skips the object's checks and leaves BeginPeriod empty, which MakeReport
        ' refuses.
        host.Connect.ExecuteSQL("INSERT INTO GPCReport (EndPeriod) VALUES ('2026-01-31T00:00:00')")
        params = host.Params({CInt(host.Scalar("SELECT max(ID) AS V FROM GPCReport"))})
        report.Execute("MakeReport", params)
        Assert.Equal("Mes_ReportError", CStr(ParamsValue(params, "ErrDescription")))

        Dim article As Integer = host.Add("GRArticle", "Code", "A")
        Dim formula As Integer = host.Add("GRContractFormula", "Code", "F", "Formula", "K()*2")
        ' A row with a quantity formula needs the BasicNoUIObj engine, whose Initialize throws, so
        ' the run ends in Mes_ReportError.
        host.Add("GDContractRow", "IDGDContract", NewContract(host, NewCompany(host, article, 10)), "IDGRArticle", article, "Quantity", 1, "IDQuantityFormula", formula)
        Dim id As Integer
        Assert.Equal("Mes_ReportError", CStr(ParamsValue(January(host, id), "ErrDescription")))

        ' A formula of ten or more characters with an empty V() must not hang the report.
        Dim stored As ISAFObject = host.Open("GRContractFormula", "ID=" & formula)
        stored.Field("Formula") = "V()+123456789"
        Assert.True(stored.Update())
        ' The run goes on another task, so a hang fails the assert after 30 seconds.
        Dim run As Task(Of ISAFParams) = Task.Run(Function() January(host, id))
        Assert.True(run.Wait(TimeSpan.FromSeconds(30)), "MakeReport hangs")
        Assert.Equal("Mes_ReportError", CStr(ParamsValue(run.Result, "ErrDescription")))
    End Sub

    <Fact>
    Public Sub AReportNeedsItsPeriodAndStoresIDsLeftZeroAsNull()
        Dim host As New Host()
        Dim report As ISAFObject = host.Open("GPCReport", "0=1")
        report.AddNew()
        report.Field("EndPeriod") = #1/31/2026#
        Assert.False(report.Update())
        ' The description is the field name followed by the error key.
        Assert.Equal("BeginPeriodErr_MustHaveAValue", CStr(report.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)))
        report.Field("BeginPeriod") = #1/1/2026#
        report.Field("EndPeriod") = Nothing
        Assert.False(report.Update())
        Assert.Equal("EndPeriodErr_MustHaveAValue", CStr(report.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)))
        ' Neither refused save wrote a row.
        Assert.Equal(0, host.Scalar("SELECT COUNT(*) AS V FROM GPCReport"))
        report.Field("EndPeriod") = #1/31/2026#
        report.Field("IDGRObjectCat") = 0
        Assert.True(report.Update())
        ' An IDGRObjectCat of 0 is stored as NULL, and IDSAFUser, never set, is NULL as well.
        Assert.Equal(1, host.Scalar("SELECT COUNT(*) AS V FROM GPCReport WHERE IDGRObjectCat IS NULL AND IDSAFUser IS NULL"))
    End Sub

End Class
