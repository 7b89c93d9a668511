' Plays the SAF host's part for src/'s business objects: opens a database for user 1 with the
' stand-in server and src/'s assembly, creates objects by type through InitObject and calls them
' through ISAFObject, as the host does. See README for the commands.

Imports System.Globalization
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Each command maps to a sequence of ISAFObject calls on one server, and Main turns any exception
''' into exit code 1.
''' </summary>
Module Program

    ''' <summary>The host's dialogs on a console: prompts and messages are printed, dialogs accepted.</summary>
    Private Class ConsoleCallback
        Implements ISAFCallback

        Public Function CallBack(ByVal CallerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements ISAFCallback.CallBack
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns True without touching Params, so any input prompt counts as accepted with the
        ''' values the caller already put in.
        ''' </summary>
        Public Function InputBox(ByVal CallerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKCancel, Optional ByVal Title As String = "") As Boolean Implements ISAFCallback.InputBox
            Return True
        End Function

        ''' <summary>
        ''' Every message box is answered OK whatever Buttons asks for, so a command that waits for
        ''' a choice always takes the OK branch.
        ''' </summary>
        Public Function MsgBox(ByVal CallerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKOnly, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
            Console.WriteLine(Prompt)
            Return SAFMsgBoxResult.vbOK
        End Function

        ''' <summary>
        ''' Only a non-empty message is printed. The notification is always answered False.
        ''' </summary>
        Public Function Notify(ByVal CallerID As Integer, ByVal eNotify As enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements ISAFCallback.Notify
            If sMessage <> "" Then Console.WriteLine(sMessage)
            Return False
        End Function
    End Class

    Function Main(ByVal args() As String) As Integer
        ' Exit code 2 is kept for a short command line. Failures inside the Try return 1.
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: <database file> list|save|run|move <Type> ...  (see README)")
            Return 2
        End If
        Try
            ' Only the Parent of what Open returns is kept. Every InitObject and newISAFParams
            ' call below goes through it.
            Dim server As ISAFServer = SAFServer.Open(args(0), 1, GetType(Mellaria.SAF.SAFService.GDContract).Assembly).Parent
            Select Case args(1).ToLowerInvariant()
                Case "list"
                    ' The third InitObject argument is a row filter. An empty string is passed
                    ' when no filter is given.
                    List(server.InitObject(args(2), , If(args.Length > 3, args(3), "")))
                    Return 0
                Case "save"
                    Return Save(server, args(2), args(3), args.Skip(4))
                Case "run"
                    Run(server, args(2), args(3), args.Skip(4))
                    Return 0
                Case "move"
                    Dim rows As ISAFObject = server.InitObject(args(2), , args(3))
                    ' IDs are compared as strings, so args(4) must match CStr of the field
                    ' exactly. A leading zero finds nothing.
                    Do While Not rows.EOF AndAlso CStr(rows.Field("ID")) <> args(4)
                        rows.NextRec()
                    Loop
                    If rows.EOF Then Throw New ArgumentException("no " & args(2) & " row with ID " & args(4))
                    ' Only the effect of reading the attribute is wanted, and the returned value
                    ' is discarded. Any args(5) other than exactly "next" selects SAFMovePrev.
                    Dim unused As Object = rows.Attributes(If(args(5) = "next", ISAFObjectAttributeEnum.SAFMoveNext, ISAFObjectAttributeEnum.SAFMovePrev))
                    ' The search left the cursor on the matched row, and List prints from the
                    ' current row onward. Rewinding makes it print the whole set.
                    rows.FirstRec()
                    List(rows)
                    Return 0
            End Select
            ' Reached only when no Case matched, because every Case returns or throws.
            Throw New ArgumentException("unknown command " & args(1))
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    Private Function Text(ByVal value As Object) As String
        ' A date with no time part prints as yyyy-MM-dd, the same form Value parses. Otherwise the
        ' time is appended.
        If TypeOf value Is Date Then Return CDate(value).ToString(If(CDate(value).TimeOfDay = TimeSpan.Zero, "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss"), CultureInfo.InvariantCulture)
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    Private Function FieldNames(ByVal obj As ISAFObject) As List(Of String)
        ' Link fields hold related objects rather than values, so they are left out of both the
        ' header and the rows.
        Return (From f As ISAFField In obj.Fields.Cast(Of ISAFField)() Where f.FType <> SAFDataType.SAFLink Select f.Name).ToList()
    End Function

    ''' <summary>A line of field names (links left out), then a line per row from where the object stands.</summary>
    Private Sub List(ByVal obj As ISAFObject)
        Dim names As List(Of String) = FieldNames(obj)
        Console.WriteLine(String.Join(vbTab, names))
        Do While Not obj.EOF
            Console.WriteLine(String.Join(vbTab, names.Select(Function(n) Text(obj.Field(n)))))
            obj.NextRec()
        Loop
    End Sub

    ''' <summary>A command-line value: numbers in invariant form, dates as yyyy-MM-dd.</summary>
    Private Function Value(ByVal obj As ISAFObject, ByVal name As String, ByVal input As String) As Object
        Dim dot As Integer = name.IndexOf("."c)
        ' A name such as "A.B" reads field A as an ISAFObject and types "B" inside it, recursing
        ' once per dot. A leading dot (dot = 0) is not treated as a path.
        If dot > 0 Then Return Value(CType(obj.Field(name.Substring(0, dot)), ISAFObject), name.Substring(dot + 1), input)
        Dim f As ISAFField = obj.Fields(name)
        ' When Fields(name) gives Nothing, the code maps it to 0 and the input is returned as a
        ' string.
        Select Case If(f Is Nothing, 0, CInt(f.FType))
            Case 3, 4
                Return Integer.Parse(input, CultureInfo.InvariantCulture)
            Case 5
                Return Double.Parse(input, CultureInfo.InvariantCulture)
            Case 8
                Return Date.ParseExact(input, "yyyy-MM-dd", CultureInfo.InvariantCulture)
            Case 11
                ' Only "0" or "false" in any letter case gives False. For example, "no" gives
                ' True.
                Return input <> "0" AndAlso Not input.Equals("false", StringComparison.OrdinalIgnoreCase)
        End Select
        Return input
    End Function

    Private Function Save(ByVal server As ISAFServer, ByVal type As String, ByVal id As String, ByVal assignments As IEnumerable(Of String)) As Integer
        Dim obj As ISAFObject
        If id = "new" Then
            ' The filter is never true, so the object opens with no rows before AddNew adds one.
            obj = server.InitObject(type, , "0=1")
            obj.AddNew()
        Else
            ' Integer.Parse rejects a non-numeric id before it is joined into the filter.
            obj = server.InitObject(type, , "ID=" & Integer.Parse(id, CultureInfo.InvariantCulture))
            If obj.EOF Then Throw New ArgumentException("no " & type & " with ID " & id)
        End If
        For Each a As String In assignments
            Dim eq As Integer = a.IndexOf("="c)
            ' The split is at the first "=", so a value may itself contain "=". An assignment with
            ' no "=" makes Substring throw.
            obj.Field(a.Substring(0, eq)) = Value(obj, a.Substring(0, eq), a.Substring(eq + 1))
        Next
        If Not obj.Update() Then
            Console.WriteLine(obj.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription))
            Return 1
        End If
        ' As the host does after a save.
        Dim params As ISAFParams = server.newISAFParams()
        ' The ID is stored as ID/1, the same shape the business objects' Execute builds from pID.
        ParamsValue(params, "ID", "1") = obj.Field("ID")
        ParamsValue(params, "DocObj") = obj
        obj.Execute("AfterUpdate", params)
        ' A fresh object filtered on the saved ID lists what the data layer now holds, not the
        ' edited object.
        List(server.InitObject(type, , "ID=" & CStr(obj.Field("ID"))))
        Return 0
    End Function

    Private Sub Run(ByVal server As ISAFServer, ByVal type As String, ByVal command As String, ByVal rest As IEnumerable(Of String))
        ' Arguments without "=" are IDs, and the first one selects the row. For example, "run T
        ' Cmd 4 9 x=1" opens ID=4 and passes ID/1=4, ID/2=9 and x.
        Dim ids As List(Of String) = rest.Where(Function(a) Not a.Contains("="c)).ToList()
        Dim obj As ISAFObject = server.InitObject(type, , If(ids.Count = 0, "0=1", "ID=" & Integer.Parse(ids(0), CultureInfo.InvariantCulture)))
        Dim params As ISAFParams = server.newISAFParams()
        For i As Integer = 0 To ids.Count - 1
            ParamsValue(params, "ID", CStr(i + 1)) = Integer.Parse(ids(i), CultureInfo.InvariantCulture)
        Next
        For Each a As String In rest.Where(Function(x) x.Contains("="c))
            Dim input As String = a.Substring(a.IndexOf("="c) + 1)
            Dim d As Date, n As Double
            ' A date is tried first, then a number. "5" becomes Double 5.0, and "5a" stays a
            ' string.
            ParamsValue(params, a.Substring(0, a.IndexOf("="c))) = If(Date.TryParseExact(input, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, d), CObj(d),
                If(Double.TryParse(input, NumberStyles.Float, CultureInfo.InvariantCulture, n), CObj(n), input))
        Next
        ParamsValue(params, "CallBack") = New ConsoleCallback()
        obj.Execute(command, params)
        ' The cast gives access to Entries, so whatever the command left in params is printed.
        PrintEntries(CType(params, SAFParams), "")
    End Sub

    Private Sub PrintEntries(ByVal params As SAFParams, ByVal path As String)
        For Each e As SAFParams In params.Entries
            ' Only leaf entries print, with their key path. Child A/B prints as "A/B = value", and
            ' entries that have children are only descended into.
            If e.Entries.Count = 0 Then Console.WriteLine(path & e.Key & " = " & Text(ParamsValue(e, "")))
            PrintEntries(e, path & e.Key & "/")
        Next
    End Sub

End Module
