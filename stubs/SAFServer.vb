' Stand-in for the SAF application host's server and connection, which can't be had: a small
' working replacement on SQLite (Microsoft.Data.Sqlite), written from ../shared/design.md. It
' creates the business objects by ProgId, connects them, hands each a data object and runs their
' SQL. It grants no module licence and has no commands, dictionary or validation of its own.

Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Public Class SAFServer
    Implements ISAFServer

    Private ReadOnly mConnect As SAFConnect
    Private ReadOnly mTypes As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)

    Private Sub New(ByVal file As String, ByVal userID As Integer, ByVal businessObjects As Assembly)
        For Each t As Type In businessObjects.GetTypes()
            Dim progId As ProgIdAttribute = t.GetCustomAttribute(Of ProgIdAttribute)()
            If t.IsPublic AndAlso progId IsNot Nothing AndAlso GetType(ISAFObject).IsAssignableFrom(t) Then mTypes(progId.Value) = t
        Next
        Dim isNew As Boolean = Not IO.File.Exists(file)
        mConnect = New SAFConnect(Me, New SqliteConnection("Data Source=" & file), userID)
        If isNew Then CreateTables()
    End Sub

    ''' <summary>Opens (or creates) the database file for a user with the assembly of business objects.</summary>
    Public Shared Function Open(ByVal file As String, ByVal userID As Integer, ByVal businessObjects As Assembly) As ISAFConnect
        Return New SAFServer(file, userID, businessObjects).mConnect
    End Function

    Private Sub CreateTables()
        Using s As IO.Stream = GetType(SAFServer).Assembly.GetManifestResourceStream("Host.sql"), r As New IO.StreamReader(s)
            mConnect.ExecuteSQL(r.ReadToEnd())
        End Using
        For Each t As Type In mTypes.Values
            Dim obj As ISAFObject = CType(Activator.CreateInstance(t), ISAFObject)
            obj.SAFConnect = mConnect
            Dim columns As New List(Of String)
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each f As ISAFField In obj.Fields
                If f.FType = SAFDataType.SAFLink OrElse Not seen.Add(f.Name) Then Continue For
                columns.Add(f.Name & " " & ColumnType(f))
            Next
            mConnect.ExecuteSQL("CREATE TABLE " & obj.SAFType & " (" & String.Join(", ", columns) & ")")
        Next
    End Sub

    Private Shared Function ColumnType(ByVal f As ISAFField) As String
        If String.Equals(f.Name, "ID", StringComparison.OrdinalIgnoreCase) Then Return "INTEGER PRIMARY KEY"
        Select Case f.FType
            Case SAFDataType.SAFInteger
                Return If(f.Name.StartsWith("ID", StringComparison.OrdinalIgnoreCase), "INTEGER", "INTEGER DEFAULT 0")
            Case SAFDataType.SAFFlags, SAFDataType.SAFBoolean
                Return "INTEGER DEFAULT 0"
            Case SAFDataType.SAFFloat
                Return "REAL DEFAULT 0"
            Case SAFDataType.SAFDateTime
                Return "DATETIME DEFAULT '" & SAFConnect.EmptyDateText & "'"
            Case Else
                Return "TEXT DEFAULT ''"
        End Select
    End Function

    ''' <summary>The stand-in has no dictionary: every key translates to itself.</summary>
    Public Function Translate(ByVal key As String, Optional ByVal language As SAFLanguageEnum = 0, Optional ByVal fallback As SAFLanguageEnum = 0) As String Implements ISAFServer.Translate
        Return key
    End Function

    ''' <summary>Nothing for every index: the stand-in grants no licence (61 and 8 are the module flags).</summary>
    Public ReadOnly Property Attributes(ByVal index As Integer) As Object Implements ISAFServer.Attributes
        Get
            Return Nothing
        End Get
    End Property

    Public Function InitObject(ByVal name As String, Optional ByVal fieldList As String = "", Optional ByVal filter As String = "", Optional ByVal order As String = "", Optional ByVal type As SAFRecordSetType = 0) As ISAFObject Implements ISAFServer.InitObject
        Dim obj As ISAFObject
        Dim t As Type = Nothing
        If name.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
            obj = New SAFDataObject(name, True)
        ElseIf mTypes.TryGetValue(name & "_NET." & name, t) Then
            obj = CType(Activator.CreateInstance(t), ISAFObject)
        Else
            obj = New SAFDataObject("SELECT * FROM " & name, False, name)
        End If
        obj.SAFConnect = mConnect
        obj.Filter = filter
        obj.Order = order
        obj.Init()
        Return obj
    End Function

    Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
        Return New SAFParams()
    End Function

End Class

Public Class SAFConnect
    Implements ISAFConnect

    Friend Const EmptyDateText As String = "1899-12-30T00:00:00"
    Friend Const DateTextFormat As String = "yyyy-MM-ddTHH:mm:ss"

    Private ReadOnly mServer As SAFServer
    Private ReadOnly mUserID As Integer
    Private ReadOnly mAttributes As New Dictionary(Of ISAFConnectAttributeEnum, Object)
    Friend ReadOnly Db As SqliteConnection

    Friend Sub New(ByVal server As SAFServer, ByVal db As SqliteConnection, ByVal userID As Integer)
        mServer = server
        mUserID = userID
        Me.Db = db
        db.Open()
    End Sub

    Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
        Get
            Return mServer
        End Get
    End Property

    Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
        Get
            Return mUserID
        End Get
    End Property

    ''' <summary>Rewrites only the Transact-SQL that SQLite reads otherwise.</summary>
    Friend Shared Function ToSQLite(ByVal sql As String) As String
        sql = Regex.Replace(sql, "\s*with\s*\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bN'", "'")
        sql = Regex.Replace(sql, "cast\s*\(\s*('[^']*')\s+as\s+datetime\s*\)", "$1", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "^\s*select\s+top\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function

    ''' <summary>A command over the database; its SQL is taken as written, its values as parameters.</summary>
    Friend Function Command(ByVal sql As String, ParamArray values() As Object) As SqliteCommand
        Dim cmd As SqliteCommand = Db.CreateCommand()
        cmd.CommandText = sql
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
        Next
        Return cmd
    End Function

    Friend Function Scalar(ByVal sql As String, ParamArray values() As Object) As Object
        Using cmd As SqliteCommand = Command(sql, values)
            Dim v As Object = cmd.ExecuteScalar()
            Return If(TypeOf v Is DBNull, Nothing, v)
        End Using
    End Function

    Public Function GetISAFObjectImpl() As ISAFObject Implements ISAFConnect.GetISAFObjectImpl
        Return New SAFDataObject()
    End Function

    ''' <summary>Runs a statement with its values as parameters; returns the rows it touched.</summary>
    Friend Function Run(ByVal sql As String, ParamArray values() As Object) As Integer
        Using cmd As SqliteCommand = Command(sql, values)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function ExecuteSQL(ByVal sql As String, Optional ByVal options As SQLExecuteEnum = 0) As Object Implements ISAFConnect.ExecuteSQL
        Return Run(ToSQLite(sql))
    End Function

    ''' <summary>Table SAFUserOption: the user's row, else user 0's, else the default.</summary>
    Public Function GetUserOption(ByVal user As Integer, ByVal section As String, ByVal name As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Boolean = False) As Object Implements ISAFConnect.GetUserOption
        Dim v As Object = Scalar("SELECT Value FROM SAFUserOption WHERE ifnull(IDSAFUser,0) IN (@p0, 0) AND Section=@p1 AND Name=@p2 ORDER BY ifnull(IDSAFUser,0) DESC LIMIT 1", user, section, name)
        Return If(v, defaultValue)
    End Function

    Public Function GetOption(ByVal user As Integer, ByVal section As String, ByVal name As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Boolean = False) As Object Implements ISAFConnect.GetOption
        Return GetUserOption(user, section, name, defaultValue, flag)
    End Function

    Public Sub SetUserOption(ByVal user As Integer, ByVal section As String, ByVal name As String, ByVal value As Object) Implements ISAFConnect.SetUserOption
        Throw New NotSupportedException("The stand-in host does not store user options: only code behind the licence check calls SetUserOption.")
    End Sub

    Public Function GetAudit(ByVal user As Integer, ByVal section As String, ByVal name As String, ByVal id As Integer, ByVal mask As Integer) As Integer Implements ISAFConnect.GetAudit
        Throw New NotSupportedException("The stand-in host keeps no audit: only code behind the licence check calls GetAudit.")
    End Function

    Public Sub WriteLog(ByVal action As LogActionEnum, ByVal type As String, ByVal id As Integer, ByVal text As String, ByVal docNo As Object, ByVal docDate As Integer) Implements ISAFConnect.WriteLog
        Throw New NotSupportedException("The stand-in host keeps no log: only code behind the licence check calls WriteLog.")
    End Sub

    ''' <summary>The stand-in keeps no locks, so "UnLock" (and every other command) does nothing.</summary>
    Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing) As Object Implements ISAFConnect.Execute
        Return Nothing
    End Function

    Public Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
        Get
            Return mAttributes.GetValueOrDefault(index)
        End Get
        Set(ByVal value As Object)
            mAttributes(index) = value
        End Set
    End Property

End Class
