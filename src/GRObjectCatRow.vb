' Wraps a generic data object (mData) that the connection supplies and presents it over COM as one
' row type with a fixed field layout. Setting SAFConnect has to happen before any other member is
' used: it creates mData, makes this wrapper its parent and builds the fields and query through
' InitFields. Nearly every ISAFObject member is then forwarded straight to mData. The members that
' add their own behaviour are Update, which fills DXCODE and clears a flag bit; Execute, which
' sends "AfterUpdate" to a reference-field recalculation; Field, which resolves dotted paths; and
' Attributes, which answers some keys locally. Option Compare Text makes string comparisons such
' as the Select Case in Execute case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

''' <summary>
''' ClassInterfaceType.None with ISAFObject as the default interface means COM clients reach the
''' class only through ISAFObject, so its Private implementing members are still callable that way.
''' </summary>
<ComVisible(True), ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject)), ClassInterface(ClassInterfaceType.None), ProgId("GRObjectCatRow_NET.GRObjectCatRow")> _
Public Class GRObjectCatRow
    Implements ISAFObject

#Region "mData and mSAFConnect"
    ''' <summary>
    ''' Connection assigned through the SAFConnect property; used to create parameter objects and
    ''' passed to the reference-field recalculation.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the actual data work. It stays Nothing until SAFConnect is first set,
    ''' so any earlier call that touches it fails.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent as seen by callers of this wrapper; mData's own Parent is this object, not this
    ''' value.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Holds the detailed error from the last failed IsValid. A later successful check does not
    ''' reset it. It is read back through Attributes(SAFObjectAttributeErrorDescription).
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Before saving, a row with an empty DXCode gets a new GUID string, which fits within the
    ''' 127-character DXCODE field. SYS_FLAGS is then rewritten as x And (x Xor 256), which clears
    ''' only the 256 bit: 300 gives 300 And 44 = 44, while 44 gives 44 And 300 = 44 and is left
    ''' unchanged.
    ''' </summary>
    Private Overloads Function Update() As Boolean Implements ISAFObject.Update
        If mData.Field("DXCode") = "" Then
            mData.Field("DXCode") = Guid.NewGuid().ToString
        End If
        'SYS_FLAGS
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)    'Reset the modified bit
        ' The result of mData.Update is returned as is. On failure its error text is copied so
        ' that Attributes(ErrorDescription) on this wrapper reports it.
        Update = mData.Update
        If Not Update Then mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
    End Function

#End Region

#Region "   Methods"

#Region "   AfterUpdate"
    ''' <summary>
    ''' Recalculates reference fields for the row whose ID is passed in pParams, filtering by this
    ''' object's SAFType. For ID 42 the filter is "ID=42". Nothing happens when no ID parameter is
    ''' present, and the function returns Nothing in every case.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object
        If SAFServFunctions.ParamsCount(pParams, "ID") >= 1 Then
            SAFServFunctions.CalculateRefFields(mSAFConnect, SAFType, "ID=" & SAFServFunctions.ParamsValue(pParams, "ID"))
        End If
    End Function
#End Region

#Region "   Execute"
    ''' <summary>
    ''' Single entry point for named actions. With no params passed, a fresh set is created and,
    ''' only when pID is non-zero, given that ID. Because params is ByRef, a caller that passed
    ''' Nothing in a variable gets the new object back. Example: Execute("AfterUpdate", Nothing, 42)
    ''' builds params with ID=42 and leads to the "ID=42" recalculation.
    ''' </summary>
    Private Overloads Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            ' create the parameters and set the ID
            params = mSAFConnect.Parent.newISAFParams    ' create the params. The NET type is returned
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID") = pID
            End If
        End If
        ' Under Option Compare Text, "afterupdate" in any letter case also matches. Every other
        ' name goes to mData.Execute with the same params.
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
        End Select
        Return mData.Execute(name, params)
    End Function
#End Region

#Region "   InitFields"
    ''' <summary>
    ''' Clears the field collection and rebuilds the full layout in order. It runs only once, from
    ''' the SAFConnect setter when mData is first created. Each field comes from a fresh newField
    ''' call before it is added.
    ''' </summary>
    Private Sub InitFields()
        Dim mFields As SAFTypeLibNET.ISAFFields = mData.Fields
        ' clear the Fields collection
        mFields.Clear()
        Dim mField As SAFTypeLibNET.ISAFField
        ' create a new field
        mField = mFields.newField

        ' the ID field
        With mField
            ' Integer primary key. The link fields GROBJECTCATRECORD and GROBJECTCATREL match
            ' child rows against it.
            .Name = "ID"
            .FType = SAFTypeLibNET.SAFDataType.SAFInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafPrimaryKey) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafQUnique) = True
            .IndexType = IndexTypeEnum.SAFPrimaryKeyIndex
        End With
        ' add the field to the collection
        ' NOTE: you can now reuse the same variable if you don't need it elsewhere
        mFields.Add(mField)
        mField = mFields.newField
        ' SYS_FLAGS
        With mField
            ' Integer flag set whose 256 bit Update clears on every save.
            .Name = "SYS_FLAGS"
            .FType = SAFTypeLibNET.SAFDataType.SAFInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafQUnique) = True
        End With
        mFields.Add(mField)

        'The Following Fields are pre-defined.
        mField = mFields.newField
        ' RATIO
        With mField
            .Name = "RATIO"
            .FType = SAFDataType.SAFFloat
            .Attributes(ISAFFieldAttributeEnum.isafUpdatable) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' QUANTITY
        With mField
            .Name = "QUANTITY"
            .FType = SAFDataType.SAFFloat
            .Attributes(ISAFFieldAttributeEnum.isafUpdatable) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' ENDDATE
        With mField
            .Name = "ENDDATE"
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.isafUpdatable) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' DXCODE
        With mField
            ' Unique-indexed code that Update fills with a GUID when it is empty. The index
            ' matches the U_GRObjectCatRow_DXCODE entry in the default params.
            .Name = "DXCODE"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.isafVisible) = True
            .Attributes(ISAFFieldAttributeEnum.isafUpdatable) = True
            .IndexType = IndexTypeEnum.SAFUniqueIndex
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' DEVICENO
        With mField
            .Name = "DEVICENO"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.isafVisible) = True
            .Attributes(ISAFFieldAttributeEnum.isafUpdatable) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' DEVICEDATA
        With mField
            .Name = "DEVICEDATA"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.isafVisible) = True
            .Attributes(ISAFFieldAttributeEnum.isafUpdatable) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' BEGINNUM
        With mField
            .Name = "BEGINNUM"
            .FType = SAFDataType.SAFFloat
            .Attributes(ISAFFieldAttributeEnum.isafUpdatable) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' BEGINDATE
        With mField
            .Name = "BEGINDATE"
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.isafUpdatable) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        'AMOUNTREF
        With mField
            .Name = "AMOUNTREF"
            .FType = SAFDataType.SAFFloat
            .Attributes(ISAFFieldAttributeEnum.isafUpdatable) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        'AMOUNT
        With mField
            .Name = "AMOUNT"
            .FType = SAFDataType.SAFFloat
            .Attributes(ISAFFieldAttributeEnum.isafUpdatable) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' IDGROBJECTCAT
        With mField
            ' Mandatory key that the GROBJECTCAT link resolves. It is also the clustering column
            ' in the default params.
            .Name = "IDGROBJECTCAT"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.isafQUnique) = True
            .Attributes(ISAFFieldAttributeEnum.isafMandatory) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' IDAMOUNTFORMULA
        With mField
            ' Mandatory key read by the AMOUNTFORMULA link.
            .Name = "IDAMOUNTFORMULA"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.isafQUnique) = True
            .Attributes(ISAFFieldAttributeEnum.isafMandatory) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' IDQUANTITYFORMULA
        With mField
            ' Mandatory key read by the QUANTITYFORMULA link.
            .Name = "IDQUANTITYFORMULA"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.isafQUnique) = True
            .Attributes(ISAFFieldAttributeEnum.isafMandatory) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' IDGRARTICLE
        With mField
            ' Mandatory key with a normal index, matching the I_GRObjectCatRow_IDGRARTICLE entry
            ' in the default params. The GRARTICLE link resolves it.
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.isafQUnique) = True
            .Attributes(ISAFFieldAttributeEnum.isafMandatory) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' GROBJECTCAT
        With mField
            ' Single-object link. The LinkProperty pairs the target column ID with this row's
            ' IDGROBJECTCAT field, which fits the "ID=<?>" query.
            .Name = "GROBJECTCAT"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GROBJECTCAT"
            .LinkAttributes = LinkAttributeEnum.isafOBJNodeFlag
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGROBJECTCAT"
            End With
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' GROBJECTCATRECORD
        With mField
            ' Link in the other direction: it lists GROBJECTCATRECORD rows whose IDGROBJECTCATROW
            ' equals this row's ID. Its flags are combined with + rather than Or.
            .Name = "GROBJECTCATRECORD"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GROBJECTCATRECORD"
            .LinkAttributes = LinkAttributeEnum.isafMULTIPLE + LinkAttributeEnum.isafPRIVATE + LinkAttributeEnum.isafOBJListFlag
            .LinkQuery = "IDGROBJECTCATROW=<?>"
            With .LinkProperty
                .Name = "IDGROBJECTCATROW"
                .Value = "ID"
            End With
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' AMOUNTFORMULA
        With mField
            .Name = "AMOUNTFORMULA"
            .FType = SAFDataType.SAFLink
            ' AMOUNTFORMULA and QUANTITYFORMULA point at the same object type and differ only in
            ' which local key field fills the ID placeholder.
            .LinkObject = "GRCONTRACTFORMULA"
            .LinkAttributes = LinkAttributeEnum.isafOBJNodeFlag
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDAMOUNTFORMULA"
            End With
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' QUANTITYFORMULA
        With mField
            .Name = "QUANTITYFORMULA"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GRCONTRACTFORMULA"
            .LinkAttributes = LinkAttributeEnum.isafOBJNodeFlag
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDQUANTITYFORMULA"
            End With
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' GRARTICLE
        With mField
            .Name = "GRARTICLE"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.isafOBJNodeFlag
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        mFields.Add(mField)

        mField = mFields.newField
        ' GROBJECTCATREL
        With mField
            ' Built like GROBJECTCATRECORD, but lists GROBJECTCATREL rows that point back to this
            ' row's ID.
            .Name = "GROBJECTCATREL"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GROBJECTCATREL"
            .LinkAttributes = LinkAttributeEnum.isafMULTIPLE + LinkAttributeEnum.isafPRIVATE + LinkAttributeEnum.isafOBJListFlag
            .LinkQuery = "IDGROBJECTCATROW=<?>"
            With .LinkProperty
                .Name = "IDGROBJECTCATROW"
                .Value = "ID"
            End With
        End With
        mFields.Add(mField)

        ' The query is assigned only after all fields exist. It reads every column of the
        ' GROBJECTCATROW table.
        mData.Query = "SELECT * FROM GROBJECTCATROW"
    End Sub

#End Region

#End Region

#Region "   ISAFObject"

    ''' <summary>
    ''' Type name reported to callers. AfterUpdate also passes it to the reference-field
    ''' recalculation.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "GRObjectCatRow"
        End Get
    End Property

    ''' <summary>
    ''' This member and the ones below that have no logic of their own forward to mData unchanged,
    ''' so their behaviour is mData's behaviour.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Overloads Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDirectionAll) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads always go directly to mData.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is also true for strings, so strings are excluded here explicitly. Any
            ' other object goes straight to mData without any path handling.
            If IsReference(Value) AndAlso TypeOf (Value) IsNot String Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name sets a field on the object held in a link field. For
                ' "GRARTICLE.NAME", lDot is 10, Left gives "GRARTICLE" and Mid gives "NAME". Only
                ' the first dot splits the name; any remaining dots are left for the inner object
                ' to handle. ForceQuery is set on mData before the inner object is read.
                If InStr(1, pIndex, ".") > 0 Then
                    mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeForceQuery) = True
                    Dim lDot As Integer = InStr(1, pIndex, ".")
                    Dim pObject As SAFTypeLibNET.ISAFObject = mData.Field(Left(pIndex, lDot - 1))
                    pObject.Field(Mid(pIndex, lDot + 1)) = Value
                Else
                    mData.Field(pIndex) = Value
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property


    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' When mData reports the row invalid, its error text is saved for Attributes and False is
    ''' returned. Otherwise the result is True, whether or not the cursor is at EOF.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim ret As Boolean = mData.IsValid()
            If Not ret Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                Return False
            End If
            If mData.EOF Then
                Return True
            End If
            Return ret
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Some attribute keys are answered here and never reach mData; the rest are forwarded.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Builds a new parameter set on every call. It names IDGRObjectCat as the
                ' clustering column and ID as the primary key, declares a unique index on DXCODE
                ' and an index on IDGRARTICLE, matching the IndexType values set in InitFields.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeDefaultParams
                    Dim mClustering As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(mClustering, "Clustered") = "IDGRObjectCat"
                    SAFServFunctions.ParamsValue(mClustering, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(mClustering, "U_GRObjectCatRow_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(mClustering, "U_GRObjectCatRow_DXCODE", "Field_1") = "DXCODE"
                    SAFServFunctions.ParamsValue(mClustering, "I_GRObjectCatRow_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    Return mClustering
                Case ISAFObjectAttributeEnum.SAFObjectAttributeRelatedObjects
                    ' VB array bounds are upper limits, so (3, 2) gives 4 rows of 3 columns. Each
                    ' row holds a related type, its column that refers to this row's ID, and a
                    ' flag that is True only for GDContractRow.
                    Dim mMemberQuery As Object(,) = New Object(3, 2) {}

                    'GDContractRow
                    mMemberQuery(0, 0) = "GDContractRow"
                    mMemberQuery(0, 1) = "IDGROBJECTCATROW"
                    mMemberQuery(0, 2) = True

                    'GRObjectCatRecord
                    mMemberQuery(1, 0) = "GRObjectCatRecord"
                    mMemberQuery(1, 1) = "IDGROBJECTCATROW"
                    mMemberQuery(1, 2) = False

                    'GPCReportRow
                    mMemberQuery(2, 0) = "GPCReportRow"
                    mMemberQuery(2, 1) = "IDGROBJECTCATROW"
                    mMemberQuery(2, 2) = False

                    'GRObjectCatRel
                    mMemberQuery(3, 0) = "GRObjectCatRel"
                    mMemberQuery(3, 1) = "IDGROBJECTCATROW"
                    mMemberQuery(3, 2) = False
                    Return mMemberQuery
                ' Returns the text stored by the last failed Update or IsValid, not mData's
                ' current text.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    Return mErrorDescription
                ' Deleting and adding records always report False here and are never passed
                ' through to mData.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowDelete
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowAddNew
                    Return False
                ' Any key not handled above is answered by mData.
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Both branches store the value on mData, so setting a key such as AllowDelete never
            ' changes what the getter above returns for it.
            If IsReference(Value) AndAlso TypeOf (Value) IsNot String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates mData from the connection, links it back to this wrapper and
    ''' builds the fields. Later assignments only replace mSAFConnect: mData keeps the connection it
    ''' was first given, and the fields are not rebuilt.
    ''' </summary>
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned only; nothing else in this class reads it.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
