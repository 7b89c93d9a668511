' Wraps a platform-supplied data object so that contract records are exposed through ISAFObject,
' and builds monthly sales invoices from selected contracts. Nearly every ISAFObject member
' forwards to mData, which is created and given its field layout the first time SAFConnect is
' assigned, so that property must be set before anything else is used. Execute routes the
' AfterUpdate and CreateSDInvoice commands to the public methods of the same names and passes any
' other command to mData. CreateSDInvoice stages the chosen contract IDs in a temporary table, has
' a GPCReport record build billing rows, then writes or rewrites one SDInvoice per contract and
' links the report rows to the new invoice rows. The ISAFCallback implementation lets the invoice
' dialog call back into this object when the deal date changes. Option Compare Text makes every
' plain string comparison and Select Case in this file case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.VB6Helper.VB6Helper
Imports System.Runtime.InteropServices

''' <summary>
''' Exposed to COM under the shown ProgId with no generated class interface, so COM clients reach it
''' through ISAFObject.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> <ComVisible(True)> <ProgId("GDContract_NET.GDContract")> _
Public Class GDContract
    Implements ISAFObject, ISAFCallback

    ''' <summary>
    ''' Connection that supplies options, SQL execution and the server (Parent). Every method here
    ''' reads it, so it must be assigned through ISAFObject_SAFConnect first.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the records and field definitions, and most ISAFObject members
    ''' simply forward to it. It is created once, on the first SAFConnect assignment.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent set by the host. It is kept apart from mData.Parent, which points back to this
    ''' instance.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text captured from a failed Update or IsValid check, returned through the
    ''' ErrorDescription attribute.
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' Period mode read from the user option in CreateSDInvoice: "PrevMonth" bills the previous
    ''' calendar month, and any other value bills the current month.
    ''' </summary>
    Private mInvoicePeriod As String

#Region "Methods"

    Private Sub OnAddNew()

    End Sub

    ''' <summary>
    ''' Stamps TS with the current time and assigns a new GUID only when DocGUID is empty, so an
    ''' existing GUID survives every later save. The result is mData's own Update result, and on
    ''' failure its error text is copied into mErrorDescription so that the ErrorDescription
    ''' attribute can report it.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        mData.Field("TS") = Now
        If CStr(mData.Field("DocGUID")) = "" Then mData.Field("DocGUID") = Guid.NewGuid().ToString()
        ISAFObject_Update = mData.Update()
        If Not ISAFObject_Update Then mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
    End Function

#End Region

#Region "Events"

    Private Function ISAFCallback_CallBack(ByVal CallerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements ISAFCallback.CallBack

    End Function

    Private Function ISAFCallback_InputBox(ByVal CallerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKCancel, Optional ByVal Title As String = "") As Boolean Implements ISAFCallback.InputBox

    End Function

    Private Function ISAFCallback_MsgBox(ByVal CallerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKOnly, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox

    End Function

    ''' <summary>
    ''' Handles only the "DealDate" message, which is sent by the invoice dialog that
    ''' CreateSDInvoice opens with this object as its Callback. vParam must be that dialog's
    ''' ISAFParams. BeginPeriod and EndPeriod are reset to the first and last day of the deal date's
    ''' month, so day 15 of a 30-day month gives days 1 and 30. Returns True when it handled the
    ''' message, otherwise the default False.
    ''' </summary>
    Private Function ISAFCallback_Notify(ByVal CallerID As Integer, ByVal eNotify As enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements ISAFCallback.Notify
        Dim DealDate As Date
        Dim params As ISAFParams
        If sMessage = "DealDate" Then
            params = vParam
            DealDate = ParamsValue(params, "DealDate", "Value")
            ParamsValue(params, "BeginPeriod", "Value") = DateSerial(Year(DealDate), Month(DealDate), 1)
            ' The first of the month plus one month minus one day is the month's last day, so
            ' month lengths and leap years need no table.
            ParamsValue(params, "EndPeriod", "Value") = DateSerial(Year(DealDate), Month(DealDate), 1).AddMonths(1).AddDays(-1)
            ISAFCallback_Notify = True
        End If
        params = Nothing
    End Function

#End Region

	Public Function Certify()

	End Function

	''' <summary>
	''' Builds or rebuilds one SDInvoice per selected contract for a billing period. pParams must
	''' hold the contract IDs under "ID" and may hold "CallBack" for the UI and "NoUI". On return it
	''' carries the IDs of the kept invoices under "TargetID" and the first input ID under
	''' "ReturnID". Every exit, whether by explicit GoTo or by a runtime error, ends in the CleanUp
	''' block, which drops the temporary table and the GPCReport record and shows sErrDesc through
	''' the callback.
	''' </summary>
	Public Function CreateSDInvoice(ByRef pParams As ISAFParams)

		Dim sErrDesc As String = ""
		Dim cCallBack As ISAFCallback = Nothing
		Dim i As Integer

		Dim sContractIDs As String
		Dim bIsApproximated As Boolean
		Dim dBeginPeriod As Date
		Dim dEndPeriod As Date
		Dim iGRDocType As Integer
		Dim isFillBRAccount As Boolean
		Dim bSummarizeRows As Boolean
		Dim sExplanation As String
		Dim dDocDate As Date
		Dim dDealDate As Date
		Dim dPromptDate As Date

		Dim sContractText As String
		Dim sRowJoin As String

		Dim iContractID As Integer
		Dim iSDInvoiceID As Integer
		Dim iGPCReportID As Integer
		Dim tempID As Integer
		Dim tmpTable As String = ""

		Dim oItem As ISAFParams
		Dim oDoc As ISAFParams
		Dim oParams As ISAFParams
		Dim row As ISAFObject
		Dim bIsCancel As Boolean
		Dim bCancelInvoice As Boolean
		Dim bIsLocked As Boolean
		Dim bIsCreated As Boolean
		Dim oRS As ISAFObject
		Dim oCont As ISAFObject
		Dim oGPCReport As ISAFObject
		Dim oDevRec As ISAFObject
		Dim oSource As ISAFObject
		Dim oSDTarget As ISAFObject
		Dim oSDInvoice As ISAFObject
		Dim eAnswer As MsgBoxResult
		Dim SDTransfers() As String
		Dim sFields() As String
		Dim iSDTransfers As Integer
		Dim sInvoiceRowFields As String
		Dim sExistingDocFilter As String
		Dim sRowFields As String
		Dim sHeaderFields As String
		Dim sFieldList As String
		Dim sSQL As String
		Dim rowSDInvoice As Integer
		Dim sExplanationIN As String
		Dim sPrevDeviceNo As String

		' From here on, any runtime error jumps to ErrRoutine, which goes straight to CleanUp with
		' whatever sErrDesc holds at that moment.
		On Error GoTo ErrRoutine

		Dim oServer As ISAFServer = mSAFConnect.Parent
		Dim idUser As Integer = mSAFConnect.UserID

		' The callback is optional. With none, no dialog or question is shown, and invoices that
		' already exist in the month are rebuilt in place.
		If pParams.Exists("CallBack") Then cCallBack = ParamsValue(pParams, "CallBack")

		If cCallBack IsNot Nothing Then cCallBack.Notify(1001, enuSAFNotifies.[Error], "", 10)

		' Both user options default to 0, and a zero document type stops the run before anything
		' is written.
		bIsApproximated = mSAFConnect.GetUserOption(idUser, "SDInvoice", "IsApproximated", 0)
		iGRDocType = mSAFConnect.GetUserOption(idUser, "SDInvoice", "GRDocType", 0)

		' bIsCancel is still False here, so CleanUp shows this message.
		If iGRDocType = 0 Then
			sErrDesc = oServer.Translate("PDReceiptD") & " - " & oServer.Translate("Err_DocTypeMissing")
			GoTo ErrRoutine
		End If

		' The run continues only when at least one of the two server attributes is true.
		If Not CBool(oServer.Attributes(61)) And Not CBool(oServer.Attributes(8)) Then
			sErrDesc = mSAFConnect.Parent.Translate("Mes_NotEnabled")
			GoTo ErrRoutine
		End If

		' The contract IDs are staged in a table made for this run, so the later queries can join
		' on them and keep the caller's order.
		sContractIDs = ""
		Randomize()
		' Int(99999 * Rnd() + 1) yields 1 to 99999, padded to five digits behind a leading 9. For
		' example, Rnd() = 0.5 gives 50000, tempID 950000 and the table tmpContractIDs_950000.
		tempID = "9" & Vb6Format(Int(99999 * Rnd() + 1), "00000")
		tmpTable = "tmpContractIDs_" & tempID
		mSAFConnect.ExecuteSQL("CREATE TABLE " & tmpTable & " (ID int, SortNo int)", 4)
		i = 1
		' With no IDs the run jumps out with an empty message and bIsCancel False, so CleanUp
		' shows the generic Err_CreateDoc text. The temporary table has already been created and
		' is dropped there.
		If ParamsCount(pParams, "ID") = 0 Then
			GoTo ErrRoutine
		Else
			' Each nonzero ID is inserted with SortNo 1, 2, 3 and so on in input order, and a zero
			' ID is skipped because If iContractID treats 0 as False. sContractIDs gets a leading
			' comma, as in ",12,15", which Mid(..., 2) strips before it is stored on the report.
			For Each oItem In ParamsObject(pParams, "ID")
				iContractID = ParamsValue(oItem, "")
				If iContractID Then
					mSAFConnect.ExecuteSQL("INSERT INTO " & tmpTable & " (ID, SortNo) VALUES(" & iContractID & ", " & i & ")")
					sContractIDs = sContractIDs & "," & iContractID
					i += 1
				End If
			Next
		End If

		If Not cCallBack Is Nothing Then cCallBack.Notify(idUser, enuSAFNotifies.Process)

		' FillBRAccount lets a contract without its own account take the partner's debt account on
		' the invoice.
		isFillBRAccount = mSAFConnect.GetUserOption(idUser, "SDInvoice", "FillBRAccount", 0)
		mInvoicePeriod = mSAFConnect.GetUserOption(mSAFConnect.UserID, "Services", "CreateInvoicePeriod", "PrevMonth")

		bSummarizeRows = mSAFConnect.GetUserOption(mSAFConnect.UserID, "Services", "SummarizeSDInvoiceRows", 0)
		sExplanation = mSAFConnect.GetUserOption(mSAFConnect.UserID, "Services", "InvoiceExplanation", "")

		' The default period is taken from today. In PrevMonth mode, a run on any day of a month
		' gives the whole previous month, with the deal date on its last day; otherwise it gives
		' the whole current month. The dialog below can override all of these values.
		dDocDate = Today
		If mInvoicePeriod = "PrevMonth" Then
			' Day 1 of this month minus one day is the last day of the previous month.
			dDealDate = DateSerial(Year(dDocDate), Month(dDocDate), 1).AddDays(-1)
			dBeginPeriod = DateSerial(Year(dDocDate), Month(dDocDate), 1).AddMonths(-1)
			dEndPeriod = dDealDate
		Else
			dDealDate = DateSerial(Year(dDocDate), Month(dDocDate), 1).AddMonths(1).AddDays(-1)
			dBeginPeriod = DateSerial(Year(dDocDate), Month(dDocDate), 1)
			dEndPeriod = dDealDate
		End If

		oDoc = oServer.newISAFParams()

		Dim sObjectCatCodes(0) As String
		sObjectCatCodes(0) = ""

		oRS = oServer.InitObject("SELECT Code FROM GRObjectCat ORDER BY Code")

		Do While Not oRS.EOF
			If CStr(oRS.Field("Code")) <> "" Then
				ReDim Preserve sObjectCatCodes(UBound(sObjectCatCodes) + 1)
				sObjectCatCodes(UBound(sObjectCatCodes)) = oRS.Field("Code")
			End If
			oRS.NextRec()
		Loop

		oRS = Nothing

		' The dialog is shown only when a callback exists and NoUI is not set; otherwise the
		' computed defaults are used.
		If Not cCallBack Is Nothing And Not CBool(ParamsValue(pParams, "NoUI")) Then

			' Each date is seeded with a value and flagged as a date for the dialog. PromptDate
			' gets only the flag, so it starts empty.
			ParamsValue(oDoc, "DocDate") = dDocDate
			ParamsValue(oDoc, "DocDate", "DateFormat") = True

			ParamsValue(oDoc, "DealDate") = dDealDate
			ParamsValue(oDoc, "DealDate", "DateFormat") = True

			ParamsValue(oDoc, "BeginPeriod") = dBeginPeriod
			ParamsValue(oDoc, "BeginPeriod", "DateFormat") = True

			ParamsValue(oDoc, "EndPeriod") = dEndPeriod
			ParamsValue(oDoc, "EndPeriod", "DateFormat") = True

			ParamsValue(oDoc, "PromptDate", "DateFormat") = True

			ParamsValue(oDoc, "Explanation") = sExplanation
			ParamsValue(oDoc, "Explanation", "DefaultValue") = sExplanation

			' Passing this object lets the dialog reach ISAFCallback_Notify, which derives
			' BeginPeriod and EndPeriod again whenever DealDate changes.
			ParamsValue(oDoc, "Callback") = Me

			If cCallBack.InputBox(1001, oDoc, Buttons:=vbOKCancel) Then

				' Only entries that parse as dates replace the defaults. The explanation is taken
				' as entered, even when it has been cleared.
				If IsDate(ParamsValue(oDoc, "DocDate")) Then dDocDate = ParamsValue(oDoc, "DocDate")
				If IsDate(ParamsValue(oDoc, "DealDate")) Then dDealDate = ParamsValue(oDoc, "DealDate")
				If IsDate(ParamsValue(oDoc, "BeginPeriod")) Then dBeginPeriod = ParamsValue(oDoc, "BeginPeriod")
				If IsDate(ParamsValue(oDoc, "EndPeriod")) Then dEndPeriod = ParamsValue(oDoc, "EndPeriod")
				If IsDate(ParamsValue(oDoc, "PromptDate")) Then dPromptDate = ParamsValue(oDoc, "PromptDate")
				sExplanation = ParamsValue(oDoc, "Explanation")
			Else
				' Cancelling sets bIsCancel with an empty message, so CleanUp finishes without
				' showing anything.
				bIsCancel = True
				GoTo ErrRoutine
			End If
		End If

		' The zero-date literal counts as no document date and is replaced by today.
		If dDocDate = #12/30/1899# Then dDocDate = Today

		If Not cCallBack Is Nothing Then cCallBack.Notify(idUser, enuSAFNotifies.Process)

		' The trimmed explanation becomes this user's default for the next run.
		mSAFConnect.SetUserOption(mSAFConnect.UserID, "Services", "InvoiceExplanation", Trim(sExplanation))

		sContractText = ""
		sExistingDocFilter = ""
		' Collects the company codes of selected contracts that already have an SDInvoice whose
		' deal date falls in the same year and month, for the question below. Each code is
		' preceded by ", ".
		oRS = mSAFConnect.Parent.InitObject("select C.Code" & vbCrLf & "from " & tmpTable & " T inner join SDInvoice D on T.ID=D.IDGDContract" & vbCrLf & "   inner join GRCompany C with (nolock) on C.ID=D.IDGRCompany" & vbCrLf &
				"where year(D.DealDate)=" & Year(dDealDate) & " and month(D.DealDate)=" & Month(dDealDate), , , , SAFRecordSetType.adInit)

		Do While Not oRS.EOF
			sContractText = sContractText & ", " & oRS.Field("Code")
			oRS.NextRec()
		Loop

		oRS = Nothing

		' Yes: existing invoices are reused and their rows rebuilt. No then Yes: a new invoice is
		' always created. No then No: contracts with any document in the period are skipped.
		' Cancel: the run stops. Without a callback nothing is asked and existing invoices are
		' reused. Mid(..., 3) drops the leading ", ".
		If sContractText <> "" And Not cCallBack Is Nothing Then
			eAnswer = cCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Err_ExistsSDInvoice") & ":" & vbCrLf & Mid(sContractText, 3) & vbCrLf & vbCrLf & mSAFConnect.Parent.Translate("Mes_RecreateExisting"), vbYesNoCancel Or vbQuestion)
			If eAnswer = vbCancel Then
				bIsCancel = True
				GoTo ErrRoutine
			ElseIf eAnswer = vbNo Then
				If cCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_CreateNewInvoice"), vbYesNo Or vbQuestion) = vbYes Then
					bCancelInvoice = True
				Else
					sExistingDocFilter = " AND NOT EXISTS (SELECT * FROM GDocument X WHERE D.ID=X.IDGDContract AND X.DealDate BETWEEN " & SQLDate(dBeginPeriod, False, False) & " AND " & SQLDate(dEndPeriod, False, False) & ")"
				End If
			End If
		End If

		' A filter of 0=1 opens an empty recordset for AddNew. The new GPCReport record carries
		' the period and the comma-separated contract IDs. Its ID is what the row queries below
		' select on, and CleanUp deletes the record when the run ends.
		oGPCReport = oServer.InitObject("GPCReport", , "0=1", , SAFRecordSetType.adLockOptimistic)
		With oGPCReport
			.AddNew()
			.Field("BeginPeriod") = dBeginPeriod
			.Field("EndPeriod") = dEndPeriod
			.Field("GDContractIDs") = Mid(sContractIDs, 2)
			.Update()
			iGPCReportID = .Field("ID")

			oParams = oServer.newISAFParams()
			' ID(1) carries the new report's ID, in the same ID-list form that pParams uses.
			ParamsValue(oParams, "ID", "1") = iGPCReportID
			ParamsValue(oParams, "ISAFCallback") = cCallBack
			ParamsValue(oParams, "DocDate") = dDocDate
			ParamsValue(oParams, "DealDate") = dDealDate
			' MakeReport receives the report ID, the callback and the dates. Any ErrDescription it
			' returns stops the run with that text.
			.Execute("MakeReport", oParams)

			If CStr(ParamsValue(oParams, "ErrDescription")) <> "" Then
				sErrDesc = oServer.Translate("Err_CreateDoc") & " " & vbCrLf & ParamsValue(oParams, "ErrDescription")
				GoTo ErrRoutine
			End If

			oParams = Nothing
		End With

		' sFields starts empty, because ReDim with upper bound -1 gives a zero-length array.
		ReDim sFields(-1)
		sHeaderFields = ""
		sRowFields = ""
		sInvoiceRowFields = ""
		sRowJoin = ""

		' HeaderU_Fields is a comma-separated list of header fields to copy from contract to
		' invoice. A name is kept only if it exists on both GDContract and SDInvoice. sFields and
		' iSDTransfers stay in step, and sHeaderFields adds ", D.<name>" to the contract select list.
		sFieldList = CStr(mSAFConnect.GetOption(0, "GDContract.SDInvoice", "HeaderU_Fields", "", False))
		If sFieldList <> "" Then

			' Recordsets opened with 0=1 serve only to test whether a field name exists on each
			' object.
			oSource = oServer.InitObject("GDContract", , "0=1")
			oSDTarget = oServer.InitObject("SDInvoice", , "0=1")
			' Split uses text comparison, and each name is trimmed, so "A, B" and "A,B" give the
			' same fields.
			SDTransfers = Split(sFieldList, ",", , CompareMethod.Text)

			For i = 0 To UBound(SDTransfers)
				If IsReference(oSource.Fields(Trim(SDTransfers(i)))) And IsReference(oSDTarget.Fields(Trim(SDTransfers(i)))) Then
					ReDim Preserve sFields(iSDTransfers)
					sFields(iSDTransfers) = Trim(SDTransfers(i))
					sHeaderFields = sHeaderFields & ", D." & Trim(SDTransfers(i))
					iSDTransfers = iSDTransfers + 1
				Else
				End If
			Next

			oSource = Nothing
			oSDTarget = Nothing

		End If

		' RowU_Fields does the same for rows. Each name that exists on both GDContractRow and
		' SDInvoiceRow goes into sInvoiceRowFields as a target column and into sRowFields as a CR.
		' select expression, in the same order, so both insert statements below stay
		' column-aligned.
		sFieldList = CStr(mSAFConnect.GetOption(0, "GDContract.SDInvoice", "RowU_Fields", "", False))
		If sFieldList <> "" Then

			oSource = oServer.InitObject("GDContractRow", , "0=1")
			oSDTarget = oServer.InitObject("SDInvoiceRow", , "0=1")
			SDTransfers = Split(sFieldList, ",", , CompareMethod.Text)

			For i = 0 To UBound(SDTransfers)
				If IsReference(oSource.Fields(Trim(SDTransfers(i)))) And IsReference(oSDTarget.Fields(Trim(SDTransfers(i)))) Then
					sInvoiceRowFields = sInvoiceRowFields & ", " & Trim(SDTransfers(i))
					' Text-typed fields are cast to nvarchar(2000) so they can be grouped in the
					' summarized insert, whose GROUP BY repeats sRowFields. Longer values are cut
					' to 2000 characters.
					If oSource.Fields(Trim(SDTransfers(i))).FType = SAFDataType.SAFText Then
						sRowFields = sRowFields & ", cast(CR." & Trim(SDTransfers(i)) & " as nvarchar(2000))"
					Else
						sRowFields = sRowFields & ", CR." & Trim(SDTransfers(i))
					End If

				Else
				End If
			Next

			oSource = Nothing
			oSDTarget = Nothing

			' The CR join is added only when at least one extra row field survived, since
			' sRowFields refers to that alias.
			If sRowFields <> "" Then sRowJoin = "    left join GDContractRow CR with (nolock) on CR.ID=R.IDGDContractRow" & vbCrLf

		End If

		' Returns one row per selected contract, ordered by the staged SortNo. The payment-term
		' joins pick the lowest-ID row of the contract's own term (PR) and of the partner's
		' default term (PR2), for prompt time and penalty. The price list falls back to the own
		' company's. InvoiceID is the highest SDInvoice ID for this contract in the deal month.
		' IDPartnerBAcc prefers the partner's default account, then one shown in reports. A
		' contract qualifies if it started by the period end and either ends on or after the
		' period start or has an end date whose day number is below 2.
		oCont = oServer.InitObject("select D.ID, D.IDGRCurrency, D.ContractNo, D.DocDate, D.IDGRDocSeries, D.IDPartner, D.IDGRCompany, D.ReferenceNo, D.ContractText" & vbCrLf & _
		"   , C1.Name as PartnerName, C1.LocationAddr as PartnerAddr, C2.Name as CompanyName, C2.LocationAddr as CompanyAddr" & vbCrLf & _
		"   , C1.IDDebtAccount, D.IDGRTermPayment, D.IDGRTermDelivery, isnull(D.IDGRPriceList,C2.IDGRPriceList) as IDGRPriceList" & vbCrLf & _
		"   , PR.PromptTime, PR.PenaltyPercent, C1.IDGRTermPayment as IDGRTermPayment2, PR2.PromptTime as PromptTime2, PR2.PenaltyPercent as PenaltyPercent2" & vbCrLf & _
		"   , (select IDEREmployee from SAFUser with (nolock) where ID=" & idUser & ") as IDEREmployee" & vbCrLf & _
		"   , D.IDBRAccount, D.IDWorker, D.IDGRProject, D.IDGRDepartment, D.IDDRStore, D.IDGRTax" & vbCrLf & _
		"   , D.IDGARegister1, D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5, D.IDGBRegister1, D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5" & vbCrLf & _
		"   , (select max(X.ID) from SDInvoice X where D.ID=X.IDGDContract AND year(X.DealDate)=" & Year(dDealDate) & " and month(X.DealDate)=" & Month(dDealDate) & ") as InvoiceID" & vbCrLf & _
		"   , (select top 1 X.ID from GRBankAccount X with (nolock) where C1.ID=X.IDGRCompany order by X.IsDefault desc, X.ShowInReport desc) as IDPartnerBAcc" & vbCrLf & _
		sHeaderFields & vbCrLf & _
		"from GDContract D with (nolock) inner join " & tmpTable & " T on D.ID=T.ID" & vbCrLf & _
		"   inner join GRCompany C1 with (nolock) on C1.ID=D.IDPartner" & vbCrLf & _
		"   inner join GRCompany C2 with (nolock) on C2.ID=D.IDGRCompany" & vbCrLf & _
		"   left join (select IDGRTermPayment, min(ID) as PRowID from GRTermPaymentRow with (nolock) group by IDGRTermPayment) P on D.IDGRTermPayment=P.IDGRTermPayment" & vbCrLf & _
		"   left join GRTermPaymentRow PR with (nolock) on P.PRowID=PR.ID" & vbCrLf & _
		"   left join (select IDGRTermPayment, min(ID) as PRowID from GRTermPaymentRow with (nolock) group by IDGRTermPayment) P2 on C1.IDGRTermPayment=P2.IDGRTermPayment" & vbCrLf & _
		"   left join GRTermPaymentRow PR2 with (nolock) on P2.PRowID=PR2.ID" & vbCrLf & _
		"where D.BeginDate<=" & SQLDate(dEndPeriod, False, True) & " AND (D.EndDate>=" & SQLDate(dBeginPeriod, False, True) & " or cast(D.EndDate as int)<2)" & vbCrLf & _
		sExistingDocFilter & vbCrLf & _
		"order by T.SortNo", , , , SAFRecordSetType.adInit)

		If Not cCallBack Is Nothing Then cCallBack.Notify(1001, enuSAFNotifies.Process)

		' An empty result is reported with Err_NoContract, and bIsCancel keeps CleanUp from
		' replacing that text.
		If oCont.EOF Then
			sErrDesc = oServer.Translate("Err_NoContract")
			bIsCancel = True
			GoTo ErrRoutine
		End If

		Do While Not oCont.EOF

			' A new invoice is started when the contract has none in the deal month or the user
			' asked for new ones. Otherwise the existing invoice is reopened and its rows are
			' deleted so they can be rebuilt from the report.
			If CInt(oCont.Field("InvoiceID")) = 0 Or bCancelInvoice Then
				oSDInvoice = oServer.InitObject("SDInvoice", , "0=1", , SAFRecordSetType.adLockOptimistic)
				oSDInvoice.AddNew()
			Else
				' The filter uses the InvoiceID from the contract query. When that record is not
				' found, no rows are deleted.
				oSDInvoice = oServer.InitObject("SDInvoice", , "ID = " & oCont.Field("InvoiceID"), , SAFRecordSetType.adLockOptimistic)
				If Not oSDInvoice.EOF Then
					mSAFConnect.ExecuteSQL("DELETE FROM SDInvoiceRow WHERE IDSDInvoice=" & oCont.Field("InvoiceID"))
				End If
			End If

			row = oSDInvoice
			' Logging is turned off while the header and rows are rewritten. EnableLogging is
			' called again before a failed save exits, and again once the invoice is kept.
			row.Execute("DisableLogging")

			' Header values come from the contract row, while the user, document type and
			' approximation flag come from this run.
			row.Field("IDGDContract") = oCont.Field("ID")
			row.Field("IDSAFUser") = idUser
			row.Field("IDGRDocType") = iGRDocType
			row.Field("IDGRDocSeries") = oCont.Field("IDGRDocSeries")
			row.Field("IsApproximated") = bIsApproximated
			row.Field("DocDate") = dDocDate
			row.Field("DealDate") = dDealDate
			row.Field("IDGRCurrency") = oCont.Field("IDGRCurrency")
			row.Field("ReferenceNo") = oCont.Field("ReferenceNo")
			row.Field("IDPartner") = oCont.Field("IDPartner")
			row.Field("IDGRCompany") = oCont.Field("IDGRCompany")
			row.Field("PartnerName") = oCont.Field("PartnerName")
			row.Field("PartnerAddr") = oCont.Field("PartnerAddr")
			row.Field("CompanyName") = oCont.Field("CompanyName")
			row.Field("CompanyAddr") = oCont.Field("CompanyAddr")

			' With FillBRAccount on, a contract without an account (0) uses the partner's debt
			' account. Otherwise the contract's own value is copied, even when it is 0.
			If CInt(oCont.Field("IDBRAccount")) = 0 And isFillBRAccount Then
				row.Field("IDBRAccount") = oCont.Field("IDDebtAccount")
			Else
				row.Field("IDBRAccount") = oCont.Field("IDBRAccount")
			End If

			row.Field("IDPartnerBAcc") = oCont.Field("IDPartnerBAcc")

			' The employee comes from GetEmployeeID for the current connection.
			row.Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
			row.Field("IDWorker") = oCont.Field("IDWorker")
			row.Field("IDGRProject") = oCont.Field("IDGRProject")
			row.Field("IDGRDepartment") = oCont.Field("IDGRDepartment")
			row.Field("IDDRStore") = oCont.Field("IDDRStore")
			row.Field("IDGRTermDelivery") = oCont.Field("IDGRTermDelivery")
			row.Field("IDGRPriceList") = oCont.Field("IDGRPriceList")

			' A prompt date left empty converts to 0 here, since .NET's default Date and the OLE
			' Automation zero date both map to 0. In that case the contract's payment term is
			' used, or the partner's when the contract has none and the partner has one. The
			' prompt date is then the document date plus that term's PromptTime days, so a
			' PromptTime of 14 gives 14 days after the document date. When PromptTime is 0, the
			' prompt date is left unset.
			If CInt(dPromptDate.ToOADate()) = 0 Then

				If (CInt(oCont.Field("IDGRTermPayment")) = 0 And CInt(oCont.Field("IDGRTermPayment2")) <> 0) Then
					row.Field("IDGRTermPayment") = oCont.Field("IDGRTermPayment2")
					If CInt(oCont.Field("PromptTime2")) <> 0 And dDocDate > #1/1/1900# Then
						row.Field("PromptDate") = dDocDate.AddDays(CInt(oCont.Field("PromptTime2")))
					End If
					row.Field("PenaltyPercent") = oCont.Field("PenaltyPercent2")
				Else
					row.Field("IDGRTermPayment") = oCont.Field("IDGRTermPayment")
					If CInt(oCont.Field("PromptTime")) <> 0 And dDocDate > #1/1/1900# Then
						row.Field("PromptDate") = dDocDate.AddDays(CInt(oCont.Field("PromptTime")))
					End If
					row.Field("PenaltyPercent") = oCont.Field("PenaltyPercent")
				End If

			Else
				' A prompt date entered by the user takes precedence. The payment term field then
				' keeps whatever value the record already had, and the penalty comes from the
				' contract's own term.
				row.Field("PromptDate") = dPromptDate
				row.Field("PenaltyPercent") = oCont.Field("PenaltyPercent")
			End If

			row.Field("IDGARegister1") = oCont.Field("IDGARegister1")
			row.Field("IDGARegister2") = oCont.Field("IDGARegister2")
			row.Field("IDGARegister3") = oCont.Field("IDGARegister3")
			row.Field("IDGARegister4") = oCont.Field("IDGARegister4")
			row.Field("IDGARegister5") = oCont.Field("IDGARegister5")

			row.Field("IDGBRegister1") = oCont.Field("IDGBRegister1")
			row.Field("IDGBRegister2") = oCont.Field("IDGBRegister2")
			row.Field("IDGBRegister3") = oCont.Field("IDGBRegister3")
			row.Field("IDGBRegister4") = oCont.Field("IDGBRegister4")
			row.Field("IDGBRegister5") = oCont.Field("IDGBRegister5")

			' With no explanation entered, the text is built from the two period dates using the
			' default date-to-string conversion.
			If sExplanation = "" Then
				row.Field("Explanation") = "periood: " & dBeginPeriod & " - " & dEndPeriod
			Else
				row.Field("Explanation") = sExplanation
			End If

			' Copies each header field that HeaderU_Fields named and that exists on both objects.
			' sFields and iSDTransfers were filled together above.
			If sHeaderFields <> "" Then
				For i = 0 To iSDTransfers - 1
					row.let_Field(sFields(i), oCont.Field(sFields(i)))
				Next
			End If

			row.Update()

			' On a failed save, the object's error text is shown after Err_CreateDoc, and logging
			' is switched back on before leaving.
			If Not row.IsValid Then
				sErrDesc = oServer.Translate("Err_CreateDoc") & vbCrLf & row.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
				row.Execute("EnableLogging")
				GoTo ErrRoutine
			End If

			' The saved invoice ID keys every row insert and update that follows.
			iSDInvoiceID = row.Field("ID")

			' These are per-invoice accumulators for the meter-reading text. sExplanationIN is
			' also inserted as the initial row Explanation in the detailed branch, so it must be
			' empty at that point.
			sExplanationIN = ""
			sPrevDeviceNo = ""

			' In summarized mode, report rows for this contract are grouped on article, unit, tax,
			' name, account, dimensions and the extra row fields. Each group gets summed Quantity
			' and Amount, the lowest UnitPrice and the lowest source SortNo. Groups whose quantity
			' and amount both sum to 0 are dropped. The account falls back to the article's
			' IDRealAccount, and IDGRCompany is set to the contract's partner.
			If bSummarizeRows Then

				mSAFConnect.ExecuteSQL("insert into SDInvoiceRow (IDSDInvoice, IDDoc, SortNo" & vbCrLf &
				"   , Quantity, BaseQuantity, Amount, UnitPrice, Price" & vbCrLf &
				"   , IDGRArticle, IDGRUnit, ArticleType, IDGRTax, Name" & vbCrLf &
				"   , IDGRCompany, IDBRAccount, IDWorker, IDGRProject, IDGRDepartment, IDDRStore" & vbCrLf &
				"   , IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5" & vbCrLf &
				sInvoiceRowFields &
				")" & vbCrLf &
				"select " & iSDInvoiceID & ", " & iSDInvoiceID & ", min(R1.SortNo)" & vbCrLf &
				"   , sum(R.Quantity), sum(R.Quantity), sum(R.Amount), min(R.UnitPrice), min(R.UnitPrice)" & vbCrLf &
				"   , R.IDGRArticle, R.IDGRUnit, A.ArticleType, R.IDGRTax, R.Name" & vbCrLf &
				"   , " & oCont.Field("IDPartner") & ", isnull(R.IDBRAccount,A.IDRealAccount), R.IDWorker, R.IDGRProject, R.IDGRDepartment, R.IDDRStore" & vbCrLf &
				"   , R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5" & vbCrLf &
				sRowFields & vbCrLf &
				"from GPCReportRow R with (nolock)" & vbCrLf &
				"   left join GRArticle A with (nolock) on A.ID=R.IDGRArticle" & vbCrLf &
				"   left join GDContractRow R1 with (nolock) on R1.ID=R.IDGDContractRow" & vbCrLf &
				sRowJoin & _
				"where R.IDGPCReport=" & iGPCReportID & " and R.IDGDContract=" & oCont.Field("ID") & vbCrLf &
				"group by R.IDGRArticle, R.IDGRUnit, A.ArticleType, R.IDGRTax, R.Name, isnull(R.IDBRAccount,A.IDRealAccount), R.IDWorker, R.IDGRProject, R.IDGRDepartment, R.IDDRStore" & vbCrLf &
				", R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5" & vbCrLf &
				sRowFields & vbCrLf &
				"having (sum(R.Quantity)<>0 or sum(R.Amount)<>0)", 5)

				' Links each report row back to its summarized invoice row by matching the
				' grouping columns. A null in the report row matches any value, but Name must be
				' equal on both sides. The device query below relies on the IDSDInvoiceRow values
				' set here.
				mSAFConnect.ExecuteSQL("UPDATE T" & vbCrLf &
				"SET IDSDInvoiceRow=R.ID" & vbCrLf &
				"from GPCReportRow T, SDInvoiceRow R" & vbCrLf &
				"WHERE T.IDGPCReport=" & iGPCReportID & " AND R.IDSDInvoice=" & iSDInvoiceID & " AND T.IDGDContract=" & oCont.Field("ID") & vbCrLf &
				vbTab & "AND (R.IDGRArticle=T.IDGRArticle OR T.IDGRArticle IS NULL) AND (R.IDGRUnit=T.IDGRUnit OR T.IDGRUnit IS NULL) AND (R.IDGRTax=T.IDGRTax OR T.IDGRTax IS NULL) AND R.Name=T.Name" & vbCrLf &
				vbTab & "AND (R.IDBRAccount=T.IDBRAccount OR T.IDBRAccount IS NULL) AND (R.IDWorker=T.IDWorker OR T.IDWorker IS NULL) AND (R.IDGRProject=T.IDGRProject OR T.IDGRProject IS NULL) AND (R.IDGRDepartment=T.IDGRDepartment OR T.IDGRDepartment IS NULL) AND (R.IDDRStore=T.IDDRStore OR T.IDDRStore IS NULL)" & vbCrLf &
				vbTab & "AND (R.IDGARegister1=T.IDGARegister1 OR T.IDGARegister1 IS NULL) AND (R.IDGARegister2=T.IDGARegister2 OR T.IDGARegister2 IS NULL) AND (R.IDGARegister3=T.IDGARegister3 OR T.IDGARegister3 IS NULL) AND (R.IDGARegister4=T.IDGARegister4 OR T.IDGARegister4 IS NULL) AND (R.IDGARegister5=T.IDGARegister5 OR T.IDGARegister5 IS NULL)" & vbCrLf &
				vbTab & "AND (R.IDGBRegister1=T.IDGBRegister1 OR T.IDGBRegister1 IS NULL) AND (R.IDGBRegister2=T.IDGBRegister2 OR T.IDGBRegister2 IS NULL) AND (R.IDGBRegister3=T.IDGBRegister3 OR T.IDGBRegister3 IS NULL) AND (R.IDGBRegister4=T.IDGBRegister4 OR T.IDGBRegister4 IS NULL) AND (R.IDGBRegister5=T.IDGBRegister5 OR T.IDGBRegister5 IS NULL)", 4)

			Else

				' In detailed mode there is one invoice row per report row with a nonzero quantity
				' or amount. SourceIDFirst records the source contract row so the update below can
				' link back, and Explanation starts empty, to be filled from meter readings.
				mSAFConnect.ExecuteSQL("insert into SDInvoiceRow (IDSDInvoice, IDDoc, SourceIDFirst, SortNo" & vbCrLf &
				"   , Quantity, BaseQuantity, Amount, UnitPrice, Price" & vbCrLf &
				"   , IDGRArticle, IDGRUnit, ArticleType, IDGRTax, Name, Explanation" & vbCrLf &
				"   , IDGRCompany, IDBRAccount, IDWorker, IDGRProject, IDGRDepartment, IDDRStore" & vbCrLf &
				"   , IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5" & vbCrLf &
				sInvoiceRowFields &
				")" & vbCrLf &
				"select " & iSDInvoiceID & ", " & iSDInvoiceID & ", R.IDGDContractRow, R1.SortNo" & vbCrLf &
				"   , R.Quantity, R.Quantity, R.Amount, R.UnitPrice, R.UnitPrice" & vbCrLf &
				"   , R.IDGRArticle, R.IDGRUnit, A.ArticleType, R.IDGRTax, R.Name, '" & sExplanationIN & "'" & vbCrLf &
				"   , " & oCont.Field("IDPartner") & ", isnull(R.IDBRAccount,A.IDRealAccount), R.IDWorker, R.IDGRProject, R.IDGRDepartment, R.IDDRStore" & vbCrLf &
				"   , R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5" & vbCrLf &
				sRowFields & vbCrLf &
				"from GPCReportRow R with (nolock)" & vbCrLf &
				"   left join GRArticle A with (nolock) on A.ID=R.IDGRArticle" & vbCrLf &
				"   left join GDContractRow R1 with (nolock) on R1.ID=R.IDGDContractRow" & vbCrLf &
				sRowJoin & _
				"where R.IDGPCReport=" & iGPCReportID & " and R.IDGDContract=" & oCont.Field("ID") & vbCrLf &
				"   and (R.Quantity<>0 or R.Amount<>0)", 5)

				' Links report rows to invoice rows through SourceIDFirst = IDGDContractRow.
				mSAFConnect.ExecuteSQL("UPDATE T" & vbCrLf &
				"SET IDSDInvoiceRow=R.ID" & vbCrLf &
				"from GPCReportRow T, SDInvoiceRow R" & vbCrLf &
				"WHERE T.IDGPCReport=" & iGPCReportID & " AND R.IDSDInvoice=" & iSDInvoiceID & vbCrLf &
				vbTab & "AND T.IDGDContract=" & oCont.Field("ID") & " AND T.IDGDContractRow=R.SourceIDFirst", 4)

			End If

			' Reads the meter readings for each invoice row. The device is the contract row's own
			' device or, failing that, the contract's device of the same type that is active in
			' the period. Only readings dated inside the period count. Sorting by invoice row,
			' device number and BeginNum keeps each row's readings together for the loop below.
			sSQL = "select T.IDSDInvoiceRow, D.DeviceNo, DR.BeginNum, DR.EndNum" & vbCrLf & _
			"from GPCReportRow T" & vbCrLf & _
			vbTab & "inner join GDContractRow R on R.ID=T.IDGDContractRow" & vbCrLf & _
			vbTab & "left join GDContractDevice D2 with (nolock) on D2.IDGRDeviceType=R.IDGRDeviceType and D2.IDGDContract=R.IDGDContract and D2.BeginDate<=" & SQLDate(dEndPeriod, False, False) & " and (D2.EndDate>=" & SQLDate(dBeginPeriod, False, False) & " or D2.EndDate='1899-12-30T00:00:00')" & vbCrLf & _
			vbTab & "inner join GDContractDevice D on D.ID=isnull(R.IDGDContractDevice,D2.ID)" & vbCrLf & _
			vbTab & "inner join GDContractRecord DR on DR.IDGDContractDevice=D.ID" & vbCrLf & _
			"where T.IDGPCReport=" & iGPCReportID & " and R.IDGDContract=" & oCont.Field("ID") & vbCrLf & _
			vbTab & "and DR.RecordDate between " & SQLDate(dBeginPeriod, False, False) & " and " & SQLDate(dEndPeriod, False, False) & vbCrLf & _
			"order by T.IDSDInvoiceRow, D.DeviceNo, DR.BeginNum"

			oDevRec = oServer.InitObject(sSQL)

			Do While Not oDevRec.EOF

				' When the invoice row changes, the text built for the previous row is written,
				' with its leading "; " dropped and quotes doubled for the SQL literal. Both
				' accumulators are then reset.
				If rowSDInvoice <> CInt(oDevRec.Field("IDSDInvoiceRow")) And sExplanationIN <> "" Then
					mSAFConnect.ExecuteSQL("UPDATE SDInvoiceRow SET Explanation='" & Replace(Mid(sExplanationIN, 3), "'", "''") & "' WHERE ID=" & rowSDInvoice)
					sExplanationIN = ""
					sPrevDeviceNo = ""
				End If

				' Readings with both BeginNum and EndNum at 0 add nothing. The device number is
				' written only when it changes, so device A with 100 to 150 and 150 to 180, then
				' device B with 5 to 9, on one invoice row gives "A: 100 - 150; 150 - 180; B: 5 -
				' 9".
				If Not (CDbl(oDevRec.Field("BeginNum")) = 0 And CDbl(oDevRec.Field("EndNum")) = 0) Then
					If sPrevDeviceNo = CStr(oDevRec.Field("DeviceNo")) Then
						sExplanationIN = sExplanationIN & "; " & CDbl(oDevRec.Field("BeginNum")).ToString & " - " & CDbl(oDevRec.Field("EndNum")).ToString
					Else
						sExplanationIN = sExplanationIN & "; " & oDevRec.Field("DeviceNo") & ": " & CDbl(oDevRec.Field("BeginNum")).ToString & " - " & CDbl(oDevRec.Field("EndNum")).ToString
						sPrevDeviceNo = oDevRec.Field("DeviceNo")
					End If
				End If

				rowSDInvoice = oDevRec.Field("IDSDInvoiceRow")

				oDevRec.NextRec()

			Loop

			' Writes the text of the last invoice row, since the loop never sees a row change
			' after it.
			If rowSDInvoice <> 0 And sExplanationIN <> "" Then
				mSAFConnect.ExecuteSQL("UPDATE SDInvoiceRow SET Explanation='" & Replace(Mid(sExplanationIN, 3), "'", "''") & "' WHERE ID=" & rowSDInvoice, 4)
			End If

			oDevRec = Nothing

			' An invoice that ended with no rows is removed by deleting the GDocument record with
			' its ID. Only invoices that have rows count as created.
			oRS = oServer.InitObject("SELECT COUNT(*) AS C FROM SDInvoiceRow WHERE IDSDInvoice=" & iSDInvoiceID)

			If CInt(oRS.Field("C")) = 0 Then
				mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE ID=" & iSDInvoiceID, 4)
			Else

				' The invoice is kept: logging resumes, and its ID is passed to the follow-up
				' calls through oParams with IsCreated set.
				bIsCreated = True
				row.Execute("EnableLogging")
				oParams = oServer.newISAFParams()
				ParamsValue(oParams, "ID", "1") = iSDInvoiceID
				ParamsValue(oParams, "IsCreated") = True

				' Currency conversion applies only when the document date's day number is at or
				' past the ShowEEKFrom option. If CurrencyChanged is set and the invoice uses
				' RefCurrency, ChangeCurrency runs as is. If it is not set and the invoice uses
				' BaseCurrency, ChangeCurrency runs with BaseToRef.
				If CDate(row.Field("DocDate")).ToOADate() >= CInt(mSAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 40909)) AndAlso CInt(mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0)) <> 0 AndAlso CInt(row.Field("IDGRCurrency")) = CInt(mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0)) Then
					row.Execute("ChangeCurrency", oParams)
				ElseIf CDate(row.Field("DocDate")).ToOADate() >= CInt(mSAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 40909)) AndAlso CInt(mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0)) = 0 AndAlso CInt(row.Field("IDGRCurrency")) = CInt(mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0)) Then
					ParamsValue(oParams, "BaseToRef") = True
					row.Execute("ChangeCurrency", oParams)
				End If

				' AfterUpdate runs on the invoice object with the same parameters, IsCreated
				' included.
				row.Execute("AfterUpdate", oParams)

				' A log entry naming the source contract number is written only when the audit
				' setting returns 8.
				If mSAFConnect.GetAudit(0, "Document", "SDInvoice", 0, 8) = 8 Then
					mSAFConnect.WriteLog(LogActionEnum.ldUpdated, "SDInvoice", iSDInvoiceID, "SDInvoice Created/Updated (from: GDContract " & oCont.Field("ContractNo") & ")", row.Field("SourceDocNo"), CInt(CDate(row.Field("DocDate")).ToOADate()))
				End If

				' Appends the invoice ID at the next index of TargetID, so after the run that list
				' holds every kept invoice in contract order.
				ParamsValue(pParams, "TargetID", ParamsCount(pParams, "TargetID") + 1) = row.Field("ID")

			End If

			' Released per contract so the next iteration opens fresh objects.
			oRS = Nothing
			row = Nothing
			oSDInvoice = Nothing

			oCont.NextRec()

		Loop

		oSDInvoice = Nothing

		oCont = Nothing

		If Not cCallBack Is Nothing Then
			cCallBack.Notify(1001, enuSAFNotifies.Process)
			cCallBack.Notify(1001, enuSAFNotifies.Process)
			cCallBack.Notify(1001, enuSAFNotifies.Process)
			cCallBack.Notify(1001, enuSAFNotifies.Process)
		End If

		' If no invoice was kept over the whole run, this is reported as Err_NoContractRows.
		If Not bIsCreated Then sErrDesc = oServer.Translate("Err_NoContractRows")

		' ReturnID is the first contract ID passed in.
		ParamsValue(pParams, "ReturnID") = ParamsValue(pParams, "ID", "1")

		' Marks normal completion so CleanUp does not substitute the generic error text. A message
		' set above is still shown.
		bIsCancel = True

' Every exit path, whether an explicit GoTo or a runtime error, passes here and then on to
' CleanUp.
ErrRoutine:
		GoTo CleanUp
		Resume
CleanUp:

		' For this one error number, the error's own description replaces any message set so far.
		If Err.Number = -2147220883 Then
			sErrDesc = Err.Description
		End If

		' Errors are ignored from here on so that every cleanup step runs even if one of them
		' fails.
		On Error Resume Next
		oParams = oServer.newISAFParams()
		ParamsValue(oParams, "IDSAFUser") = idUser
		mSAFConnect.Execute("UnLock", oParams)
		oParams = Nothing

		If bIsLocked Then sErrDesc = sErrDesc & oServer.Translate("Err_DocumentLocked")

		' The temporary table is dropped only if it still exists, so a run that failed before
		' creating it still gets through this step.
		If Trim(tmpTable) <> "" Then mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpTable & "', N'U') IS NOT NULL DROP TABLE " & tmpTable)
		' The report record is deleted whenever one was created (a nonzero ID), on success as well
		' as on failure.
		If iGPCReportID Then mSAFConnect.ExecuteSQL("DELETE FROM GPCReport WHERE ID=" & iGPCReportID, 4)

		' Failing without a message gives the generic Err_CreateDoc text. Cancel and normal
		' completion set bIsCancel and skip this.
		If Not bIsCancel And sErrDesc = "" Then sErrDesc = oServer.Translate("Err_CreateDoc")

		oCont = Nothing
		oSDInvoice = Nothing

		' The collected message, if there is one, is shown through the callback before the
		' callback is told to reset.
		If Not cCallBack Is Nothing Then
			cCallBack.Notify(1001, enuSAFNotifies.Process)
			If sErrDesc <> "" Then cCallBack.MsgBox(1001, sErrDesc, vbOKOnly)
			cCallBack.Notify(1001, enuSAFNotifies.Initialize)
		End If

	End Function

	''' <summary>
	''' Gives a contract without a ContractNo the next number after the contract with the nearest
	''' lower ID. The trailing digits are read by reversing the string: "CN-0042" reverses to
	''' "2400-NC", Val gives 2400, and reversing back gives "0042", stored as the Integer 42. The
	''' prefix is the first 7 - 2 = 5 characters, "CN-00", so the new number is "CN-0043". With no
	''' previous number the result is "1".
	''' </summary>
	Public Function AfterUpdate(ByRef pParams As ISAFParams)
		Dim oObj As ISAFObject
		Dim oRSObj As ISAFObject
		Dim iValue As Integer
		Dim sValue As String = ""

		' DocObj may be missing from params, so errors are ignored only for this read.
		On Error Resume Next
		oObj = ParamsValue(pParams, "DocObj")
		On Error GoTo 0

		If oObj Is Nothing Then
			' Without DocObj, the record is loaded by the ID under ID(1) using this object's own
			' SAFType, with optimistic locking so the new number can be saved.
			oObj = mSAFConnect.Parent.InitObject(CType(Me, ISAFObject).SAFType, , "ID=" & CInt(ParamsValue(pParams, "ID", "1")), , SAFRecordSetType.adLockOptimistic)
		End If

		If CStr(oObj.Field("ContractNo")) = "" Then
			oRSObj = mSAFConnect.Parent.InitObject("SELECT TOP 1 ID, ContractNo FROM GDContract WHERE ID<" & oObj.Field("ID") & " ORDER BY ID DESC")
			If Not oRSObj.EOF Then
				If CStr(oRSObj.Field("ContractNo")) <> "" Then
					iValue = StrReverse(Val(StrReverse(oRSObj.Field("ContractNo"))))
					sValue = Left(oRSObj.Field("ContractNo"), Len(oRSObj.Field("ContractNo")) - Len(CStr(iValue)))
				End If
			End If
			oRSObj = Nothing
			oObj.let_Field("ContractNo", sValue & (iValue + 1))
			oObj.Update()
		End If

		oObj = Nothing

	End Function

#Region "Implementation"

	''' <summary>
	''' A call without params gets a new set holding pID as ID(1), so pID reaches the handlers only
	''' through those params. Command names compare case-insensitively. Any other command goes to
	''' mData with pID 0.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams()
			If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
		End If

		Select Case name
			Case "AfterUpdate"
				ISAFObject_Execute = AfterUpdate(params)
			Case "CreateSDInvoice"
				ISAFObject_Execute = CreateSDInvoice(params)
			Case Else
				ISAFObject_Execute = mData.Execute(name, params, 0)
		End Select

	End Function

	''' <summary>
	''' Defines the GDContract columns, key and indexes, and the link fields to related objects. The
	''' fields with SAFPrimaryKeyIndex or SAFNormalIndex must stay in step with the index list in Attributes.
	''' </summary>
	Private Sub InitFields()
		Dim oFields As ISAFFields
		Dim oField As ISAFField

		oFields = mData.Fields
		' Clearing first means the layout is exactly the list below.
		oFields.Clear()

		' ID is the key field and the primary index; Attributes reports it as both the clustered
		' and the primary index.
		oField = oFields.newField()
		With oField
			.Name = "ID"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Key) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.IndexType = IndexTypeEnum.SAFPrimaryKeyIndex
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.SAFFlags
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "TYPE"
			.FType = SAFDataType.SAFString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Localized) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ReadOnly) = True
		End With
		oFields.Add(oField)

		' TS and DOCGUID are filled by ISAFObject_Update before each save.
		oField = oFields.newField()
		With oField
			.Name = "TS"
			.FType = SAFDataType.SAFDateTime
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "REFERENCENO"
			.FType = SAFDataType.SAFString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Localized) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ReadOnly) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "PAYERNAME"
			.FType = SAFDataType.SAFString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Localized) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ReadOnly) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "ENDDATE"
			.FType = SAFDataType.SAFDateTime
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ReadOnly) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "DOCGUID"
			.FType = SAFDataType.SAFGuid
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "DOCDATE"
			.FType = SAFDataType.SAFDateTime
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ReadOnly) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "CONTRACTTEXT"
			.FType = SAFDataType.SAFText
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ReadOnly) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "CONTRACTNO"
			.FType = SAFDataType.SAFString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Localized) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ReadOnly) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "CONTRACTFILE"
			.FType = SAFDataType.SAFString
			.Size = 255
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ReadOnly) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "BEGINDATE"
			.FType = SAFDataType.SAFDateTime
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ReadOnly) = True
		End With
		oFields.Add(oField)

		' Foreign-key columns are integers marked MustEnter and Protected. The ones given
		' SAFNormalIndex appear by name in the index list in Attributes.
		oField = oFields.newField()
		With oField
			.Name = "IDGAREGISTER1"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGAREGISTER2"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGAREGISTER3"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGAREGISTER4"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGAREGISTER5"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGBREGISTER1"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGBREGISTER2"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGBREGISTER3"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGBREGISTER4"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGBREGISTER5"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGRTERMPAYMENT"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGRTERMDELIVERY"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGRDOCSERIES"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
			.IndexType = IndexTypeEnum.SAFNormalIndex
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDSAFUSER"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGRCOMPCONTPERSON"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGRPRICELIST"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGRCURRENCY"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDEREMPLOYEE"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDWORKER"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGRCOMPANY"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
			.IndexType = IndexTypeEnum.SAFNormalIndex
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDOWNER"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
			.IndexType = IndexTypeEnum.SAFNormalIndex
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDPARTNER"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
			.IndexType = IndexTypeEnum.SAFNormalIndex
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGRTAX"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDDRSTORE"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDBRACCOUNT"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
			.IndexType = IndexTypeEnum.SAFNormalIndex
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGRARTICLE"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
			.IndexType = IndexTypeEnum.SAFNormalIndex
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGRPROJECT"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
			.IndexType = IndexTypeEnum.SAFNormalIndex
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGRDEPARTMENT"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
			.IndexType = IndexTypeEnum.SAFNormalIndex
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDGROBJECTCAT"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
			.IndexType = IndexTypeEnum.SAFNormalIndex
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "IDSAFFILE"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_MustEnter) = True
			.Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Protected) = True
		End With
		oFields.Add(oField)

		' From here on, SAFLink fields describe related objects rather than columns. LinkProperty
		' pairs a column of the linked object (Name) with a field of this record (Value). Child
		' collections match IDGDCONTRACT to this ID, and lookups match the linked ID to a local
		' foreign key.
		oField = oFields.newField()
		With oField
			.Name = "SAFBTRANSACTION"
			.FType = SAFDataType.SAFLink
			.LinkObject = "SAFBTRANSACTION"
			.LinkAttributes = 8192
			.LinkQuery = "IDGDCONTRACT=<?>"
			With .LinkProperty
				.Name = "IDGDCONTRACT"
				.Value = "ID"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GDCONTRACTROW"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GDCONTRACTROW"
			.LinkAttributes = 8195
			.LinkQuery = "IDGDCONTRACT=<?>"
			With .LinkProperty
				.Name = "IDGDCONTRACT"
				.Value = "ID"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GDCONTRACTPERIOD"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GDCONTRACTPERIOD"
			.LinkAttributes = 8193
			.LinkQuery = "IDGDCONTRACT=<?>"
			With .LinkProperty
				.Name = "IDGDCONTRACT"
				.Value = "ID"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GAREGISTER1"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GAREGISTER1"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER1"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GAREGISTER2"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GAREGISTER2"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER2"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GAREGISTER3"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GAREGISTER3"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER3"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GAREGISTER4"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GAREGISTER4"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER4"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GAREGISTER5"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GAREGISTER5"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER5"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GBREGISTER1"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GBREGISTER1"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER1"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GBREGISTER2"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GBREGISTER2"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER2"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GBREGISTER3"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GBREGISTER3"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER3"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GBREGISTER4"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GBREGISTER4"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER4"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GBREGISTER5"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GBREGISTER5"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER5"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GRTERMPAYMENT"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GRTERMPAYMENT"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRTERMPAYMENT"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GRTERMDELIVERY"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GRTERMDELIVERY"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRTERMDELIVERY"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GRDOCSERIES"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GRDOCSERIES"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRDOCSERIES"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "SAFUSER"
			.FType = SAFDataType.SAFLink
			.LinkObject = "SAFUSER"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDSAFUSER"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GRCOMPCONTPERSON"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GRCOMPCONTPERSON"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRCOMPCONTPERSON"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GRPRICELIST"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GRPRICELIST"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRPRICELIST"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GRCURRENCY"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GRCURRENCY"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRCURRENCY"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "EREMPLOYEE"
			.FType = SAFDataType.SAFLink
			.LinkObject = "EREMPLOYEE"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDEREMPLOYEE"
			End With
		End With
		oFields.Add(oField)

		' WORKER, OWNER and PARTNER reuse EREMPLOYEE and GRCOMPANY as targets and differ only in
		' the local key they follow.
		oField = oFields.newField()
		With oField
			.Name = "WORKER"
			.FType = SAFDataType.SAFLink
			.LinkObject = "EREMPLOYEE"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWORKER"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GRCOMPANY"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GRCOMPANY"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRCOMPANY"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "OWNER"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GRCOMPANY"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDOWNER"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "PARTNER"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GRCOMPANY"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDPARTNER"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GRTAX"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GRTAX"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRTAX"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "DRSTORE"
			.FType = SAFDataType.SAFLink
			.LinkObject = "DRSTORE"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDDRSTORE"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "BRACCOUNT"
			.FType = SAFDataType.SAFLink
			.LinkObject = "BRACCOUNT"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDBRACCOUNT"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GRARTICLE"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GRARTICLE"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRARTICLE"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GRPROJECT"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GRPROJECT"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRPROJECT"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GRDEPARTMENT"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GRDEPARTMENT"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRDEPARTMENT"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GDOCUMENT"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GDOCUMENT"
			.LinkAttributes = 8192
			.LinkQuery = "IDGDCONTRACT=<?>"
			With .LinkProperty
				.Name = "IDGDCONTRACT"
				.Value = "ID"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GROBJECTCAT"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GROBJECTCAT"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGROBJECTCAT"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "GDCONTRACTDEVICE"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GDCONTRACTDEVICE"
			.LinkAttributes = 8195
			.LinkQuery = "IDGDCONTRACT=<?>"
			With .LinkProperty
				.Name = "IDGDCONTRACT"
				.Value = "ID"
			End With
		End With
		oFields.Add(oField)

		oField = oFields.newField()
		With oField
			.Name = "SAFFILE"
			.FType = SAFDataType.SAFLink
			.LinkObject = "SAFFILE"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDSAFFILE"
			End With
		End With
		oFields.Add(oField)

		' Base query for the inner object: all columns of GDCONTRACT.
		mData.Query = "SELECT * FROM GDCONTRACT"

	End Sub

	''' <summary>
	''' The type name that AfterUpdate uses to reload a record of the same kind.
	''' </summary>
	Private ReadOnly Property ISAFObject_SAFType As String Implements ISAFObject.SAFType
		Get
			Return "GDContract"
		End Get
	End Property

	''' <summary>
	''' The members from here to SAFConnect pass straight through to mData unless a comment says
	''' otherwise.
	''' </summary>
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		ISAFObject_Init = mData.Init()
	End Function

	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		ISAFObject_AddNew = mData.AddNew()
		OnAddNew()
	End Function

	Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		ISAFObject_CancelUpdate = mData.CancelUpdate()
	End Function

	Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
		ISAFObject_Delete = mData.Delete()
	End Function

	Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		ISAFObject_Move = mData.Move(off, start)
	End Function

	Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
		ISAFObject_FirstRec = mData.FirstRec()
	End Function

	Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
		ISAFObject_LastRec = mData.LastRec()
	End Function

	Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
		ISAFObject_PrevRec = mData.PrevRec()
	End Function

	Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
		ISAFObject_NextRec = mData.NextRec()
	End Function

	Private ReadOnly Property ISAFObject_Count As Integer Implements ISAFObject.Count
		Get
			ISAFObject_Count = mData.Count
		End Get
	End Property

	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDirectionAll) As Boolean Implements ISAFObject.Find
		ISAFObject_Find = mData.Find(vFind, direction)
	End Function

	Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
	End Function

	Private ReadOnly Property ISAFObject_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			ISAFObject_LinkProperty = mData.LinkProperty
		End Get
	End Property

	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
		Get
			ISAFObject_Fields = mData.Fields
		End Get
	End Property

	''' <summary>
	''' Object values other than strings are stored by reference through the Field setter, and
	''' everything else by value through let_Field. A dotted name such as "PARTNER.NAME" sets
	''' ForceQuery, takes the sub-object from the part before the first dot and assigns the rest of
	''' the name on it.
	''' </summary>
	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			ISAFObject_Field = mData.Field(pIndex)
		End Get
		Set(ByVal value As Object)
			If IsReference(value) AndAlso Not TypeOf value Is String Then
				mData.Field(pIndex) = value
			ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
				mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeForceQuery, True)
				Dim i As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
				Dim oSubObject As ISAFObject = mData.Field(Left(pIndex, i - 1))
				oSubObject.Field(Mid(pIndex, i + 1)) = value
			Else
				mData.let_Field(pIndex, value)
			End If
		End Set
	End Property

	Private Property ISAFObject_Order As String Implements ISAFObject.Order
		Get
			ISAFObject_Order = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property

	Private Property ISAFObject_Filter As String Implements ISAFObject.Filter
		Get
			ISAFObject_Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property

	Private Property ISAFObject_Query As String Implements ISAFObject.Query
		Get
			ISAFObject_Query = mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property

	Private ReadOnly Property ISAFObject_BOF As Boolean Implements ISAFObject.BOF
		Get
			ISAFObject_BOF = mData.BOF
		End Get
	End Property

	Private ReadOnly Property ISAFObject_EOF As Boolean Implements ISAFObject.EOF
		Get
			ISAFObject_EOF = mData.EOF
		End Get
	End Property

	''' <summary>
	''' A failed check copies mData's error text into mErrorDescription and returns False. A valid
	''' state returns True whether or not the recordset is at EOF.
	''' </summary>
	Private ReadOnly Property ISAFObject_IsValid As Boolean Implements ISAFObject.IsValid
		Get
			Dim vIsValid As Boolean = mData.IsValid

			If Not vIsValid Then
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
				Return False
			End If

			If mData.EOF Then
				Return True
			Else
				Return vIsValid
			End If
		End Get
	End Property

	Private Property ISAFObject_Bookmark As Object Implements ISAFObject.Bookmark
		Get
			ISAFObject_Bookmark = mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property

	''' <summary>
	''' The getter answers a fixed set of attributes itself and passes the rest to mData. The setter
	''' forwards all of them, using the same reference-versus-value rule as Field.
	''' </summary>
	Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Select Case index
				' Index definitions. These must match the SAFPrimaryKeyIndex and SAFNormalIndex
				' fields set in InitFields.
				Case ISAFObjectAttributeEnum.SAFObjectAttributeDefaultParams
					Dim oParams As ISAFParams = mSAFConnect.Parent.newISAFParams()
					ParamsValue(oParams, "Clustered") = "ID"
					ParamsValue(oParams, "Primary") = "ID"
					ParamsValue(oParams, "I_GDContract_IDGRDOCSERIES", "Field_1") = "IDGRDOCSERIES"
					ParamsValue(oParams, "I_GDContract_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
					ParamsValue(oParams, "I_GDContract_IDOWNER", "Field_1") = "IDOWNER"
					ParamsValue(oParams, "I_GDContract_IDPARTNER", "Field_1") = "IDPARTNER"
					ParamsValue(oParams, "I_GDContract_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
					ParamsValue(oParams, "I_GDContract_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
					ParamsValue(oParams, "I_GDContract_IDGRPROJECT", "Field_1") = "IDGRPROJECT"
					ParamsValue(oParams, "I_GDContract_IDGRDEPARTMENT", "Field_1") = "IDGRDEPARTMENT"
					ParamsValue(oParams, "I_GDContract_IDGROBJECTCAT", "Field_1") = "IDGROBJECTCAT"
					Return oParams
				' Seven related objects, each given as a name, a linking column and a flag.
				Case ISAFObjectAttributeEnum.SAFObjectAttributeRelatedObjects
					Dim aRelTables(,) As Object
					ReDim aRelTables(6, 2)
					aRelTables(0, 0) = "SAFBTransaction"
					aRelTables(0, 1) = "IDGDCONTRACT"
					aRelTables(0, 2) = False
					aRelTables(1, 0) = "GDContractRow"
					aRelTables(1, 1) = "IDGDCONTRACT"
					aRelTables(1, 2) = False
					aRelTables(2, 0) = "GDContractPeriod"
					aRelTables(2, 1) = "IDGDCONTRACT"
					aRelTables(2, 2) = False
					aRelTables(3, 0) = "GDocument"
					aRelTables(3, 1) = "IDGDCONTRACT"
					aRelTables(3, 2) = True
					aRelTables(4, 0) = "GDContractDevice"
					aRelTables(4, 1) = "IDGDCONTRACT"
					aRelTables(4, 2) = False
					aRelTables(5, 0) = "GDContractRecord"
					aRelTables(5, 1) = "IDGDCONTRACT"
					aRelTables(5, 2) = True
					aRelTables(6, 0) = "GPCReportRow"
					aRelTables(6, 1) = "IDGDCONTRACT"
					aRelTables(6, 2) = False
					Return aRelTables
				' Returns this wrapper's captured error text, not mData's.
				Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
					Return mErrorDescription
				' Deletion and new records are reported as not allowed for this object.
				Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowDelete
					Return False
				Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowAddNew
					Return False
				Case ISAFObjectAttributeEnum.SAFObjectAttributeAudits
					Return 7
				' Any attribute not listed is answered by mData.
				Case Else
					Return mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Attributes(index) = Value
			Else
				mData.let_Attributes(index, Value)
			End If
		End Set
	End Property

	Private Property ISAFObject_Tag As Object Implements ISAFObject.Tag
		Get
			Return mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property

	Private Property ISAFObject_SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			ISAFObject_SAFConnect = mSAFConnect
		End Get
		Set(ByVal connect As ISAFConnect)
			' The first assignment creates mData from the connection, makes this instance its
			' parent and builds the field layout. A later assignment replaces only mSAFConnect and
			' leaves mData and its fields as they were.
			mSAFConnect = connect
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl()
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property

	Private Property ISAFObject_Parent As ISAFObject Implements ISAFObject.Parent
		Get
			ISAFObject_Parent = mParent
		End Get
		Set(ByVal Value As ISAFObject)
			mParent = Value
		End Set
	End Property

#End Region

End Class
