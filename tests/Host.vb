' The tests' host: a database in a temporary file, opened for user 1 with the stand-in server and
' src/'s assembly, whose objects are made with InitObject and called as the example calls them.

Imports System.IO
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Xunit

Public Class Host
    Public ReadOnly Connect As ISAFConnect =
        SAFServer.Open(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".db"), 1, GetType(Mellaria.SAF.SAFService.GDContract).Assembly)
    Public ReadOnly Server As ISAFServer = Connect.Parent

    Public Function Open(ByVal type As String, Optional ByVal filter As String = "") As ISAFObject
        Return Server.InitObject(type, , filter)
    End Function

    ''' <summary>Saves a new record from name, value pairs and returns its ID.</summary>
    Public Function Add(ByVal type As String, ParamArray fields() As Object) As Integer
        Dim obj As ISAFObject = Open(type, "0=1")
        obj.AddNew()
        For i As Integer = 0 To fields.Length - 1 Step 2
            obj.Field(CStr(fields(i))) = fields(i + 1)
        Next
        Assert.True(obj.Update(), CStr(obj.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)))
        Return CInt(obj.Field("ID"))
    End Function

    ''' <summary>The column V of the first row the SQL returns.</summary>
    Public Function Scalar(ByVal sql As String) As Object
        Return Server.InitObject(sql).Field("V")
    End Function

    Public Sub SetOption(ByVal section As String, ByVal name As String, ByVal value As Object)
        Add("SAFUserOption", "Section", section, "Name", name, "Value", value)
    End Sub

    ''' <summary>Params with ID/1..n and name, value pairs.</summary>
    Public Function Params(ByVal ids() As Integer, ParamArray pairs() As Object) As ISAFParams
        Dim p As ISAFParams = Server.newISAFParams()
        For i As Integer = 0 To ids.Length - 1
            ParamsValue(p, "ID", CStr(i + 1)) = ids(i)
        Next
        For i As Integer = 0 To pairs.Length - 1 Step 2
            ParamsValue(p, pairs(i)) = pairs(i + 1)
        Next
        Return p
    End Function
End Class
