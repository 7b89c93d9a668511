' Stand-in for the SAF host's helper library Mellaria.SAF.ServFunctions (Module SAFServFunctions),
' which can't be had: only the functions src/ calls, written from their callers and
' ../shared/design.md, working on the stand-in host.

Imports System.Globalization
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

#Region "Params"

        ''' <summary>Reads or writes along the keys; see SAFParams.</summary>
        Public Property ParamsValue(ByVal params As ISAFParams, ParamArray keys() As Object) As Object
            Get
                Return params.ParamsValue(keys)
            End Get
            Set(ByVal value As Object)
                params.ParamsValue(keys) = value
            End Set
        End Property

        ''' <summary>The entries under key: 1 where it holds only a value, 0 where it is missing.</summary>
        Public Function ParamsCount(ByVal params As ISAFParams, ByVal key As String) As Integer
            Dim node As SAFParams = CType(params, SAFParams).Walk({key}, False)
            If node Is Nothing Then Return 0
            If node.Entries.Count = 0 Then Return If(node.HasValue, 1, 0)
            Return node.Entries.Count
        End Function

        ''' <summary>The entries under key as ISAFParams (the entry itself where it holds only a value).</summary>
        Public Function ParamsObject(ByVal params As ISAFParams, ByVal key As String) As IEnumerable(Of ISAFParams)
            Dim node As SAFParams = CType(params, SAFParams).Walk({key}, False)
            If node Is Nothing Then Return New ISAFParams() {}
            If node.Entries.Count = 0 Then Return If(node.HasValue, {CType(node, ISAFParams)}, New ISAFParams() {})
            Return node.Entries
        End Function

#End Region

#Region "SQL and numbers"

        ''' <summary>The literal 'yyyy-MM-ddTHH:mm:ss', the time 00:00:00 unless withTime.</summary>
        Public Function SQLDate(ByVal value As Date, Optional ByVal withTime As Boolean = False, Optional ByVal flag As Boolean = False) As String
            Return "'" & If(withTime, value, value.Date).ToString(SAFConnect.DateTextFormat, CultureInfo.InvariantCulture) & "'"
        End Function

        Public Function SQLDouble(ByVal value As Double) As String
            Return value.ToString("R", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The number in the text; 0 for "" or none.</summary>
        Public Function SAFDbl(ByVal text As Object) As Double
            Dim result As Double
            Double.TryParse(Convert.ToString(text, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, result)
            Return result
        End Function

        ''' <summary>Rounds half away from zero.</summary>
        Public Function Round(ByVal value As Double, ByVal digits As Integer) As Double
            Return Math.Round(value, digits, MidpointRounding.AwayFromZero)
        End Function

#End Region

#Region "Currency"

        ''' <summary>The Rate of the latest GRCurrencyRate of the currency dated on or before date; 0 where there is none.</summary>
        Public Function CurRate(ByVal connect As ISAFConnect, ByVal currencyID As Integer, ByVal rateDate As Date) As Double
            Return CDbl(If(CType(connect, SAFConnect).Scalar("SELECT Rate FROM GRCurrencyRate WHERE IDGRCurrency=@p0 AND RateDate<=@p1 ORDER BY RateDate DESC, ID DESC LIMIT 1",
                currencyID, rateDate.ToString(SAFConnect.DateTextFormat, CultureInfo.InvariantCulture)), 0))
        End Function

        ''' <summary>
        ''' In the records of type that match filter, each field XREF whose partner X is a field too
        ''' gets X in the reference currency: Round(X / CurRate(ref, Today), 2). With no reference
        ''' currency or no rate, nothing changes.
        ''' </summary>
        Public Sub CalculateRefFields(ByVal connect As ISAFConnect, ByVal type As String, ByVal filter As String)
            Dim refCurrency As Integer = CInt(connect.GetOption(0, "GRCurrency", "RefCurrency", 0))
            Dim rate As Double = If(refCurrency = 0, 0, CurRate(connect, refCurrency, Today))
            If rate = 0 Then Exit Sub
            Dim records As ISAFObject = connect.Parent.InitObject(type, , filter)
            Do While Not records.EOF
                For Each f As ISAFField In records.Fields
                    If f.Name.Length > 3 AndAlso f.Name.EndsWith("REF", StringComparison.OrdinalIgnoreCase) AndAlso records.Fields(f.Name.Substring(0, f.Name.Length - 3)) IsNot Nothing Then
                        records.Field(f.Name) = Round(CDbl(records.Field(f.Name.Substring(0, f.Name.Length - 3))) / rate, 2)
                    End If
                Next
                records.Update()
                records.NextRec()
            Loop
        End Sub

#End Region

#Region "Records"

        ''' <summary>
        ''' "OB" stands on a row, "Direction" is SAFMoveNext or SAFMovePrev. The rows get SortNo 1..n
        ''' in their present order, the row trades SortNo with its neighbour in that direction and OB
        ''' stands on the moved row. At the first or last row nothing moves.
        ''' </summary>
        Public Function MoveRecord(ByRef params As ISAFParams) As Boolean
            Dim ob As ISAFObject = ParamsValue(params, "OB")
            Dim from As Integer = CInt(ob.Bookmark)
            Dim target As Integer = from + If(CInt(ParamsValue(params, "Direction")) = ISAFObjectAttributeEnum.SAFMoveNext, 1, -1)
            If target < 0 OrElse target >= ob.Count Then Return False
            Dim movedID As Object = ob.Field("ID")
            ob.FirstRec()
            Do While Not ob.EOF
                Dim position As Integer = CInt(ob.Bookmark)
                Dim sortNo As Integer = If(position = from, target, If(position = target, from, position)) + 1
                If CInt(ob.Field("SortNo")) <> sortNo Then
                    ob.Field("SortNo") = sortNo
                    ob.Update()
                End If
                ob.NextRec()
            Loop
            ob.Requery()
            Do While Not ob.EOF AndAlso Not Object.Equals(ob.Field("ID"), movedID)
                ob.NextRec()
            Loop
            Return True
        End Function

        ''' <summary>Every field named ID-something that holds 0 is set to NULL (no reference).</summary>
        Public Sub CheckIDFields(ByVal data As ISAFObject)
            For Each f As ISAFField In data.Fields
                If f.Name.Length > 2 AndAlso f.Name.StartsWith("ID", StringComparison.OrdinalIgnoreCase) AndAlso f.FType <> SAFDataType.SAFLink Then
                    If Val(Convert.ToString(data.Field(f.Name), CultureInfo.InvariantCulture)) = 0 Then data.Field(f.Name) = Nothing
                End If
            Next
        End Sub

        ''' <summary>The first field of a unique index whose values another row holds too; "" where none clashes.</summary>
        Public Function CheckUniqueFields(ByVal data As ISAFObject) As String
            Dim connect As SAFConnect = CType(data.SAFConnect, SAFConnect)
            Dim indexes As SAFParams = CType(data.Parent.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeDefaultParams), SAFParams)
            For Each index As SAFParams In indexes.Entries
                If Not CBool(If(index.ParamsValue("Unique"), False)) Then Continue For
                Dim sql As String = "SELECT COUNT(*) FROM " & data.Parent.SAFType & " WHERE ifnull(ID,0)<>@p0"
                Dim values As New List(Of Object) From {data.Field("ID")}
                Dim i As Integer = 1
                Do While index.Exists("Field_" & i)
                    Dim name As String = CStr(index.ParamsValue("Field_" & i))
                    sql &= " AND " & name & "=@p" & values.Count
                    values.Add(data.Field(name))
                    i += 1
                Loop
                If CLng(connect.Scalar(sql, values.ToArray())) > 0 Then Return CStr(index.ParamsValue("Field_1"))
            Next
            Return ""
        End Function

        ''' <summary>The prefix followed by a new GUID.</summary>
        Public Function GetDXCode(ByVal data As ISAFObject, ByVal prefix As String) As String
            Return prefix & Guid.NewGuid().ToString()
        End Function

        ''' <summary>SAFUser.IDEREmployee of the connection's user.</summary>
        Public Function GetEmployeeID(ByVal connect As ISAFConnect) As Integer
            Return CInt(If(CType(connect, SAFConnect).Scalar("SELECT IDEREmployee FROM SAFUser WHERE ID=@p0", connect.UserID), 0))
        End Function

#End Region

    End Module

End Namespace
