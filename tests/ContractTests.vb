Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Xunit

''' <summary>
''' Checks the contract object through the host. Saving stamps TS and keeps the DocGUID given on the
''' first save. AfterUpdate fills an empty contract number from the previous one. CreateSDInvoice
''' stops at two checks and reports them through the callback. The contract's Notify turns a deal
''' date into a monthly period. Messages reach the test only through RecordingCallback, whose MsgBox
''' collects prompts in call order, and SavedNumber runs the save and AfterUpdate in the order the
''' host uses.
''' </summary>
Public Class ContractTests

    ''' <summary>The host's dialogs, recorded.</summary>
    Private Class RecordingCallback
        Implements ISAFCallback
        ''' <summary>
        ''' Prompts in the order MsgBox was called. The invoice test compares the whole list, so one
        ''' extra or missing message fails it.
        ''' </summary>
        Public ReadOnly Messages As New List(Of String)

        Public Function CallBack(ByVal CallerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements ISAFCallback.CallBack
            Return Nothing
        End Function

        Public Function InputBox(ByVal CallerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKCancel, Optional ByVal Title As String = "") As Boolean Implements ISAFCallback.InputBox
            ' Answers every input dialog as accepted and leaves its params as they were.
            Return True
        End Function

        Public Function MsgBox(ByVal CallerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKOnly, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
            Messages.Add(Prompt)
            Return SAFMsgBoxResult.vbOK
        End Function

        Public Function Notify(ByVal CallerID As Integer, ByVal eNotify As enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements ISAFCallback.Notify
            Return False
        End Function
    End Class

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
        ' The record is read back by a new Open, so the check is on the stored DocGUID after a
        ' second save that changed only ContractNo.
        Assert.Equal(guid, CStr(host.Open("GDContract", "ID=" & CStr(contract.Field("ID"))).Field("DocGUID")))
    End Sub

    ''' <summary>Saves a contract and runs its AfterUpdate as the host does; returns its number.</summary>
    Private Function SavedNumber(ByVal host As Host, ByVal number As String, Optional ByVal withDocObj As Boolean = True) As String
        ' A filter that matches nothing gives an empty object to add one record to.
        Dim contract As ISAFObject = host.Open("GDContract", "0=1")
        contract.AddNew()
        contract.Field("ContractNo") = number
        Assert.True(contract.Update())
        Dim id As Integer = CInt(contract.Field("ID"))
        ' AfterUpdate gets the saved ID as ID/1 and, unless withDocObj is False, the same object
        ' as DocObj. The number is read back by a new Open, so the result is what was stored.
        contract.Execute("AfterUpdate", If(withDocObj, host.Params({id}, "DocObj", contract), host.Params({id})))
        Return CStr(host.Open("GDContract", "ID=" & id).Field("ContractNo"))
    End Function

    <Fact>
    Public Sub AfterUpdateNumbersAContractFromThePreviousOne()
        Dim host As New Host()
        ' Worked sequence: with no earlier number the first is 1, a given number is kept, and the
        ' next empty one adds one to the digits at the end, so LP-0041 becomes LP-0042.
        Assert.Equal("1", SavedNumber(host, ""))
        Assert.Equal("LP-0041", SavedNumber(host, "LP-0041"))
        Assert.Equal("LP-0042", SavedNumber(host, ""))
        ' This contract is saved without AfterUpdate, yet the next number still follows it. 99
        ' plus one gives LP-00100, not LP-0100, so the zeros before the number are kept as they
        ' stand and the text grows.
        host.Add("GDContract", "ContractNo", "LP-0099")
        Assert.Equal("LP-00100", SavedNumber(host, "", withDocObj:=False))
        ' After a contract with an empty number, numbering starts again at 1.
        host.Add("GDContract", "ContractNo", "")
        Assert.Equal("1", SavedNumber(host, ""))
    End Sub

    <Fact>
    Public Sub CreateSDInvoiceStopsWithoutItsDocTypeAndAtTheModuleLicence()
        Dim host As New Host()
        Dim id As Integer = host.Add("GDContract", "ContractNo", "C1", "BeginDate", #1/1/2026#)
        Dim callback As New RecordingCallback()
        host.Open("GDContract", "ID=" & id).Execute("CreateSDInvoice", host.Params({id}, "CallBack", callback))
        ' Without an SDInvoice GRDocType option, the command stops with this single message.
        Assert.Equal({"PDReceiptD - Err_DocTypeMissing"}, callback.Messages)

        ' With the doc type set, the next stop is the module check, answered with Mes_NotEnabled.
        host.SetOption("SDInvoice", "GRDocType", 7)
        callback = New RecordingCallback()
        Dim params As ISAFParams = host.Params({id}, "CallBack", callback)
        host.Open("GDContract", "ID=" & id).Execute("CreateSDInvoice", params)
        Assert.Equal({"Mes_NotEnabled"}, callback.Messages)
        Assert.Null(ParamsValue(params, "ReturnID"))
        ' Nothing is returned and nothing is left behind: no table whose name starts with tmp in
        ' the SQLite catalogue and no GPCReport row.
        Assert.Equal(0, host.Scalar("SELECT COUNT(*) AS V FROM sqlite_master WHERE name LIKE 'tmp%'"))
        Assert.Equal(0, host.Scalar("SELECT COUNT(*) AS V FROM GPCReport"))
    End Sub

    <Fact>
    Public Sub TheInvoiceDialogsDealDateSetsThePeriodToItsMonth()
        Dim host As New Host()
        ' The contract object also serves as the dialog's callback. Notify's sMessage names the
        ' field that changed, and vParam carries the dialog's params.
        Dim contract As ISAFCallback = CType(host.Open("GDContract"), ISAFCallback)
        Dim dialog As ISAFParams = host.Params({}, "DealDate", #2/10/2024#)
        Assert.True(contract.Notify(1001, enuSAFNotifies.Process, "DealDate", dialog))
        ' 10 Feb 2024 gives 1 Feb to 29 Feb, the month end of a leap year.
        Assert.Equal(#2/1/2024#, ParamsValue(dialog, "BeginPeriod"))
        Assert.Equal(#2/29/2024#, ParamsValue(dialog, "EndPeriod"))

        dialog = host.Params({}, "DealDate", #3/17/2026#)
        ' Any other field name returns False and leaves the params without a period.
        Assert.False(contract.Notify(1001, enuSAFNotifies.Process, "DocDate", dialog))
        Assert.False(dialog.Exists("BeginPeriod"))
    End Sub

End Class
