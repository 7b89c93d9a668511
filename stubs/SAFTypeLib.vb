' Stand-in for the SAF host's type libraries (Mellaria.SAF.SAFTypeLibNET and
' Mellaria.SAF.SAFParamsTypeLib), which can't be had: only the interfaces, enums and members that
' src/ uses, with the values ../shared/design.md fixes. Not the host's own declarations.

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Enum SAFDataType
        SAFFlags = 3
        SAFInteger = 4
        SAFFloat = 5
        SAFDateTime = 8
        SAFString = 10
        SAFBoolean = 11
        SAFText = 12
        SAFGuid = 15
        SAFLink = 1000
    End Enum

    Public Enum ISAFObjectAttributeEnum
        SAFObjectErrorSource = 0 : SAFObjectErrorDebugInfo = 0
        SAFObjectAttributeAllowDelete = 3
        SAFObjectAttributeAllowAddNew = 6
        SAFObjectAttributeAudits = 28
        SAFObjectAttributeErrorDescription = 37
        SAFObjectAttributeRelatedObjects = 39
        SAFObjectAttributeDefaultParams = 55
        SAFMoveNext = 101
        SAFMovePrev = 102
        SAFSingletonReq = 65536
        SAFObjectAttributeForceQuery = 2097152
        isafObjectProcessInProgress = 4194304
    End Enum

    Public Enum ISAFFieldAttributeEnum
        ISAFFieldAttributeEnum_Key = 1
        ISAFFieldAttributeEnum_Localized
        ISAFFieldAttributeEnum_MustEnter
        ISAFFieldAttributeEnum_Protected
        ISAFFieldAttributeEnum_ReadOnly
        SAFAutoInc
        SAFFieldAttributeKey
        SAFFieldAttributeName
        SAFFieldAttributeNotNull
        SAFFieldAttributeRequired
        SAFFieldForeignKey
        SAFFieldMandatory
        SAFFieldNotNull
        SAFFieldPrimaryKey
        SAFFieldUpdatable
        SAFHidden
        SAFIndex
        SAFInvisible
        SAFR_fdGettable
        SAFR_fdMandatory
        SAFR_fdReadOnly
        SAFR_fdStored
        SAFReadOnly
        isafFldDirtyRead
        isafFldMustEnter
        isafFldOrigin
        isafFldSystem
        isafMandatory
        isafPrimaryKey
        isafQUnique
        isafUpdatable
        isafVisible
        saAllowNulls
        saAutoGenerateValue
        saEditableExisting
        saEditableNew
        saKey
        sadsaCanBeNull
        sadsaIsID
        sadsaIsMandatory
        sadsaIsRequired
        sadsaReadOnly
        sofFldHidden
        sofFldMandatory
        sofFldNotNull
        sofFldUserDefined
        sofFldVirtual
        SAFCalculated
        SAFIsKey
        SAFMandatory
    End Enum

    ' 2 and 3 are the numbers GRObjectCat gives its ID and its other indexed columns.
    Public Enum IndexTypeEnum
        SAFUniqueIndex = 1
        SAFPrimaryKeyIndex = 2
        SAFNormalIndex = 3
    End Enum

    Public Enum LinkAttributeEnum
        LnkAttr_Hidden = 1 : LnkAttr_Protected = 2 : LnkAttr_Virtual = 4 : SAFLinkOneToOne = 8 : SAFOneToMany = 16
        SAFR_lnVirtual = 32 : dlaDelChild = 64 : dlaMasterLink = 128 : dlaMemberQuery = 256 : dlaObjLink = 512
        isafIgnoreValidation = 1024 : isafMULTIPLE = 2048 : isafOBJListFlag = 4096 : isafOBJNodeFlag = 8192
        isafPRIVATE = 16384 : isafSetLinkObject = 32768 : isafSetLinkProperty = 65536 : saOptimistInnerJoin = 131072
        SAFLinkOnDisplay = 262144 : SAFLinkFilter = 524288
    End Enum

    Public Enum SAFFindDirectionEnum
        SAFFindDirectionAll = 0
    End Enum

    Public Enum SAFRecordSetType
        adInit = 1
        adLockOptimistic
        sofEditable
        sofReadOnly
    End Enum

    Public Enum enuSAFNotifies
        Initialize = 1
        Process
        [Error]
        sofNotifyPacketEnd
        sofNotifyProgressEnd
        sofNotifyProgressStart
    End Enum

    Public Enum SAFMsgBoxStyle
        vbOKOnly = 0 : vbOKCancel = 1 : sofMsgBoxExclamation = 48
    End Enum

    Public Enum SAFMsgBoxResult
        vbOK = 1
    End Enum

    Public Enum SAFLanguageEnum
        saflngENG = 1
        saflngBUL
        isafEnglish
        isafItalian
    End Enum

    Public Enum SQLExecuteEnum
        sofSQLExecuteNoRecords = 1
    End Enum

    Public Enum ISAFConnectAttributeEnum
        sofCachedTable = 1
    End Enum

    Public Enum LogActionEnum
        ldUpdated = 1
    End Enum

    Public Interface ISAFProperty
        Property Name As String
        Property Value As Object
    End Interface

    Public Interface ISAFField
        Property Name As String
        Property FType As SAFDataType
        Property Size As Integer
        Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Object
        Property IndexType As IndexTypeEnum
        Property LinkObject As String
        Property LinkAttributes As LinkAttributeEnum
        Property LinkQuery As String
        ReadOnly Property LinkProperty As ISAFProperty
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable
        Sub Clear()
        Function newField() As ISAFField
        Sub Add(ByVal field As ISAFField)
        Default ReadOnly Property Item(ByVal index As Object) As ISAFField
        ReadOnly Property Count As Integer
    End Interface

    Public Interface ISAFObject
        ReadOnly Property SAFType As String
        Function Init() As Boolean
        Function AddNew() As Boolean
        Function Update() As Boolean
        Function CancelUpdate() As Boolean
        Function Delete() As Boolean
        Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean
        Function FirstRec() As Boolean
        Function LastRec() As Boolean
        Function PrevRec() As Boolean
        Function NextRec() As Boolean
        ReadOnly Property Count As Integer
        Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean
        Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDirectionAll) As Boolean
        Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean
        ReadOnly Property LinkProperty As ISAFProperty
        Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object
        ReadOnly Property Fields As ISAFFields
        Default Property Field(ByVal pIndex As String) As Object
        Property Order As String
        Property Filter As String
        Property Query As String
        ReadOnly Property BOF As Boolean
        ReadOnly Property EOF As Boolean
        ReadOnly Property IsValid As Boolean
        Property Bookmark As Object
        Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object
        Property Tag As Object
        Property SAFConnect As ISAFConnect
        Property Parent As ISAFObject
        Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object
    End Interface

    Public Interface ISAFServer
        Function Translate(ByVal key As String, Optional ByVal language As SAFLanguageEnum = 0, Optional ByVal fallback As SAFLanguageEnum = 0) As String
        ReadOnly Property Attributes(ByVal index As Integer) As Object
        Function InitObject(ByVal name As String, Optional ByVal fieldList As String = "", Optional ByVal filter As String = "", Optional ByVal order As String = "", Optional ByVal type As SAFRecordSetType = 0) As ISAFObject
        Function newISAFParams() As SAFParamsTypeLib.ISAFParams
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFServer
        ReadOnly Property UserID As Integer
        Function GetISAFObjectImpl() As ISAFObject
        Function ExecuteSQL(ByVal sql As String, Optional ByVal options As SQLExecuteEnum = 0) As Object
        Function GetUserOption(ByVal user As Integer, ByVal section As String, ByVal name As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Boolean = False) As Object
        Function GetOption(ByVal user As Integer, ByVal section As String, ByVal name As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Boolean = False) As Object
        Sub SetUserOption(ByVal user As Integer, ByVal section As String, ByVal name As String, ByVal value As Object)
        Function GetAudit(ByVal user As Integer, ByVal section As String, ByVal name As String, ByVal id As Integer, ByVal mask As Integer) As Integer
        Sub WriteLog(ByVal action As LogActionEnum, ByVal type As String, ByVal id As Integer, ByVal text As String, ByVal docNo As Object, ByVal docDate As Integer)
        Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing) As Object
        Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object
    End Interface

    Public Interface ISAFCallback
        Function CallBack(ByVal CallerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object
        Function InputBox(ByVal CallerID As Integer, ByRef Params As SAFParamsTypeLib.ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKCancel, Optional ByVal Title As String = "") As Boolean
        Function MsgBox(ByVal CallerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKOnly, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult
        Function Notify(ByVal CallerID As Integer, ByVal eNotify As enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean
    End Interface

End Namespace

Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        Property ParamsValue(ParamArray keys() As Object) As Object
        Function Exists(ByVal key As String) As Boolean
    End Interface

End Namespace

Namespace Mellaria.SAF

    ''' <summary>COM's Let form of a property put, which src/ calls on ISAFObject.</summary>
    Public Module SAFObjectLet
        <System.Runtime.CompilerServices.Extension>
        Public Sub let_Field(ByVal obj As SAFTypeLibNET.ISAFObject, ByVal name As String, ByVal value As Object)
            obj.Field(name) = value
        End Sub

        <System.Runtime.CompilerServices.Extension>
        Public Sub let_Attributes(ByVal obj As SAFTypeLibNET.ISAFObject, ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal value As Object)
            obj.Attributes(index) = value
        End Sub
    End Module

End Namespace
