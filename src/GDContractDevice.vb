' Exposes the rows of the GDCONTRACTDEVICE table as a COM object by wrapping an inner ISAFObject,
' mData, that the connection supplies; nearly every ISAFObject member is forwarded to it
' unchanged. Assigning SAFConnect is what creates mData, makes this object its parent and calls
' InitFields, which defines the thirteen fields, the three links and the base query. So SAFConnect
' must be set before any other member except SAFType and Parent, or mData is still Nothing. What
' the class adds itself is in Attributes, which answers index definitions, related objects, the
' last error text and the add/delete permissions, and in the Field setter, which can write through
' a link using a dotted name.
Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Runtime.InteropServices

''' <summary>
''' ClassInterfaceType.None together with ComDefaultInterface means COM clients see only ISAFObject,
''' which is why every member can be Private and is still reachable through that interface.
''' </summary>
<ComDefaultInterface(GetType(ISAFObject)), ComVisible(True), ProgId("GDContractDevice_NET.GDContractDevice"), ClassInterface(ClassInterfaceType.None)> _
Public Class GDContractDevice
    Implements ISAFObject

    ''' <summary>
    ''' Connection given through SAFConnect; Execute and Attributes use its Parent to create new
    ''' parameter sets.
    ''' </summary>
    Dim mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the rows and does the real work; Nothing until the first SAFConnect
    ''' assignment and not replaced after it.
    ''' </summary>
    Dim mData As ISAFObject
    ''' <summary>
    ''' Held only for the Parent property; mData's own Parent is this object, not this value.
    ''' </summary>
    Dim mParent As ISAFObject

    ''' <summary>
    ''' Last failure text copied from mData by Update or IsValid; starts empty and is what
    ''' Attributes returns for SAFObjectAttributeErrorDescription.
    ''' </summary>
    Dim mErrorDescription As String = ""

    ''' <summary>
    ''' When no params are passed, a new set is created from the connection, and because params is
    ''' ByRef the caller gets that set back. If params is supplied, pID is ignored entirely. Either
    ''' way the call is forwarded to mData.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' The Integer is tested as a Boolean, so 0 skips the entry and any other value,
            ' negative included, is stored through ParamsValue under "ID" and "1".
            If pID Then
                ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Builds the field list and base query of mData; called only from the SAFConnect setter, right
    ''' after mData is created.
    ''' </summary>
    Private Sub InitFields()
        Dim lField As ISAFField
        With mData.Fields
            ' Clearing first means the list is rebuilt rather than appended to; the order of the
            ' Add calls below is the order of the fields.
            .Clear()
            ' Every field follows the same pattern: newField creates it, the With block sets name,
            ' type and attributes, and it joins the list only when Add runs.
            lField = .newField
            With lField
                .Name = "ID"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.sadsaIsID) = True
                .Attributes(ISAFFieldAttributeEnum.sadsaReadOnly) = True
                .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.SAFPrimaryKeyIndex
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "SYS_FLAGS"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFFlags
                .Attributes(ISAFFieldAttributeEnum.sadsaReadOnly) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "RATIO"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFFloat
                .Attributes(ISAFFieldAttributeEnum.sadsaIsRequired) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "ENDDATE"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.sadsaIsRequired) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "DEVICENO"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFString
                ' DEVICENO and DEVICEDATA are both limited to 127 characters and are marked
                ' nullable as well as required.
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sadsaCanBeNull) = True
                .Attributes(ISAFFieldAttributeEnum.sadsaIsRequired) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "DEVICEDATA"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sadsaCanBeNull) = True
                .Attributes(ISAFFieldAttributeEnum.sadsaIsRequired) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "BEGINNUM"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFFloat
                .Attributes(ISAFFieldAttributeEnum.sadsaIsRequired) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "BEGINDATE"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.sadsaIsRequired) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' IDGDCONTRACT and IDGRDEVICETYPE are read-only and indexed. The index names
                ' returned for SAFObjectAttributeDefaultParams refer to them, so renaming a field
                ' here means renaming it there too.
                .Name = "IDGDCONTRACT"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.sadsaReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.sadsaIsMandatory) = True
                .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGRDEVICETYPE"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.sadsaReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.sadsaIsMandatory) = True
                .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Link to GDCONTRACTRECORD rows: LinkQuery carries a <?> placeholder and
                ' LinkProperty pairs the linked object's IDGDCONTRACTDEVICE column with this
                ' object's ID field. Its flags include dlaDelChild, and RelatedObjects lists
                ' GDContractRecord by the same column.
                .Name = "GDCONTRACTRECORD"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GDCONTRACTRECORD"
                .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.dlaObjLink Or Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.dlaMemberQuery Or Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.dlaDelChild
                .LinkQuery = "IDGDCONTRACTDEVICE=<?>"
                With .LinkProperty
                    .Name = "IDGDCONTRACTDEVICE"
                    .Value = "ID"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' GDCONTRACT and GRDEVICETYPE are master links; each pairs the linked object's ID
                ' with this object's IDGDCONTRACT or IDGRDEVICETYPE, the two read-only indexed
                ' columns declared above.
                .Name = "GDCONTRACT"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GDCONTRACT"
                .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.dlaMasterLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGDCONTRACT"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRDEVICETYPE"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GRDEVICETYPE"
                .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.dlaMasterLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDEVICETYPE"
                End With
            End With
            .Add(lField)
        End With
        ' The base query reads every column of GDCONTRACTDEVICE; setting the Query property later
        ' replaces it.
        mData.Query = "SELECT * FROM GDCONTRACTDEVICE"
    End Sub


    ''' <summary>
    ''' A fixed name that does not touch mData, so it can be read before SAFConnect is set.
    ''' </summary>
    Private ReadOnly Property [SAFType]() As String Implements ISAFObject.SAFType
        Get
            [SAFType] = "GDContractDevice"
        End Get
    End Property


    ''' <summary>
    ''' Init, AddNew, CancelUpdate, Delete, Move and the record navigation calls below only forward
    ''' to mData, so each throws a NullReferenceException if SAFConnect has not been set.
    ''' </summary>
    Private Function [Init]() As Boolean Implements ISAFObject.Init
        [Init] = mData.Init()
    End Function


    ''' <summary>
    ''' Forwards to mData even though Attributes reports SAFObjectAttributeAllowAddNew as False;
    ''' that reported value does not block this call.
    ''' </summary>
    Private Function [AddNew]() As Boolean Implements ISAFObject.AddNew
        [AddNew] = mData.AddNew()
    End Function


    ''' <summary>
    ''' Only a failed Update refreshes mErrorDescription; a successful one leaves the previous text
    ''' in place.
    ''' </summary>
    Private Function [Update]() As Boolean Implements ISAFObject.Update
        [Update] = mData.Update()
        If Not [Update] Then mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate()
    End Function


    ''' <summary>
    ''' Like AddNew, this forwards regardless of SAFObjectAttributeAllowDelete reading False.
    ''' </summary>
    Private Function [Delete]() As Boolean Implements ISAFObject.Delete
        [Delete] = mData.Delete()
    End Function


    Private Function [Move](ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        [Move] = mData.Move(off, start)
    End Function


    Private Function [FirstRec]() As Boolean Implements ISAFObject.FirstRec
        [FirstRec] = mData.FirstRec()
    End Function


    Private Function [LastRec]() As Boolean Implements ISAFObject.LastRec
        [LastRec] = mData.LastRec()
    End Function


    Private Function [PrevRec]() As Boolean Implements ISAFObject.PrevRec
        [PrevRec] = mData.PrevRec()
    End Function


    Private Function [NextRec]() As Boolean Implements ISAFObject.NextRec
        [NextRec] = mData.NextRec()
    End Function


    Private ReadOnly Property [Count]() As Integer Implements ISAFObject.Count
        Get
            [Count] = mData.Count
        End Get
    End Property


    Private Function [Requery](Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        [Requery] = mData.Requery(memberQuery, deep, localQuery)
    End Function


    Private Function [Find](ByVal vFind As String, Optional ByVal direction As Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum = Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum.SAFFindDirectionAll) As Boolean Implements ISAFObject.Find
        [Find] = mData.Find(vFind, direction)
    End Function


    Private Function [ChangeStructure](ByVal newFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        [ChangeStructure] = mData.ChangeStructure(newFields)
    End Function


    Private ReadOnly Property [LinkProperty]() As Mellaria.SAF.SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            [LinkProperty] = mData.LinkProperty
        End Get
    End Property


    ''' <summary>
    ''' rows defaults to -1 and includeBookmarks to True; all four arguments reach mData unchanged.
    ''' </summary>
    Private Function [GetRows](Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        [GetRows] = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function


    Private ReadOnly Property [Fields]() As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            [Fields] = mData.Fields
        End Get
    End Property


    ''' <summary>
    ''' Reading passes any name, dotted or not, straight to mData; only the setter splits a dotted
    ''' name.
    ''' </summary>
    Private Property [Field](ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            [Field] = mData.Field(pIndex)
        End Get
        Set(ByVal nValue As Object)
            ' Object references other than strings are assigned with property-set semantics, while
            ' strings and value types go through let_Field. A dotted name with an object value
            ' also takes this branch and is not split.
            If IsReference(nValue) AndAlso Not TypeOf nValue Is String Then
                mData.Field(pIndex) = nValue

            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' ForceQuery is switched on for this object before the linked field is written. It
                ' is not switched back here.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeForceQuery, True)
                ' The name is split at its first dot: for "GDCONTRACT.X" i is 11, Left gives
                ' "GDCONTRACT" and Mid from 12 gives "X", so the linked object receives the write.
                ' The part before the dot must name a field holding an ISAFObject, or the CType
                ' fails.
                Dim i As Integer = InStr(1, pIndex, ".")
                With CType(mData.Field(Left(pIndex, i - 1)), ISAFObject)
                    .Field(Mid(pIndex, i + 1)) = nValue
                End With

            Else
                mData.let_Field(pIndex, nValue)

            End If
        End Set
    End Property


    ''' <summary>
    ''' Order, Filter and Query keep no state of their own; each reads and writes mData directly.
    ''' </summary>
    Private Property [Order]() As String Implements ISAFObject.Order
        Get
            [Order] = mData.Order
        End Get
        Set(ByVal nValue As String)
            mData.Order() = nValue
        End Set
    End Property


    Private Property [Filter]() As String Implements ISAFObject.Filter
        Get
            [Filter] = mData.Filter
        End Get
        Set(ByVal nValue As String)
            mData.Filter() = nValue
        End Set
    End Property


    ''' <summary>
    ''' Setting Query replaces the SELECT that InitFields placed on mData.
    ''' </summary>
    Private Property [Query]() As String Implements ISAFObject.Query
        Get
            [Query] = mData.Query
        End Get
        Set(ByVal nValue As String)
            mData.Query = nValue
        End Set
    End Property


    Private ReadOnly Property [BOF]() As Boolean Implements ISAFObject.BOF
        Get
            [BOF] = mData.BOF
        End Get
    End Property


    Private ReadOnly Property [EOF]() As Boolean Implements ISAFObject.EOF
        Get
            [EOF] = mData.EOF
        End Get
    End Property


    ''' <summary>
    ''' A failed check copies mData's error text into mErrorDescription, so Attributes can return it
    ''' later.
    ''' </summary>
    Private ReadOnly Property [IsValid]() As Boolean Implements ISAFObject.IsValid
        Get
            [IsValid] = mData.IsValid
            ' mErrorDescription is written only when validation or Update fails, so after a later
            ' success SAFObjectAttributeErrorDescription still returns the last failure text.
            If Not [IsValid] Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
            Else
                If mData.EOF Then [IsValid] = True
            End If
        End Get
    End Property


    Private Property [Bookmark]() As Object Implements ISAFObject.Bookmark
        Get
            [Bookmark] = mData.Bookmark
        End Get
        Set(ByVal nValue As Object)
            mData.Bookmark = nValue
        End Set
    End Property


    ''' <summary>
    ''' Five indexes are answered here without consulting mData, and every other index falls through
    ''' to it. The setter does not use this Select, so a value written for an overridden index
    ''' reaches mData but is not what this getter returns.
    ''' </summary>
    Private Property [Attributes](ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttributeDefaultParams
                    ' A new parameter set is built on every read: Clustered and Primary both name
                    ' ID, and two entries, each with a Field_1 key, name the IDGDCONTRACT and
                    ' IDGRDEVICETYPE columns.
                    Dim lIndexes As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams
                    ServFunctions.SAFServFunctions.ParamsValue(lIndexes, "Clustered") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(lIndexes, "Primary") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(lIndexes, "I_GDContractDevice_IDGDCONTRACT", "Field_1") = "IDGDCONTRACT"
                    ServFunctions.SAFServFunctions.ParamsValue(lIndexes, "I_GDContractDevice_IDGRDEVICETYPE", "Field_1") = "IDGRDEVICETYPE"
                    Return lIndexes
                Case ISAFObjectAttributeEnum.SAFObjectAttributeRelatedObjects
                    ' Dim (1, 2) gives two rows of three columns: the related object's name, its
                    ' column that holds this object's ID, and a flag that is False for
                    ' GDContractRecord and True for GDContractRow.
                    Dim lRelated(1, 2)
                    lRelated(0, 0) = "GDContractRecord"
                    lRelated(0, 1) = "IDGDCONTRACTDEVICE"
                    lRelated(0, 2) = False
                    lRelated(1, 0) = "GDContractRow"
                    lRelated(1, 1) = "IDGDCONTRACTDEVICE"
                    lRelated(1, 2) = True
                    Return lRelated
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    Return mErrorDescription
                ' Deleting and adding records always read as not allowed here, whatever mData
                ' holds. Setting them still passes through to mData.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowDelete
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowAddNew
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal nValue As Object)
            ' Same split as the Field setter: non-string object references use property-set
            ' assignment, everything else goes through let_Attributes.
            If IsReference(nValue) AndAlso Not TypeOf nValue Is String Then
                mData.Attributes(index) = nValue

            Else
                mData.let_Attributes(index, nValue)

            End If
        End Set
    End Property


    Private Property [Tag]() As Object Implements ISAFObject.Tag
        Get
            [Tag] = mData.Tag
        End Get
        Set(ByVal nValue As Object)
            mData.Tag = nValue
        End Set
    End Property

    ''' <summary>
    ''' Only the first assignment builds mData. A later one replaces mSAFConnect, which Execute and
    ''' Attributes use for new params, while mData keeps the connection it was given first.
    ''' Assigning Nothing as the first value throws when GetISAFObjectImpl is called on it.
    ''' </summary>
    Private Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stored in mParent; it never reaches mData, whose Parent the SAFConnect setter sets to
    ''' this object.
    ''' </summary>
    Private Property [Parent]() As ISAFObject Implements ISAFObject.Parent
        Get
            [Parent] = mParent
        End Get
        Set(ByVal nValue As ISAFObject)
            mParent = nValue
        End Set
    End Property
End Class
