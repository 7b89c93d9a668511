' Defines a COM-visible record object for contract formulas that implements ISAFObject by handing
' almost every member to an inner ISAFObject obtained from the connection. SAFConnect must be set
' first: on its first assignment it creates the inner object, makes this class that object's
' parent, and declares the nine fields and the base query. Execute, Update and Attributes then
' read through mSAFConnect or mData. Update adds this class's own rules before saving: it fills
' DXCODE, stamps TS and clears one SYS_FLAGS bit. Attributes answers fixed index, relation and
' permission settings itself instead of forwarding them. Option Compare Text makes the plain
' string comparisons here case-insensitive.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients reach the
''' class only through ISAFObject, so every member can stay Private and still be called through that
''' interface.
''' </summary>
<ComVisible(True), ProgId("GRContractFormula_NET.GRContractFormula"), ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None)> _
Public Class GRContractFormula
    Implements ISAFObject
    'Declaracion de variables
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Created by the SAFConnect setter. Until that runs it is Nothing, and nearly every member
    ''' below would fail on it.
    ''' </summary>
    Private mData As ISAFObject 'Datos del objeto GRContractFormula
    ''' <summary>
    ''' Stored and returned only by Parent. The inner object's own Parent is this wrapper, not this
    ''' value.
    ''' </summary>
    Private mParent As ISAFObject
    Private mErrorDescription As String = ""        'Para almacenar el error producido en la validacion


    ''' <summary>
    ''' Always reports True; field values are not checked here.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid

        Get

            Return True

        End Get

    End Property

    ''' <summary>
    ''' Every command name falls to Case Else and goes to the inner object. When no params are
    ''' passed, a fresh set is created, and a nonzero pID is stored in it as ID; because params is
    ''' ByRef, the caller receives that new set. A pID passed together with existing params is
    ''' ignored. The inner call always receives 0, since any ID now travels inside params.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        If (params Is Nothing) Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Select Case name
            Case Else
                Execute = mData.Execute(name, params, 0)
        End Select


    End Function

    ''' <summary>
    ''' Rebuilds the field list from scratch. Clear runs first, so a repeated call does not
    ''' duplicate fields; then nine fields are created, configured and added in order, and last the
    ''' base query is set. ID is the only key field and carries the primary-key index. DXCODE and
    ''' CODE get normal indexes here, and their uniqueness is declared separately through the
    ''' default-params attribute.
    ''' </summary>
    Private Sub InitFields()

        Dim Fields As ISAFFields
        Dim Field As ISAFField

        Fields = mData.Fields
        'Limpiamos la coleccion
        Fields.Clear()


        Field = Fields.newField
        With Field
            .Name = "ID"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeNotNull) = True
            .IndexType = IndexTypeEnum.SAFPrimaryKeyIndex

        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFFlags
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeNotNull) = True

        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "TS"
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeNotNull) = True

        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "NAME"
            .FType = SAFDataType.SAFString
            ' Size limits: NAME, DXCODE and CODE take 127 characters, FORMULA takes 255.
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeName) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True

        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "FORMULA"
            .FType = SAFDataType.SAFString
            .Size = 255
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True

        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "ENDDATE"
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True

        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "DXCODE"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeName) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex

        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "CODE"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeName) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex

        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "BEGINDATE"
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True

        End With
        Fields.Add(Field)

        ' Reads every column with no condition. Narrowing is left to Filter and Find, which pass
        ' straight to the inner object.
        mData.Query = "SELECT * FROM GRCONTRACTFORMULA"


    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "GRContractFormula"

        End Get
    End Property


    Private Function Init() As Boolean Implements ISAFObject.Init


        Init = mData.Init()

    End Function

    ''' <summary>
    ''' AddNew, CancelUpdate, Delete and the navigation members below return the inner object's
    ''' results unchanged. AddNew and Delete are not checked against the AllowAddNew and AllowDelete
    ''' attributes, which only report False.
    ''' </summary>
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew

        AddNew = mData.AddNew()

    End Function


    Private Function Update() As Boolean Implements ISAFObject.Update
        ' An empty DXCode is filled from GetDXCode with an empty second argument. Only when DXCode
        ' already has a value is the user option read, and if that option is on, DXCode is
        ' overwritten with Code.
        If (CStr(mData.Field("DXCode")) = "") Then mData.Field("DXCode") = GetDXCode(mData, "") Else _
                                If (mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then mData.Field("DXCode") = mData.Field("Code")

        ' TS is stamped on every save attempt, including attempts that then fail.
        mData.Field("TS") = Now

        ' Clears only the bit of value 256 and keeps the others, as x And (x Xor 256). With 257:
        ' 257 Xor 256 = 1, and 257 And 1 = 1. With 1: 1 Xor 256 = 257, and 1 And 257 = 1, so it
        ' stays 1.
        mData.Let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

        Update = mData.Update()
        ' On failure the inner object's error text is copied so the Attributes getter can return
        ' it. A later successful save does not overwrite it.
        If Not Update Then mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)

    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate

        CancelUpdate = mData.CancelUpdate()

    End Function


    Private Function Delete() As Boolean Implements ISAFObject.Delete

        Delete = mData.Delete()

    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move

        Move = mData.Move(off, start)

    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec

        FirstRec = mData.FirstRec()

    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec

        LastRec = mData.LastRec()

    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec

        PrevRec = mData.PrevRec()

    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec

        NextRec = mData.NextRec()

    End Function


    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count

        Get

            Count = mData.Count()

        End Get

    End Property


    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) _
    As Boolean Implements ISAFObject.Requery

        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function


    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDirectionAll) _
    As Boolean Implements ISAFObject.Find

        Find = mData.Find(vFind, direction)
    End Function


    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure

        ChangeStructure = mData.ChangeStructure(newFields)

    End Function


    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty

        Get


            LinkProperty = mData.LinkProperty
        End Get

    End Property


    ''' <summary>
    ''' The defaults (-1 rows, no start, no field list) are passed on as they are; the inner object
    ''' decides how to read them.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, _
                              Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows

        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields

        Get

            Fields = mData.Fields

        End Get

    End Property

    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field

        Get

            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)

            ' The setter takes one of three paths. A non-string reference value is assigned
            ' through the Field property directly, even when pIndex contains a dot. Otherwise a
            ' dotted name is split at its first dot: for "IDX.NAME" the dot is at 4, so the field
            ' "IDX" is read as an ISAFObject and its field "NAME" receives the value, after
            ' ForceQuery is switched on for the inner object. Plain names go through Let_Field.
            If (IsReference(value) AndAlso Not TypeOf value Is String) Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", vbBinaryCompare) > 0 Then
                mData.Let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeForceQuery, True)
                Dim lngPoint As Integer = InStr(1, pIndex, ".", vbBinaryCompare)
                Dim lObj As ISAFObject
                ' The part before the dot must name a field that holds an ISAFObject. Otherwise
                ' the assignment to lObj or the call on it fails.
                lObj = mData.Field(Left(pIndex, lngPoint - 1))
                lObj.Field(Mid(pIndex, lngPoint + 1)) = value
            Else
                mData.Let_Field(pIndex, value)
            End If

        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order

        Get

            Order = mData.Order
        End Get

        Set(ByVal value As String)

            mData.Order = value
        End Set
    End Property


    Private Property Filter() As String Implements ISAFObject.Filter

        Get

            Filter = mData.Filter
        End Get

        Set(ByVal value As String)

            mData.Filter = value
        End Set
    End Property


    ''' <summary>
    ''' Assigning Query replaces the base SELECT set by InitFields.
    ''' </summary>
    Private Property Query() As String Implements ISAFObject.Query

        Get

            Query = mData.Query
        End Get

        Set(ByVal value As String)

            mData.Query = value
        End Set
    End Property


    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF

        Get

            BOF = mData.BOF()

        End Get

    End Property


    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF

        Get

            EOF = mData.EOF()

        End Get

    End Property
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark

        Get

            Bookmark = mData.Bookmark()

        End Get
        Set(ByVal value As Object)

            mData.Bookmark = value
        End Set

    End Property
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes

        Get
            ' Six attribute kinds are answered here, and every other index comes from the inner
            ' object.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttributeDefaultParams

                    ' Builds a new params set on each call. It names ID as the clustered and
                    ' primary index and declares two unique single-field indexes, one on DXCODE
                    ' and one on CODE.
                    Dim newParams As ISAFParams = mSAFConnect.Parent.newISAFParams

                    ParamsValue(newParams, "Clustered") = "ID"
                    ParamsValue(newParams, "Primary") = "ID"
                    ParamsValue(newParams, "U_GRContractFormula_DXCODE", "Unique") = True
                    ParamsValue(newParams, "U_GRContractFormula_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(newParams, "U_GRContractFormula_CODE", "Unique") = True
                    ParamsValue(newParams, "U_GRContractFormula_CODE", "Field_1") = "CODE"


                    Attributes = newParams

                Case ISAFObjectAttributeEnum.SAFObjectAttributeRelatedObjects
                    ' Dim lRO(3, 2) gives indices 0 to 3 by 0 to 2, which makes four rows of three
                    ' columns: an object type, a field name in that object, and True. Two rows
                    ' name GRObjectCatRow and two name GDContractRow, each paired once with
                    ' IDAMOUNTFORMULA and once with IDQUANTITYFORMULA.
                    Dim lRO(3, 2)
                    lRO(0, 0) = "GRObjectCatRow"
                    lRO(0, 1) = "IDAMOUNTFORMULA"
                    lRO(0, 2) = True

                    lRO(1, 0) = "GRObjectCatRow"
                    lRO(1, 1) = "IDQUANTITYFORMULA"
                    lRO(1, 2) = True

                    lRO(2, 0) = "GDContractRow"
                    lRO(2, 1) = "IDAMOUNTFORMULA"
                    lRO(2, 2) = True


                    lRO(3, 0) = "GDContractRow"
                    lRO(3, 1) = "IDQUANTITYFORMULA"
                    lRO(3, 2) = True


                    Attributes = lRO
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription

                    ' mErrorDescription is assigned only by a failed Update, so otherwise this
                    ' returns "".
                    Attributes = mErrorDescription

                ' Both permissions are reported as False whatever record is current.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowDelete
                    Attributes = False

                Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowAddNew
                    Attributes = False

                Case ISAFObjectAttributeEnum.SAFObjectAttributeAudits
                    Attributes = 3108

                Case Else
                    Attributes = mData.Attributes(index)

            End Select

        End Get
        Set(ByVal value As Object)

            ' Uses the same split as the Field setter: non-string references use the property
            ' assignment, while plain values and strings go through Let_Attributes. None of the
            ' six indexes the getter answers is intercepted here, so writing them changes only the
            ' inner object.
            If (IsReference(value) AndAlso Not TypeOf value Is String) Then
                mData.Attributes(index) = value
            Else
                mData.Let_Attributes(index, value)
            End If

        End Set
    End Property


    Private Property Tag() As Object Implements ISAFObject.Tag

        Get

            Tag = mData.Tag


        End Get

        Set(ByVal value As Object)

            mData.Tag = value

        End Set
    End Property
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get

            SAFConnect = mSAFConnect

        End Get

        Set(ByVal value As ISAFConnect)

            mSAFConnect = value

            ' The inner object is created only on the first assignment. Its Parent is set to this
            ' wrapper and it receives the same connection before InitFields runs. Later
            ' assignments replace only mSAFConnect, and the inner object keeps the connection it
            ' was first given.
            If (mData Is Nothing) Then

                mData = mSAFConnect.GetISAFObjectImpl()

                mData.Parent = Me
                mData.SAFConnect = mSAFConnect


                InitFields()

            End If

        End Set
    End Property

    ''' <summary>
    ''' Nothing in this class reads mParent apart from this getter.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get

            Parent = mParent

        End Get

        Set(ByVal value As ISAFObject)

            mParent = value

        End Set
    End Property

End Class
