Option Compare Text

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Runtime.InteropServices

''' ----------------------------------------------------------------------------
''' 
''' <summary>
''' Class implementing the documents, that is, the containers of the rows
''' written to them.
''' 
''' </summary>
''' ----------------------------------------------------------------------------
<ComVisible(True), ClassInterface(ClassInterfaceType.None), ProgId("GDocument_NET.GDocument"), ComDefaultInterface(GetType(ISAFObject))> _
Partial Public Class GDocument
    Implements ISAFObject, ISAFCallback

    '-------------------
    ' Constants
    '-------------------
    Friend Const SAXKey As String = "{9cefbcab-0803-e59e-f496-b19217ef96ae}"

    '-------------------
    ' Module variables
    '-------------------
    Private mSAFConnect As ISAFConnect ' reference to the ISAFConnect
    Private mData As ISAFObject ' reference to the SAFObject that exposes the current object
    ''' <summary>
    ''' When mParent is Nothing, OnAddNew leaves REFTYPE unchanged.
    ''' </summary>
    Private mParent As ISAFObject  ' the object's parent (Nothing if not set)
    Private mErrorDescription As String = ""

    ' Parallel arrays of the codes and IDs of the currencies offered in the
    ' currency dialog that ChangeCurrency opens.
    Private dlgCurList() As String
    Private mCurIDList() As Integer

    ' Date for which conversion rates are looked up
    Private mDocDate As Date

    ' Percentage threshold of the difference between exchange rates below which
    ' the lower value is reported
    Private mDivThreshold As Double

    ' Base currency
    Private mBaseCurrency As Integer

    ' Reference currency
    Private mRefCurrency As Integer

    ' Whether the conversion rate is shown inverted
    Private mReverseRate As Boolean

    ' --------------------------------------------------------------------------
    ' Events of the object. Each routine is named:
    '   OnEventname
    ' The events handled here are:
    '   OnAddNew, OnDelete
    ' --------------------------------------------------------------------------

    ' Handles the deletion of the object
    Private Sub OnDelete()

        ' Checks before the deletion
        ' Certification
        If CBool(mData.Field("ISCertified")) Then

            ' Clearing first keeps an earlier error's number or text from mixing into the one
            ' raised below.
            Err.Clear()

            Err.Source = "SAFServer"

            Err.Description = mSAFConnect.Parent.Translate( _
                              "Err_DeleteCertifiedDoc", SAFLanguageEnum.SAFLanguageTranslated, SAFLanguageEnum.SAFLanguageOriginal)

            ' Raising here aborts the delete, so a certified document can never be removed through
            ' this handler.
            Err.Raise(-2147220892)

        End If

    End Sub

    ' Handles the creation of a new object
    Private Sub OnAddNew()

        ' Handles the parent
        If Not IsNothing(mParent) Then

            ' Forces the value of REFTYPE.
            mData.Field("REFTYPE") = mParent.SAFType

        End If

    End Sub


#Region "ISAFCallback"

    Private Function SAFCallBack_CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements ISAFCallback.CallBack

        Return Nothing

    End Function

    Private Function SAFCallBack_InputBox(ByVal callerID As Integer, ByRef params As ISAFParams, Optional ByVal Buttons As SAFTypeLibNET.SAFMsgBoxStyle = SAFTypeLibNET.SAFMsgBoxStyle.OKCancel, Optional ByVal Title As String = "") As Boolean Implements ISAFCallback.InputBox

    End Function


    Private Function SAFCallBack_MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFTypeLibNET.SAFMsgBoxStyle = SAFTypeLibNET.SAFMsgBoxStyle.OKOnly, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFTypeLibNET.SAFMsgBoxResult Implements ISAFCallback.MsgBox

    End Function

    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Handles the notifications coming from the input dialog.
    ''' </summary>
    ''' <revisionHistory>
    ''' <revision date="07/05/2019">
    ''' <strong>CURRENCY ID CHANGED = conversion group code</strong>
    ''' Changed from currency code to conversion group code, following the change
    ''' of the structure of the GRCurrency register table.
    ''' </revision>
    ''' </revisionHistory>
    ''' ---------------------------------------------------------------------------
    Private Function SAFCallBack_Notify(ByVal callerID As Integer, ByVal eNotify As SAFTypeLibNET.enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements ISAFCallback.Notify

        Const FUNCTION_NAME As String = "SAFCallback_Notify"

        Dim i As Integer
        Dim retValue As Boolean
        Dim Currency As Integer
        Dim currObj As ISAFObject
        Dim Params As ISAFParams = Nothing
        Dim destCurrency As String = "0"

        If sMessage = "GRCurrency" Then
            ' Params is always Nothing at this point, so the dialog parameters always come from
            ' vParam.
            If Params Is Nothing Then
                Params = vParam
            End If
            For i = 0 To UBound(dlgCurList)
                ' Option Compare Text makes this match ignore case. The index found in dlgCurList
                ' is used directly in mCurIDList, so the two arrays must stay parallel and the
                ' same length.
                If dlgCurList(i) = CStr(SAFServFunctions.ParamsValue(Params, "GRCurrency")) Then
                    Currency = mCurIDList(i)
                    Exit For
                End If
            Next i
            ' Currency stays 0 when no description matched, so no lookup is made and destCurrency
            ' keeps its "0" default.
            If Currency Then
                ' Opens the currency (ISAFObject) with the ID found. If there is a record, the
                ' highest conversion rate of the date is taken (MAX(...) guards against
                ' duplicate entries).
                currObj = mSAFConnect.Parent.InitObject("SELECT C.ID, C.FixedRate, C.DivThreshold, (SELECT MAX(V.ConversionRate) FROM GRCurValue V WHERE V.IDGRCurrency=C.ID AND V.ChangeDate=" & SAFServFunctions.SQLDate(mDocDate, False, False) & ") AS CRate FROM GRCurrency C WHERE C.ID=" & Currency, "", "", "", SAFRecordSetType.SAFRecordSetReadOnly)
                ' If no GRCurrency row exists for the ID, destCurrency stays "0" and mDivThreshold
                ' keeps its previous value.
                If Not (currObj.EOF) Then
                    mDivThreshold = currObj.Field("DivThresHold")
                    ' The day's rate is used only when the currency has a non-zero DivThreshold
                    ' and a non-zero rate was found for the document date. Otherwise the
                    ' currency's FixedRate is used instead.
                    If Not (mDivThreshold = 0) And Not (CDec(currObj.Field("CRate")) = Decimal.Zero) Then
                        destCurrency = currObj.Field("CRate")
                    Else
                        destCurrency = currObj.Field("FixedRate")
                    End If
                End If
                currObj = Nothing
            End If
            ' The zero check keeps an unmatched or rate-less currency from dividing by zero. Such
            ' a currency falls through and shows "0.0". For example, a rate of 3 reversed becomes
            ' 1/3, rounded to 7 decimals, and is shown as "0.3333333".
            If mReverseRate And CDbl(destCurrency) <> 0 Then
                SAFServFunctions.ParamsValue(Params, "ConversionRate", "Value") = Format(SAFServFunctions.Round(1 / CDbl(destCurrency), 7), "0.0#########")
            Else
                SAFServFunctions.ParamsValue(Params, "ConversionRate", "Value") = Format(CDbl(destCurrency), "0.0#########")
            End If
            ' True is returned only for the GRCurrency notification. Every other message returns
            ' False.
            retValue = True
        End If

        Params = Nothing

        Return retValue

    End Function

#End Region

#Region "ISAFObject"

    ''' <summary>
    ''' This object always reports itself as valid.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid As Boolean Implements ISAFObject.IsValid
        Get
            Return True
        End Get
    End Property

#End Region


End Class
