' Stand-in for the data object that the SAF host hands each business object (GetISAFObjectImpl)
' and for its field list: a small working replacement on SQLite, written from ../shared/design.md.
' It runs the object's Query with Filter and Order, keeps the rows, and writes the record back by
' ID. It has no validation and no commands of its own.

Imports System.Globalization
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Public Class SAFProperty
    Implements ISAFProperty
    Public Property Name As String = "" Implements ISAFProperty.Name
    Public Property Value As Object Implements ISAFProperty.Value
End Class

Public Class SAFField
    Implements ISAFField

    Private ReadOnly mAttributes As New Dictionary(Of ISAFFieldAttributeEnum, Object)

    Public Property Name As String = "" Implements ISAFField.Name
    Public Property FType As SAFDataType Implements ISAFField.FType
    Public Property Size As Integer Implements ISAFField.Size
    Public Property IndexType As IndexTypeEnum Implements ISAFField.IndexType
    Public Property LinkObject As String = "" Implements ISAFField.LinkObject
    Public Property LinkAttributes As LinkAttributeEnum Implements ISAFField.LinkAttributes
    Public Property LinkQuery As String = "" Implements ISAFField.LinkQuery
    Public ReadOnly Property LinkProperty As ISAFProperty = New SAFProperty() Implements ISAFField.LinkProperty

    Public Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Object Implements ISAFField.Attributes
        Get
            Return mAttributes.GetValueOrDefault(index)
        End Get
        Set(ByVal value As Object)
            mAttributes(index) = value
        End Set
    End Property
End Class

Public Class SAFFields
    Implements ISAFFields

    Private ReadOnly mList As New List(Of ISAFField)

    Public Sub Clear() Implements ISAFFields.Clear
        mList.Clear()
    End Sub

    Public Function newField() As ISAFField Implements ISAFFields.newField
        Return New SAFField()
    End Function

    Public Sub Add(ByVal field As ISAFField) Implements ISAFFields.Add
        mList.Add(field)
    End Sub

    ''' <summary>A field by name, without regard to case, or by position; Nothing where there is none.</summary>
    Default Public ReadOnly Property Item(ByVal index As Object) As ISAFField Implements ISAFFields.Item
        Get
            If TypeOf index Is Integer Then Return mList(CInt(index))
            Return mList.Find(Function(f) String.Equals(f.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Public ReadOnly Property Count As Integer Implements ISAFFields.Count
        Get
            Return mList.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mList.GetEnumerator()
    End Function
End Class

Public Class SAFDataObject
    Implements ISAFObject

    Private Shared ReadOnly EmptyDate As Date = #12/30/1899#

    Private mConnect As Global.SAFConnect
    Private mParent As ISAFObject
    Private ReadOnly mFields As New SAFFields
    Private ReadOnly mReadOnly As Boolean
    Private ReadOnly mName As String = ""
    Private mQuery As String = ""
    Private mFilter As String = ""
    Private mOrder As String = ""
    Private mKinds As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private mRows As New List(Of Dictionary(Of String, Object))
    Private mPos As Integer
    Private mIsNew As Boolean
    Private ReadOnly mChanges As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mLinks As New Dictionary(Of String, KeyValuePair(Of Object, ISAFObject))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mAttributes As New Dictionary(Of ISAFObjectAttributeEnum, Object)

    ''' <summary>The data object of a business class, which sets its Parent, field list and Query.</summary>
    Public Sub New()
    End Sub

    ''' <summary>A record set over SQL (read-only), or a data object over the table name.</summary>
    Public Sub New(ByVal query As String, ByVal isReadOnly As Boolean, Optional ByVal name As String = "")
        mQuery = query
        mReadOnly = isReadOnly
        mName = name
    End Sub

    Private ReadOnly Property Table As String
        Get
            Return If(mParent IsNot Nothing, mParent.SAFType, mName)
        End Get
    End Property

    Private ReadOnly Property OnRow As Boolean
        Get
            Return mIsNew OrElse (mPos >= 0 AndAlso mPos < mRows.Count)
        End Get
    End Property

#Region "Values"

    Private Shared Function EmptyOf(ByVal kind As String) As Object
        kind = kind.ToUpperInvariant()
        If kind.Contains("DATE") Then Return EmptyDate
        If kind.Contains("INT") Then Return 0
        If kind.Contains("REAL") OrElse kind.Contains("FLOA") OrElse kind.Contains("DOUB") Then Return 0.0
        If kind.Contains("TEXT") OrElse kind.Contains("CHAR") Then Return ""
        Return Nothing
    End Function

    Private Shared Function ParseDate(ByVal s As String) As Object
        Dim d As Date
        If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return s
    End Function

    ''' <summary>A value as the project's code reads it: never DBNull, dates as Date.</summary>
    Private Shared Function ReadValue(ByVal r As SqliteDataReader, ByVal i As Integer) As Object
        Dim kind As String = r.GetDataTypeName(i).ToUpperInvariant()
        If r.IsDBNull(i) Then Return EmptyOf(kind)
        Dim v As Object = r.GetValue(i)
        If kind.Contains("DATE") AndAlso TypeOf v Is String Then Return ParseDate(CStr(v))
        If TypeOf v Is Long AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue Then Return CInt(v)
        Return v
    End Function

    ''' <summary>A value as it is stored in a column of the given kind.</summary>
    Private Shared Function StoredValue(ByVal kind As String, ByVal value As Object) As Object
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
        kind = kind.ToUpperInvariant()
        If kind.Contains("DATE") Then
            If TypeOf value Is String Then value = ParseDate(CStr(value))
            If TypeOf value Is Date Then Return CDate(value).ToString(Global.SAFConnect.DateTextFormat, CultureInfo.InvariantCulture)
        ElseIf kind.Contains("TEXT") Then
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        ElseIf TypeOf value Is Boolean Then
            Return If(CBool(value), 1, 0)
        ElseIf TypeOf value Is Decimal Then
            Return CDbl(value)
        End If
        Return value
    End Function

    Private Function KindOf(ByVal name As String) As String
        Dim kind As String = Nothing
        If mKinds.TryGetValue(name, kind) Then Return kind
        If mRows.Count > 0 AndAlso mRows(0).ContainsKey(name) Then Return ""
        Throw New ArgumentException(Table & " has no field " & name)
    End Function

#End Region

#Region "Query and navigation"

    Private Function Load(ByVal sql As String, ParamArray values() As Object) As List(Of Dictionary(Of String, Object))
        Dim rows As New List(Of Dictionary(Of String, Object))
        Using cmd As SqliteCommand = mConnect.Command(sql, values), r As SqliteDataReader = cmd.ExecuteReader()
            While r.Read()
                Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To r.FieldCount - 1
                    row(r.GetName(i)) = ReadValue(r, i)
                Next
                rows.Add(row)
            End While
            If mFields.Count = 0 Then
                For i As Integer = 0 To r.FieldCount - 1
                    mFields.Add(New SAFField With {.Name = r.GetName(i)})
                Next
            End If
        End Using
        Return rows
    End Function

    Private Sub RunQuery()
        If Not mReadOnly AndAlso mKinds.Count = 0 Then
            Using cmd As SqliteCommand = mConnect.Command("SELECT name, type FROM pragma_table_info(@p0)", Table), r As SqliteDataReader = cmd.ExecuteReader()
                While r.Read()
                    mKinds(r.GetString(0)) = r.GetString(1)
                End While
            End Using
        End If
        Dim sql As String = mQuery
        If mFilter <> "" Then sql &= " WHERE " & mFilter
        If mOrder <> "" Then sql &= " ORDER BY " & mOrder
        mRows = Load(Global.SAFConnect.ToSQLite(sql))
        Stand(0)
    End Sub

    ''' <summary>Stands on a position; pending changes and linked objects are dropped.</summary>
    Private Function Stand(ByVal pos As Integer) As Boolean
        mPos = Math.Max(-1, Math.Min(pos, mRows.Count))
        mIsNew = False
        mChanges.Clear()
        mLinks.Clear()
        Return OnRow
    End Function

    Public Function Init() As Boolean Implements ISAFObject.Init
        RunQuery()
        Return True
    End Function

    Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        RunQuery()
        Return True
    End Function

    Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return Stand(0)
    End Function

    Public Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return Stand(mRows.Count - 1)
    End Function

    Public Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return Stand(mPos + 1)
    End Function

    Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return Stand(mPos - 1)
    End Function

    Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return Stand(If(start Is Nothing, mPos, CInt(start)) + off)
    End Function

    Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
        Get
            Return Not mIsNew AndAlso (mPos < 0 OrElse mRows.Count = 0)
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
        Get
            Return Not mIsNew AndAlso mPos >= mRows.Count
        End Get
    End Property

    Public ReadOnly Property Count As Integer Implements ISAFObject.Count
        Get
            Return mRows.Count
        End Get
    End Property

    Public Property Bookmark As Object Implements ISAFObject.Bookmark
        Get
            Return mPos
        End Get
        Set(ByVal value As Object)
            Stand(CInt(value))
        End Set
    End Property

#End Region

#Region "Fields"

    Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
        Get
            Return mFields
        End Get
    End Property

    ''' <summary>The object a link field names, made by InitObject(LinkObject) over its LinkQuery.</summary>
    Private Function Link(ByVal f As ISAFField) As ISAFObject
        Dim key As Object = Field(CStr(f.LinkProperty.Value))
        Dim cached As KeyValuePair(Of Object, ISAFObject) = Nothing
        If mLinks.TryGetValue(f.Name, cached) AndAlso Object.Equals(cached.Key, key) Then Return cached.Value
        Dim obj As ISAFObject = mConnect.Parent.InitObject(f.LinkObject, , f.LinkQuery.Replace("<?>", Convert.ToString(key, CultureInfo.InvariantCulture)))
        mLinks(f.Name) = New KeyValuePair(Of Object, ISAFObject)(key, obj)
        Return obj
    End Function

    Default Public Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Dim f As ISAFField = mFields(pIndex)
            If f IsNot Nothing AndAlso f.FType = SAFDataType.SAFLink Then Return Link(f)
            Dim v As Object = Nothing
            If mChanges.TryGetValue(pIndex, v) AndAlso v IsNot Nothing AndAlso Not TypeOf v Is DBNull Then Return v
            If Not mIsNew AndAlso OnRow AndAlso Not mChanges.ContainsKey(pIndex) AndAlso mRows(mPos).TryGetValue(pIndex, v) Then Return v
            Return EmptyOf(KindOf(pIndex))
        End Get
        Set(ByVal value As Object)
            If Not OnRow Then Throw New InvalidOperationException(Table & ": there is no current record to write " & pIndex & " to.")
            KindOf(pIndex)
            mChanges(pIndex) = value
        End Set
    End Property

    Public Function AddNew() As Boolean Implements ISAFObject.AddNew
        Stand(mPos)
        mIsNew = True
        Return True
    End Function

    Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Stand(mPos)
        Return True
    End Function

    ''' <summary>
    ''' Asks Parent.IsValid, then INSERTs the values set or UPDATEs the changed ones by ID, saves the
    ''' linked objects written through a dotted name, and stands on the written row.
    ''' </summary>
    Public Function Update() As Boolean Implements ISAFObject.Update
        If mReadOnly Then Throw New NotSupportedException("A record set over SQL is read-only.")
        If mParent IsNot Nothing AndAlso Not mParent.IsValid Then Return False
        Try
            For Each l As KeyValuePair(Of Object, ISAFObject) In mLinks.Values
                If Not l.Value.EOF AndAlso Not l.Value.Update() Then Return False
            Next
            Dim names As New List(Of String)(mChanges.Keys)
            Dim values As New List(Of Object)
            For Each n As String In names
                values.Add(StoredValue(KindOf(n), mChanges(n)))
            Next
            Dim id As Object
            If mIsNew Then
                Dim sql As String = If(names.Count = 0, "INSERT INTO " & Table & " DEFAULT VALUES",
                    "INSERT INTO " & Table & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")")
                mConnect.Run(sql, values.ToArray())
                id = mConnect.Scalar("SELECT last_insert_rowid()")
                mRows.Add(Nothing)
                mPos = mRows.Count - 1
            Else
                id = mRows(mPos)("ID")
                If names.Count > 0 Then
                    values.Add(id)
                    mConnect.Run("UPDATE " & Table & " SET " & String.Join(", ", names.Select(Function(n, i) n & "=@p" & i)) & " WHERE ID=@p" & names.Count, values.ToArray())
                End If
            End If
            mRows(mPos) = Load(Global.SAFConnect.ToSQLite(mQuery) & " WHERE ID=@p0", id)(0)
            Stand(mPos)
            Return True
        Catch ex As SqliteException
            mAttributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription) = ex.Message
            Return False
        End Try
    End Function

    Public Function Delete() As Boolean Implements ISAFObject.Delete
        If Not OnRow OrElse mIsNew Then Return False
        mConnect.Run("DELETE FROM " & Table & " WHERE ID=@p0", mRows(mPos)("ID"))
        mRows.RemoveAt(mPos)
        Stand(mPos)
        Return True
    End Function

#End Region

#Region "Properties"

    Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            Return Table
        End Get
    End Property

    Public Property Query As String Implements ISAFObject.Query
        Get
            Return mQuery
        End Get
        Set(ByVal value As String)
            mQuery = value
        End Set
    End Property

    Public Property Filter As String Implements ISAFObject.Filter
        Get
            Return mFilter
        End Get
        Set(ByVal value As String)
            mFilter = If(value, "")
        End Set
    End Property

    Public Property Order As String Implements ISAFObject.Order
        Get
            Return mOrder
        End Get
        Set(ByVal value As String)
            mOrder = If(value, "")
        End Set
    End Property

    ''' <summary>The stand-in has no validation of its own; each class adds its own checks.</summary>
    Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
        Get
            Return True
        End Get
    End Property

    Public Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Return mAttributes.GetValueOrDefault(index)
        End Get
        Set(ByVal value As Object)
            mAttributes(index) = value
        End Set
    End Property

    Public Property Tag As Object Implements ISAFObject.Tag

    Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mConnect = CType(value, Global.SAFConnect)
        End Set
    End Property

    Public Property Parent As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

    ''' <summary>The stand-in host has no commands of its own.</summary>
    Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        Return Nothing
    End Function

    Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDirectionAll) As Boolean Implements ISAFObject.Find
        Throw New NotSupportedException("The stand-in data object has no Find: no job reaches it.")
    End Function

    Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Throw New NotSupportedException("The stand-in data object has no GetRows: no job reaches it.")
    End Function

    Public Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Throw New NotSupportedException("The stand-in data object has no ChangeStructure: no job reaches it.")
    End Function

    Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Throw New NotSupportedException("The stand-in data object has no LinkProperty: no job reaches it.")
        End Get
    End Property

#End Region

End Class
