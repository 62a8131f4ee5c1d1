' Wraps a draft document record held in mData as a COM object, adding draft rules around add,
' delete, update and validation while passing shared document work to a GDocument object. Update
' captures whether the row was certified, runs GDocument's DocUpdate on this record, assigns a
' missing GUID and saves. IsValid later reads that captured flag, so it reflects the most recent
' Update. Option Compare Text makes Notify's message-name tests case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<ProgId("GDDraft_NET.GDDraft"), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject)), ComVisible(True)> _
Partial Public Class GDDraft
    Implements ISAFObject
    Implements ISAFCallback

    Dim mSAFConnect As ISAFConnect
    Dim mData As ISAFObject
    Dim mParent As ISAFObject
    Dim mErrorDescription As String = ""
    ''' <summary>
    ''' Set in Update from IsCertified before saving and read by IsValid; until Update runs it stays
    ''' False, so the certified check passes.
    ''' </summary>
    Dim WasCertified As Boolean

    ''' <summary>
    ''' Tags a newly added record with the GDDraft reference type.
    ''' </summary>
    Private Sub OnAddNew()
        '----Standard
        mData.Field("REFTYPE") = "GDDraft"
    End Sub

    Private Sub OnUpdate()
        ' ----unused here
        ' ----- for future
        ' -----what to do after Update
    End Sub

    ''' <summary>
    ''' Raises a translated error for a certified row, so Delete stops before the record is removed.
    ''' </summary>
    Private Sub OnDelete()
        ' do not delete invoice if certified
        If CBool(mData.Field("ISCertified")) Then
            Err.Clear()
            Err.Source = "SAFServer"   ' Don't remove this line or Access will not be able to generate error description!!
            Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFLanguageEnum.SAFLanguageEnum_Default, SAFLanguageEnum.SAFLanguageEnum_User)
            Err.Raise(-2147220892)
        End If
    End Sub

    Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ' The ID is read first so it is still available for the note-row cleanup after the record
        ' is deleted.
        Dim vID As Integer
        vID = mData.Field("ID")
        OnDelete()
        ISAFObject_Delete = mData.Delete
        ' Errors are ignored from here, so a failing cleanup never changes the returned result;
        ' only note rows for this document with no IDSAFNote are removed.
        On Error Resume Next
        mSAFConnect.ExecuteSQL("DELETE FROM SAFNoteRow WHERE IDGDocument=" & CStr(vID) & " AND IDSAFNote IS NULL", SQLExecuteEnum.sqlexeSILENT)
    End Function

    Function ISAFObject_Update() As Boolean Implements ISAFObject.Update

        Dim obj As ISAFObject
        Dim Params As ISAFParams
        Dim IsDeleted As Boolean

        With mData
            ' For a row flagged as deleted, an empty PartnerName becomes a single space before
            ' DocUpdate and the save.
            IsDeleted = .Attributes(ISAFObjectAttributeEnum.ISAFObjectAttribute_Deleted)
            WasCertified = .Field("IsCertified")
            If IsDeleted = True Then
                If CStr(.Field("PartnerName")) = "" Then
                    .let_Field("PartnerName", " ")
                End If
            End If
        End With

        obj = mSAFConnect.Parent.NewObject("GDocument")
        Params = mSAFConnect.Parent.newISAFParams()

        ' GDocument receives this very record as DocObj and works on it before the save below.
        SAFServFunctions.ParamsValue(Params, "DocObj") = mData

        ' On failure, pending changes are cancelled, EnforceUpdate is cleared and nothing is
        ' saved.
        If Not CBool(obj.Execute("DocUpdate", Params, 0)) Then
            ISAFObject_CancelUpdate()
            mData.let_Attributes(ISAFObjectAttributeEnum.ISAFObjectAttribute_EnforceUpdate, False)
            Return False
        End If
        Params = Nothing
        obj = Nothing

        ' A GUID is assigned only when the field is empty, so a document keeps its first GUID
        ' across later updates.
        If CStr(mData.Field("DocGUID")) = "" Then
            mData.let_Field("DocGUID", System.Guid.NewGuid.ToString)
        End If

        ISAFObject_Update = mData.Update()

    End Function

    ''' <summary>
    ''' Starts from the record's own validity; only when that passes and a row exists do the draft
    ''' rules apply, in order, the first failure setting mErrorDescription. Example: IDPartner 5,
    ''' TaxAmount 12.5 and IDGRTax 0 fail with Err_TaxAmountWithoutTaxID.
    ''' </summary>
    ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ISAFObject_IsValid = mData.IsValid
            If Not ISAFObject_IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ISAFObjectAttribute_ErrorDescription)
            ElseIf mData.EOF Then
                ISAFObject_IsValid = True
            Else
                If WasCertified Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc", SAFLanguageEnum.SAFLanguageEnum_Default, SAFLanguageEnum.SAFLanguageEnum_User)
                    ISAFObject_IsValid = False
                ElseIf CInt(mData.Field("IDPartner")) = 0 Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_PartnerIDNeeded", SAFLanguageEnum.SAFLanguageEnum_Default, SAFLanguageEnum.SAFLanguageEnum_User)
                    ISAFObject_IsValid = False
                ElseIf (CDbl(mData.Field("TaxAmount")) <> 0) And (CInt(mData.Field("IDGRTax")) = 0) Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_TaxAmountWithoutTaxID", SAFLanguageEnum.SAFLanguageEnum_Default, SAFLanguageEnum.SAFLanguageEnum_User)
                    ISAFObject_IsValid = False
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' These callback stubs return their type's default value.
    ''' </summary>
    Private Function ISAFCallback_CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements ISAFCallback.CallBack


    End Function
    Private Function ISAFCallBack_InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.MsgBoxOKCancel, Optional ByVal Title As String = "") As Boolean Implements ISAFCallback.InputBox


    End Function
    Private Function ISAFCallBack_MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.MsgBoxOK, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox


    End Function
    ''' <summary>
    ''' Returns True only for the four listed field names, reading values from vParam, and keeps
    ''' each pair exclusive: a non-empty DocDate clears DocDateValue, a valid date in DocDateValue
    ''' clears DocDate, and SourceDocNo and DocNoValue clear each other when non-empty.
    ''' </summary>
    Private Function ISAFCallback_Notify(ByVal callerID As Integer, ByVal eNotify As enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements ISAFCallback.Notify
        Dim Params As ISAFParams = Nothing
        If (Not (Params Is Nothing)) Or (sMessage = "DocDateValue" Or sMessage = "DocDate" Or sMessage = "SourceDocNo" Or sMessage = "DocNoValue") Then

            If Params Is Nothing Then Params = vParam


            If sMessage = "DocDate" And CStr(SAFServFunctions.ParamsValue(Params, "DocDate", "Value")) <> "" Then
                SAFServFunctions.ParamsValue(Params, "DocDateValue", "Value") = ""
            ElseIf sMessage = "DocDateValue" And IsDate(SAFServFunctions.ParamsValue(Params, "DocDateValue", "Value")) Then
                SAFServFunctions.ParamsValue(Params, "DocDate", "Value") = ""
            End If

            If sMessage = "SourceDocNo" And CStr(SAFServFunctions.ParamsValue(Params, "SourceDocNo", "Value")) <> "" Then
                SAFServFunctions.ParamsValue(Params, "DocNoValue", "Value") = ""
            ElseIf sMessage = "DocNoValue" And CStr(SAFServFunctions.ParamsValue(Params, "DocNoValue", "Value")) <> "" Then
                SAFServFunctions.ParamsValue(Params, "SourceDocNo", "Value") = ""
            End If

            ISAFCallback_Notify = True
        End If
        Params = Nothing

    End Function

    ''' <summary>
    ''' Uses DocObj from pParams when readable; otherwise loads a dynamic recordset of this type
    ''' filtered by the ID in pParams and stores it as DocObj, then hands the parameters to
    ''' GDocument's AfterUpdate.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object
        Dim obj As ISAFObject
        On Error Resume Next
        obj = SAFServFunctions.ParamsValue(pParams, "DocObj")
        On Error GoTo 0
        If obj Is Nothing Then
            SAFServFunctions.ParamsValue(pParams, "DocObj") = mSAFConnect.Parent.InitObject(Me.ISAFObject_SAFType, "", "ID=" & CStr(SAFServFunctions.ParamsValue(pParams, "ID", "1")), "", SAFRecordSetType.SAFRecordSetType_Dynamic)
        End If
        obj = mSAFConnect.Parent.NewObject("GDocument")
        obj.Execute("AfterUpdate", pParams, 0)
        obj = Nothing
    End Function

End Class
