' Defines a record object for the GROBJECTCATREL table that plugs into the SAF object model by
' implementing ISAFObject and forwarding almost every call to an inner ISAFObject obtained from
' the connection. Setting SAFConnect must come first: it creates the inner object once, points
' that object's Parent back at this wrapper, gives it the connection and then builds the field
' list and base query. Navigation, querying, filtering, bookmarks and tags pass straight through.
' A few members add behaviour of their own: Execute supplies default parameters, Field accepts
' dotted paths into linked objects, Update and IsValid keep the last error text, and Attributes
' answers index layout, error text and add/delete permission itself.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
<System.Runtime.InteropServices.ProgId("GRObjectCatRel_NET.GRObjectCatRel")> _
Public Class GRObjectCatRel
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Connection set through SAFConnect. Execute without params and the default-params attribute
    ''' both call its Parent to create parameter objects, so they need it set first.
    ''' </summary>
    Dim mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner object that does the real data work. It is Nothing until SAFConnect is first set, and
    ''' every forwarding member dereferences it, so no other member can be used before that.
    ''' </summary>
    Dim mData As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Parent reported through the Parent property. It is only stored here; the inner object's
    ''' Parent is set to this wrapper instead.
    ''' </summary>
    Dim mParent As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Last failure text, copied from the inner object by Update or IsValid and returned by the
    ''' error-description attribute. It starts empty and nothing here clears it.
    ''' </summary>
    Dim mErrorDescription As String = ""
    ''' <summary>
    ''' Every command name goes to the inner object's Execute, because the Select has only a Case
    ''' Else. When the caller passes no params, a new parameter set is created from the connection's
    ''' Parent; because params is ByRef, the caller receives that new set.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' A non-zero pID counts as True and is stored under the key path ID, 1 in the new set.
            ' A pID of 0 stores nothing, and when the caller supplies params, pID is not used at
            ' all.
            If pID Then
                ParamsValue(params, New String() {"ID", "1"}) = pID
            End If
        End If
        Select Case name
            Case Else
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Builds the inner object's schema from scratch and then sets the base query. It runs from the
    ''' SAFConnect setter, after the inner object has its parent and connection. It adds eight data
    ''' columns and then five link fields, each link resolving one of the integer ID columns.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            ' Clearing first drops any fields already defined on the inner object before this list
            ' is built.
            .Clear()
            Dim field As SAFTypeLibNET.ISAFField

            field = .newField
            With field
                .Name = "ID"
                .FType = SAFTypeLibNET.SAFDataType.SAFInteger
                ' ID is generated on insert and carries the clustered index. The
                ' SAFObjectAttributeDefaultParams attribute also names ID as clustered and primary, so
                ' the two must agree.
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAutoGenerateValue) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saKey) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFPrimaryKeyIndex
            End With
            .Add(field)

            field = .newField
            With field
                ' SYS_FLAGS is a Boolean marked as key but has no index and no edit attribute.
                .Name = "SYS_FLAGS"
                .FType = SAFTypeLibNET.SAFDataType.SAFBoolean
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saKey) = True
            End With
            .Add(field)

            field = .newField
            With field
                ' FIELD is the only column here that is editable on existing records and the only
                ' one that accepts nulls. Its text is limited to 127 characters.
                .Name = "FIELD"
                .FType = SAFTypeLibNET.SAFDataType.SAFString
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAllowNulls) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saEditableExisting) = True
            End With
            .Add(field)

            field = .newField
            With field
                ' IDGROBJECTCATROW is editable only on new records. Unlike the other four foreign
                ' ID columns, it gets no index type, so it also has no I_GRObjectCatRel_ entry in
                ' the default params.
                .Name = "IDGROBJECTCATROW"
                .FType = SAFTypeLibNET.SAFDataType.SAFInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saEditableNew) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRCOMPANY"
                .FType = SAFTypeLibNET.SAFDataType.SAFInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saEditableNew) = True
                ' Each SAFNormalIndex column here needs a matching I_GRObjectCatRel_ entry in the
                ' SAFObjectAttributeDefaultParams attribute.
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRPROJECT"
                .FType = SAFTypeLibNET.SAFDataType.SAFInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saEditableNew) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRDEPARTMENTCAT"
                .FType = SAFTypeLibNET.SAFDataType.SAFInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saEditableNew) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRARTICLE"
                .FType = SAFTypeLibNET.SAFDataType.SAFInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saEditableNew) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
            End With
            .Add(field)

            field = .newField
            With field
                ' Each link field names its target object and reads it with ID=<?>. Its link
                ' property holds the name ID and the local column IDGROBJECTCATROW, which pairs
                ' the target's ID with this record's column. The four links below follow the same
                ' pattern with their own columns.
                .Name = "GROBJECTCATROW"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GROBJECTCATROW"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.saOptimistInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGROBJECTCATROW"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GRCOMPANY"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.saOptimistInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GRPROJECT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GRPROJECT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.saOptimistInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPROJECT"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GRDEPARTMENTCAT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GRDEPARTMENTCAT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.saOptimistInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDEPARTMENTCAT"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GRARTICLE"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GRARTICLE"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.saOptimistInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            End With
            .Add(field)

        End With
        ' The base query selects all columns of GROBJECTCATREL. The Query property below reads and
        ' replaces this value on the inner object.
        mData.Query = "SELECT * FROM GROBJECTCATREL"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "GRObjectCatRel"
        End Get
    End Property

    ''' <summary>
    ''' Init only forwards the call. The schema is already built by the SAFConnect setter, so
    ''' SAFConnect must be set before Init is called.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function

    ''' <summary>
    ''' A failed inner AddNew leaves through Exit Function, so it returns the default False. Unlike
    ''' Update, it keeps no error text. The AllowAddNew attribute reports False even when this call
    ''' succeeds.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Dim ret As Boolean
        ret = mData.AddNew
        If Not ret Then Exit Function
        'Call default
        ISAFObject_AddNew = ret
    End Function

    ''' <summary>
    ''' On failure the inner object's error description is copied into mErrorDescription before
    ''' returning False, so callers can read it through this wrapper's error-description attribute.
    ''' On success the old text stays.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        Dim ret As Boolean
        'Call default
        ret = mData.Update
        If Not ret Then mErrorDescription = CStr(mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription))
        If Not ret Then Exit Function
        ISAFObject_Update = ret
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    ''' <summary>
    ''' Delete forwards to the inner object regardless of the AllowDelete attribute, which this
    ''' class reports as False.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' Move and the record-step methods below forward unchanged; off and start keep the inner
    ''' object's meaning.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindDirectionAll) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Hands the new field set to the inner object directly; InitFields is not run again.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' Passes rows = -1 when no count is given; start, fields and includeBookmarks go through
    ''' unchanged.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reading forwards the name as is. Writing takes one of three paths: object values other than
    ''' strings use plain assignment, scalar values with a dot in the name go to a linked object,
    ''' and all other scalars use let_Field.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            'Send return object set
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                ' Object values go straight through even when pIndex holds a dot, so a dotted path
                ' is split only for scalars and strings.
                mData.Field(pIndex) = Value
            Else
                'Check if expanding path
                If InStr(1, pIndex, ".") > 0 Then
                    ' ForceQuery is turned on so the linked object field can be read as an
                    ' object here.
                    mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeForceQuery, True)
                    ' ForceQuery stays on after the write; nothing here resets it.
                    Dim p As Integer, obj As ISAFObject
                    p = InStr(1, pIndex, ".")
                    ' The name is split at the first dot. For GRCOMPANY.ID, p is 10, Left gives
                    ' GRCOMPANY (9 characters) and Mid from 11 gives ID, so the link field
                    ' GRCOMPANY is read as an object and its ID is set. Any further dots stay in
                    ' the remainder for that object's own Field setter.
                    obj = mData.Field(Left(pIndex, p - 1))
                    obj.Field(Mid(pIndex, p + 1)) = Value
                Else
                    ' let_Field is the value-setting form used for scalars and strings, matching
                    ' the let_Attributes branch in the Attributes setter.
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query read and write straight through to the inner object; setting Query
    ''' replaces the SELECT set in InitFields.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' On failure, mData's error text is copied so SAFObjectAttributeErrorDescription can return
    ''' it. It is not cleared on success, so it holds the last failure.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            ' When the inner check fails, Exit Property returns the default False. Past that
            ' check, valid is True, so both the EOF branch and the last line return True.
            Dim valid As Boolean
            valid = mData.IsValid
            If Not valid Then
                mErrorDescription = CStr(mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription))
                Exit Property
            End If
            If mData.EOF Then
                ISAFObject_IsValid = True
                Exit Property
            End If
            ISAFObject_IsValid = valid
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            ' The bookmark is passed through unchanged in both directions, so only values read
            ' from this object mean anything when set back.
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim prms As SAFParamsTypeLib.ISAFParams
            Select Case index
                ' Each read builds a new parameter set from the connection's Parent, so changes a
                ' caller makes to it do not affect later reads. Clustered and Primary name ID.
                ' Each of the four I_GRObjectCatRel_ groups has a Field_1 entry naming its single
                ' column, matching the SAFNormalIndex columns set in InitFields.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeDefaultParams
                    prms = mSAFConnect.Parent.newISAFParams
                    ParamsValue(prms, New String() {"Clustered"}) = "ID"
                    ParamsValue(prms, New String() {"Primary"}) = "ID"
                    ParamsValue(prms, New String() {"I_GRObjectCatRel_IDGRCOMPANY", "Field_1"}) = "IDGRCOMPANY"
                    ParamsValue(prms, New String() {"I_GRObjectCatRel_IDGRPROJECT", "Field_1"}) = "IDGRPROJECT"
                    ParamsValue(prms, New String() {"I_GRObjectCatRel_IDGRDEPARTMENTCAT", "Field_1"}) = "IDGRDEPARTMENTCAT"
                    ParamsValue(prms, New String() {"I_GRObjectCatRel_IDGRARTICLE", "Field_1"}) = "IDGRARTICLE"

                    Return prms
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    ' This returns this object's stored text (from a failed IsValid or Update),
                    ' not mData's.
                    Return mErrorDescription
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeAllowDelete
                    ' Deleting and adding records are always reported as not allowed, whatever
                    ' mData holds.
                    ISAFObject_Attributes = False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeAllowAddNew
                    ISAFObject_Attributes = False
                ' Only the four attributes above are answered here; every other index is read from
                ' the inner object.
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select

        End Get
        Set(ByVal Value As Object)
            ' This uses the same split as the Field setter: non-string objects use assignment, and
            ' scalars and strings use let_Attributes. Every attribute, including AllowDelete,
            ' AllowAddNew and ErrorDescription, is written to the inner object, so writing one of
            ' these does not change what the getter returns for it.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            ' Tag lives on the inner object, not in a field of this class.
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            ' The inner object is created only while mData is Nothing. A later set replaces
            ' mSAFConnect for this wrapper, but the inner object keeps the connection it was first
            ' given and its fields are not rebuilt.
            mSAFConnect = Value
            If mData Is Nothing Then
                ' The inner object comes from the connection's GetISAFObjectImpl. Its Parent is
                ' set to this wrapper before its connection, and InitFields runs last, once both
                ' are in place.
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                'First Set SAFConnect
                mData.SAFConnect = mSAFConnect

                'Then fields
                'Call default
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            ' Setting Parent does not touch the inner object, whose Parent stays this wrapper.
            mParent = Value
        End Set
    End Property

End Class
