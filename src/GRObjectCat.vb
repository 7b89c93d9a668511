' Wraps an engine-supplied ISAFObject (mData) as the COM-visible GRObjectCat object. Almost every
' ISAFObject member forwards to mData, while this class adds its own field layout, validation,
' update preprocessing and attribute answers. SAFConnect must be set first, because that setter
' creates mData, points its Parent back here and calls InitFields to declare the fields and the
' base query; most other members dereference mData. Update fills DXCode, stamps TS, clears a flag
' bit and checks unique fields before delegating. IsValid and Update both write mErrorDescription,
' which the Attributes getter returns as the error description.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib


''' <summary>
''' With ClassInterfaceType.None, COM callers reach this class only through ISAFObject, so its
''' private members are usable only as that interface's implementations.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None), ProgId("GRObjectCat_NET.GRObjectCat"), ComDefaultInterface(GetType(ISAFObject))> Public Class GRObjectCat
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Assigned through the SAFConnect property. It supplies Translate, newISAFParams and
    ''' GetUserOption, so those paths fail until it is set.
    ''' </summary>
    Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
    'Contain a native XX object
    Private mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Only stored and returned by the Parent property. This is separate from mData.Parent, which
    ''' the SAFConnect setter points at this instance.
    ''' </summary>
    Private mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Starts empty and is overwritten only on failure paths, in IsValid and Update. It is never
    ''' reset on success, so it can hold the text of an earlier failure.
    ''' </summary>
    Private mErrorDescription As String = ""


#Region "ISAFObject implementation"

    ''' <summary>
    ''' The checks run in order: engine validity first, then an empty recordset counts as valid,
    ''' then a required Code. Each failing check also stores a message in mErrorDescription as a
    ''' side effect, including when Update calls this property.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            'Checks the local object validity
            If Not (mData.IsValid) Then
                ' Copies the engine's own error text so that the Attributes getter, which returns
                ' mErrorDescription instead of the engine attribute, still reports it.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                Return False
            End If
            'if the object is empty, no invalid condition has the meaning
            If mData.EOF Then Return True

            '*******************************************************************************
            '** Hier koennen eigene Bedingungen fuer nicht korrekte Daten hinzugefuegt werden.
            '*******************************************************************************

            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message is the translated field label directly followed by the translated
                ' error text, with no separator added here.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.isafItalian, SAFLanguageEnum.isafEnglish) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.isafItalian, SAFLanguageEnum.isafEnglish)
                Return False
            End If

            Return True
        End Get
    End Property


    ''' <summary>
    ''' Params is ByRef, so when the caller passes Nothing, the freshly created params object is
    ''' handed back to the caller.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute

        If params Is Nothing Then

            params = mSAFConnect.Parent.newISAFParams

            ' "If pID" treats 0 as False, so an ID is written only when one is supplied. For
            ' example, pID = 42 sets ParamsValue("ID", 1) = 42, while pID = 0 adds nothing.
            If pID Then params.ParamsValue("ID", 1) = pID

        End If

        ' The engine always receives 0 as its pID, so any ID reaches it only through params. A
        ' caller-supplied params object is passed on unchanged, even when pID is nonzero.
        Return mData.Execute(name, params, 0)

    End Function


    ''' <summary>
    ''' Runs once, from the SAFConnect setter when mData is first created. Fields.Clear discards any
    ''' structure the engine object already had before this layout is declared.
    ''' </summary>
    Private Sub InitFields()
        Dim Field As ISAFField
        Dim Fields As ISAFFields
        Fields = mData.Fields
        Fields.Clear()

        '*******************************************************************************
        '** Den Addressierungsknoten bedienende Felder (sowohl beim Lesen als auch
        '** beim Schreiben anzunehmen)
        '*******************************************************************************

        Field = Fields.newField
        ' ID is the primary key and is flagged as both origin and system. The link fields below,
        ' and the Clustered/Primary entries in the Attributes getter, both refer to it by the name
        ' "ID".
        With Field
            .Name = "ID"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.isafFldOrigin) = True
            .Attributes(ISAFFieldAttributeEnum.isafFldSystem) = True
            .IndexType = IndexTypeEnum.SAFPrimaryKeyIndex
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.isafFldSystem) = True
        End With
        Fields.Add(Field)

        ' A one-character string column.
        Field = Fields.newField
        With Field
            .Name = "RECORD_STATE"
            .FType = SAFDataType.SAFString
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.isafFldDirtyRead) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "TS"
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.isafFldSystem) = True
        End With
        Fields.Add(Field)

        ' NAME, DXCODE and CODE are each flagged isafFldMustEnter.
        Field = Fields.newField
        With Field
            .Name = "NAME"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.isafFldMustEnter) = True
            .Attributes(ISAFFieldAttributeEnum.isafFldDirtyRead) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            ' Update fills DXCODE automatically when it is empty, so callers do not need to supply
            ' it.
            .Name = "DXCODE"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.isafFldMustEnter) = True
            .Attributes(ISAFFieldAttributeEnum.isafFldDirtyRead) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "DESCRIPTION"
            .FType = SAFDataType.SAFGuid
            .Attributes(ISAFFieldAttributeEnum.isafFldDirtyRead) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "CODE"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.isafFldMustEnter) = True
            .Attributes(ISAFFieldAttributeEnum.isafFldDirtyRead) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        Fields.Add(Field)

        ' Each link field names the object it links to, the query "IDGROBJECTCAT=<?>" and a link
        ' property pairing IDGROBJECTCAT with "ID". The flags are combined with "+", so each enum
        ' value must appear only once.
        Field = Fields.newField
        With Field
            .Name = "GDCONTRACT"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = LinkAttributeEnum.isafSetLinkProperty + LinkAttributeEnum.isafSetLinkObject
            .LinkQuery = "IDGROBJECTCAT=<?>"
            With .LinkProperty
                .Name = "IDGROBJECTCAT"
                .Value = "ID"
            End With

        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GROBJECTCATROW"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GROBJECTCATROW"
            ' Of the three link fields, only this one adds isafIgnoreValidation.
            .LinkAttributes = LinkAttributeEnum.isafSetLinkProperty + LinkAttributeEnum.isafIgnoreValidation + LinkAttributeEnum.isafSetLinkObject
            .LinkQuery = "IDGROBJECTCAT=<?>"
            With .LinkProperty
                .Name = "IDGROBJECTCAT"
                .Value = "ID"
            End With

        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GROBJECTCATRECORD"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GROBJECTCATRECORD"
            .LinkAttributes = LinkAttributeEnum.isafSetLinkProperty + LinkAttributeEnum.isafSetLinkObject
            .LinkQuery = "IDGROBJECTCAT=<?>"
            With .LinkProperty
                .Name = "IDGROBJECTCAT"
                .Value = "ID"
            End With

        End With
        Fields.Add(Field)

        ' The base query is assigned after the field list is complete.
        mData.Query = "SELECT * FROM GROBJECTCAT"
    End Sub

    ''' <summary>
    ''' A fixed type name, independent of mData, so it works even before SAFConnect is set.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return "GRObjectCat"
        End Get
    End Property
    ''' <summary>
    ''' Delegates to mData, so it throws if SAFConnect has not been assigned yet.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        Return mData.Init()
    End Function
    Private Function ISAFObject_AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        Return mData.AddNew()
    End Function
    ''' <summary>
    ''' Preprocessing happens on the current record before the unique check, so the generated DXCode
    ''' and the new TS are part of what CheckUniqueFields sees.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        Dim errtext As String
        'Automatic DX Code construction...
        If CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = Mellaria.SAF.ServFunctions.SAFServFunctions.GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData("Code")
        End If
        'Update last sync time
        mData.Field("TS") = Now

        ' Clears bit &H100 and leaves the others unchanged. For example, flags &H105: &H105 Xor
        ' &H100 = &H005, then &H105 And &H005 = &H005. For flags &H005: Xor gives &H105, then And
        ' gives &H005.
        mData.let_Field("SYS_FLAGS", CInt(mData("SYS_FLAGS")) And (CInt(mData("SYS_FLAGS")) Xor &H100))

        '***************************************************************
        '* CheckUniqueFields: Returnes empty string if all the fields  *
        '*                   unique characteristic is made valid       *
        '*                   or the name of the first invalid field    *
        '***************************************************************
        errtext = Mellaria.SAF.ServFunctions.SAFServFunctions.CheckUniqueFields(mData)
        ' On a uniqueness failure, the pending edit is cancelled, the process-in-progress
        ' attribute is cleared, and the field name from CheckUniqueFields becomes the error text.
        ' mData.Update is never reached.
        If errtext <> "" Then
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.isafObjectProcessInProgress) = False
            mErrorDescription = errtext
            Return False
        End If

        Dim lRetVal As Boolean
        lRetVal = mData.Update()
        ' Evaluating IsValid here overwrites mErrorDescription with its own message when
        ' validation fails. Only when it passes is the engine's error description copied instead.
        If Not lRetVal AndAlso IsValid Then mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
        Return lRetVal
    End Function
    Private Function ISAFObject_CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' Off and start are passed through untouched; their interpretation belongs to mData.Move.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec()
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    ''' <summary>
    ''' Reflects mData's current row count, so it changes with Filter, Query and Requery.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The optional defaults are restated here, so a caller omitting them gets memberQuery True and
    ''' both others False.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery

        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindDirectionAll) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter returns whatever mData holds, so a link field yields a linked object rather than
    ''' a scalar.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Non-string object values are assigned as references to mData.Field. Strings and
            ' value types go through the let paths below.
            If IsReference(Value) AndAlso Not (TypeOf (Value) Is String) Then
                mData.Field(pIndex) = Value
            Else

                ' A dotted name addresses a field of a linked object. ForceQuery is set on mData
                ' first so the linked object is opened before it receives the value.
                If InStr(1, pIndex, ".") > 0 Then
                    '
                    ' On ly if the destination object is an "opened" object.
                    ' Always true for top-level object.
                    ' For those below, it is required that LinkXXX make them working
                    ' Object in memory that need to be opened
                    ' before to give values
                    mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeForceQuery) = True
                    Dim point As Integer
                    Dim tmpObj As ISAFObject
                    point = InStr(1, pIndex, ".")
                    ' Splits at the first dot. For "GDCONTRACT.CODE", point = 11, Left gives
                    ' "GDCONTRACT" and Mid from 12 gives "CODE". Any further dots stay in the
                    ' subfield name.
                    tmpObj = mData.Field(Left(pIndex, point - 1))
                    'the subfield may be managed as below or with a recursive call on Let_Field
                    tmpObj.Field(Mid(pIndex, point + 1)) = Value
                Else

                    ' Plain names go straight to let_Field. Update uses the same call for
                    ' SYS_FLAGS.
                    mData.let_Field(pIndex, Value)

                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Some attribute indexes are answered here and return before reaching mData. Any other index
    ''' falls through to the engine's own attribute.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get

            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttributeDefaultParams
                    'Clustered index
                    Dim param As ISAFParams
                    ' The unique indexes on DXCODE and CODE match the fields declared with
                    ' SAFNormalIndex in InitFields, and ID (SAFPrimaryKeyIndex) is primary and clustered.
                    ' Keep both places in step when adding or renaming a unique field.
                    param = mSAFConnect.Parent.newISAFParams
                    param.ParamsValue("Clustered") = "ID"
                    param.ParamsValue("Primary") = "ID"
                    param.ParamsValue("U_GRObjectCat_DXCODE", "Unique") = True
                    param.ParamsValue("U_GRObjectCat_DXCODE", "Field_1") = "DXCODE"
                    param.ParamsValue("U_GRObjectCat_CODE", "Unique") = True
                    param.ParamsValue("U_GRObjectCat_CODE", "Field_1") = "CODE"
                    Return param

                Case ISAFObjectAttributeEnum.SAFObjectAttributeRelatedObjects

                    ' A 4 x 3 array with one row per related object: its name, the linking column
                    ' IDGROBJECTCAT, and a Boolean flag. GDContract, GRObjectCatRow and
                    ' GRObjectCatRecord match the link fields declared in InitFields, but
                    ' GPCReport has no link field there.
                    Dim Depends(3, 2)
                    Depends(0, 0) = "GDContract"
                    Depends(0, 1) = "IDGROBJECTCAT"
                    Depends(0, 2) = True
                    Depends(1, 0) = "GRObjectCatRow"
                    Depends(1, 1) = "IDGROBJECTCAT"
                    Depends(1, 2) = False
                    Depends(2, 0) = "GRObjectCatRecord"
                    Depends(2, 1) = "IDGROBJECTCAT"
                    Depends(2, 2) = True
                    Depends(3, 0) = "GPCReport"
                    Depends(3, 1) = "IDGROBJECTCAT"
                    Depends(3, 2) = False
                    Return Depends

                ' This returns the text set by IsValid or a failed Update in this class, not the
                ' engine's own attribute.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    Return mErrorDescription
                ' Both answers are fixed as False, whatever the current record holds, so the
                ' engine's own values for these attributes are never consulted.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowDelete
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowAddNew
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAudits
                    ' A fixed number returned as is; mData's value for this attribute is never
                    ' read.
                    Return 3111

            End Select

            ' Reached only for indexes not handled by the Select Case above.
            Return mData.Attributes(index)
        End Get

        Set(ByVal Value As Object)
            ' The same split as in the Field setter: non-string object references go through the
            ' property, and strings and scalars go through let_Attributes.
            If IsReference(Value) AndAlso Not (TypeOf (Value) Is String) Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' This setter must run before the other members that use mData.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' mData is created and initialised only on the first assignment. Later assignments
            ' replace mSAFConnect but leave mData and its own SAFConnect as they were.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' mData.Parent is set before InitFields, so the field definitions are built on an
                ' object that already refers back to this wrapper.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stores and returns the value; nothing in this class reads mParent.
    ''' </summary>
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
