' Wraps a generic SAF data object, kept in mData and obtained from the connection, as the
' GRObjectCatRecord type: it defines that object's fields, links and indexes, and passes most
' calls through to it. Setting SAFConnect is the entry point, since its first assignment creates
' mData, points mData's Parent back here and builds the field list; every other member needs
' SAFConnect set first. Execute routes "AfterUpdate" to a local handler and sends other commands
' to mData. Error text from a failed IsValid or Update is kept in mErrorDescription and read back
' through Attributes.
Option Compare Text

Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum

''' <summary>
''' COM exposes this class only through ISAFObject, because ClassInterfaceType.None generates no
''' class interface. Nearly every member forwards to mData. Its own logic is in AfterUpdate,
''' Execute, Field, Attributes, IsValid and the SAFConnect setter.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ProgId("GRObjectCatRecord_NET.GRObjectCatRecord")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class GRObjectCatRecord
    Implements ISAFObject
    
    ''' <summary>
    ''' Connection supplied through the SAFConnect property; Execute and Attributes also use its
    ''' Parent to create new params objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that receives almost every call; it stays Nothing until SAFConnect is first
    ''' assigned, so members that use it before then throw.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; mData's own Parent is always this wrapper,
    ''' not this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text captured by a failed Update or IsValid; it starts empty and is not reset
    ''' when a later call succeeds.
    ''' </summary>
    Private mErrorDescription as String = ""
    
    ''' <summary>
    ''' Does work only when the params hold at least one "ID" entry. It then passes the connection,
    ''' the type name from SAFType and a filter built as "ID=" plus that value (ID 42 gives "ID=42")
    ''' to CalculateRefFields. No return value is assigned, so Execute("AfterUpdate") yields
    ''' Nothing.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object

            If ParamsCount(pParams, _
                                "ID") >= 1 Then

                Call CalculateRefFields(mSAFConnect, Me.ISAFObject_SAFType(), "ID=" & ParamsValue(pParams, _
                                                                    "ID"))

            End If
    End Function
    
    ''' <summary>
    ''' params is ByRef, so a params object built here when the caller passes none is handed back to
    ''' the caller. pID is used only to build those new params; when params is supplied, pID is
    ''' ignored and not forwarded.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, _
                                        Optional ByRef params As ISAFParams = Nothing, _
                                        Optional ByVal pID As Integer = 0) As Object _
                Implements ISAFObject.Execute

        If params Is Nothing Then
        
            ' The new params come from the connection's Parent, which is why SAFConnect must
            ' already be set.
            params = mSAFConnect.Parent.newISAFParams()
            
            ' The Integer is tested as a Boolean, so any nonzero pID, negatives included, is
            ' stored as "ID". A pID of 0 leaves the new params without an ID, and AfterUpdate then
            ' does nothing.
            If pID Then
                ParamsValue(params, "ID", "1") = pID
            End If
        
        End If
        
        ' Under Option Compare Text this string match ignores case, so "afterupdate" also reaches
        ' the local handler.
        Select Case name
            
            Case "AfterUpdate"
            
                ISAFObject_Execute = AfterUpdate(params)
                
            Case Else
                
                ' Every other command name goes to mData with the same params, including any
                ' created above.
                ISAFObject_Execute = mData.Execute(name, params)
            
        End Select
        
    End Function
    
    ''' <summary>
    ''' Clears mData's field list and rebuilds it, so a repeat call does not add duplicates; it then
    ''' sets the base query. ID and SYS_FLAGS are key fields, the value fields are flagged
    ''' SAFCalculated, and the two ID columns of the related objects are mandatory keys with normal
    ''' indexes. Field names used here are repeated in the index params returned by Attributes, so
    ''' renaming one means changing both places.
    ''' </summary>
    Private Sub InitFields()
    
        Dim f As ISAFField
     
        With mData.Fields
        
            .Clear()
        
            ' Each field follows the same steps: newField, then name, type and attributes, then
            ' Add to the collection.
            f = .newField
            
            With f
                .Name = "ID"
                .FType = SAFFloat
                .Attributes(SAFMandatory) = True
                .Attributes(SAFIsKey) = True
                ' ID is the only field with a primary key index; Attributes also names ID as the
                ' Primary and Clustered index.
                .IndexType = SAFPrimaryKeyIndex
            End With
            
            Call .Add(f)
            
            f = .newField
            
            With f
                .Name = "SYS_FLAGS"
                .FType = SAFString
                .Attributes(SAFIsKey) = True
            End With
            
            Call .Add(f)
            
            f = .newField
            
            With f
                .Name = "RECORDDATE"
                .FType = SAFDateTime
                .Attributes(SAFCalculated) = True
            End With
            
            Call .Add(f)
            
            f = .newField
            
            With f
                .Name = "QUANTITY"
                .FType = SAFFloat
                .Attributes(SAFCalculated) = True
            End With
            
            Call .Add(f)
            
            f = .newField
            
            With f
                .Name = "ENDNUM"
                .FType = SAFFloat
                .Attributes(SAFCalculated) = True
            End With
            
            Call .Add(f)
            
            f = .newField
            
            With f
                .Name = "DESCRIPTION"
                .FType = SAFString
                .Attributes(SAFCalculated) = True
            End With
            
            Call .Add(f)
            
            f = .newField
            
            With f
                .Name = "BEGINNUM"
                .FType = SAFFloat
                .Attributes(SAFCalculated) = True
            End With
            
            Call .Add(f)
            
            f = .newField
            
            With f
                .Name = "AMOUNTREF"
                .FType = SAFFloat
                .Attributes(SAFCalculated) = True
            End With
            
            Call .Add(f)

            f = .newField
            
            With f
                .Name = "AMOUNT"
                .FType = SAFFloat
                .Attributes(SAFCalculated) = True
                
            End With
            
            Call .Add(f)

            f = .newField
            
            With f
                .Name = "IDGROBJECTCATROW"
                .FType = SAFFloat
                .Attributes(SAFMandatory) = True
                .Attributes(SAFIsKey) = True
                ' This column and IDGROBJECTCAT below supply the values that the two link fields
                ' at the end match on.
                .IndexType = SAFNormalIndex
            End With
            
            Call .Add(f)

            f = .newField
            
            With f
                .Name = "IDGROBJECTCAT"
                .FType = SAFFloat
                .Attributes(SAFMandatory) = True
                .Attributes(SAFIsKey) = True
                .IndexType = SAFNormalIndex
            End With
            
            Call .Add(f)

            f = .newField
            
            ' The link field pairs the linked object's ID with this record's IDGROBJECTCATROW
            ' through LinkProperty, and the query "ID=<?>" selects on that ID.
            With f
                .Name = "GROBJECTCATROW"
                .FType = SAFLink
                
                .LinkObject = "GROBJECTCATROW"
                ' The two link flags are combined by adding their enum values.
                .LinkAttributes = SAFLinkOnDisplay + SAFLinkFilter
                .LinkQuery = "ID=<?>"
                
                With .LinkProperty
                    
                    .Name = "ID"
                    .Value = "IDGROBJECTCATROW"
                
                End With
                
            End With

            .Add(f)

            f = .newField
            
            With f
                ' Same pattern as the row link above, but keyed on IDGROBJECTCAT.
                .Name = "GROBJECTCAT"
                .FType = SAFLink
                
                .LinkObject = "GROBJECTCAT"
                .LinkAttributes = SAFLinkOnDisplay + SAFLinkFilter
                .LinkQuery = "ID=<?>"
                
                With .LinkProperty
                    
                    .Name = "ID"
                    .Value = "IDGROBJECTCAT"
                
                End With
                
            End With

            .Add(f)
            
        End With
        
        ' Set only after the fields exist; the Query property can replace it later because it
        ' forwards to mData.Query.
        mData.Query = "SELECT * FROM GROBJECTCATRECORD"

    End Sub
    
    ''' <summary>
    ''' AfterUpdate also passes this fixed name to CalculateRefFields.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String _
            Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "GRObjectCatRecord"
        End Get
    End Property
    
    Private Function ISAFObject_Init() As Boolean _
            Implements ISAFObject.Init
        
        ISAFObject_Init = mData.Init()
        
    End Function
    
    Private Function ISAFObject_AddNew() As Boolean _
            Implements ISAFObject.AddNew
            
        ISAFObject_AddNew = mData.AddNew
    
    End Function
    
    Private Function ISAFObject_Update() As Boolean _
            Implements ISAFObject.Update
    
        ISAFObject_Update = mData.Update()
        ' A failed update copies only the error description, while IsValid requests description,
        ' source and debug info together.
        If Not ISAFObject_Update Then mErrorDescription = mData.Attributes(SAFObjectAttributeErrorDescription)
        
    End Function
    
    Private Function ISAFObject_CancelUpdate() As Boolean _
            Implements ISAFObject.CancelUpdate

        ISAFObject_CancelUpdate = mData.CancelUpdate()

    End Function
    
    Private Function ISAFObject_Delete() As Boolean _
            Implements ISAFObject.Delete
            
        ISAFObject_Delete = mData.Delete()

    End Function
    
    Private Function ISAFObject_Move(ByVal off As Integer, _
                                     Optional ByVal start As Object = Nothing) As Boolean _
            Implements ISAFObject.Move
            
        ISAFObject_Move = mData.Move(off, start)

    End Function
    
    Private Function ISAFObject_FirstRec() As Boolean _
            Implements ISAFObject.FirstRec
    
        ISAFObject_FirstRec = mData.FirstRec
    
    End Function
    
    Private Function ISAFObject_LastRec() As Boolean _
            Implements ISAFObject.LastRec
    
        ISAFObject_LastRec = mData.LastRec

    End Function
    
    Private Function ISAFObject_PrevRec() As Boolean _
            Implements ISAFObject.PrevRec
    
        ISAFObject_PrevRec = mData.PrevRec
    
    End Function
    
    Private Function ISAFObject_NextRec() As Boolean _
            Implements ISAFObject.NextRec
    
        ISAFObject_NextRec = mData.NextRec
    
    End Function
    
    Private ReadOnly Property ISAFObject_Count() As Integer _
        Implements ISAFObject.Count
        
        Get
       
            ISAFObject_Count = mData.Count

        End Get
        
    End Property
    
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
    
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDirectionAll) As Boolean _
        Implements ISAFObject.Find

        ISAFObject_Find = mData.Find(vFind, direction)
    
    End Function
        
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean _
        Implements ISAFObject.ChangeStructure
        
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
        
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty _
        Implements ISAFObject.LinkProperty

        Get
                
            ISAFObject_LinkProperty = mData.LinkProperty
        
        End Get
    
    End Property
        
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = - 1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object _
        Implements ISAFObject.GetRows
    
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)

    End Function
        
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields _
        Implements ISAFObject.Fields
                
        Get
            
            ISAFObject_Fields = mData.Fields
        
        End Get
                
    End Property

    ''' <summary>
    ''' Get always reads straight from mData; only Set does extra work.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object _
        Implements ISAFObject.Field

        Get
            
            ISAFObject_Field = mData.Field(pIndex)
        
        End Get

        Set(ByVal value As Object)
        
            ' An object value other than a string is stored as given, so a dotted name is not
            ' split for such values.
            If IsReference(value) AndAlso Not(TypeOf value Is String) Then
        
                mData.Field(pIndex) = value

            Else
        
                ' Only the first dot splits the name. For "GROBJECTCATROW.ID", i is 15, Left
                ' returns the 14 characters "GROBJECTCATROW" and Mid returns "ID". For "A.B.C",
                ' the remainder "B.C" goes unchanged to the linked object.
                If InStr(1, pIndex, ".") > 0 Then
                
                    ' ForceQuery is switched on for mData here and stays on after this call.
                    mData.Attributes(SAFObjectAttributeForceQuery) = True
                    
                    Dim i As Integer
                    
                    i = InStr(1, pIndex, ".")
                    
                    Dim o As ISAFObject
                    ' The part before the dot must name a field whose value is an ISAFObject, such
                    ' as the link fields from InitFields. Any other value cannot be assigned to o,
                    ' and Nothing makes the next line throw.
                    o = mData.Field(Left(pIndex, i - 1))
                    o.Field(Mid(pIndex, i + 1)) = Value

                Else
                    
                    mData.Field(pIndex) = value

                End If
    
            End If
        
        End Set
    
    End Property
    
    Private Property ISAFObject_Order() As String _
        Implements ISAFObject.Order
        
        Get
            
            ISAFObject_Order = mData.Order
        
        End Get
        
        Set(ByVal Value As String)
        
            mData.Order = value
        
        End Set
    
    End Property

    Private Property ISAFObject_Filter() As String _
        Implements ISAFObject.Filter
        
        Get
            
            ISAFObject_Filter = mData.Filter
        
        End Get
        
        Set(ByVal Value As String)
        
            mData.Filter = value
        
        End Set
    
    End Property

    Private Property ISAFObject_Query() As String _
        Implements ISAFObject.Query
        
        Get
            
            ISAFObject_Query = mData.Query
        
        End Get
        
        Set(ByVal Value As String)
        
            mData.Query = value
        
        End Set
    
    End Property
        
    Private ReadOnly Property ISAFObject_BOF() As Boolean _
        Implements ISAFObject.BOF
        
        Get
            
            ISAFObject_BOF = mData.BOF
        
        End Get
            
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean _
        Implements ISAFObject.EOF
        
        Get
            
            ISAFObject_EOF = mData.EOF
        
        End Get
            
    End Property
        
    ''' <summary>
    ''' The result is True only when mData reports valid and is not at EOF. At EOF the property
    ''' exits with its default False, so an empty set or a position past the last record reads as
    ''' not valid.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean _
        Implements ISAFObject.IsValid
        
        Get
            
            Dim Val As Boolean
            
            Val = mData.IsValid
            
            If Not Val Then
            
                ' The error attributes are read as one combined request and kept, so
                ' Attributes(SAFObjectAttributeErrorDescription) can return them after this check. The text
                ' is replaced only on the next failed check or Update and is never cleared on success.
                mErrorDescription = mData.Attributes( _
                    SAFObjectAttributeErrorDescription + _
                    SAFObjectErrorSource + _
                    SAFObjectErrorDebugInfo _
                )

                        
                ISAFObject_IsValid = False
            
                Exit Property
            
            End If
            
            If mData.EOF Then Exit Property
            
            ISAFObject_IsValid = Val
        
        End Get
            
    End Property
            
    Private Property ISAFObject_Bookmark() As Object _
        Implements ISAFObject.Bookmark
        
        Get

           ISAFObject_Bookmark = mData.Bookmark

        End Get
            
        Set(ByVal Value As Object)
        
            mData.Bookmark = Value
        
        End Set
    
    End Property

    ''' <summary>
    ''' Get answers four indexes locally and forwards every other index to mData. Set forwards every
    ''' index to mData, so setting AllowDelete or AllowAddNew changes nothing that Get returns.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object _
        Implements ISAFObject.Attributes
            
        Get
            
            Select Case index
            
                Case SAFObjectAttributeDefaultParams 'Colecci?n de v?nculos
                    
                    Dim oParams As ISAFParams
                    
                    ' A new params object is built on each read. It describes the indexes: ID as
                    ' primary and clustered, and one single-field index for each related-object ID
                    ' column. The index names embed the type and field names.
                    oParams = mSAFConnect.Parent.newISAFParams

                    ParamsValue(oParams, "Clustered") = "ID"
                    ParamsValue(oParams, "Primary") = "ID"
                    ParamsValue(oParams, "I_GRObjectCatRecord_IDGROBJECTCATROW", _
                            "Field_1") = "IDGROBJECTCATROW"
                    ParamsValue(oParams, "I_GRObjectCatRecord_IDGROBJECTCAT", _
                            "Field_1") = "IDGROBJECTCAT"
                    
                    ISAFObject_Attributes = oParams

            Case SAFObjectAttributeErrorDescription
                
                ' Returns the text saved by the last failed Update or IsValid, not mData's current
                ' error attribute.
                ISAFObject_Attributes = mErrorDescription
                
            ' Deleting and adding records are always reported as not allowed here, whatever mData
            ' holds. Unlisted attributes fall through to mData.
            Case SAFObjectAttributeAllowDelete
                
                ISAFObject_Attributes = False
        
            Case SAFObjectAttributeAllowAddNew
                
                ISAFObject_Attributes = False
            
            Case Else
                
                    ISAFObject_Attributes = mData.Attributes(index)
            
            End Select
        
        End Get
    
        Set(ByVal value As Object)
        
            If IsReference(value) AndAlso Not(TypeOf value Is String) Then
            
                mData.Attributes(index) = value
            
            Else

                mData.Attributes(index) = value
            
            End If
            
        End Set
            
    End Property

    Private Property ISAFObject_Tag() As Object _
        Implements ISAFObject.Tag
        
        Get
            
            ISAFObject_Tag = mData.Tag
        
        End Get
        
        Set(ByVal Value As Object)
        
            mData.Tag = Value
        
        End Set
            
    End Property
        
    ''' <summary>
    ''' Only the first assignment creates mData. Later assignments replace mSAFConnect alone, and
    ''' mData keeps the connection it was first given.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect _
        Implements ISAFObject.SAFConnect
        
        Get
            
            ISAFObject_SAFConnect = mSAFConnect
        
        End Get
        
        Set(ByVal Value As ISAFConnect)
        
            mSAFConnect = Value
        
            If mData Is Nothing Then
            
                ' Assigning Nothing before mData exists throws here. Parent and SAFConnect are set
                ' on mData before InitFields builds the fields on it.
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                
                InitFields
        
            End If
        
        End Set
            
    End Property
        

    ''' <summary>
    ''' Stored only for callers who read it back; nothing else in this class uses mParent.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject _
        Implements ISAFObject.Parent
        
        Get
            
            ISAFObject_Parent = mParent
        
        End Get
        
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
            
    End Property
                        
End Class
