' Adds a framework-contract button to the equipment form and drives it. FicheEquipement_ItemEvent
' sends form-load events to EquipementClient_Load, which creates the button when it is missing. It
' sends clicks on that button to EquipementClient_ContratCadre_Click, which passes the customer
' code from field "48" to frmSelectionModeleContrat and opens its selection screen.
' EquipementClient_RefreshData sets the button caption from whether the path stored in the
' customer's U_IXVINOR_ContratC field names an existing file.
Option Explicit On

Imports SAPbobsCOM
Imports SAPbouiCOM
Imports LorriNo
Imports ObsaTix

Module frmEquipementClient
    ''' <summary>
    ''' BeforeAction is not tested and pBubbleEvent is never set, so each phase of a load or click
    ''' event that reaches this handler runs it, and the event is never blocked here.
    ''' </summary>
    Public Sub FicheEquipement_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                EquipementClient_Load(pFormUID)

            Case SAPbouiCOM.BoEventTypes.et_CLICK
                If pEvent.ItemUID = "IXVINOR_CtCd" Then
                    EquipementClient_ContratCadre_Click(pFormUID)
                End If
        End Select
    End Sub

#Region "Fiche Client"

    Public Sub EquipementClient_Load(ByVal pFormUID As String)
        Dim oform As SAPbouiCOM.Form
        Dim oItemBtnContratCadre As SAPbouiCOM.Item
        Dim oBtnContratCadre As SAPbouiCOM.Button

        oform = SBOapp.Forms.Item(pFormUID)

        ' The lookup doubles as an existence test: when item "IXVINOR_CtCd" is absent the lookup
        ' throws and the catch creates it, so repeated loads add no second button.
        Try
            oBtnContratCadre = SBOforms.Item(pFormUID).Items.Item("IXVINOR_CtCd").Specific
        Catch
            oItemBtnContratCadre = oform.Items.Add("IXVINOR_CtCd", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            ' The button sits 100 units right of button "2", at its top and height; with item "2"
            ' at Left 5 and Width 65 the new button lands at Left 170.
            oItemBtnContratCadre.Left = oform.Items.Item("2").Left + oform.Items.Item("2").Width + 100
            oItemBtnContratCadre.Top = oform.Items.Item("2").Top
            oItemBtnContratCadre.Width = 100
            oItemBtnContratCadre.Height = oform.Items.Item("2").Height
            oBtnContratCadre = oItemBtnContratCadre.Specific
            oBtnContratCadre.Caption = "Contrat Cadre"
        End Try


    End Sub

    Public Sub EquipementClient_RefreshData(ByVal pFormUID As String)
        EquipementClient_Load(pFormUID)

        Dim oBtnContratCadre As SAPbouiCOM.Button = SBOforms.Item(pFormUID).Items.Item("IXVINOR_CtCd").Specific
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRs.DoQuery("SELECT U_IXVINOR_ContratC FROM OCRD WHERE CardCode='" & Objets.StrClean(CType(SBOforms.Item(pFormUID).Items.Item("48").Specific, SAPbouiCOM.EditText).Value.ToString()) & "'")
        ' File.Exists returns False for an empty or invalid path, so a customer with no stored
        ' contract file gets the caption "Créer contrat cadre".
        If System.IO.File.Exists(oRs.Fields.Item("U_IXVINOR_ContratC").Value.ToString()) Then
            oBtnContratCadre.Caption = "Contrat Cadre"
        Else
            oBtnContratCadre.Caption = "Créer contrat cadre"
        End If
    End Sub


    Public Sub EquipementClient_ContratCadre_Click(ByVal pFormUID As String)
        Try
            ' ResetParam runs before the shared settings are assigned, so
            ' frmSelectionModeleContrat_Load sees only the values set for this click; the customer
            ' code is read from whichever form is active at click time.
            frmSelectionModeleContrat.ResetParam()
            Dim oItem As SAPbouiCOM.EditText = SBOforms.ActiveForm.Items.Item("48").Specific
            If oItem.Value.ToString = "" Then
                SBOapp.MessageBox("Vous devez renseigner le champ ""Code Client"" avant de pouvoir générer un contrat cadre.")
                Exit Sub
            End If

            frmSelectionModeleContrat.CardCode = oItem.Value.ToString
            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Contrat
            frmSelectionModeleContrat.PrefixDoc = "ContratCadre"
            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de contrat"
            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)

        Catch ex As Exception
            SBOTools.StatusBarSetText("Loca-One : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
#End Region

End Module
