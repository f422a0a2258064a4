' Stand-in for the SAF framework's type library (see README.md): the interfaces, enums and let_
' helpers that the business objects in src/ use, written from their calls.
Imports System.Runtime.CompilerServices
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Interface ISAFObject
        ReadOnly Property IsValid As Boolean
        Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object
        ReadOnly Property SAFType As String
        Function Init() As Boolean
        Function AddNew() As Boolean
        Function Update() As Boolean
        Function CancelUpdate() As Boolean
        Function Delete() As Boolean
        Function Move(off As Integer, Optional start As Object = Nothing) As Boolean
        Function FirstRec() As Boolean
        Function LastRec() As Boolean
        Function PrevRec() As Boolean
        Function NextRec() As Boolean
        ReadOnly Property Count As Integer
        Function Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean
        Function Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SafFindDirectionForward) As Boolean
        Function ChangeStructure(newFields As ISAFFields) As Boolean
        ReadOnly Property LinkProperty As ISAFProperty
        Function GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object
        ReadOnly Property Fields As ISAFFields
        Property Field(pIndex As String) As Object
        Property Order As String
        Property Filter As String
        Property Query As String
        ReadOnly Property BOF As Boolean
        ReadOnly Property EOF As Boolean
        Property Bookmark As Object
        Property Attributes(index As ISAFObjectAttributeEnum) As Object
        Property Tag As Object
        Property SAFConnect As ISAFConnect
        Property Parent As ISAFObject
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFApplication
        Function GetISAFObjectImpl() As ISAFObject
        Function GetUserOption(userID As Integer, section As String, key As String, level As Integer, defaultValue As Object) As Object
        Function GetAudit(userID As Integer, objectClass As String, objectType As String, level As Integer, kind As Integer) As LogActionEnum
        Sub WriteLog(action As LogActionEnum, objectType As String, id As Integer, text As String, detail As String, level As Integer)
    End Interface

    Public Interface ISAFApplication
        Function InitObject(source As String, query As String, filter As String, order As String, recordSetType As SAFRecordSetType) As ISAFObject
        Function newISAFParams() As ISAFParams
        Function Translate(text As String, fromLanguage As SAFLanguageEnum, toLanguage As SAFLanguageEnum) As String
    End Interface

    Public Interface ISAFFields
        Sub Clear()
        Function newField() As ISAFField
        Sub Add(field As ISAFField)
    End Interface

    Public Interface ISAFField
        Property Name As String
        Property FType As SAFDataType
        Property Size As Integer
        Property Attributes(index As ISAFFieldAttributeEnum) As Boolean
        Property IndexType As IndexTypeEnum
        Property DefaultValue As Object
        Property LinkObject As String
        Property LinkAttributes As LinkAttributeEnum
        Property LinkQuery As String
        ReadOnly Property LinkProperty As ISAFProperty
    End Interface

    Public Interface ISAFProperty
        Property Name As String
        Property Value As Object
    End Interface

    ''' <summary>The let_ forms that src/ calls on mData: they set Field and Attributes.</summary>
    Public Module SAFLetExtensions
        <Extension>
        Public Sub let_Field(obj As ISAFObject, name As String, value As Object)
            obj.Field(name) = value
        End Sub

        <Extension>
        Public Sub let_Attributes(obj As ISAFObject, index As ISAFObjectAttributeEnum, value As Object)
            obj.Attributes(index) = value
        End Sub
    End Module

    ''' <summary>Field kinds: the engine's defaults and conversions go by kind.</summary>
    Public Enum SAFDataType
        SAFInteger = 1
        SAFCurrency = 2
        SAFDateTime = 3
        SAFString = 4
        SAFBoolean = 5
        SAFObject = 6
        SAFFlags = 7
        SAFMemo = 8
    End Enum

    Public Enum ISAFObjectAttributeEnum
        SAFErrorDescription = 1
        SAFAllowDeepFieldAccess = 2
        SAFReadOnly = 3
        SAFIsGlobal = 3
        SAF_OBJ_ATTR_APPENDONLY = 3
        SYS_ATTRIBUTES = 3
        EOBJ_IsLog = 3
        SafObjAttrIsAutoIncrement = 3
        SAFObjectUpdatingEvent = 4
        SAFIsGlobalCleared = 4
        SAF_OBJ_ATTR_READONLY = 4
        SYS_CANRESTRUCTURE = 4
        EREC_IsLinkable = 4
        SafObjAttrIsTreeObject = 4
        SAFPreferredQuery = 5
        SAF_OBJ_ATTR_FACTORYID = 5
        EOBJ_RECORD_COLOR = 5
        SafObjAttrCaptions = 5
        EOBJ_IsForceUpdate = 6
        SAFDependency = 39
        SAFIndexDescription = 55
    End Enum

    Public Enum ISAFFieldAttributeEnum
        CanWrite
        EFLD_AutoIncrement
        EFLD_ForeignKey
        EFLD_NoUpdate
        EFLD_NotBlank
        EFLD_ReadOnly
        Hidden
        NullsAllowed
        [ReadOnly]
        SAFAllowZeroLengthField
        SAFFieldData
        SAFFieldFixed
        SAFFieldKey
        SAFFieldLink
        SAFFieldMandatory
        SAFFieldParam
        SAFKeyField
        SAFMandatoryField
        SAFRequiredField
        SAFUpdatedField
        SAF_FLD_ATTR_CHILD_OF_KEY
        SAF_FLD_ATTR_DESCRIPTOR
        SAF_FLD_ATTR_FOREIGNKEY
        SAF_FLD_ATTR_LOCALE_ON
        SAF_FLD_ATTR_PRIMARYKEY
        SafAttrIsInDisplay
        SafAttrIsNotNew
        SafAttrIsPrimaryKey
        SafAttrIsUserField
        Unique
    End Enum

    Public Enum IndexTypeEnum
        SafIndexPrimaryKey
        SafIndexUnique
        SafIndexSingleField
    End Enum

    <Flags>
    Public Enum LinkAttributeEnum
        MemberQuery = 1
        SAFAttachToParentQuery = 2
        SAFD_LINK_ALLFIELD = 4
        SAFD_LINK_NODELETE = 8
        SAFD_LINK_ONDEMAND_QUERY = 16
        SAFDontListField = 32
        SAFLinkComposition = 64
        SAFLinkReadOnly = 128
        SAFSingleRecord = 256
        SAF_LATTR_QUERY = 512
        SAF_LATTR_READONLY = 1024
        SAF_LATTR_SYNCRO_INSERT = 2048
        SAF_LATTR_SYNCRO_UPDATE = 4096
        SafLinkAttributeLoadOnQuery = 8192
        SafLinkAttributeMemberExists = 16384
    End Enum

    Public Enum SAFFindDirectionEnum
        SafFindDirectionForward = 0
    End Enum

    Public Enum SAFLanguageEnum
        SAF_LNG_DEFAULT = 0
        SAF_LNG_USER = 1
    End Enum

    Public Enum LogActionEnum
        SAFD_LAD_FILTER = 1
        SAFD_LAD_CHPROP = 2
    End Enum

    Public Enum SAFRecordSetType
        [DEFAULT]
        DYNASET
        SAFD_RECORDSET
    End Enum

End Namespace
