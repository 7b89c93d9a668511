Option Compare Text
Option Explicit On
Imports Mellaria.SAF.ServFunctions
Imports WinWrap.Basic

<System.Runtime.InteropServices.ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject)), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ProgId("GPCReport_NET.GPCReport")> Public Class GPCReport
	Implements SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Connection handed in through the SAFConnect property. Its setter also creates mData, so it
	''' must be assigned before any other member runs, because nearly every member dereferences
	''' mSAFConnect or mData.
	''' </summary>
	Private mSAFConnect As SAFTypeLibNET.ISAFConnect
	''' <summary>
	''' Inner framework object returned by GetISAFObjectImpl. This class wraps it: most ISAFObject
	''' members pass straight through to it, and InitFields gives it its field list and query.
	''' </summary>
	Private mData As SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Only stored and returned by the Parent property. Nothing else in this class reads it.
	''' </summary>
	Private mParent As SAFTypeLibNET.ISAFObject

	'Date start..2005.04.15
	Private mErrorDescription As String = ""
	''' <summary>
	''' Passed as the Secret of every BasicNoUIObj that ComputeFormula creates, before Initialize is
	''' called.
	''' </summary>
	Friend Const SAXKey As String = "{00000000-0000-0000-0000-000000000000}"

	''' <summary>
	''' BeginPeriod is checked before EndPeriod, and only the first missing value is reported. A
	''' value counts as missing when it is DBNull or equals the zero OLE date 12/30/1899, which is
	''' how this code stores an empty date. On failure the translated text is left in
	''' mErrorDescription for the ErrorDescription attribute and for Update.
	''' </summary>
	Private ReadOnly Property SAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
		Get
			' OrElse short-circuits, so CDate is never applied to DBNull.
			If IsDBNull(mData.Field("BeginPeriod")) OrElse CDate(mData.Field("BeginPeriod")) = #12/30/1899# Then
				' The message is two translated keys joined together: the field label, then the
				' generic "must have a value" text.
				mErrorDescription = mSAFConnect.Parent.Translate("BeginPeriod", SAFTypeLibNET.SAFLanguageEnum.saflngENG, SAFTypeLibNET.SAFLanguageEnum.saflngBUL) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFTypeLibNET.SAFLanguageEnum.saflngENG, SAFTypeLibNET.SAFLanguageEnum.saflngBUL)
				Return False
			ElseIf IsDBNull(mData.Field("EndPeriod")) OrElse CDate(mData.Field("EndPeriod")) = #12/30/1899# Then
				mErrorDescription = mSAFConnect.Parent.Translate("EndPeriod", SAFTypeLibNET.SAFLanguageEnum.saflngENG, SAFTypeLibNET.SAFLanguageEnum.saflngBUL) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFTypeLibNET.SAFLanguageEnum.saflngENG, SAFTypeLibNET.SAFLanguageEnum.saflngBUL)
				Return False
			Else
				Return True
			End If
		End Get
	End Property

	''' <summary>
	''' Builds GPCReportRow rows for the GPCReport header named by the ID parameter. It deletes the
	''' old rows, then turns the header's criteria into SQL filters. It may first run a nested pass
	''' into a temporary header to learn quantities already allocated, and then, for each matching
	''' contract row, derives a quantity Q3 and an amount A and inserts them. Results go back
	''' through pParams (ReturnID, ErrDescription) or through the optional callback, not through the
	''' return value.
	''' </summary>
	Public Function MakeReport(ByRef pParams As SAFParamsTypeLib.ISAFParams)
		' CFilter restricts contracts under alias D. PFilter keeps rows whose dates overlap the
		' period, under aliases R and D. Filter keeps contracts overlapping the period. F2
		' collects the dimension criteria on R. RowFilter holds extra select columns (QSUM, QSUM2)
		' appended to the row query.
		Dim CFilter, PFilter, Filter, F2, RowFilter, StrSQL, MsgErr As String
		Dim NewID, BaseCur, RefCur, CurrencyID, RowCurrencyID, IDUser As Integer
		Dim BegDat, EndDat, Dat, DealDat, EuroDate As Date
		' Q is the object-category quantity, Q1 the device reading quantity, Q2 the quantity
		' already allocated, QSUM the sum of contract-row quantities on the same category row, and
		' Q3 the final row quantity. A is the row amount, A1 the unit price written out, and P_A
		' the net price-list price.
		Dim QSUM, Q, Q1, Q2, Q3, A, A1, P_A, SrcRate, RefRate As Double
		Dim A2 As Decimal
		Dim ECur, Ok As Boolean
		Dim CallBack As SAFTypeLibNET.ISAFCallback = Nothing
		Dim Server As SAFTypeLibNET.ISAFServer
		Dim RS, RSTmp, RSA, RSNew, RSContract As SAFTypeLibNET.ISAFObject
		Dim NewParams As SAFParamsTypeLib.ISAFParams

		' Any runtime error jumps to ErrHandler and then to the cleanup at ToFree. Because Ok is
		' still False there, the user gets the generic report-error message unless MsgErr was
		' already set.
		On Error GoTo ErrHandler
		' With no ID parameter the whole body is skipped. Control falls through to ErrHandler with
		' Ok False, so only the generic error is reported.
		Select Case ParamsCount(pParams, "ID")
			Case Is >= 1
				Server = mSAFConnect.Parent
				IDUser = mSAFConnect.UserID
				' The callback is optional. Every progress notice and message box below is guarded
				' by a Nothing check on it.
				If pParams.Exists("CallBack") Then
					CallBack = ParamsValue(pParams, "CallBack")
				End If
				' The header is opened read-only. It supplies the period and all filter criteria,
				' and its ID becomes IDGPCReport of every inserted row.
				RS = mSAFConnect.Parent.InitObject("SELECT * FROM GPCReport WHERE ID=" & CStr(ParamsValue(pParams, "ID", "1")), "", "", "", SAFTypeLibNET.SAFRecordSetType.sofReadOnly)
				' A missing header takes the error path without a specific message.
				If RS.EOF Then
					GoTo ErrHandler
				End If
				'Information removal..2011.03.28
				mSAFConnect.ExecuteSQL("DELETE FROM GPCReportRow WHERE IDGPCReport=" & CStr(RS.Field("ID")), SAFTypeLibNET.SQLExecuteEnum.sofSQLExecuteNoRecords)
				' F2 starts empty, so when no dimension criterion is filled in, no extra
				' restriction is added to the row query.
				F2 = ""
				With RS
					BegDat = CDate(.Field("BeginPeriod"))
					EndDat = CDate(.Field("EndPeriod"))
					' Dates on or before the zero OLE date, such as unset periods, abort the run.
					' A DBNull period would already have raised an error in CDate above.
					If BegDat < #12/31/1899# Or EndDat < #12/31/1899# Then
						GoTo ErrHandler
					Else
						' A row's own BeginDate wins when it is set. When it is zero, the
						' contract's BeginDate must fall on or before the period end instead. On
						' the end side, a zero row EndDate always passes, and a set one must reach
						' the period start. Example: the period is one month, the row begin is
						' zero and the contract begins mid-month, so the row is included.
						PFilter = " and ((R.BeginDate>cast('1899-12-30T00:00:00' as datetime) and R.BeginDate<=" & SQLDate(EndDat, False, False) & ") or (R.BeginDate=cast('1899-12-30T00:00:00' as datetime) and D.BeginDate<=" & SQLDate(EndDat, False, False) & "))" & vbCrLf _
							& vbTab & vbTab & "and (R.EndDate>=" & SQLDate(BegDat, False, False) & " or (R.EndDate=cast('1899-12-30T00:00:00' as datetime) and (D.EndDate>=" & SQLDate(BegDat, False, False) & " or R.EndDate=cast('1899-12-30T00:00:00' as datetime))))"
						' A contract overlaps the period when it begins by EndDat and ends on or
						' after BegDat, with a zero EndDate meaning open-ended. The same text,
						' with "D." removed, is later applied to GRObjectCatRow and
						' GRContractFormula, so those tables are date-filtered the same way.
						Filter = " and D.BeginDate<=" & SQLDate(EndDat, False, False) & " and (D.EndDate>=" & SQLDate(BegDat, False, False) & " or D.EndDate=cast('1899-12-30T00:00:00' as datetime))"
					End If
					'Date stop..2005.04.15

					If CStr(.Field("GDContractIDs")) = "" Then
						' "1=1" keeps the WHERE clause valid when no contract list is given, since
						' other conditions are appended after it.
						CFilter = "1=1"
					Else
						' IDList re-renders every list entry as a parsed whole number. A
						' non-numeric entry raises an error and aborts the report.
						CFilter = "D.ID IN(" & IDList(.Field("GDContractIDs")) & ")"
					End If
					' Zero means no object-category restriction.
					If CInt(.Field("IDGRObjectCat")) <> 0 Then
						CFilter = CFilter & " AND D.IDGRObjectCat=" & CStr(.Field("IDGRObjectCat"))
					End If

					' Each dimension (article, company, project, department) can be limited three
					' ways: by an ID list, by category IDs through its …CatRel table, or by a
					' category name matched against the Category column. Every filled criterion
					' adds one AND clause.
					If Trim(.Field("GRArticleIDs")) <> "" Then
						F2 = F2 & " AND R.IDGRArticle IN (" & IDList(.Field("GRArticleIDs")) & ")"
					End If
					If Trim(.Field("GRArticleCatIDs")) <> "" Then
						F2 = F2 & " AND EXISTS (SELECT * FROM GRArticleCatRel X WHERE X.IDGRArticle=R.IDGRArticle AND X.IDGRArticleCat IN (" & IDList(.Field("GRArticleCatIDs")) & "))"
					End If
					If Trim(.Field("GRArticleCtgr")) <> "" Then
						' The free-text category name is trimmed and its single quotes are doubled
						' so it fits inside the N'…' literal.
						F2 = F2 & " AND EXISTS (SELECT * FROM GRArticleCatRel X INNER JOIN GRArticleCat Y ON Y.ID=X.IDGRArticleCat WHERE X.IDGRArticle=R.IDGRArticle AND Y.Category=N'" & Replace(Trim(.Field("GRArticleCtgr")), "'", "''") & "')"
					End If
					If Trim(.Field("GRCompanyIDs")) <> "" Then
						' The company criteria reach the company through the row's contract
						' (X.ID=R.IDGDContract), because the clauses here test no company column
						' on R.
						F2 = F2 & " AND EXISTS(SELECT * FROM GDContract X WHERE X.ID=R.IDGDContract AND X.IDGRCompany IN (" & IDList(.Field("GRCompanyIDs")) & "))"
					End If
					If Trim(.Field("GRCompanyCatIDs")) <> "" Then
						F2 = F2 & " AND EXISTS (SELECT * FROM GDContract X INNER JOIN GRCompanyCatRel Y ON X.IDGRCompany=Y.IDGRCompany WHERE X.ID=R.IDGDContract AND Y.IDGRCompanyCat IN (" & IDList(.Field("GRCompanyCatIDs")) & "))"
					End If
					If Trim(.Field("GRCompanyCtgr")) <> "" Then
						F2 = F2 & " AND EXISTS (SELECT * FROM (GDContract X INNER JOIN GRCompanyCatRel Y ON X.IDGRCompany=Y.IDGRCompany) INNER JOIN GRCompanyCat Z ON Z.ID=Y.IDGRCompanyCat WHERE X.ID=R.IDGDContract AND Z.Category=N'" & Replace(Trim(.Field("GRCompanyCtgr")), "'", "''") & "')"
					End If
					If Trim(.Field("GRProjectIDs")) <> "" Then
						F2 = F2 & " AND R.IDGRProject IN (" & IDList(.Field("GRProjectIDs")) & ")"
					End If
					If Trim(.Field("GRProjectCatIDs")) <> "" Then
						F2 = F2 & " AND EXISTS (SELECT * FROM GRProjectCatRel X WHERE X.IDGRProject=R.IDGRProject AND X.IDGRProjectCat IN (" & IDList(.Field("GRProjectCatIDs")) & "))"
					End If
					If Trim(.Field("GRProjectCtgr")) <> "" Then
						F2 = F2 & " AND EXISTS (SELECT * FROM GRProjectCatRel X INNER JOIN GRProjectCat Y ON Y.ID=X.IDGRProjectCat WHERE X.IDGRProject=R.IDGRProject AND Y.Category=N'" & Replace(Trim(.Field("GRProjectCtgr")), "'", "''") & "')"
					End If
					If Trim(.Field("GRDepartmentIDs")) <> "" Then
						F2 = F2 & " AND R.IDGRDepartment IN (" & IDList(.Field("GRDepartmentIDs")) & ")"
					End If
					If Trim(.Field("GRDepartmentCatIDs")) <> "" Then
						F2 = F2 & " AND EXISTS (SELECT * FROM GRDepartmentCatRel X WHERE X.IDGRDepartment=R.IDGRDepartment AND X.IDGRDepartmentCat IN (" & IDList(.Field("GRDepartmentCatIDs")) & "))"
					End If
					If Trim(.Field("GRDepartmentCtgr")) <> "" Then
						F2 = F2 & " AND EXISTS (SELECT * FROM GRDepartmentCatRel X INNER JOIN GRDepartmentCat Y ON Y.ID=X.IDGRDepartmentCat WHERE X.IDGRDepartment=R.IDGRDepartment AND Y.Category=N'" & Replace(Trim(.Field("GRDepartmentCtgr")), "'", "''") & "')"
					End If
				End With

				' Starts a progress step and ends it at once. The real step count is announced
				' again once the contracts are known.
				If Not CallBack Is Nothing Then
					CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.sofNotifyProgressStart, "", 20)
					CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.sofNotifyProgressEnd, "", Nothing)
				End If

				' Only the top-level call arrives with an empty ContractFilter. The nested call
				' made below always sets one, so it skips this block and cannot nest again.
				If CStr(ParamsValue(pParams, "ContractFilter")) = "" Then
					' Counts in-period formula rows whose object-category row is shared by a row
					' of a different article in a contract passing CFilter and the period. The
					' Replace calls move CFilter and PFilter from aliases D/R onto the subquery's
					' X/Y.
					RSTmp = Server.InitObject("SELECT COUNT(*) AS C" & vbCrLf _
						& "FROM GDContractRow R" & vbCrLf _
						& "   inner join GDContract D with (nolock) on D.ID=R.IDGDContract" & vbCrLf _
						& "WHERE (R.IDQuantityFormula IS NOT NULL OR R.IDAmountFormula IS NOT NULL)" & PFilter & vbCrLf _
						& vbTab & "AND EXISTS (SELECT * FROM GDContract X INNER JOIN GDContractRow Y ON X.ID=Y.IDGDContract" & vbCrLf _
						& vbTab & vbTab & vbTab & "WHERE R.IDGRObjectCatRow=Y.IDGRObjectCatRow AND R.IDGRArticle<>Y.IDGRArticle" & vbCrLf _
						& vbTab & vbTab & vbTab & vbTab & "AND " & Replace(CFilter, "D.", "X.") & Replace(Replace(PFilter, "R.", "Y."), "D.", "X.") & ")", "", "", "", SAFTypeLibNET.SAFRecordSetType.sofReadOnly)

					' When such shared rows exist, a nested pass is run first. It computes the
					' quantity-formula rows into a temporary header, and its sums feed QSUM2
					' below.
					If CInt(RSTmp.Field("C")) > 0 Then
						' The "0=1" filter opens an empty editable set used only to add one new
						' header.
						RSNew = Server.InitObject("GPCReport", "", "0=1", "", SAFTypeLibNET.SAFRecordSetType.sofEditable)
						With RSNew
							.AddNew()
							.Field("BeginPeriod") = RS.Field("BeginPeriod")
							.Field("EndPeriod") = RS.Field("EndPeriod")
							.Update()
							' The ID can be read only after Update has stored the new header. A
							' nonzero NewID also tells the cleanup at ToFree to delete this
							' temporary header.
							NewID = CInt(.Field("ID"))
							NewParams = Server.newISAFParams
							ParamsValue(NewParams, "ID", "1") = NewID
							' Limits the nested pass to contracts that have an in-period
							' quantity-formula row sharing its category row with a different
							' article.
							ParamsValue(NewParams, "ContractFilter") = _
							vbTab & "AND EXISTS (SELECT * FROM GDContractRow R2 inner join GDContract D2 with (nolock) on D2.ID=R2.IDGDContract WHERE R2.IDQuantityFormula IS NOT NULL" & Replace(Replace(PFilter, "R.", "R2."), "D.", "D2.") & vbCrLf & vbTab & "AND EXISTS (SELECT * FROM GDContract X INNER JOIN GDContractRow Y ON X.ID=Y.IDGDContract" & vbCrLf & vbTab & vbTab & vbTab & "WHERE R2.IDGRObjectCatRow=Y.IDGRObjectCatRow AND R2.IDGRArticle<>Y.IDGRArticle AND " & Replace(CFilter, "D.", "X.") & Replace(Replace(PFilter, "R.", "Y."), "D.", "X.") & "))"
							' Within those contracts, the nested pass handles only
							' quantity-formula rows whose stored Quantity is zero and that share a
							' category row with a different article.
							ParamsValue(NewParams, "ContractRowFilter") = vbTab & "AND R.IDQuantityFormula IS NOT NULL AND R.Quantity=0" & vbCrLf & vbTab & "AND EXISTS (SELECT * FROM GDContract X INNER JOIN GDContractRow Y ON X.ID=Y.IDGDContract" & vbCrLf & vbTab & vbTab & vbTab & "WHERE R.IDGRObjectCatRow=Y.IDGRObjectCatRow AND R.IDGRArticle<>Y.IDGRArticle AND " & Replace(CFilter, "D.", "X.") & Replace(Replace(PFilter, "R.", "Y."), "D.", "X.") & ")"
							' Runs MakeReport on the new header object with NewParams. The rows it
							' writes under NewID are summed per category row by the QSUM2 column
							' built next.
							.Execute("MakeReport", NewParams, 0)
							'Change..2013.01.18
							RowFilter = vbTab & ", (SELECT SUM(Y.Quantity) FROM GDContract X INNER JOIN GDContractRow Y ON X.ID=Y.IDGDContract WHERE CR.ID=Y.IDGRObjectCatRow " & Replace(Replace(PFilter, "R.", "Y."), "D.", "X.") & ") AS QSUM" & vbCrLf & vbTab & ", (SELECT SUM(X.Quantity) FROM GPCReportRow X  WHERE X.IDGPCReport=" & NewID & " AND CR.ID=X.IDGRObjectCatRow) AS QSUM2"
						End With
						' Released right away. The temporary header row itself is removed later at
						' ToFree through NewID.
						RSNew = Nothing
						NewParams = Nothing
					Else
						' No shared formula rows were found, so nothing has been pre-allocated and
						' QSUM2 is the constant 0. QSUM is the sum of Quantity over all in-period
						' contract rows on the same category row (CR).
						RowFilter = vbTab & ", (SELECT SUM(Y.Quantity) FROM GDContract X INNER JOIN GDContractRow Y ON X.ID=Y.IDGDContract WHERE CR.ID=Y.IDGRObjectCatRow " & Replace(Replace(PFilter, "R.", "Y."), "D.", "X.") & ") AS QSUM, 0 AS QSUM2"
					End If
					RSTmp = Nothing
				Else
					' This is the nested pass itself, so QSUM2 is again 0 and its own rows are
					' computed without pre-allocation.
					RowFilter = vbTab & ", (SELECT SUM(Y.Quantity) FROM GDContract X INNER JOIN GDContractRow Y ON X.ID=Y.IDGDContract WHERE CR.ID=Y.IDGRObjectCatRow " & Replace(Replace(PFilter, "R.", "Y."), "D.", "X.") & ") AS QSUM, 0 AS QSUM2"
				End If

				' One row per contract passing CFilter, the period Filter and any ContractFilter.
				' The price list falls back to the company's when the contract has none. The
				' payment-term columns come from the term's row with the lowest ID, and
				' IDEREmployee is looked up for the current user.
				RSContract = Server.InitObject("SELECT D.ID, D.IDGRCurrency, D.ContractNo, D.DocDate, D.IDGRDocSeries, D.IDPartner, D.IDGRCompany" & vbCrLf _
					& vbTab & ", C1.Name AS PartnerName, C1.LocationAddr AS PartnerAddr, C2.Name AS CompanyName, C2.LocationAddr AS CompanyAddr" & vbCrLf _
					& vbTab & ", C1.IDDebtAccount, D.IDGRTermPayment, D.IDGRTermDelivery" & vbCrLf _
					& vbTab & ", isnull(D.IDGRPriceList,C2.IDGRPriceList) AS IDGRPriceList, PR.PromptTime, PR.PenaltyPercent" & vbCrLf _
					& vbTab & ", (SELECT IDEREmployee FROM SAFUser WHERE ID=" & CStr(IDUser) & ") AS IDEREmployee" & vbCrLf _
					& vbTab & ", D.IDBRAccount, D.IDWorker, D.IDGRProject, D.IDGRDepartment, D.IDDRStore, D.IDGRTax" & vbCrLf _
					& vbTab & ", D.IDGARegister1, D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5, D.IDGBRegister1, D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5" & vbCrLf _
					& "FROM GDContract D INNER JOIN GRCompany C1 ON C1.ID=D.IDPartner" & vbCrLf _
					& vbTab & "INNER JOIN GRCompany C2 ON C2.ID=D.IDGRCompany" & vbCrLf _
					& vbTab & "LEFT JOIN (SELECT IDGRTermPayment, MIN(ID) AS PRowID FROM GRTermPaymentRow GROUP BY IDGRTermPayment) P ON D.IDGRTermPayment=P.IDGRTermPayment" & vbCrLf _
					& vbTab & "LEFT JOIN GRTermPaymentRow PR ON P.PRowID=PR.ID" & vbCrLf _
					& "WHERE " & CFilter & Filter & CStr(ParamsValue(pParams, "ContractFilter")), "", "", "", SAFTypeLibNET.SAFRecordSetType.sofReadOnly)

				' No contract matched. Ok is set so that only the specific Err_NoContract text is
				' shown, yet cleanup still runs, including deletion of any temporary header.
				If RSContract.EOF Then
					MsgErr = Server.Translate("Err_NoContract", SAFTypeLibNET.SAFLanguageEnum.saflngENG, SAFTypeLibNET.SAFLanguageEnum.saflngBUL)
					Ok = True
					GoTo ErrHandler
				End If

				'Change..2011.01.10
				ECur = mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0, False)
				'Information addition..2010.03.31
				'Change..2012.05.07: Променя се евро датата
				EuroDate = Date.FromOADate(CDbl(mSAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 0, False)))
				BaseCur = mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False)
				RefCur = mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False)
				' DocDate chooses the default currency and DealDate is the date of the exchange
				' rates. Either one falls back to today when it is on or before the zero date.
				Dat = ParamsValue(pParams, "DocDate")
				If Dat < #12/31/1899# Then Dat = Today
				DealDat = ParamsValue(pParams, "DealDate")
				If DealDat < #12/31/1899# Then DealDat = Today

				If Not CallBack Is Nothing Then
					' Announces contracts + 2 steps. Each contract ends one step after its rows
					' are written.
					CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.sofNotifyProgressStart, "", RSContract.Count + 2)
					CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.sofNotifyProgressEnd, "", Nothing)
				End If
				Do While Not RSContract.EOF
					' Per-contract accumulators. Q and Q1 are reset again for every row.
					Q = 0
					Q1 = 0
					QSUM = 0
					Q2 = 0
					' A contract without a currency gets a default currency chosen below.
					CurrencyID = CInt(RSContract.Field("IDGRCurrency"))

					'Date start..2005.04.15
					'Change..2010.03.31: Взема се валутения параметър за съответната дата
					If CurrencyID = 0 Then
						' A euro date with a year after 2000 counts as configured. BaseCur is used
						' when DocDate is before it and the currency has not changed, when DocDate
						' is on or after it and the currency has changed, or when there is no
						' RefCur. Otherwise RefCur is used. Example: DocDate before the euro date
						' with CurrencyChanged False gives BaseCur.
						If Year(EuroDate) > 2000 Then
							If (Dat < EuroDate And Not ECur) Or (Dat >= EuroDate And ECur) Or RefCur = 0 Then CurrencyID = BaseCur Else CurrencyID = RefCur
						Else
							CurrencyID = BaseCur
						End If
					End If
					'Date stop..2005.04.15

					StrSQL = "select R.ID, A.Code, R.IDGDContractDevice, R.IDGRObjectCatRow, R.Quantity, R.Amount, R.Type, P.Amount AS P_Amount, P.IDGRCurrency, P.IsBruto, T.TaxPercent" & vbCrLf _
					   & "   , (select sum(X.Quantity*case when Z.Ratio=0 then 1 else Z.Ratio end)" & vbCrLf _
					   & "       from GDContractRecord X with (nolock)" & vbCrLf _
					   & "           inner join GDContractRow Y with (nolock) on X.IDGDContractDevice=Y.IDGDContractDevice" & vbCrLf _
					   & vbTab & vbTab & vbTab & "inner join GDContract XD with (nolock) on XD.ID=Y.IDGDContract" & vbCrLf _
					   & "           inner join GDContractDevice Z with (nolock) on Z.ID=X.IDGDContractDevice" & vbCrLf _
					   & "       where R.IDGRObjectCatRow=Y.IDGRObjectCatRow and X.RecordDate between " & SQLDate(BegDat, False, True) & " and " & SQLDate(EndDat, False, True) & Replace(Replace(PFilter, "R.", "Y."), "D.", "XD.") & ") as DQSUM" & vbCrLf _
					   & "   , (select sum(X.Quantity*case when Z.Ratio=0 then 1 else Z.Ratio end)" & vbCrLf _
					   & "       from GDContractRecord X with (nolock)" & vbCrLf _
					   & "           inner join GDContractDevice Z with (nolock) on Z.ID=X.IDGDContractDevice" & vbCrLf _
					   & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "and Z.BeginDate<=" & SQLDate(EndDat, False, True) & " and (Z.EndDate>=" & SQLDate(BegDat, False, True) & " or Z.EndDate='1899-12-30T00:00:00')" & vbCrLf _
					   & "           inner join GDContractRow Y with (nolock) on Z.IDGRDeviceType=Y.IDGRDeviceType and Z.IDGDContract=Y.IDGDContract" & vbCrLf _
					   & vbTab & vbTab & vbTab & "inner join GDContract XD with (nolock) on XD.ID=Y.IDGDContract" & vbCrLf _
					   & "       where R.IDGRObjectCatRow=Y.IDGRObjectCatRow and DD2.ID=Z.ID and X.RecordDate between " & SQLDate(BegDat, False, True) & " and " & SQLDate(EndDat, False, True) & Replace(Replace(PFilter, "R.", "Y."), "D.", "XD.") & ") as DQ2SUM" & vbCrLf _
					   & "   , CR.ID AS CR_ID, CR.DeviceNo as CR_Device, CR.BeginDate as CR_Begin, CR.EndDate as CR_End, CR.Quantity as CR_Q, CR.Amount as CR_A" & vbCrLf _
					   & "   , CRR.MnID as CRR_ID, CRR.Q*case when CR.Ratio=0 then 1 else CR.Ratio end as CRR_Q, CRR.A as CRR_A, CRR.MnNum, CRR.MxNum" & vbCrLf _
					   & "   , isnull(DD.DeviceNo,DD2.DeviceNo) as D_Device, isnull(DD.BeginDate,DD2.BeginDate) as DD_Begin, isnull(DD.EndDate,DD2.EndDate) as DD_End" & vbCrLf _
					   & "   , DR.Q*case when isnull(DD.Ratio,DD2.Ratio)=0 then 1 else isnull(DD.Ratio,DD2.Ratio) end as DR_Q, DR.A as DR_A" & vbCrLf _
					   & "   , F1.Formula as QFormula, F2.Formula as AFormula, F3.Formula as CQFormula, F4.Formula as CAFormula" & RowFilter & vbCrLf

					' Per-row query. DQSUM sums device readings on the same category row through
					' the row's own device, and DQ2SUM does the same through a device matched by
					' type. In both, a device Ratio of 0 counts as 1. CR/CRR give the category row
					' and its in-period records, DD/DD2 the device (explicit, else by type), DR
					' its in-period readings, P the lowest active list price and F1–F4 the formula
					' texts.
					StrSQL = StrSQL & "from GDContractRow R with (nolock)" & vbCrLf _
						  & "   inner join GDContract D with (nolock) on D.ID=R.IDGDContract" & vbCrLf _
						  & "   inner join GRArticle A with (nolock) on A.ID=R.IDGRArticle" & vbCrLf _
						  & "   left join (select * from GRObjectCatRow with (nolock) where 1=1" & Replace(Filter, "D.", "") & ") CR on CR.ID=R.IDGRObjectCatRow" & vbCrLf _
						  & "   left join (select min(ID) as MnID, sum(Quantity) as Q, sum(Amount) as A, min(BeginNum) as MnNum, max(BeginNum) as MxNum, IDGRObjectCatRow" & vbCrLf _
						  & "           from GRObjectCatRecord with (nolock)" & vbCrLf _
						  & "           where RecordDate between " & SQLDate(BegDat, False, True) & " and " & SQLDate(EndDat, False, True) & vbCrLf _
						  & "           group by IDGRObjectCatRow) CRR on CR.ID=CRR.IDGRObjectCatRow" & vbCrLf _
						  & "   left join GDContractDevice DD with (nolock) on DD.ID=R.IDGDContractDevice" & vbCrLf _
						  & "   left join GDContractDevice DD2 with (nolock) on DD2.IDGRDeviceType=R.IDGRDeviceType and DD2.IDGDContract=R.IDGDContract and DD2.BeginDate<=" & SQLDate(EndDat, False, True) & " and (DD2.EndDate>=" & SQLDate(BegDat, False, True) & " or DD2.EndDate='1899-12-30T00:00:00')" & vbCrLf _
						  & "   left join (select sum(Quantity) as Q, sum(Amount) as A, IDGDContractDevice" & vbCrLf _
						  & "           from GDContractRecord with (nolock)" & vbCrLf _
						  & "           where RecordDate between " & SQLDate(BegDat, False, True) & " and " & SQLDate(EndDat, False, True) & vbCrLf _
						  & "           group by IDGDContractDevice) DR on DR.IDGDContractDevice=isnull(DD.ID,DD2.ID)" & vbCrLf _
						  & "   left join (select A.IDGRCurrency, A.IsBruto, B.IDGRArticle, min(B.Price) as Amount" & vbCrLf _
						  & "           from GRPriceList A with (nolock) inner join GRPriceListRel B with (nolock) on A.ID=B.IDGRPriceList" & vbCrLf _
						  & "           where A.ID=" & CStr(RSContract.Field("IDGRPriceList")) & " and B.BeginDate<=" & SQLDate(EndDat, False, True) & " and (B.EndDate='1899-12-30T00:00:00' or B.EndDate>=" & SQLDate(EndDat, False, True) & ")" & vbCrLf _
						  & "           group by A.IDGRCurrency, A.IsBruto, B.IDGRArticle) P on R.IDGRArticle=P.IDGRArticle" & vbCrLf _
						  & "   left join (select ID, Formula from GRContractFormula with (nolock) where 1=1" & Replace(Filter, "D.", "") & ") F1 on F1.ID=R.IDQuantityFormula" & vbCrLf _
						  & "   left join (select ID, Formula from GRContractFormula with (nolock) where 1=1" & Replace(Filter, "D.", "") & ") F2 on F2.ID=R.IDAmountFormula" & vbCrLf _
						  & "   left join (select ID, Formula from GRContractFormula with (nolock) where 1=1" & Replace(Filter, "D.", "") & ") F3 on F3.ID=CR.IDQuantityFormula" & vbCrLf _
						  & "   left join (select ID, Formula from GRContractFormula with (nolock) where 1=1" & Replace(Filter, "D.", "") & ") F4 on F4.ID=CR.IDAmountFormula" & vbCrLf _
						  & "   left join GRTax T with (nolock) on T.ID=R.IDGRTax" & vbCrLf _
						  & "where R.IDGDContract=" & CStr(RSContract.Field("ID")) & PFilter & F2 & CStr(ParamsValue(pParams, "ContractRowFilter")) & vbCrLf _
						  & "order by CR.Quantity, CRR.Q, F1.Formula, F2.Formula"

					' Opened read-only. The inserts below go through ExecuteSQL, so this record
					' set is not written to.
					RSTmp = Server.InitObject(StrSQL, "", "", "", SAFTypeLibNET.SAFRecordSetType.sofReadOnly)
					With RSTmp
						Do While Not .EOF

							'Change..2011.06.02: Цените са с ДДС

							If CBool(.Field("IsBruto")) And CDec(.Field("TaxPercent")) <> 0 Then
								P_A = CDec(.Field("P_Amount")) / (1 + CDec(.Field("TaxPercent")) / 100)
							Else
								P_A = CDbl(.Field("P_Amount"))
							End If

							' A starts as the row's stored Amount. The branches below that assign
							' only when A is 0 leave a nonzero stored amount in place.
							A = CDbl(.Field("Amount"))
							A1 = 0
							Q1 = 0
							Q = 0
							' The price list's currency, defaulted by the same euro-date rule as
							' the contract currency.
							RowCurrencyID = CInt(.Field("IDGRCurrency"))

							'Date start..2005.04.15
							'Change..2012.05.07: Променя се евро датата
							If RowCurrencyID = 0 Then
								If Year(EuroDate) > 2000 Then
									If (Dat < EuroDate And Not ECur) Or (Dat >= EuroDate And ECur) Or RefCur = 0 Then RowCurrencyID = BaseCur Else RowCurrencyID = RefCur
								Else
									RowCurrencyID = BaseCur
								End If
							End If
							'Date stop..2005.04.15
							If RowCurrencyID <> CurrencyID Then
								If CurrencyID = BaseCur Then
									SrcRate = 1
								Else
									SrcRate = CurRate(mSAFConnect, CurrencyID, DealDat)
									If SrcRate = 0 Then
										MsgErr = Server.Translate("Err_CurRateMissing", SAFTypeLibNET.SAFLanguageEnum.saflngENG, SAFTypeLibNET.SAFLanguageEnum.saflngBUL)
										GoTo ErrHandler
									End If
								End If
								If RowCurrencyID = BaseCur Then
									RefRate = 1
								Else
									RefRate = CurRate(mSAFConnect, RowCurrencyID, DealDat)
									If RefRate = 0 Then
										MsgErr = Server.Translate("Err_CurRateMissing", SAFTypeLibNET.SAFLanguageEnum.saflngENG, SAFTypeLibNET.SAFLanguageEnum.saflngBUL)
										GoTo ErrHandler
									End If
								End If

								P_A = SAFServFunctions.Round(P_A * RefRate / SrcRate, 2)
							End If

							' Applies only when the category row overlaps the period, where an end
							' below 12/31/1899 means open-ended. The record quantity (already
							' multiplied by the ratio) is used, falling back to the row's stored
							' quantity when the records sum to 0.
							If CDate(.Field("CR_Begin")) <= EndDat And (CDate(.Field("CR_End")) >= BegDat Or CDate(.Field("CR_End")) < #12/31/1899#) Then
								Q = CDbl(.Field("CRR_Q"))
								If Q = 0 And CDec(.Field("CR_Q")) <> 0 Then Q = CDbl(.Field("CR_Q"))
							End If
							' The device reading quantity, already scaled by the device ratio, is
							' taken only when the device overlaps the period.
							If CDate(.Field("DD_Begin")) <= EndDat And (CDate(.Field("DD_End")) >= BegDat Or CDate(.Field("DD_End")) < #12/31/1899#) Then
								Q1 = CDbl(.Field("DR_Q"))
							End If

							' A2 is the category row amount. The category formulas may replace Q
							' and A2, and since the amount formula runs second, it sees the new Q.
							A2 = CDec(.Field("CR_A"))
							If CStr(.Field("CQFormula")) <> "" Then Q = ComputeFormula(.Field("CQFormula"), "GRObjectCatRow", Replace(Filter, "D.", ""), , Q, A2)
							If CStr(.Field("CAFormula")) <> "" Then A2 = ComputeFormula(.Field("CAFormula"), "GRObjectCatRow", Replace(Filter, "D.", ""), , Q, A2)

							QSUM = CDbl(.Field("QSUM"))

							' The nested pass's sum wins when it is nonzero. Otherwise DQSUM is
							' used, or DQ2SUM when DQSUM is 0.
							If CDec(.Field("QSUM2")) = 0 Then
								Q2 = If(CDbl(.Field("DQSUM")) = 0, CDbl(.Field("DQ2SUM")), CDbl(.Field("DQSUM")))
							Else
								Q2 = CDbl(.Field("QSUM2"))
							End If

							'Change..2011.09.22: Смяна на количество за ред, по което се правят изчисления
							If Q1 <> 0 Then
								If CStr(.Field("Type")) = "P" And Q <> 0 Then
									Q3 = Q * Q1 / If(Q2 = 0, 1, Q2)
								Else
									Q3 = Q1
								End If
							ElseIf CDec(.Field("CR_Q")) = 0 And CDec(.Field("CRR_Q")) = 0 And CDec(.Field("CRR_A")) = 0 And CInt(.Field("CR_ID")) <> 0 Then
								Q3 = 0
							ElseIf (CDec(.Field("CRR_Q")) = 0 And CDec(.Field("MnNum")) <> 0 And CDec(.Field("MnNum")) = CDec(.Field("MxNum")) Or CInt(.Field("CR_ID")) <> 0 And CInt(.Field("CRR_ID")) = 0) And A2 = 0 And QSUM = 0 Then
								Q3 = 0
							ElseIf Q <> 0 Then
								Q3 = (Q - Q2) * CDec(.Field("Quantity")) / If(QSUM = 0, 1, QSUM)
							ElseIf A = 0 And CDec(.Field("DR_A")) <> 0 Then
								Q3 = CDbl(.Field("Quantity"))
							Else
								Q3 = CDbl(.Field("Quantity"))
							End If

							' A quantity formula overrides Q3. Its K()/S() references sum the rows
							' already written for this report and contract.
							If CStr(.Field("QFormula")) <> "" Then Q3 = ComputeFormula(.Field("QFormula"), "GPCReportRow", Replace(Filter, "D.", ""), "IDGPCReport=" & CStr(RS.Field("ID")) & " AND IDGDContract=" & CStr(RSContract.Field("ID")), Q3, A)

							' The amount branches mirror the quantity branches. Example, category
							' branch: Q3 300, CRR_A 900, Q − Q2 = 600 gives 300 * 900 / 600 = 450.
							' When CRR_A is 0, A2 is used instead.
							If Q1 <> 0 Then
								If CStr(.Field("Type")) = "P" And Q <> 0 Then
									If A = 0 Then A = Q3 * If(CDec(.Field("CRR_A")) = 0, A2, CDec(.Field("CRR_A"))) / If(Q2 = 0, 1, Q2)
								Else
									If A = 0 Then A = CDbl(.Field("DR_A"))
								End If
							ElseIf (CDec(.Field("CRR_Q")) = 0 And CDec(.Field("MnNum")) <> 0 And CDec(.Field("MnNum")) = CDec(.Field("MxNum")) Or CInt(.Field("CR_ID")) <> 0 And CInt(.Field("CRR_ID")) = 0) And A2 = 0 And QSUM = 0 Then
								A = 0
							ElseIf Q <> 0 Then
								If A = 0 Then A = Q3 * If(CDec(.Field("CRR_A")) = 0, A2, CDec(.Field("CRR_A"))) / If(Q - Q2 = 0, 1, Q - Q2)
							ElseIf A = 0 And CDec(.Field("DR_A")) <> 0 Then
								A = CDec(.Field("DR_A"))
							Else
								' Fallback: the category amount is reduced by what its devices
								' already bill, either their record amount or quantity × ratio ×
								' list price, and the rest is shared out by Q3 / QSUM. Example:
								' CRR_A 1000, device Amount 400, Q3 3, QSUM 6 gives A 300 and unit
								' price 600 / 6 = 100.
								If A = 0 Then
									RSA = Server.InitObject("select sum(case CR.Amount when 0 then CR.Quantity*case Z.Ratio when 0 then 1 else Z.Ratio end*isnull(P.Amount,0) else CR.Amount end) as Amount" & vbCrLf _
									 & "   , min(P.Amount) as P_Amount" & vbCrLf _
									 & "from GDContractRecord CR with (nolock)" & vbCrLf _
									 & "   inner join GDContractRow R with (nolock) on R.IDGDContractDevice=CR.IDGDContractDevice" & vbCrLf _
									 & "   inner join GDContract D with (nolock) on D.ID=R.IDGDContract" & vbCrLf _
									 & "   inner join GDContractDevice Z with (nolock) on Z.ID=CR.IDGDContractDevice" & vbCrLf _
									 & "   left join (select IDGRArticle, min(Price) as Amount" & vbCrLf _
									 & "           from GRPriceListRel with (nolock)" & vbCrLf _
									 & "           where IDGRPriceList=" & CStr(RSContract.Field("IDGRPriceList")) & vbCrLf _
									 & "           group by IDGRArticle) P on R.IDGRArticle=P.IDGRArticle" & vbCrLf _
									 & "where R.IDGRObjectCatRow=" & CStr(.Field("IDGRObjectCatRow")) & vbCrLf _
									 & "   and CR.RecordDate between " & SQLDate(BegDat, False, True) & " and " & SQLDate(EndDat, False, True) & PFilter, "", "", "", SAFTypeLibNET.SAFRecordSetType.sofReadOnly)
									If RSA.EOF Then
										A = Q3 * If(CDec(.Field("CRR_A")) = 0, A2, CDec(.Field("CRR_A"))) / If(QSUM = 0, 1, QSUM)
										A1 = CDec(SAFServFunctions.Round(If(CDec(.Field("CRR_A")) = 0, A2, CDec(.Field("CRR_A"))) / If(QSUM = 0, 1, QSUM), 5))
									Else
										A = Q3 * If(CDec(.Field("CRR_A")) = 0, A2 - CDec(RSA.Field("Amount")), CDec(.Field("CRR_A")) - CDec(RSA.Field("Amount"))) / If(QSUM = 0, 1, QSUM)
										If CDec(RSA.Field("P_Amount")) <> 0 Then A1 = CDbl(RSA.Field("P_Amount"))
										A1 = CDec(SAFServFunctions.Round(If(CDec(.Field("CRR_A")) = 0, A2 - CDec(RSA.Field("Amount")), CDec(.Field("CRR_A")) - CDec(RSA.Field("Amount"))) / If(QSUM = 0, 1, QSUM), 5))
									End If
									RSA = Nothing
								End If
							End If

							' When everything above left A at 0, the converted list price is used:
							' A = P_A * Q3, and P_A is also the unit price if none was set.
							If A = 0 Then
								A = P_A * Q3
								If A1 = 0 Then A1 = P_A
							End If

							' An amount formula overrides A and is given the final Q3 and A.
							If CStr(.Field("AFormula")) <> "" Then A = ComputeFormula(.Field("AFormula"), "GPCReportRow", Replace(Filter, "D.", ""), "IDGPCReport=" & CStr(RS.Field("ID")) & " AND IDGDContract=" & CStr(RSContract.Field("ID")), Q3, A)

							' The contract row supplies the article code, name, unit, tax and
							' dimension IDs, while the company is the contract's partner. Q3 is
							' rounded to 4 decimals and A to 2, and A1 is written as it is.
							mSAFConnect.ExecuteSQL("INSERT INTO GPCReportRow (IDGPCReport, IDGDContract, IDGDContractRow, IDGRObjectCatRow, Quantity, Amount, UnitPrice, Code, Name, IDGRArticle, IDGRUnit, IDGRTax" & vbCrLf _
									   & vbTab & ", IDGRCompany, IDBRAccount, IDWorker, IDGRProject, IDGRDepartment, IDDRStore, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5)" & vbCrLf _
									   & "SELECT " & CStr(RS.Field("ID")) & ", " & CStr(RSContract.Field("ID")) & ", " & CStr(.Field("ID")) & ", " & CStr(.Field("IDGRObjectCatRow")) & ", " & SQLDouble(CDbl(SAFServFunctions.Round(Q3, 4))) & ", " & SQLDouble(CDbl(SAFServFunctions.Round(A, 2))) & ", " & SQLDouble(A1) & ", A.Code, R.Name, R.IDGRArticle, R.IDGRUnit, R.IDGRTax, " & CStr(RSContract.Field("IDPartner")) & ", R.IDBRAccount, R.IDWorker, R.IDGRProject, R.IDGRDepartment, R.IDDRStore" & vbCrLf _
									   & vbTab & ", R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5" & vbCrLf _
									   & "FROM GDContractRow R LEFT JOIN GRArticle A ON A.ID=R.IDGRArticle" & vbCrLf _
									   & "WHERE R.ID=" & CStr(.Field("ID")), SAFTypeLibNET.SQLExecuteEnum.sofSQLExecuteNoRecords)

							.NextRec()
						Loop
					End With
					RSTmp = Nothing

					If Not CallBack Is Nothing Then
						CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.sofNotifyProgressEnd, "", Nothing)
					End If

					RSContract.NextRec()
				Loop
				' Change..2010.09.16
				mSAFConnect.Attributes(SAFTypeLibNET.ISAFConnectAttributeEnum.sofCachedTable) = "GPCReportRow"
				' The header ID is handed back to the caller through pParams.
				ParamsValue(pParams, "ReturnID") = RS.Field("ID")

				Ok = True
		End Select
' Reached both by normal fall-through and by every error jump. Either way, control continues into
' the shared cleanup.
ErrHandler:
		GoTo ToFree
		Resume
ToFree:
		' Errors are ignored from here on so that cleanup and reporting always finish.
		On Error Resume Next
		RSContract = Nothing
		' Removes the temporary header made for the nested pass. This also runs when that pass or
		' a later step failed.
		If NewID <> 0 Then
			mSAFConnect.ExecuteSQL("DELETE FROM GPCReport WHERE ID=" & NewID, SAFTypeLibNET.SQLExecuteEnum.sofSQLExecuteNoRecords)
		End If
		' The generic message is used only when no specific one was set and the run did not
		' complete.
		If MsgErr = "" And Not Ok Then MsgErr = mSAFConnect.Parent.Translate("Mes_ReportError", SAFTypeLibNET.SAFLanguageEnum.saflngENG, SAFTypeLibNET.SAFLanguageEnum.saflngBUL)
		' With a callback, the message goes to a message box and the packet is closed, and
		' ErrDescription is not set. Without one, the message is returned in ErrDescription.
		If Not CallBack Is Nothing Then
			CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.sofNotifyProgressEnd, "", Nothing)
			If MsgErr <> "" Then CallBack.MsgBox(1001, MsgErr, SAFTypeLibNET.SAFMsgBoxStyle.sofMsgBoxExclamation, "", "", 0)
			CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.sofNotifyPacketEnd, "", Nothing)
			Exit Function
		End If
		If MsgErr <> "" Then ParamsValue(pParams, "ErrDescription") = MsgErr

	End Function

	''' <summary>
	''' Empty handler, reachable through Execute("AfterUpdate").
	''' </summary>
	Public Function AfterUpdate(ByRef pParams As SAFParamsTypeLib.ISAFParams)

	End Function

	''' <summary>
	''' Normalises a comma list of IDs. Example: " 5, 7,,-3 " becomes "5,7,-3", because empty
	''' entries are skipped and each entry is parsed as a Long with the invariant culture. An entry
	''' such as "1.5" or "x" raises an error.
	''' </summary>
	Private Function IDList(ByVal Value As Object) As String
		Dim Parts As New System.Collections.Generic.List(Of String)
		For Each Item As String In Split(Trim(CStr(Value)), ",")
			If Trim(Item) <> "" Then Parts.Add(CStr(Long.Parse(Trim(Item), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture)))
		Next
		Return Join(Parts.ToArray(), ",")
	End Function

	''' <summary>
	''' Evaluates a stored formula text as a number. It normalises decimal separators, expands
	''' V(code) references to other formulas, replaces K(...) with quantities and S(...) with
	''' amounts, and then runs the result as a WinWrap Basic function. An empty formula or object
	''' name returns 0.
	''' </summary>
	Private Function ComputeFormula(ByVal Formula As String, ByVal ObjName As String, Optional ByVal FormulaFilter As String = "", Optional ByVal ObjFilter As String = "", Optional ByVal Quantity As Double = 0, Optional ByVal Amount As Decimal = 0) As Double
		Dim S As String
		Dim Key As String
		Dim SBeg As Integer
		Dim Pos As Integer
		Dim PosEnd As Integer
		Dim NewS As String
		Dim RS As SAFTypeLibNET.ISAFObject
		Dim Retried As Boolean
		Dim BasicObj As WinWrap.Basic.BasicNoUIObj = Nothing

		S = ""

		' Leaves with S empty and the function's default result of 0.
		If Formula = "" Or ObjName = "" Then GoTo ExFunc

		NewS = Formula

		' Scans for runs of digits, with '.' and ',' allowed inside a run. When a run ends, the
		' local decimal separator inside it becomes ".". Because a one-character separator is
		' replaced by one character, Pos stays aligned with the text.
		For Pos = 1 To Len(NewS)
			If IsNumeric(Mid(NewS, Pos, 1)) Then
				'Date start..2005.04.15
				If SBeg = 0 Then SBeg = Pos
			ElseIf Mid(NewS, Pos, 1) = "." Or Mid(NewS, Pos, 1) = "," Then
			ElseIf SBeg > 0 Then
				NewS = Left(NewS, SBeg - 1) & Replace(Mid(NewS, SBeg, Pos - SBeg), VB6Helper.VB6Helper.Vb6Format(0, "."), ".") & Mid(NewS, Pos)
				'Date stop..2005.04.15
				SBeg = 0
			End If
		Next
		' Handles a number that runs to the end of the text, which the loop never closes.
		If SBeg > 0 Then NewS = Left(NewS, SBeg - 1) & Replace(Mid(NewS, SBeg), VB6Helper.VB6Helper.Vb6Format(0, "."), ".")

		'Select formula - code.date.01.26.2005
		Pos = 0
		' Each V(code) is replaced by "(" plus the formula with that Code, keeping the original
		' ")" to close it, or by 0 when no such formula exists. The search restarts from the
		' beginning, so references inside inserted formulas are expanded too, up to 10 passes in
		' all.
		SBeg = InStr(1, NewS, "V(")
		Do Until SBeg = 0 Or Pos = 10
			' The key ends at the first ")" after the reference, so a key cannot itself contain
			' parentheses.
			PosEnd = InStr(SBeg, NewS, ")")
			Key = Mid(NewS, SBeg + 2, (PosEnd - SBeg - 2))
			If Trim(Key) <> "" Then
				RS = mSAFConnect.Parent.InitObject("SELECT Formula FROM GRContractFormula WHERE Code=N'" & Replace(Key, "'", "''") & "'" & FormulaFilter, "", "", "", SAFTypeLibNET.SAFRecordSetType.sofReadOnly)
				If RS.EOF Then
					NewS = Left(NewS, SBeg - 1) & "0" & If(Len(NewS) > PosEnd, Mid(NewS, PosEnd + 1), "")
				Else
					NewS = Left(NewS, SBeg - 1) & "(" & CStr(RS.Field("Formula")) & Mid(NewS, PosEnd)
				End If
				RS = Nothing
			End If
			SBeg = InStr(1, NewS, "V(")
			Pos = Pos + 1
		Loop

		'Quantity formula.date.03.05.2005
		SBeg = InStr(1, NewS, "K(")
		' An empty K() becomes the Quantity argument, written with 10 decimals and a "."
		' separator. K(code) becomes the summed Quantity of ObjName rows whose article has that
		' code, limited by ObjFilter. The search resumes after the replaced position.
		Do Until SBeg = 0
			PosEnd = InStr(SBeg, NewS, ")")
			Key = Mid(NewS, SBeg + 2, PosEnd - SBeg - 2)
			If Trim(Key) = "" Then
				NewS = Left(NewS, SBeg - 1) & Replace(VB6Helper.VB6Helper.Vb6Format(Quantity, "0.0000000000"), VB6Helper.VB6Helper.Vb6Format(0, "."), ".") & If(Len(NewS) > PosEnd, Mid(NewS, PosEnd + 1), "")
			Else
				RS = mSAFConnect.Parent.InitObject("SELECT SUM(R.Quantity) AS Q" & vbCrLf _
					& "FROM " & ObjName & " R INNER JOIN GRArticle A ON A.ID=R.IDGRArticle" & vbCrLf _
					& "WHERE " & If(ObjFilter = "", "1=1", ObjFilter) & " AND A.Code=N'" & Replace(Key, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.sofReadOnly)
				If RS.EOF Then
					NewS = Left(NewS, SBeg - 1) & "0" & If(Len(NewS) > PosEnd, Mid(NewS, PosEnd), "")
				Else
					NewS = Left(NewS, SBeg - 1) & Replace(VB6Helper.VB6Helper.Vb6Format(CDec(RS.Field("q")), "0.0000000000"), VB6Helper.VB6Helper.Vb6Format(0, "."), ".") & If(Len(NewS) > PosEnd, Mid(NewS, PosEnd + 1), "")
				End If
				RS = Nothing
			End If
			SBeg = InStr(SBeg + 1, NewS, "K(")
		Loop

		'Amount formula.date.03.05.2005
		SBeg = InStr(1, NewS, "S(")
		' Works like the K() pass, but with the Amount argument or summed Amount and 4 decimals.
		Do Until SBeg = 0
			PosEnd = InStr(SBeg, NewS, ")")
			Key = Mid(NewS, SBeg + 2, PosEnd - SBeg - 2)
			If Trim(Key) = "" Then
				NewS = Left(NewS, SBeg - 1) & Replace(VB6Helper.VB6Helper.Vb6Format(Amount, "0.0000"), VB6Helper.VB6Helper.Vb6Format(0, "."), ".") & If(Len(NewS) > PosEnd, Mid(NewS, PosEnd + 1), "")
			Else
				RS = mSAFConnect.Parent.InitObject("SELECT SUM(R.Amount) AS A" & vbCrLf _
					& "FROM " & ObjName & " R INNER JOIN GRArticle A ON A.ID=R.IDGRArticle" & vbCrLf _
					& "WHERE " & If(ObjFilter = "", "1=1", ObjFilter) & " AND A.Code=N'" & Replace(Key, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.sofReadOnly)
				If RS.EOF Then
					NewS = Left(NewS, SBeg - 1) & "0" & If(Len(NewS) > PosEnd, Mid(NewS, PosEnd), "")
				Else
					NewS = Left(NewS, SBeg - 1) & Replace(VB6Helper.VB6Helper.Vb6Format(CDec(RS.Field("A")), "0.0000"), VB6Helper.VB6Helper.Vb6Format(0, "."), ".") & If(Len(NewS) > PosEnd, Mid(NewS, PosEnd + 1), "")
				End If
				RS = Nothing
			End If
			SBeg = InStr(SBeg + 1, NewS, "S(")
		Loop
		' A fresh interpreter is created for every call and shut down at ExFunc.
		BasicObj = New WinWrap.Basic.BasicNoUIObj
		BasicObj.Secret = New System.Guid(SAXKey)
		BasicObj.Initialize()
		BasicObj.EventMode = True
		BasicObj.AddExtension("$Feature IgnoreOnErrorIntoWithError On", Nothing)
		' The expression becomes the body of ScriptVal under Option Explicit, and an empty Sub
		' Main is added. The code runs only after a successful syntax check, and ScriptVal is then
		' evaluated.
		Do
			'Change..2010.03.31
			Dim NewS1 As String = "Option Explicit" & vbCrLf & _
				"Public Function ScriptVal" & vbCrLf & _
				vbTab & "ScriptVal=" & NewS & vbCrLf & _
				"End Function"
			BasicObj.Code = NewS1 & vbCrLf & "Sub Main" & vbCrLf & "End Sub" & vbCrLf
			If BasicObj.SyntaxCheck() Then
				BasicObj.Run = True
				S = BasicObj.Evaluate("ScriptVal")
				Exit Do
			End If
			' One retry only. When the syntax error points at argument separators and the text
			' uses if( or iif(, semicolons are turned into commas and the check is repeated. Any
			' other failure leaves S empty.
			If Not Retried AndAlso (BasicObj.Error.Description = "Expecting ','" OrElse BasicObj.Error.Description Like "*missing parameter*") AndAlso (InStr(NewS, "if(", CompareMethod.Text) > 0 OrElse InStr(NewS, "iif(", CompareMethod.Text) > 0) Then
				Retried = True
				NewS = Replace(NewS, ";", ",")
			Else
				Exit Do
			End If
		Loop

		' Strips "#", "%" and "&" from the evaluated text before SAFDbl converts it.
		S = Replace(S, "#", "")
		S = Replace(S, "%", "")
		S = Replace(S, "&", "")
		ComputeFormula = SAFServFunctions.SAFDbl(S)
' Also reached by the early exit, where BasicObj is still Nothing and nothing needs releasing.
ExFunc:
		On Error Resume Next
		If Not BasicObj Is Nothing Then
			BasicObj.Shutdown()
			BasicObj.Disconnect()
			BasicObj = Nothing
		End If

	End Function

	''' <summary>
	''' Creates parameters when none are given and then puts pID under ID only when pID is nonzero.
	''' MakeReport and AfterUpdate are handled here, and every other name goes to mData with pID 0.
	''' </summary>
	Private Function SAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			' pID is an Integer used as a condition, so any nonzero value counts as true.
			If pID Then ParamsValue(params, "ID", "1") = pID
		End If
		Select Case name
			Case "AfterUpdate"
				SAFObject_Execute = AfterUpdate(params)
			Case "MakeReport"
				SAFObject_Execute = MakeReport(params)
			Case Else
				SAFObject_Execute = mData.Execute(name, params, 0)
		End Select
	End Function

	''' <summary>
	''' Defines the record layout for mData: the ID primary key, the period and criteria fields read
	''' by MakeReport, the hidden owner and shortcut IDs, and three link fields. The query is set
	''' last.
	''' </summary>
	Private Sub InitFields()
		With mData.Fields
			' Clearing first lets a repeated call rebuild the list without duplicate fields.
			.Clear()
			Dim f As SAFTypeLibNET.ISAFField
			' The same variable is reused, but each newField call returns a new field, which is
			' added before the next one is made.
			f = .newField
			With f
				.Name = "ID"
				.FType = SAFTypeLibNET.SAFDataType.SAFInteger
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldNotNull) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldMandatory) = True
				.IndexType = SAFTypeLibNET.IndexTypeEnum.SAFPrimaryKeyIndex
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "SYS_FLAGS"
				.FType = SAFTypeLibNET.SAFDataType.SAFInteger
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldMandatory) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "GRPROJECTIDS"
				.FType = SAFTypeLibNET.SAFDataType.SAFText
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "GRPROJECTCTGR"
				.FType = SAFTypeLibNET.SAFDataType.SAFString
				.Size = 127
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldUserDefined) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "GRPROJECTCATIDS"
				.FType = SAFTypeLibNET.SAFDataType.SAFText
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "GRDEPARTMENTIDS"
				.FType = SAFTypeLibNET.SAFDataType.SAFText
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "GRDEPARTMENTCTGR"
				.FType = SAFTypeLibNET.SAFDataType.SAFString
				.Size = 127
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldUserDefined) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "GRDEPARTMENTCATIDS"
				.FType = SAFTypeLibNET.SAFDataType.SAFText
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "GRCOMPANYIDS"
				.FType = SAFTypeLibNET.SAFDataType.SAFText
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "GRCOMPANYCTGR"
				.FType = SAFTypeLibNET.SAFDataType.SAFString
				.Size = 127
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldUserDefined) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "GRCOMPANYCATIDS"
				.FType = SAFTypeLibNET.SAFDataType.SAFText
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				'Information addition..2010.04.20
				.Name = "GRARTICLEIDS"
				.FType = SAFTypeLibNET.SAFDataType.SAFText
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "GRARTICLECTGR"
				.FType = SAFTypeLibNET.SAFDataType.SAFString
				.Size = 127
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldUserDefined) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "GRARTICLECATIDS"
				.FType = SAFTypeLibNET.SAFDataType.SAFText
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "GDCONTRACTIDS"
				.FType = SAFTypeLibNET.SAFDataType.SAFText
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				'Date stop..2005.04.15
				.Name = "ENDPERIOD"
				.FType = SAFTypeLibNET.SAFDataType.SAFDateTime
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "DOCDATE"
				.FType = SAFTypeLibNET.SAFDataType.SAFDateTime
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "DEALDATE"
				.FType = SAFTypeLibNET.SAFDataType.SAFDateTime
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "BEGINPERIOD"
				.FType = SAFTypeLibNET.SAFDataType.SAFDateTime
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "IDSAFUSER"
				.FType = SAFTypeLibNET.SAFDataType.SAFInteger
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldMandatory) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldHidden) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "IDGROBJECTCAT"
				.FType = SAFTypeLibNET.SAFDataType.SAFInteger
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldMandatory) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldHidden) = True
				.IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "IDSAFShortCut"
				.FType = SAFTypeLibNET.SAFDataType.SAFInteger
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldMandatory) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldHidden) = True
				.IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "IDSAFForms"
				.FType = SAFTypeLibNET.SAFDataType.SAFInteger
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldMandatory) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldHidden) = True
				.IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "CurrencyMode"
				.FType = SAFTypeLibNET.SAFDataType.SAFString
				.Size = 10
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sofFldVirtual) = True
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "GPCREPORTROW"
				.FType = SAFTypeLibNET.SAFDataType.SAFLink
				.LinkObject = "GPCREPORTROW"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LnkAttr_Virtual Or SAFTypeLibNET.LinkAttributeEnum.LnkAttr_Protected
				' Links child GPCREPORTROW rows whose IDGPCREPORT equals this object's ID field,
				' as paired through LinkProperty.
				.LinkQuery = "IDGPCREPORT=<?>"
				With .LinkProperty
					.Name = "IDGPCREPORT"
					.Value = "ID"
				End With
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "SAFUSER"
				.FType = SAFTypeLibNET.SAFDataType.SAFLink
				.LinkObject = "SAFUSER"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LnkAttr_Hidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDSAFUSER"
				End With
			End With
			.Add(f)
			f = .newField
			With f
				.Name = "GROBJECTCAT"
				.FType = SAFTypeLibNET.SAFDataType.SAFLink
				.LinkObject = "GROBJECTCAT"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LnkAttr_Hidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDGROBJECTCAT"
				End With
			End With
			.Add(f)
		End With
		mData.Query = "SELECT * FROM GPCREPORT"
	End Sub

#Region " ISAFObject Implementation "

	Private ReadOnly Property SAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
		Get
			SAFObject_SAFType = "GPCReport"
		End Get
	End Property

	Private Function SAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
		Return mData.Init
	End Function

	Private Function SAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
		SAFObject_AddNew = mData.AddNew
	End Function

	''' <summary>
	''' CheckIDFields runs before the save. On failure, IsValid is evaluated. If it passes, the
	''' inner object's error text is copied; if it fails, IsValid's own message stays.
	''' </summary>
	Private Function SAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
		CheckIDFields(mData)
		SAFObject_Update = mData.Update
		If Not SAFObject_Update AndAlso SAFObject_IsValid Then mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
	End Function

	Private Function SAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
		SAFObject_CancelUpdate = mData.CancelUpdate
	End Function

	Private Function SAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
		SAFObject_Delete = mData.Delete
	End Function

	Private Function SAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
		SAFObject_Move = mData.Move(off, start)
	End Function

	Private Function SAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
		SAFObject_FirstRec = mData.FirstRec
	End Function

	Private Function SAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
		SAFObject_LastRec = mData.LastRec
	End Function

	Private Function SAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
		SAFObject_PrevRec = mData.PrevRec
	End Function

	Private Function SAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
		SAFObject_NextRec = mData.NextRec
	End Function

	Private ReadOnly Property SAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
		Get
			SAFObject_Count = mData.Count
		End Get
	End Property

	Private Function SAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
		Return mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function SAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindDirectionAll) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
		SAFObject_Find = mData.Find(vFind, direction)
	End Function

	Private Function SAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
		SAFObject_ChangeStructure = mData.ChangeStructure(newFields)
	End Function

	Private ReadOnly Property SAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
		Get
			SAFObject_LinkProperty = mData.LinkProperty
		End Get
	End Property

	Private Function SAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
		SAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property SAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
		Get
			SAFObject_Fields = mData.Fields
		End Get
	End Property

	''' <summary>
	''' The getter reads straight from mData. The setter uses three routes: object references other
	''' than strings are assigned as references, and a dotted name "A.B" forces a query and then
	''' sets field B on the linked object stored in field A.
	''' </summary>
	Private Property SAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
		Get
			SAFObject_Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			'Change..2011.01.25
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Field(pIndex) = Value
			ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
				' The force-query attribute is set before the linked object in the part before the
				' dot is read.
				mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeForceQuery, True)
				Dim PNT As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
				Dim RS As SAFTypeLibNET.ISAFObject = mData.Field(Left(pIndex, PNT - 1))
				RS.Field(Mid(pIndex, PNT + 1)) = Value
			Else
				mData.let_Field(pIndex, Value)
			End If
		End Set
	End Property

	Private Property SAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
		Get
			SAFObject_Order = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property

	Private Property SAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
		Get
			SAFObject_Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property

	Private Property SAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
		Get
			SAFObject_Query = mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property

	Private ReadOnly Property SAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
		Get
			SAFObject_BOF = mData.BOF
		End Get
	End Property

	Private ReadOnly Property SAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
		Get
			SAFObject_EOF = mData.EOF
		End Get
	End Property

	Private Property SAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
		Get
			SAFObject_Bookmark = mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property

	''' <summary>
	''' Some attributes are answered here, and the rest come from mData. The default parameters name
	''' ID as the clustered and primary key plus an index on IDGROBJECTCAT. GPCReportRow is the
	''' related object through IDGPCREPORT. Deleting and adding headers are refused, and the audits
	''' attribute is the fixed value 3107.
	''' </summary>
	Private Property SAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
		Get
			Select Case index
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeDefaultParams
					Dim params As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams
					ParamsValue(params, "Clustered") = "ID"
					ParamsValue(params, "Primary") = "ID"
					ParamsValue(params, "I_GPCReport_IDGROBJECTCAT", "Field_1") = "IDGROBJECTCAT"
					Return params
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeRelatedObjects
					' A 1×3 array: related object name, linking field, and a False flag.
					Dim ar(0, 2) As Object
					ar(0, 0) = "GPCReportRow"
					ar(0, 1) = "IDGPCREPORT"
					ar(0, 2) = False
					Return ar
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
					Return mErrorDescription
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeAllowDelete
					Return False
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeAllowAddNew
					Return False
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeAudits
					Return 3107
				Case Else
					Return mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			' The same split as the Field setter: object references other than strings are
			' assigned as references, and all other values go through let_Attributes.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Attributes(index) = Value
			Else
				mData.let_Attributes(index, Value)
			End If
		End Set
	End Property

	Private Property SAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
		Get
			SAFObject_Tag = mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property

	''' <summary>
	''' The first assignment creates mData, points it back at this wrapper and builds its fields.
	''' Later assignments only replace mSAFConnect, so mData keeps the connection it was first
	''' given.
	''' </summary>
	Private Property SAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
		Get
			SAFObject_SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
			mSAFConnect = Value
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl()
				' The inner object gets this wrapper as its parent so that its callbacks reach
				' this class.
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property

	Private Property SAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
		Get
			Return mParent
		End Get
		Set(ByVal Value As SAFTypeLibNET.ISAFObject)
			mParent = Value
		End Set
	End Property
#End Region

End Class
