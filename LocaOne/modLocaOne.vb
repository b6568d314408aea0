' Holds the add-on's shared state: the SBO application and forms, the tool helper, translation
' strings, the splash form and an OLE DB connection and adapter. It also builds plain-text
' summaries of an equipment card or a service contract by querying the company database, and
' handles application and menu events. Application events for company change, shutdown or server
' termination end in DoQuit. Menu events are split on BeforeAction: before the action, record
' navigation on a contract or site form is forwarded to that form's code; after it, each custom
' menu UID opens its assistant or form.
Option Strict Off
Option Explicit On
#Region "Imports"

Imports LorriNo.SBOTools
Imports System.Data.OleDb

Imports System.Drawing
Imports System.Windows.Forms
#End Region

''' <summary>
''' Le coeur du programme
''' </summary>
Partial Module modLocaOne

    #Region "Constantes"
    'Nom court de l'Application
    Public Const AppName As String = "LocaOne"
    Public Const TailleCode As Integer = 50 ' Longueur des champs qui portent un code (article, contrat)
    Public Const LOCAONE_VERSION As String = "4.0.0.0"
    Public CSmodifiables As Boolean
    #End Region

    #Region "Application MG & Forms Collection"
    'Objet d'accès à SBO (à Initialiazer dans Main)
    Public WithEvents SBOapp As SAPbouiCOM.Application

    'Objet Company (à Initialiazer dans Main.ConnectDB)

    'Objet Forms (à Initialiazer dans Main)
    Public SBOforms As SAPbouiCOM.Forms
    Public AppPath As String

    'Utilitaire MG
    Public SBOTools As New LorriNo.SBOTools
    Public SBOMenuStrings As MenuStrings ' Dans LorriNo; pour gérer traduction
    Public SBOFormStrings As FormStrings ' Dans LorriNo; pour gérer traduction

    Public fSplash As frmMessageBulle

    'Connexion ADO dabs la base du client
    Public ADOcnSBO As System.Data.OleDb.OleDbConnection
    Public ADOda As New OleDb.OleDbDataAdapter

    Public colSBOForms As New Collection 'Conservé pour gestion modale
    #End Region

    #Region "Procédures et fonctions publiques partagées"

    ''' <summary>
    ''' Log l'erreur pStr et quitte l'application.
    ''' </summary>
    Public Sub Fatal(ByVal pStr As String)
        ' The status bar message is shown first, because the End statement that follows stops the
        ' whole process at once, so nothing after a call to Fatal ever runs.
        SBOTools.StatusBarSetText( _
            "LocaOne - ERREUR FATALE : " & pStr, _
            SAPbouiCOM.BoMessageTime.bmt_Long, _
            SAPbouiCOM.BoStatusBarMessageType.smt_Error)

        End
    End Sub

    ''' <summary>
    ''' Returns a three-line description of the equipment card whose insID equals pInsID, or a fixed
    ''' not-found message when no row matches.
    ''' </summary>
    Public Function GetInfosFE(ByVal pInsID As Integer) As String
        ' The recordset comes from SBOcomp's business-object factory and is a COM object, so it is
        ' released in the Finally block below.
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
        ' pInsID is an Integer, so only its digits are placed into the SQL text.
        oRS.DoQuery("SELECT * FROM OINS WHERE insID=" & pInsID.ToString)

        If oRS.EoF Then Return "FICHE D'EQUIPEMENT NON TROUVEE !"
        ' The lines are customer code and name, internal serial number, and the instLction field;
        ' joining Value objects with + relies on late binding, which Option Strict Off allows.
        Return "Client : " + oRS.Fields.Item("customer").Value + " - " + oRS.Fields.Item("custmrName").Value + vbNewLine + _
                "N° de Série : " + oRS.Fields.Item("internalSN").Value + vbNewLine + _
                "Chantier : " + oRS.Fields.Item("instLction").Value
        Finally
            ' Runs on every exit path, including the early not-found return and any query
            ' exception, so the COM recordset is always released.
            Runtime.InteropServices.Marshal.ReleaseComObject(oRS)
        End Try
    End Function

    ''' <summary>
    ''' Builds a header from OCTR (customer code and name, contract id, description) followed by the
    ''' comma-separated serial numbers of that contract's lines in CTR1, or "Aucun" when it has
    ''' none.
    ''' </summary>
    Public Function GetInfosContrat(ByVal pContractID As Integer) As String
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
        ' Fields are read below by position, so this column order fixes what Item(0) to Item(3)
        ' mean: 0 and 1 are the customer, 3 the contract id and 2 the description shown in
        ' brackets.
        oRS.DoQuery("select cstmrcode, cstmrName, descriptio, contractid from octr where contractid=" & pContractID.ToString)

        If oRS.EoF Then Return "CONTRAT NON TROUVE !"

        Dim vStr As String = "Client : " & oRS.Fields.Item(0).Value.ToString & " - " & oRS.Fields.Item(1).Value.ToString & _
                vbNewLine & "Contrat n° " & oRS.Fields.Item(3).Value.ToString & " (" & oRS.Fields.Item(2).Value.ToString & ")" & vbNewLine & _
                "Numéros de série : "

        ' The same recordset is reused for the second query, which replaces the first result, so
        ' the header must be fully built before this call.
        oRS.DoQuery("select internalSN from ctr1 where contractid=" & pContractID.ToString)
        ' Despite its name, this flag only records that at least one serial row was read, which
        ' decides how the text is finished.
        Dim vBoulError As Boolean = False
        Do While Not oRS.EoF
            vBoulError = True
            ' Each serial is appended with a trailing ", ", including the last one.
            vStr = vStr & oRS.Fields.Item("InternalSN").Value.ToString & ", "
            oRS.MoveNext()
        Loop

        If vBoulError Then
            ' Removes the last ", "; for example serials A1 and B2 give "…série : A1, B2, ", which
            ' becomes "…série : A1, B2".
            Return vStr.Substring(0, vStr.Length - 2)
        Else
            ' With no CTR1 rows, nothing was appended, so the label is followed directly by
            ' "Aucun".
            Return vStr & "Aucun"
        End If
        Finally
            Runtime.InteropServices.Marshal.ReleaseComObject(oRS)
        End Try
    End Function

    #End Region

    ''' <summary>
    ''' Raised by the SBO client for application-level events; only the three cases below are acted
    ''' on, and all others are ignored.
    ''' </summary>
    Private Sub SBOapp_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes) Handles SBOapp.AppEvent
        Select Case EventType
            ' A company change is treated like a shutdown: the add-on quits instead of
            ' reconnecting to the new company.
            Case SAPbouiCOM.BoAppEventTypes.aet_CompanyChanged, SAPbouiCOM.BoAppEventTypes.aet_ShutDown, SAPbouiCOM.BoAppEventTypes.aet_ServerTerminition
                DoQuit()
        End Select
    End Sub

    ''' <summary>
    ''' Réception des Events de type Menu
    ''' </summary>
    ''' <param name="pEvent">Ref des paramètres (cf SDK) passés par valeur</param>
    ''' <param name="BubbleEvent">Ref de l'objet annulation de l'event passé par valeur</param>
    Public Sub MenuEvents(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.MenuEvent
        Try

            Dim sUID As String

            ' Before-action handlers run before SBO carries out the menu command, so code here can
            ' still cancel it through BubbleEvent.
            If pEvent.BeforeAction Then
                Select Case pEvent.MenuUID
                    'Annuler, Suivant, Précédent, Dernier
                    Case "1282", "1281", "1290", "1289", "1288", "1291"

                        'Récup du titre actif
                        sUID = SBOapp.Forms.ActiveForm.TypeEx

                        ' The choice rests on the active form's TypeEx; for any other form type
                        ' these navigation menus get no extra handling.
                        Select Case sUID
                            Case "60126"
                                'Contrat de Service SAP_Family" : Recherche Enregistrement
                                frmContratDeService.ContratDeService_MoveRec(SBOapp.Forms.ActiveForm.UniqueID)

                            Case "IXVINOR_Chant"
                                ' pEvent and BubbleEvent are passed on by reference, so the site
                                ' form can cancel the navigation itself.
                                frmChantiers.frmChantiers_MenuEvent(pEvent, BubbleEvent)
                        End Select
                End Select
            Else
                ' After-action branch: each custom menu UID opens one assistant, and several open
                ' the same assistant with a different enTypeContrat value; AssRen and AssRenDEAL
                ' differ only in the Boolean flag.
                Select Case pEvent.menuUID

                    Case "IXVINOR_LocaOne_FicheEquipement"
                        ' Custom menu entries here just activate built-in SBO menus by UID, so the
                        ' standard forms open.
                        SBOapp.ActivateMenuItem("3591")

                    Case "IXVINOR_LocaOne_ContratService"
                        SBOapp.ActivateMenuItem("3585")

                    Case "IXVINOR_LocaOne_GenereDocuments"
                        frmGenereDocs.GenereDocs_Load(False)

                    Case "IXVINOR_LocaOne_Chantiers"
                        frmChantiers.frmChantiers_Load(Nothing, Nothing)

                    Case "IXVINOR_LocaOne_AssMES"
                        frmAssistantMiseEnService.frmAssistantMiseEnService_Load(enTypeContrat.LocationLongueDuree)

                    Case "IXVINOR_LocaOne_AssRen"
                        frmAssistantRenouvellement.frmAssistantRenouvellement_Load(enTypeContrat.LocationLongueDuree, False)

                    Case "IXVINOR_LocaOne_AssRenDEAL"
                        frmAssistantRenouvellement.frmAssistantRenouvellement_Load(enTypeContrat.LocationLongueDuree, True)

                    Case "IXVINOR_LocaOne_AssMesP"
                        frmAssistantMiseEnService.frmAssistantMiseEnService_Load(enTypeContrat.LocationCourteDuree)

                    Case "IXVINOR_LocaOne_LDemLP"
                        LorriNo.SBOTools.ExecuteUserQuery("IXVINOR_LocaOne", "Liste_DemandeLP_EnAttente")

                    Case "IXVINOR_LocaOne_LResLD"
                        LorriNo.SBOTools.ExecuteUserQuery("IXVINOR_LocaOne", "Liste_DemandeRestitutions")

                    Case "IXVINOR_LocaOne_AssDLP"
                        frmAssistantDemandeLocPonc.frmAssistantDemandeLocPonc_Load()

                    Case "IXVINOR_LocaOne_AssTrf"
                        frmAssistantTransfert.frmAssistantTransfert_Load(enTypeContrat.LocationLongueDuree)

                    Case "IXVINOR_LocaOne_cgTrf"
                        frmAssistantTransfert.frmAssistantTransfert_Load(enTypeContrat.Garantie)

                    Case "IXVINOR_LocaOne_AssGel"
                        frmAssistantGelContrat.frmAssistantGelContrat_Load()

                    Case "IXVINOR_LocaOne_AssDGel"
                        frmAssistantDegelContrat.frmAssistantDegelContrat_Load()

                    Case "IXVINOR_LocaOne_AssRup"
                        frmAssistantRuptureContrat.frmAssistantRuptureContrat_Load(enTypeContrat.LocationLongueDuree)

                    Case "IXVINOR_LocaOne_ceRup"
                        frmAssistantRuptureContrat.frmAssistantRuptureContrat_Load(enTypeContrat.Entretien)

                    Case "IXVINOR_LocaOne_AssEch"
                        frmAssistantEchange.frmAssistantEchange_Load()

                    Case "IXVINOR_LocaOne_AssProl"
                        frmAssistantProlongeContrat.frmAssistantProlongeContrat_Load(enTypeContrat.LocationLongueDuree)

                    Case "IXVINOR_LocaOne_AssPrlC"
                        frmAssistantProlongeContrat.frmAssistantProlongeContrat_Load(enTypeContrat.LocationCourteDuree)

                    Case "IXVINOR_LocaOne_AssFinC"
                        frmAssistantFinContrat.frmAssistantFinContrat_Load()

                    Case "IXVINOR_LocaOne_AssREST"
                        frmAssistantDemandeRestitution.frmAssistantDemandeRestitution_Load(enTypeContrat.LocationLongueDuree)

                    Case "IXVINOR_LocaOne_AssReint"
                        frmAssistantReintegration.frmAssistantReintegration_Load()

                    Case "IXVINOR_LocaOne_AssDest"
                        frmAssistantDestruction.frmAssistantDestruction_Load(frmAssistantDestruction.enTypeMateriel.ParcSociete)

                    Case "IXVINOR_LocaOne_cePrl"
                        frmAssistantProlongeContrat.frmAssistantProlongeContrat_Load(enTypeContrat.Entretien)

                    Case "IXVINOR_LocaOne_ceMes"
                        frmAssistantMiseEnService.frmAssistantMiseEnService_Load(enTypeContrat.Entretien)

                    Case "IXVINOR_LocaOne_ceTrf"
                        frmAssistantTransfert.frmAssistantTransfert_Load(enTypeContrat.Entretien)

                    Case "IXVINOR_LocaOne_pcDes"
                        frmAssistantDestruction.frmAssistantDestruction_Load(frmAssistantDestruction.enTypeMateriel.ParcClient)

                    Case "IXVINOR_LocaOne_deTrf"
                        frmAssistantTransfertDepot.frmAssistantTransfertDepot_Load()

                    Case "IXVINOR_LocaOne_Params"
                        frmParametres.frmParametres_Load()

                    Case "IXVINOR_LocaOne_Annuler"
                        frmAssistantAnnulations.frmAssistantAnnulation_Load()

                    Case "IXVINOR_LocaOne_Test"
                        ' Sends a key sequence to the SBO client through SendKeys.
                        SBOapp.SendKeys("(>{TAB})")

                    Case "IXVINOR_LocaOne_RenumSouches"
                        frmRemplaceSouche.frmRemplaceSouche_Load()

                    Case "IXVINOR_LocaOne_AssRach"
                        frmAssistantRachat.frmAssistantRachat_Load()

                    Case "IXVINOR_LocaOne_ActuTarifs"
                        frmAssistantActuTarifs.frmAssistantActuTarifs_Load()

                    Case "IXVINOR_LocaOne_Quitter"
                        DoQuit()

                    Case "2053" 'Vue Barre des Menus
                        'Pour faire en sorte que l'onglet 'module perso' soit toujours actif
                        If Not SBOapp.Menus.Item("6913").Checked Then SBOapp.Menus.Item("6913").Activate()

                    ' "1282" is also in the before-action list, so on a contract form it first
                    ' triggers MoveRec and then, after the action, MenuNouveau_Click.
                    Case "1282" 'Ajouter
                        Select Case SBOapp.Forms.ActiveForm.TypeEx
                            Case "60126" 'Contrat de Service
                                frmContratDeService.ContratDeService_MenuNouveau_Click(SBOapp.Forms.ActiveForm.UniqueID)
                        End Select
                End Select
            End If

        Catch ex As Exception
            ' Every exception from the handlers ends here and is only shown as a short status bar
            ' message with its stack trace; it is not rethrown and BubbleEvent is left as it was,
            ' so SBO goes on with the menu action.
            SBOapp.SetStatusBarMessage("LocaOne : MenuEvent : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub


End Module
