Option Compare Text

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Runtime.InteropServices

''' ----------------------------------------------------------------------------
''' 
''' <summary>
''' Classe implementando i Documenti, cioè contenitori di righe scrittura
''' rettangolari.
''' 
''' </summary>
''' ----------------------------------------------------------------------------
<ComVisible(True), ClassInterface(ClassInterfaceType.None), ProgId("GDocument_NET.GDocument"), ComDefaultInterface(GetType(ISAFObject))> _
Partial Public Class GDocument
    Implements ISAFObject, ISAFCallback

    '-------------------
    ' Costanti
    '-------------------
    Friend Const SAXKey As String = "{9cefbcab-0803-e59e-f496-b19217ef96ae}"

    '-------------------
    ' Variabili di modulo
    '-------------------
    Private mSAFConnect As ISAFConnect ' riferimento all'ISAFConnect
    Private mData As ISAFObject ' riferimento al SAFObject che espone l'oggetto corrente
    ''' <summary>
    ''' When mParent is Nothing, OnAddNew leaves REFTYPE unchanged.
    ''' </summary>
    Private mParent As ISAFObject  ' Parent dell'oggetto (NOTHING se non settato)
    Private mErrorDescription As String = ""

    ' Array contenenti la lista delle descrizione e degli ID delle valute
    ' utilizzate nella finestra di dialogo "PREINSDOC" riguardanti le
    ' valute straniere.
    Private dlgCurList() As String
    Private mCurIDList() As Integer

    'Valore di tipo data utilizzato per le ricerche di conversion rate
    Private mDocDate As Date

    'Soglia di percentuale della differenza tra tassi di cambio sotto alla quale
    'viene riportato il valore minore
    Private mDivThreshold As Double

    'Valuta di riferimento
    Private mBaseCurrency As Integer

    'Valuta di destinazione della conversione
    Private mRefCurrency As Integer

    ' Indica se il tasso di conversione va visualizzato alla rovescia
    Private mReverseRate As Boolean

    ' --------------------------------------------------------------------------
    ' Eventi connessi all'oggetto. Il nome delle routines e' nella forma:
    '   OnEventname
    ' La lista degli eventi comprende:
    '   OnAddNew, OnDelete, OnEdit, OnSave, OnUndo, OnLoad, OnCompute
    ' --------------------------------------------------------------------------

    ' Gestisce il cancellamento dell'oggetto
    Private Sub OnDelete()

        ' Verifica preliminari alla cancellazione
        'Certificazione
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

    ' Gestisce la creazione di un nuovo oggetto
    Private Sub OnAddNew()

        ' Gestisce il parent
        If Not IsNothing(mParent) Then

            ' Forza il valore di REFTYPE.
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
    ''' Gestione eventi in ingresso da inputdocument.
    ''' </summary>
    ''' <revisionHistory>
    ''' <revision date="07/05/2019">
    ''' <strong>CAMBIO CURRENCY ID=codice gruppo di conversione</strong>
    ''' Passata da codice valuta a codice gruppo di conversione in conseguenza del cambio
    ''' di struttura anagrafica tabella GRCurrency.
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
                ' Apre i.C. (ISAFObject) riferita alla Currency con codice ricavato
                ' Se trova almeno un record prende il Conversion Rate massimo, ( max(...) è protezione da inserimenti fatti bene!)
                ' in assoluto, perchè i.C. non ha parent.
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
