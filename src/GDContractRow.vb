Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM-visible row object for the GDCONTRACTROW table that implements ISAFObject by wrapping a
''' generic inner object (mData) and forwarding almost every member to it. Because
''' ClassInterfaceType.None is set and ISAFObject is the default interface, COM clients see only the
''' interface members; the Private implementations are reachable through ISAFObject, and only
''' MoveRow is reachable through the class itself. The wrapper adds a fixed field schema, a default
''' sort order, fixed attribute answers such as index and related-object metadata, and dotted-path
''' field writes.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ProgId("GDContractRow_NET.GDContractRow"), System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> Public Class GDContractRow
    Implements ISAFObject

    ''' <summary>
    ''' Connection supplied through the SAFConnect setter; its Parent factory creates the params
    ''' objects used by Execute and Attributes, so it must be set before either of them is called.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the records, cursor and schema; it is created once, on the
    ''' first SAFConnect assignment, and stays Nothing until then, so any forwarding member called
    ''' earlier has no target.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Kept only for the Parent property; the inner object's own Parent is this wrapper, not this
    ''' value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text, filled from the inner object when Update fails or IsValid finds the row
    ''' invalid, and returned by the ErrorDescription attribute; it starts empty and a later
    ''' successful call does not reset it.
    ''' </summary>
    Private mErrorDescription As String = ""

    '---------------------------------------------------------
    Private Function Init() As Boolean Implements ISAFObject.Init
        ' Supplies a default sort only when the caller has not set one, so an Order assigned
        ' before Init takes precedence over "SortNo, ID".
        If mData.Order = "" Then
            mData.Order = "SortNo, ID"
        End If
        ' The inner Init result becomes this method's result; the two cursor moves that follow do
        ' not change it, and their own results are discarded.
        Init = mData.Init()
        ' Moving to the last record and then to the first leaves the cursor on the first row once
        ' Init returns; on an empty set both calls still run and their results are ignored.
        mData.LastRec()
        mData.FirstRec()
    End Function

    '---------------------------------------------------------
    Public Function MoveRow(ByRef pParams As ISAFParams) As Object
        ' Reached in three ways: directly as a public method, through Execute with the name
        ' "MoveRow", and from the Attributes getter for SAFMoveNext or SAFMovePrev; in every case
        ' the params object is passed unchanged to SAFServFunctions.MoveRecord, and its result is
        ' returned.
        Return SAFServFunctions.MoveRecord(pParams)
    End Function

    '---------------------------------------------------------
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        ' A fresh params object is created only when the caller passes none; because params is
        ' ByRef, that new instance flows back to the caller, and pID is used only on this path, so
        ' it is ignored whenever the caller supplies params.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' pID is an Integer whose omitted value Nothing equals 0, so an ID of 0 cannot be
            ' passed this way; for example, Execute("X", , 42) writes 42 under "ID" with "1" as
            ' the third argument, while Execute("X", , 0) writes nothing.
            If Not pID = Nothing Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Option Compare Text makes this Select Case compare without regard to case, so "moverow"
        ' or "MOVEROW" is also handled locally.
        Select Case name
            Case "MoveRow"
                Return MoveRow(params)
            Case Else
                ' Every other command name goes to the inner object, along with the same params,
                ' including any created above.
                Return mData.Execute(name, params)
        End Select
    End Function

    '---------------------------------------------------------
    Private Sub InitFields()
        ' Builds the complete schema of the inner object; it is called once, from the SAFConnect
        ' setter, after the inner object exists, and the Clear call first keeps a repeated call
        ' from adding every field twice.
        Dim lNewField As ISAFField
        With mData.Fields
            .Clear()

            ' Auto-incrementing integer primary key, marked invisible; "ID" is also named as
            ' "Primary" in the DefaultParams attribute.
            lNewField = .newField()
            With lNewField
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFAutoInc) = True
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .IndexType = IndexTypeEnum.SAFPrimaryKeyIndex
            End With
            .Add(lNewField)

            ' System flags column, stored as SAFFlags and kept invisible.
            lNewField = .newField()
            With lNewField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFFlags
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
            End With
            .Add(lNewField)

            'Regular saffields
            lNewField = .newField()
            ' Every field in this regular group carries SAFReadOnly; TYPE holds a single
            ' character.
            With lNewField
                .Name = "TYPE"
                .FType = SAFDataType.SAFString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                ' Integer column; the default Order built in Init sorts on it first and then on
                ' ID.
                .Name = "SORTNO"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "QUANTITY"
                .FType = SAFDataType.SAFFloat
                .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
            End With
            .Add(lNewField)

            ' NAME is the only regular field with the SAFIndex attribute, and it is limited to 127
            ' characters.
            lNewField = .newField()
            With lNewField
                .Name = "NAME"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFIndex) = True
                .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "ENDDATE"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "DESCRIPTION"
                .FType = SAFDataType.SAFText
                .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "BEGINDATE"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "AMOUNT"
                .FType = SAFDataType.SAFFloat
                .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "ALTQUANTITY"
                .FType = SAFDataType.SAFFloat
                .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
            End With
            .Add(lNewField)

            'Foreign key fields
            lNewField = .newField()
            ' Each foreign-key column is an invisible, hidden integer, and a link field further
            ' down names it as its LinkProperty value, so renaming a column here requires the same
            ' change in its link field.
            With lNewField
                .Name = "IDGDCONTRACT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGAREGISTER1"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGAREGISTER2"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGAREGISTER3"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGAREGISTER4"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGAREGISTER5"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGBREGISTER1"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGBREGISTER2"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGBREGISTER3"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGBREGISTER4"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGBREGISTER5"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGRUNIT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGRTAX"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDDRSTORE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            ' IDBRACCOUNT, IDGRARTICLE, IDGRDEPARTMENT, IDGROBJECTCATROW and IDGDCONTRACTDEVICE
            ' are the five columns given SAFNormalIndex, and the same five appear as
            ' I_GDContractRow_* index entries in the DefaultParams attribute, so the two lists
            ' must be kept in step.
            lNewField = .newField()
            With lNewField
                .Name = "IDBRACCOUNT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGRPROJECT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGRDEPARTMENT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGROBJECTCATROW"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDAMOUNTFORMULA"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDQUANTITYFORMULA"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGDCONTRACTDEVICE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDWORKER"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "IDGRDEVICETYPE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFInvisible) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add(lNewField)

            'LinkFields
            lNewField = .newField()
            ' Each link field is a SAFLink with a one-to-many attribute and the query "ID=<?>";
            ' its LinkProperty pairs the target's ID with the local foreign-key column named in
            ' Value, here IDGDCONTRACT.
            With lNewField
                .Name = "GDCONTRACT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GDCONTRACT"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGDCONTRACT"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GAREGISTER1"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GAREGISTER1"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER1"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GAREGISTER2"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER2"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GAREGISTER3"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER3"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GAREGISTER4"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER4"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GAREGISTER5"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER5"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GBREGISTER1"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GBREGISTER1"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER1"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GBREGISTER2"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GBREGISTER2"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER2"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GBREGISTER3"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GBREGISTER3"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER3"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GBREGISTER4"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER4"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GBREGISTER5"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER5"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GRUNIT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRUNIT"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRUNIT"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GRTAX"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRTAX"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTAX"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "DRSTORE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "BRACCOUNT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNT"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GRARTICLE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GRPROJECT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRPROJECT"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPROJECT"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GRDEPARTMENT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDEPARTMENT"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GROBJECTCATROW"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GROBJECTCATROW"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGROBJECTCATROW"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "AMOUNTFORMULA"
                .FType = SAFDataType.SAFLink
                ' AMOUNTFORMULA and QUANTITYFORMULA both target GRCONTRACTFORMULA but go through
                ' different columns (IDAMOUNTFORMULA and IDQUANTITYFORMULA), so each can point at
                ' a different formula record.
                .LinkObject = "GRCONTRACTFORMULA"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDAMOUNTFORMULA"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "QUANTITYFORMULA"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRCONTRACTFORMULA"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDQUANTITYFORMULA"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GDCONTRACTDEVICE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GDCONTRACTDEVICE"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGDCONTRACTDEVICE"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "WORKER"
                .FType = SAFDataType.SAFLink
                ' The link target need not match the field name: WORKER resolves to EREMPLOYEE
                ' through the IDWORKER column.
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKER"
                End With
            End With
            .Add(lNewField)

            lNewField = .newField()
            With lNewField
                .Name = "GRDEVICETYPE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRDEVICETYPE"
                .LinkAttributes = LinkAttributeEnum.SAFOneToMany
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDEVICETYPE"
                End With
            End With
            .Add(lNewField)
        End With
        ' The base query is set after all fields have been defined; sorting is not part of it and
        ' comes from Order, which Init defaults.
        mData.Query = "SELECT * FROM GDCONTRACTROW"
    End Sub

    '---------------------------------------------------------
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Fixed type name reported to callers, independent of the table name used in the
            ' query.
            SAFType = "GDContractRow"
        End Get
    End Property

    '---------------------------------------------------------
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        ' Forwards without consulting the AllowAddNew attribute, which this class reports as
        ' False.
        AddNew = mData.AddNew
    End Function

    '---------------------------------------------------------
    Private Function Update() As Boolean Implements ISAFObject.Update
        ' The inner Update result is returned as is.
        Update = mData.Update()
        ' Only a failed update copies the inner error text, so the ErrorDescription attribute
        ' describes the most recent failure even after later successes.
        If Not Update Then mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
    End Function

    '---------------------------------------------------------
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ' Discards pending edits on the inner object and returns its result.
        CancelUpdate = mData.CancelUpdate()
    End Function

    '---------------------------------------------------------
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        ' Forwards without consulting the AllowDelete attribute, which this class reports as
        ' False.
        Delete = mData.Delete()
    End Function

    '---------------------------------------------------------
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' Offset and optional start position pass unchanged to the inner cursor.
        Move = mData.Move(off, start)
    End Function

    '---------------------------------------------------------
    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        ' FirstRec, LastRec, PrevRec and NextRec are direct pass-throughs to the inner cursor,
        ' with no extra checks.
        FirstRec = mData.FirstRec
    End Function

    '---------------------------------------------------------
    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function

    '---------------------------------------------------------
    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function

    '---------------------------------------------------------
    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    '---------------------------------------------------------
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            ' Record count comes straight from the inner object.
            Count = mData.Count
        End Get
    End Property

    '---------------------------------------------------------
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' The defaults (memberQuery True, deep False, localQuery False) apply only when the caller
        ' omits an argument, and all three values are forwarded.
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    '---------------------------------------------------------
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDirectionAll) As Boolean Implements ISAFObject.Find
        ' Search text and direction are forwarded; the direction defaults to searching all
        ' records.
        Find = mData.Find(vFind, direction)
    End Function

    '---------------------------------------------------------
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ' Forwards the new field set to the inner object; InitFields is not run again afterward.
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    '---------------------------------------------------------
    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ' Returns the inner object's link property.
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    '---------------------------------------------------------
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' A rows value of -1 and the other defaults are passed unchanged to the inner GetRows.
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    '---------------------------------------------------------
    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ' Exposes the inner field collection that InitFields filled.
            Fields = mData.Fields
        End Get
    End Property

    '---------------------------------------------------------
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ' Reads go directly to the inner object, without the dotted-path handling used by the
            ' setter.
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Non-string reference values are written directly, even when the name contains a dot,
            ' so only strings and value types take the dotted-path branch.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf (InStr(1, pIndex, ".", CompareMethod.Binary) > 0) Then
                ' The inner object is flagged to force a query before the linked record is fetched
                ' and written.
                mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeForceQuery) = True
                Dim p As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' The prefix must name a link field whose value is an ISAFObject; the write then
                ' goes to that linked object's own Field setter.
                Dim ob As ISAFObject = mData.Field(Left(pIndex, p - 1))
                ob.Field(Mid(pIndex, p + 1)) = Value
            Else
                ' Plain column names go straight to the inner object.
                mData.Field(pIndex) = Value
            End If
        End Set
    End Property

    '---------------------------------------------------------
    Private Property Order() As String Implements ISAFObject.Order
        Get
            ' Order, Filter and Query are all stored on the inner object, so a value set here is
            ' what Init sees when it checks for an empty Order.
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    '---------------------------------------------------------
    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            ' Filter text is stored on the inner object, not held locally.
            mData.Filter = Value
        End Set
    End Property

    '---------------------------------------------------------
    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            ' Replaces the base query set at the end of InitFields.
            mData.Query = Value
        End Set
    End Property

    '---------------------------------------------------------
    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            ' BOF and EOF report the inner cursor state.
            BOF = mData.BOF
        End Get
    End Property

    '---------------------------------------------------------
    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    '---------------------------------------------------------
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim b As Boolean
            ' The inner validity decides the result in every branch; only the invalid case has a
            ' side effect, copying the inner error text into mErrorDescription.
            b = mData.IsValid
            If Not b Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                IsValid = False
                Exit Property
            ElseIf mData.EOF Then
                IsValid = True
                Exit Property
            End If
            IsValid = b
        End Get
    End Property

    '---------------------------------------------------------
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ' Bookmark get and set pass through to the inner cursor.
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    '---------------------------------------------------------
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' A few attributes are answered here with fixed or freshly built values; every other
            ' index is forwarded to the inner object.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttributeDefaultParams
                    Dim params As ISAFParams
                    ' A new params object is built on each read, so callers cannot change the
                    ' defaults by modifying a returned instance.
                    params = mSAFConnect.Parent.newISAFParams()
                    ' Clusters on IDGDContract and names ID as primary key.
                    SAFServFunctions.ParamsValue(params, "Clustered") = "IDGDContract"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    ' Each of the five index entries uses the name I_GDContractRow_<column> with a
                    ' single Field_1 entry, matching the columns marked SAFNormalIndex in
                    ' InitFields.
                    SAFServFunctions.ParamsValue(params, "I_GDContractRow_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    SAFServFunctions.ParamsValue(params, "I_GDContractRow_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    SAFServFunctions.ParamsValue(params, "I_GDContractRow_IDGRDEPARTMENT", "Field_1") = "IDGRDEPARTMENT"
                    SAFServFunctions.ParamsValue(params, "I_GDContractRow_IDGROBJECTCATROW", "Field_1") = "IDGROBJECTCATROW"
                    SAFServFunctions.ParamsValue(params, "I_GDContractRow_IDGDCONTRACTDEVICE", "Field_1") = "IDGDCONTRACTDEVICE"
                    Return params
                Case ISAFObjectAttributeEnum.SAFObjectAttributeRelatedObjects
                    ' A 1-by-3 array listing one related object: row 0 holds the object name
                    ' GPCReportRow, the column IDGDCONTRACTROW and the flag False.
                    Dim detArr(0, 2) As Object
                    detArr(0, 0) = "GPCReportRow"
                    detArr(0, 1) = "IDGDCONTRACTROW"
                    detArr(0, 2) = False
                    Return detArr
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowDelete
                    ' Reports that deletion is not allowed, although Delete itself still forwards
                    ' to the inner object.
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowAddNew
                    ' Reports that adding is not allowed, although AddNew itself still forwards to
                    ' the inner object.
                    Return False
                ' Reading either move attribute performs the move through MoveRow and returns its
                ' result, rather than returning a stored value.
                Case ISAFObjectAttributeEnum.SAFMoveNext, ISAFObjectAttributeEnum.SAFMovePrev
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams()
                    ' The params carry the inner object as OB, not this wrapper, along with the
                    ' requested enum value as Direction.
                    SAFServFunctions.ParamsValue(params, "OB") = mData
                    SAFServFunctions.ParamsValue(params, "Direction") = index

                    Return MoveRow(params)
                Case ISAFObjectAttributeEnum.SAFSingletonReq
                    ' Always reports True for SAFSingletonReq.
                    Return True
                Case Else
                    ' Every other attribute, including the ForceQuery flag set by the Field
                    ' setter, is read from the inner object.
                    Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)

            ' Both branches make the same call, so every value is stored on the inner object
            ' unchanged; the fixed answers in the getter are not affected by a set.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property

    '---------------------------------------------------------
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag get and set pass through to the inner object.
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ' Returns the most recently assigned connection.
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' Assigned before the Nothing test, so the getter always reflects the latest value;
            ' the inner object, however, is created only on the first assignment and keeps the
            ' connection it received then.
            mSAFConnect = Value
            If mData Is Nothing Then
                ' The inner implementation is obtained from the connection, so it must be set
                ' before any forwarding member is used.
                mData = mSAFConnect.GetISAFObjectImpl()

                ' The inner object's parent is set to this wrapper, and its connection to the same
                ' one held here, before the schema is built.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                ' The schema is defined only after the inner object has its parent and connection,
                ' and only on this first assignment.
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ' Returns the stored parent value.
            Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            ' Only the local field changes; the inner object's Parent stays this wrapper.
            mParent = Value
        End Set
    End Property
End Class
