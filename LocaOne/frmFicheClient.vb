' Gives the customer form the same framework-contract button as the equipment form, keyed on
' customer code field "5". Form-load events create the button through FicheClient_Load, and clicks
' on it pass the code to frmSelectionModeleContrat and open the template selection.
' FicheClient_RefreshData sets the caption from whether the customer's U_IXVINOR_ContratC path
' names an existing file.
Option Explicit On

Imports SAPbouiCOM
Imports LorriNo
Imports ObsaTix

Module frmFicheClient
    Public Sub FicheClient_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                FicheClient_Load(pFormUID)
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pEvent.ItemUID = "IXVINOR_CtCd" Then
                    FicheClient_ContratCadre_Click(pFormUID)
                End If
        End Select
    End Sub

#Region "Fiche Client"
    Public Sub FicheClient_Load(ByVal pFormUID As String)
        Dim oform As SAPbouiCOM.Form
        Dim oItemBtnContratCadre As SAPbouiCOM.Item
        Dim oBtnContratCadre As SAPbouiCOM.Button

        oform = SBOapp.Forms.Item(pFormUID)

        ' A failed lookup of "IXVINOR_CtCd" means the button does not exist yet, and only then
        ' does the catch add it, so reloading the form never duplicates it.
        Try
            oBtnContratCadre = SBOforms.Item(pFormUID).Items.Item("IXVINOR_CtCd").Specific
        Catch ex As Exception
            oItemBtnContratCadre = oform.Items.Add("IXVINOR_CtCd", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            ' Left is item "2" Left plus Width plus 20; with Left 5 and Width 65 the button lands
            ' at Left 90, a smaller gap than the 100 units used on the equipment form.
            oItemBtnContratCadre.Left = oform.Items.Item("2").Left + oform.Items.Item("2").Width + 20
            oItemBtnContratCadre.Top = oform.Items.Item("2").Top
            oItemBtnContratCadre.Width = 100
            oItemBtnContratCadre.Height = oform.Items.Item("2").Height
            oBtnContratCadre = oItemBtnContratCadre.Specific
            oBtnContratCadre.Caption = "Contrat Cadre"
        End Try
    End Sub
    Public Sub FicheClient_RefreshData(ByVal pFormUID As String)
        Try
            Dim oBtnContratCadre As SAPbouiCOM.Button
            Dim oRs As SAPbobsCOM.Recordset
            ' The button is fetched first, and FicheClient_Load runs only when that lookup fails,
            ' after which the lookup is repeated.
            Try
                oBtnContratCadre = SBOforms.Item(pFormUID).Items.Item("IXVINOR_CtCd").Specific
            Catch ex As Exception
                FicheClient_Load(pFormUID)
                oBtnContratCadre = SBOforms.Item(pFormUID).Items.Item("IXVINOR_CtCd").Specific
            End Try

            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRs.DoQuery("SELECT U_IXVINOR_ContratC FROM OCRD WHERE CardCode='" & Objets.StrClean(CType(SBOforms.Item(pFormUID).Items.Item("5").Specific, SAPbouiCOM.EditText).Value.ToString()) & "'")
            ' File.Exists returns False for an empty or invalid path, so a customer without a
            ' stored contract file gets the caption "Créer contrat cadre".
            If System.IO.File.Exists(oRs.Fields.Item("U_IXVINOR_ContratC").Value.ToString()) Then
                oBtnContratCadre.Caption = "Contrat Cadre"
            Else
                oBtnContratCadre.Caption = "Créer contrat cadre"
            End If
        Catch ex As Exception
            ' Any failure, such as a missing field "5" or a failed query, ends the refresh with a
            ' long status-bar message, and the caption keeps its previous text.
            SBOTools.SetStatusBarMessage("LocaOne : FicheClient_RefreshData : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub


    Public Sub FicheClient_ContratCadre_Click(ByVal pFormUID As String)
        Try
            ' ResetParam runs before the shared settings are assigned, so
            ' frmSelectionModeleContrat_Load sees only this click's values; the code is read from
            ' the form active at click time.
            frmSelectionModeleContrat.ResetParam()
            Dim oItem As SAPbouiCOM.EditText = SBOforms.ActiveForm.Items.Item("5").Specific
            ' An empty customer code shows a message and returns before any selection screen
            ' opens.
            If oItem.Value.ToString = "" Then
                SBOapp.MessageBox("Vous devez renseigner le champ ""Code Client"" avant de pouvoir générer un contrat cadre.")
                Exit Sub
            End If

            frmSelectionModeleContrat.CardCode = oItem.Value.ToString
            frmSelectionModeleContrat.PrefixDoc = "ContratCadre"
            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Contrat
            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de contrat"
            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)


        Catch ex As Exception
            SBOTools.StatusBarSetText("Loca-One : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
#End Region

End Module
