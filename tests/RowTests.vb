Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Xunit

''' <summary>
''' Checks the row objects: contract rows sorted by SortNo and moved among their neighbours, saving
''' a field and writing through a link by a dotted name, and IsValid on an empty object. RowIDs and
''' StandOn move the object's cursor, so each check after them starts from where they left it.
''' </summary>
Public Class RowTests

    Private Function RowIDs(ByVal rows As ISAFObject) As List(Of Integer)
        Dim ids As New List(Of Integer)
        ' Walks from the first record and leaves the cursor past the end.
        rows.FirstRec()
        Do While Not rows.EOF
            ids.Add(CInt(rows.Field("ID")))
            rows.NextRec()
        Loop
        Return ids
    End Function

    Private Sub StandOn(ByVal rows As ISAFObject, ByVal id As Integer)
        rows.FirstRec()
        ' Stops on the record with that ID, which must be among the rows.
        Do While CInt(rows.Field("ID")) <> id
            rows.NextRec()
        Loop
    End Sub

    <Fact>
    Public Sub ContractRowsComeInSortNoOrderAndMoveBetweenNeighbours()
        Dim host As New Host()
        Dim c As Integer = host.Add("GDContract", "ContractNo", "C1")
        Dim r1 As Integer = host.Add("GDContractRow", "IDGDContract", c, "SortNo", 2)
        Dim r2 As Integer = host.Add("GDContractRow", "IDGDContract", c, "SortNo", 1)
        Dim r3 As Integer = host.Add("GDContractRow", "IDGDContract", c, "SortNo", 1)
        Dim rows As ISAFObject = host.Open("GDContractRow", "IDGDContract=" & c)
        ' Equal SortNo keeps r2, saved first, before r3.
        Assert.Equal({r2, r3, r1}, RowIDs(rows))

        StandOn(rows, r3)
        ' Reading SAFMoveNext swaps the current row with the next one and answers True. The cursor
        ' stays on r3, and a new Open shows r2, r1, r3.
        Assert.True(CBool(rows.Attributes(ISAFObjectAttributeEnum.SAFMoveNext)))
        Assert.Equal(r3, CInt(rows.Field("ID")))
        Assert.Equal({r2, r1, r3}, RowIDs(host.Open("GDContractRow", "IDGDContract=" & c)))
        rows.LastRec()
        ' The last record has no next neighbour, so the attribute answers False.
        Assert.False(CBool(rows.Attributes(ISAFObjectAttributeEnum.SAFMoveNext)))

        rows.FirstRec()
        ' MoveRow takes the object as OB and a direction. On the first row there is nothing before
        ' it, so MoveRow returns False.
        Assert.False(CBool(rows.Execute("MoveRow", host.Params({}, "OB", rows, "Direction", ISAFObjectAttributeEnum.SAFMovePrev))))
        StandOn(rows, r1)
        ' From r2, r1, r3, moving r1 up gives r1, r2, r3.
        Assert.True(CBool(rows.Execute("MoveRow", host.Params({}, "OB", rows, "Direction", ISAFObjectAttributeEnum.SAFMovePrev))))
        Assert.Equal({r1, r2, r3}, RowIDs(host.Open("GDContractRow", "IDGDContract=" & c)))
    End Sub

    ''' <summary>Each record object saves a field, reads it back and writes through a link by a dotted name.</summary>
    <Theory>
    <InlineData("GDContractDevice", "DeviceNo", "IDGDContract", "GDContract", "GDCONTRACT.ContractNo")>
    <InlineData("GDContractRecord", "Description", "IDGDContract", "GDContract", "GDCONTRACT.ContractNo")>
    <InlineData("GDContractRow", "Name", "IDGRArticle", "GRArticle", "GRARTICLE.Code")>
    <InlineData("GDContract", "ReferenceNo", "IDGRArticle", "GRArticle", "GRARTICLE.Code")>
    <InlineData("GPCReportRow", "Name", "IDGRArticle", "GRArticle", "GRARTICLE.Code")>
    <InlineData("GRObjectCatRel", "Field", "IDGRArticle", "GRArticle", "GRARTICLE.Code")>
    <InlineData("GRObjectCatRow", "DeviceNo", "IDGRArticle", "GRArticle", "GRARTICLE.Code")>
    <InlineData("GRObjectCatRecord", "Description", "IDGRObjectCat", "GRObjectCat", "GROBJECTCAT.Code")>
    Public Sub ARecordIsSavedReadBackAndWritesThroughALink(ByVal type As String, ByVal field As String, ByVal linkID As String, ByVal linked As String, ByVal dotted As String)
        Dim host As New Host()
        ' The linked record gets OLD in the field after the dot, such as Code for GRARTICLE.Code.
        Dim target As Integer = host.Add(linked, dotted.Substring(dotted.IndexOf("."c) + 1), "OLD")
        Dim record As ISAFObject = host.Open(type, "0=1")
        record.AddNew()
        record.Field(field) = "saved"
        record.Field(linkID) = target
        ' The dotted name is the linked table in capitals and its field. The one Update saves this
        ' record and writes NEW into the linked one.
        record.Field(dotted) = "NEW"
        Assert.True(record.Update())
        Dim id As Integer = CInt(record.Field("ID"))
        Assert.Equal("saved", CStr(host.Open(type, "ID=" & id).Field(field)))
        Assert.Equal("NEW", CStr(host.Open(linked, "ID=" & target).Field(dotted.Substring(dotted.IndexOf("."c) + 1))))
    End Sub

    <Theory>
    <InlineData("GDContractDevice", True)>
    <InlineData("GDContractRecord", True)>
    <InlineData("GDContractRow", True)>
    <InlineData("GDContract", True)>
    <InlineData("GPCReportRow", True)>
    <InlineData("GRObjectCatRel", True)>
    <InlineData("GRObjectCatRow", True)>
    <InlineData("GRObjectCat", True)>
    <InlineData("GRContractFormula", True)>
    <InlineData("GRObjectCatRecord", False)>
    Public Sub AnEmptyObjectIsValidButAnEmptyObjectCategoryRecord(ByVal type As String, ByVal valid As Boolean)
        ' A filter of 0=1 with no AddNew gives an object with no records. Of the types listed,
        ' only GRObjectCatRecord reports such an object as not valid.
        Assert.Equal(valid, New Host().Open(type, "0=1").IsValid)
    End Sub

End Class
