Imports Mellaria.SAF.SAFTypeLibNET
Imports Xunit

''' <summary>
''' Checks what saving does to register objects: the TS stamp, the generated DXCode and SYS_FLAGS,
''' code validation, how a refused database write shows up, and how AfterUpdate fills AmountRef.
''' Each test makes its own Host on a new temporary database, so options and rows set in one test
''' never reach another.
''' </summary>
Public Class RegisterTests

    <Fact>
    Public Sub AContractFormulaGetsADXCodeTSAndSysFlagsWithoutBit256()
        Dim host As New Host()
        Dim formula As ISAFObject = host.Open("GRContractFormula", "0=1")
        formula.AddNew()
        formula.Field("Code") = "F1"
        ' 260 is 256 + 4, and saving clears bit 256 and keeps the 4.
        formula.Field("SYS_FLAGS") = 260
        Assert.True(formula.Update())
        Dim dxCode As String = CStr(formula.Field("DXCode"))
        ' A new formula's DXCode is a GUID in text form.
        Assert.True(Guid.TryParse(dxCode, Nothing))
        Assert.Equal(4, formula.Field("SYS_FLAGS"))
        Assert.True(Math.Abs((CDate(formula.Field("TS")) - Now).TotalMinutes) < 1)
        ' A second save keeps the DXCode already given.
        Assert.True(formula.Update())
        Assert.Equal(dxCode, CStr(formula.Field("DXCode")))

        ' With UpdateRegisterXML set, a save replaces DXCode with the Code, F1.
        host.SetOption("GDocument", "UpdateRegisterXML", 1)
        Assert.True(formula.Update())
        Assert.Equal("F1", CStr(formula.Field("DXCode")))
    End Sub

    <Fact>
    Public Sub AnObjectCategoryNeedsACodeThatNoOtherHas()
        Dim host As New Host()
        Dim category As ISAFObject = host.Open("GRObjectCat", "0=1")
        category.AddNew()
        Assert.False(category.Update())
        ' The description is the field name followed by the error key: Code plus
        ' Err_MustHaveAValue.
        Assert.Equal("CodeErr_MustHaveAValue", CStr(category.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)))
        category.Field("Code") = "C"
        Assert.True(category.Update())

        category = host.Open("GRObjectCat", "0=1")
        category.AddNew()
        category.Field("Code") = "C"
        ' A second category with the same Code is refused with CODE as its description, and only
        ' the first row is stored.
        Assert.False(category.Update())
        Assert.Equal("CODE", CStr(category.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)))
        Assert.Equal(1, host.Scalar("SELECT COUNT(*) AS V FROM GRObjectCat"))
    End Sub

    <Fact>
    Public Sub AnObjectCategoryRowGetsADXCodeAndSysFlagsWithoutBit256()
        Dim host As New Host()
        Dim row As ISAFObject = host.Open("GRObjectCatRow", "0=1")
        row.AddNew()
        ' 257 is 256 + 1, so only 1 is left after saving.
        row.Field("SYS_FLAGS") = 257
        Assert.True(row.Update())
        Assert.True(Guid.TryParse(CStr(row.Field("DXCode")), Nothing))
        Assert.Equal(1, row.Field("SYS_FLAGS"))
    End Sub

    ''' <summary>A write the database refuses leaves its message in the object's error description.</summary>
    <Theory>
    <InlineData("GDContract")>
    <InlineData("GDContractDevice")>
    <InlineData("GDContractRecord")>
    <InlineData("GDContractRow")>
    <InlineData("GPCReport", "BeginPeriod", "2026-01-01", "EndPeriod", "2026-01-31")>
    <InlineData("GPCReportRow")>
    <InlineData("GRContractFormula")>
    <InlineData("GRObjectCat", "Code", "C")>
    <InlineData("GRObjectCatRecord")>
    <InlineData("GRObjectCatRel")>
    <InlineData("GRObjectCatRow")>
    Public Sub AWriteTheDatabaseRefusesReportsItsMessage(ByVal type As String, ParamArray fields() As String)
        Dim host As New Host()
        ' The SQLite trigger aborts every insert on the table, so Update fails in the database
        ' itself.
        host.Connect.ExecuteSQL("CREATE TRIGGER Refuse BEFORE INSERT ON " & type & " BEGIN SELECT RAISE(ABORT, 'refused'); END")
        Dim obj As ISAFObject = host.Open(type, "0=1")
        obj.AddNew()
        ' The InlineData fields are the ones a type needs to pass its own checks, so the insert
        ' reaches the trigger and its message comes through.
        For i As Integer = 0 To fields.Length - 1 Step 2
            obj.Field(fields(i)) = fields(i + 1)
        Next
        Assert.False(obj.Update())
        Assert.Contains("refused", CStr(obj.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)))
    End Sub

    ''' <summary>AfterUpdate with an ID fills AmountRef in the reference currency; without one it recalculates nothing.</summary>
    <Theory>
    <InlineData("GRObjectCatRow")>
    <InlineData("GDContractRecord")>
    <InlineData("GRObjectCatRecord")>
    Public Sub AfterUpdateFillsAmountRefInTheReferenceCurrency(ByVal type As String)
        Dim host As New Host()
        host.SetOption("GRCurrency", "RefCurrency", 2)
        host.Add("GRCurrencyRate", "IDGRCurrency", 2, "RateDate", #1/1/2026#, "Rate", 1.5)
        Dim id As Integer = host.Add(type, "Amount", 10)
        Dim record As ISAFObject = host.Open(type, "ID=" & id)
        ' With no ID in the params, AfterUpdate leaves AmountRef at 0.
        record.Execute("AfterUpdate", host.Params({}))
        Assert.Equal(0.0, CDbl(host.Open(type, "ID=" & id).Field("AmountRef")))
        record.Execute("AfterUpdate", host.Params({id}))
        ' The reference currency 2 has rate 1.5, so Amount 10 gives 10 / 1.5 = 6.666…, stored as
        ' 6.67.
        Assert.Equal(6.67, CDbl(host.Open(type, "ID=" & id).Field("AmountRef")))
    End Sub

End Class
