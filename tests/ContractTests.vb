Imports Mellaria.SAF.SAFTypeLibNET
Imports Xunit

Public Class ContractTests

    <Fact>
    Public Sub SavingAContractStampsTSAndKeepsItsFirstDocGUID()
        Dim host As New Host()
        Dim contract As ISAFObject = host.Open("GDContract", "0=1")
        contract.AddNew()
        Assert.True(contract.Update())
        Dim guid As String = CStr(contract.Field("DocGUID"))
        Assert.NotEqual("", guid)
        Assert.True(Math.Abs((CDate(contract.Field("TS")) - Now).TotalMinutes) < 1)
        contract.Field("ContractNo") = "X"
        Assert.True(contract.Update())
        Assert.Equal(guid, CStr(host.Open("GDContract", "ID=" & CStr(contract.Field("ID"))).Field("DocGUID")))
    End Sub

End Class
