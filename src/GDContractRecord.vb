' A COM-visible record type wraps an inner ISAFObject, mData, obtained from the connection, and
' passes nearly every ISAFObject member straight to it. Setting SAFConnect must come first: that
' setter creates mData, makes this object its parent, and builds the field list and query through
' InitFields, and every other member dereferences mData or mSAFConnect. The class's own behaviour
' is small. Execute routes "AfterUpdate" to a reference-field recalculation for one record ID, and
' the Field setter resolves dotted names through linked objects. Attributes supplies default index
' parameters and refuses add and delete. Failed Update or IsValid calls keep their error text for
' later reads. Option Compare Text makes string comparisons such as Select Case name
' case-insensitive, so "afterupdate" is treated as "AfterUpdate".
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
<ComVisible(True)>
<ProgID("GDContractRecord_NET.GDContractRecord")>
<ComDefaultInterface(GetType(ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
Public Class GDContractRecord
    Implements ISAFObject


''' <summary>
''' Assigned only by the SAFConnect setter; Execute and the DefaultParams attribute use its Parent
''' to create fresh parameter sets.
''' </summary>
Dim mSAFConnect As ISAFConnect
''' <summary>
''' Created once, on the first SAFConnect assignment, and Nothing until then, so any delegating
''' member called earlier fails with a null reference.
''' </summary>
Dim mData As ISAFObject
Dim mParent As ISAFObject
''' <summary>
''' Holds the error text from the last failed Update or IsValid check; it is never cleared on
''' success, so an older message stays readable until the next failure overwrites it.
''' </summary>
Dim mErrorDescription As String = ""


''' <summary>
''' Acts only when the parameters carry at least one "ID" entry, and then builds the filter from the
''' first one, e.g. ID 42 gives "ID=42" for type "GDContractRecord". No Return statement is reached,
''' so the function always yields Nothing.
''' </summary>
Public Function AfterUpdate(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object
	If SAFServFunctions.ParamsCount(pParams, "ID") >= 1 Then
		' The type name is read through the interface because ISAFObject_SAFType is private and
		' reachable only as ISAFObject.SAFType.
		SAFServFunctions.CalculateRefFields(mSAFConnect, CType(Me, ISAFObject).SAFType, "ID=" & SAFServFunctions.ParamsValue(pParams, "ID", "1"))
	End If

End Function


    ''' <summary>
    ''' Because params is ByRef, a set created here replaces the caller's Nothing. pID is never
    ''' passed on directly; it reaches the handlers only as the "ID" parameter.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' A nonzero pID counts as True, so Execute("AfterUpdate", , 42) stores 42 under "ID"
            ' and AfterUpdate filters on "ID=42"; with pID 0 no ID is stored and AfterUpdate does
            ' nothing.
            If pID Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        ' Every name other than AfterUpdate, compared without regard to case, is forwarded
        ' unchanged to the data object.
        Select Case name
            Case "AfterUpdate" : Return AfterUpdate(params)
            Case Else : Return mData.Execute(name, params)
        End Select
    End Function
    ''' <summary>
    ''' Rebuilds the data object's field definitions in a fixed order and then sets its query; it is
    ''' called only from the SAFConnect setter, once mData exists.
    ''' </summary>
    Private Sub InitFields()
        Dim field As ISAFField
        With mData.Fields
            ' Clearing first means a rerun cannot leave duplicate field definitions behind.
            .Clear()
            ' Each field follows the same steps: take a new definition from the collection,
            ' configure it, then Add it.
            field = .newField
            With field
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFR_fdMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SAFR_fdReadOnly) = True
                .IndexType = IndexTypeEnum.SAFPrimaryKeyIndex
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFFlags
                .Attributes(ISAFFieldAttributeEnum.SAFR_fdReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "RECORDDATE"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFR_fdGettable) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "QUANTITY"
                .FType = SAFDataType.SAFFloat
                .Attributes(ISAFFieldAttributeEnum.SAFR_fdGettable) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "ENDNUM"
                .FType = SAFDataType.SAFFloat
                .Attributes(ISAFFieldAttributeEnum.SAFR_fdGettable) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "DESCRIPTION"
                .FType = SAFDataType.SAFString
                .Attributes(ISAFFieldAttributeEnum.SAFR_fdGettable) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "BEGINNUM"
                .FType = SAFDataType.SAFFloat
                .Attributes(ISAFFieldAttributeEnum.SAFR_fdGettable) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "AMOUNTREF"
                .FType = SAFDataType.SAFFloat
                .Attributes(ISAFFieldAttributeEnum.SAFR_fdGettable) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "AMOUNT"
                .FType = SAFDataType.SAFFloat
                .Attributes(ISAFFieldAttributeEnum.SAFR_fdGettable) = True
            End With
            .Add(field)
            field = .newField
            With field
                ' Both foreign-key columns are read-only, stored and given a normal index; the
                ' DefaultParams attribute names matching indexes for them.
                .Name = "IDGDCONTRACTDEVICE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFR_fdReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.SAFR_fdStored) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGDCONTRACT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFR_fdReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.SAFR_fdStored) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(field)
            field = .newField
            ' The link targets GDCONTRACTDEVICE with query "ID=<?>" and a link property named ID
            ' whose value is the local field name IDGDCONTRACTDEVICE; GDCONTRACT below has the
            ' same shape. A dotted Field name whose first part is one of these fields goes through
            ' this link.
            With field
                .Name = "GDCONTRACTDEVICE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GDCONTRACTDEVICE"
                .LinkAttributes = LinkAttributeEnum.SAFR_lnVirtual
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGDCONTRACTDEVICE"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GDCONTRACT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GDCONTRACT"
                .LinkAttributes = LinkAttributeEnum.SAFR_lnVirtual
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGDCONTRACT"
                End With
            End With
            .Add(field)
        End With
        ' The query is set only after the field list is complete.
        mData.Query = "SELECT * FROM GDCONTRACTRECORD"
    End Sub
    ''' <summary>
    ''' Fixed type name; AfterUpdate passes it to CalculateRefFields.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "GDContractRecord"
        End Get
    End Property
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function
    ''' <summary>
    ''' The result is assigned through the function name. On failure the data object's error
    ''' description is copied so that Attributes can report it afterwards.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update
        If Not ISAFObject_Update Then mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
    End Function
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function
    ''' <summary>
    ''' Navigation, counting, requery and search members from here on pass their arguments to the
    ''' data object unchanged.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDirectionAll) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' The getter passes the name through as is, while the setter splits a dotted name and writes
    ''' through the linked object.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' A non-string object value is always assigned directly, even when the name contains a
            ' dot.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' ForceQuery is switched on before the linked object is read through the first
                ' part of the name.
                mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeForceQuery) = True
                ' The split is at the first dot only: for "GDCONTRACT.NAME" p is 11, so the link
                ' field read is "GDCONTRACT" and "NAME" is set on it. Any further dots stay in the
                ' part handed to the linked object.
                Dim p As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim obj As ISAFObject = mData.Field(Left(pIndex, p - 1))
                obj.Field(Mid(pIndex, p + 1)) = value
            Else
                mData.Field(pIndex) = value
            End If
        End Set

    End Property
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property
    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property
    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property
    ''' <summary>
    ''' Returns False and stores the data object's error text when the record is invalid; otherwise
    ''' it returns True, including at EOF.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim b As Boolean = mData.IsValid
            If Not b Then
                ' The data object's error text is kept here so
                ' Attributes(SAFObjectAttributeErrorDescription) can return it after the check fails.
                mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                Return False
            ElseIf mData.EOF() Then
                Return True
            Else
                Return b
            End If

        End Get
    End Property
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property
    ''' <summary>
    ''' The read side answers four attributes locally and forwards every other index to the data
    ''' object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeDefaultParams
                    Dim prs As SAFParamsTypeLib.ISAFParams
                    ' A fresh parameter set is built on every read, so changes a caller makes to
                    ' it do not persist.
                    prs = mSAFConnect.Parent.newISAFParams
                    ' ID is declared both clustered and primary, matching the primary-key index
                    ' given to the ID field in InitFields.
                    SAFServFunctions.ParamsValue(prs, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(prs, "Primary") = "ID"
                    ' Each named index lists its single column under "Field_1", one for each
                    ' foreign-key field defined in InitFields.
                    SAFServFunctions.ParamsValue(prs, "I_GDContractRecord_IDGDCONTRACTDEVICE", "Field_1") = "IDGDCONTRACTDEVICE"
                    SAFServFunctions.ParamsValue(prs, "I_GDContractRecord_IDGDCONTRACT", "Field_1") = "IDGDCONTRACT"
                    Return prs
                ' The locally stored text is returned rather than the data object's own
                ' description, so the message from the last failed Update or IsValid survives
                ' later calls.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription : Return mErrorDescription
                ' This record type always reports that records may not be deleted or added,
                ' whatever the data object holds.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowDelete : Return False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowAddNew : Return False
                ' All remaining attributes come from the data object.
                Case Else : Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Both branches make the same assignment, so every value is passed to the data object.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.Attributes(index) = value
            End If
        End Set
    End Property
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Writing this property is the initialisation step for the whole object.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal pSetConnect As ISAFConnect)
            mSAFConnect = pSetConnect
            ' Only the first assignment creates the data object. Later assignments replace
            ' mSAFConnect, but mData keeps the connection it was given first.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Parent and connection are set on the data object before InitFields runs, so the
                ' field definitions are built on a fully wired object.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If

        End Set
    End Property
    ''' <summary>
    ''' The value is kept only here and is not passed to the data object, whose parent stays this
    ''' wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class
