' Stand-in for the SAF type library (Mellaria.SAF.SAFTypeLibNET, Mellaria.SAF.SAFParamsTypeLib):
' the interfaces that the SAF host and the business objects share, with the members that src/ calls.
' The enums are in SAFTypeLibEnums.vb.
Imports System.Runtime.CompilerServices

Namespace Mellaria.SAF.SAFParamsTypeLib
    Public Interface ISAFParams
        Inherits IEnumerable
        Function Exists(ByVal name As String) As Boolean
        Sub Clear()
    End Interface
End Namespace

Namespace Mellaria.SAF.SAFTypeLibNET
    Public Interface ISAFProperty
        Property Name As String
        Property Value As Object
    End Interface

    Public Interface ISAFField
        Property Name As String
        Property FType As SAFDataType
        Property Size As Integer
        Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Boolean
        Property IndexType As IndexTypeEnum
        Property LinkObject As String
        Property LinkQuery As String
        Property LinkAttributes As LinkAttributeEnum
        ReadOnly Property LinkProperty As ISAFProperty
        Property DefaultValue As Object
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable
        Default ReadOnly Property Item(ByVal index As Object) As ISAFField
        Function newField() As ISAFField
        Sub Add(ByVal field As ISAFField)
        Sub Clear()
        Function Exists(ByVal name As String) As Boolean
    End Interface

    Public Interface ISAFObject
        ReadOnly Property IsValid As Boolean
        ReadOnly Property SAFType As String
        ReadOnly Property Count As Integer
        ReadOnly Property LinkProperty As ISAFProperty
        ReadOnly Property Fields As ISAFFields
        ReadOnly Property BOF As Boolean
        ReadOnly Property EOF As Boolean
        Property Order As String
        Property Filter As String
        Property Query As String
        Property Bookmark As Object
        Property Tag As Object
        Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object
        Property SAFConnect As ISAFConnect
        Property Parent As ISAFObject
        Default Property Field(ByVal pIndex As String) As Object
        Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object
        Function Init() As Boolean
        Function AddNew() As Boolean
        Function Update() As Boolean
        Function CancelUpdate() As Boolean
        Function Delete() As Boolean
        Function FirstRec() As Boolean
        Function LastRec() As Boolean
        Function PrevRec() As Boolean
        Function NextRec() As Boolean
        Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean
        Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean
        Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean
        Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean
        Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object
    End Interface

    Public Interface ISAFCallback
        Function CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object
        Function InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OKCancel, Optional ByVal Title As String = "") As Boolean
        Function MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OKOnly, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult
        Function Notify(ByVal callerID As Integer, ByVal eNotify As enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFServer
        ReadOnly Property UserID As Integer
        ReadOnly Property DBType As DBTypeEnum
        ReadOnly Property SAFUser As Object
        Function GetISAFObjectImpl() As ISAFObject
        Function ExecuteSQL(ByVal sql As String, Optional ByVal options As SQLExecuteEnum = 0) As Object
        Function Execute(ByVal name As String, ByRef params As ISAFParams) As Object
        Function GetOption(ByVal userID As Integer, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Boolean = False) As Object
        Function GetUserOption(ByVal userID As Integer, ByVal section As String, ByVal key As String, ByVal defaultValue As Object, Optional ByVal flag As Boolean = False) As Object
        Function GetAudit(ByVal userID As Integer, ByVal section As String, ByVal objectName As String, Optional ByVal reserved As Integer = 0, Optional ByVal mask As Integer = 0) As Integer
        Function GetAccess(ByVal userID As Integer, ByVal section As String, ByVal objectName As String, ByVal reserved As Integer, ByVal mask As Integer, Optional ByVal extra As String = "") As Integer
        Sub WriteLog(ByVal action As LogActionEnum, ByVal objectType As String, ByVal recordID As Integer, ByVal description As String, ByVal name As String, Optional ByVal docDate As Integer = 0)
        Sub Rollback()
    End Interface

    Public Interface ISAFServer
        Function Translate(ByVal key As String, Optional ByVal language As SAFLanguageEnum = 2, Optional ByVal fallbackLanguage As SAFLanguageEnum = 1) As String
        Function InitObject(ByVal source As String, Optional ByVal arg2 As String = "", Optional ByVal filter As String = "", Optional ByVal arg4 As String = "", Optional ByVal recordSetType As SAFRecordSetType = 0) As ISAFObject
        Function NewObject(ByVal objectName As String) As ISAFObject
        Function newISAFParams() As ISAFParams
        ReadOnly Property Attributes(ByVal index As SAFServerAttributeEnum) As Object
    End Interface

    ''' <summary>The type library's Let accessors, which the callers write as methods.</summary>
    Public Module ISAFObjectLetExtensions
        <Extension()> Public Sub let_Field(ByVal obj As ISAFObject, ByVal name As String, ByVal value As Object)
            obj.Field(name) = value
        End Sub
        <Extension()> Public Sub let_Attributes(ByVal obj As ISAFObject, ByVal index As ISAFObjectAttributeEnum, ByVal value As Object)
            obj.Attributes(index) = value
        End Sub
    End Module
End Namespace
