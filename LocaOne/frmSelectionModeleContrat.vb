' Lets the user pick a Word template in an SAP Business One form, then merges it with data from
' the company database into a new document. frmSelectionModeleContrat_Load builds the form for
' TypeModele and lists the templates through ListeModeles; for Contrat, a partner whose stored
' contract file exists gets that file opened in Word instead. The Ok click goes through
' frmSelectionModeleContrat_ItemEvent to bOK_Click, which calls DoFusion, DoFusionEch or
' DoFusionDemande depending on TypeModele, PrefixDoc and insID. Each routine copies the template
' into the U_DossAve2 folder, opens it in Word, fills a DataSet of named tables and passes it to
' BelmeZo.BelmeZo.FusionWord, then attaches the saved result to a contract or an equipment card.
' All inputs travel through public module fields that the caller sets before loading the form and
' that ResetParam clears.
Option Strict Off

Imports LocaOne.modLocaOne
Imports Microsoft.Office.Interop
Imports System.IO
Imports ObsaTix
Imports ObsaTix.Objets
Imports LorriNo

''' <summary>
''' Being a Module, every field below is a single shared copy for the whole add-on. The caller sets
''' the parameters and loads the form, and the Ok click later reads those same fields. Loading a
''' second selection form before the first is validated therefore replaces the parameters the first
''' one will use.
''' </summary>
Module frmSelectionModeleContrat

    ''' <summary>
    ''' Decides both which template folder ListeModeles lists and what DoFusion does with the
    ''' result. Contrat lists U_DossCont and records the new file on the business partner. Avenant
    ''' and AutorisationDePrelevement list U_DossAven and attach the saved file to a contract or an
    ''' equipment card. Only Avenant reaches DoFusionEch and DoFusionDemande.
    ''' </summary>
    Public Enum EnumTypeModele
        Contrat
        Avenant
        AutorisationDePrelevement
    End Enum

    ''' <summary>
    ''' CardCode filters every partner, address and site query and is part of each generated file
    ''' name. PrefixDoc starts the file name and, for Avenant, picks the routine: "Av_Ech" goes to
    ''' DoFusionEch and "Av_Demande" to DoFusionDemande. In DoFusion, "Av_Destruction" or
    ''' "Av_TrfDepot" attach to the equipment card instead of the contract.
    ''' </summary>
    Public CardCode, PrefixDoc As String
    ''' <summary>
    ''' Applied as the form title once ListeModeles has filled the matrix.
    ''' </summary>
    Public TitreEcrans As String
    ''' <summary>
    ''' 0 means no contract. DoFusion and DoFusionEch may fill it from the equipment's contract, and
    ''' the value then stays until ResetParam, except in bOK_Click's per-equipment loop.
    ''' </summary>
    Public ContractID As Integer
    ''' <summary>
    ''' Passed unchanged to clsAnnulation.AddPieceJointes with every attachment that is recorded,
    ''' alongside the element ID and the file name.
    ''' </summary>
    Public Operation As String
    ''' <summary>
    ''' Emptied at each Ok click. In the per-equipment loop it is set to the letter of the current
    ''' insID position, so position 0 gives "a" and position 2 gives "c", even when position 1 is
    ''' skipped.
    ''' </summary>
    Public SousAvenant As String
    ''' <summary>
    ''' Equipment card IDs (OINS.insID). Nothing means no equipment, and DoFusion runs once with
    ''' IdFe 0. One entry runs DoFusion once; more entries run the per-equipment loop, which skips
    ''' zero entries. DoFusionEch reads positions 0 and 1, so it needs at least two entries.
    ''' </summary>
    Public insID() As Integer
    ''' <summary>
    ''' Quotes that must report Updated before Ok is accepted; a Nothing entry is ignored. The list
    ''' is dropped after one successful check, so later clicks are not checked again.
    ''' </summary>
    Public ListeOfFrmDevisToUpdate As Collection
    ''' <summary>
    ''' Maps an insID to a contract ID for the per-equipment loop and is consulted only while
    ''' ContractID is 0. A missing key reads as Nothing, which sends that equipment down the path
    ''' that keeps ContractID.
    ''' </summary>
    Public CorrespondanceInsIDContractID As Hashtable
    ''' <summary>
    ''' Set from frmSelectionModeleContrat_Load's optional argument. When True, bOK_Click calls
    ''' EditAuthPrelevSuiteAvenant after closing the form, so the second document follows the first.
    ''' </summary>
    Public EditionAutorisationPrelevement As Boolean
    ''' <summary>
    ''' itemCode and chantier are read only by DoFusionDemande, to load the OITM and CHANTIER
    ''' tables.
    ''' </summary>
    Public itemCode As String
    Public chantier As String
    ''' <summary>
    ''' Must be set before frmSelectionModeleContrat_Load. It picks the form name and the folder
    ''' listed and, at the Ok click, the merge routine and the attachment target. ResetParam leaves
    ''' it unchanged.
    ''' </summary>
    Public TypeModele As EnumTypeModele

    ''' <summary>
    ''' Suffix that makes each form UID unique, because a UID cannot be reused while its form is
    ''' open. It is shared by the three form kinds and never reset, so a contract form followed by
    ''' an amendment form get suffixes 0 and 1.
    ''' </summary>
    Public MG2S_SelModCont_Count As Integer = 0

    ''' <summary>
    ''' While True, DoFusion skips the contract tables it would otherwise fill from the equipment:
    ''' OCTR, CTR1, LOY, SRV, RA, 1ER, 2ND, ECH, OQUT and their BRUT versions. These are left to the
    ''' ContractID block, which fills only tables not yet present. bOK_Click sets the flag around a
    ''' single DoFusion call.
    ''' </summary>
    Public ForceLectureInfosCS As Boolean = False
    ''' <summary>
    ''' True when the template holds a "&lt;FOREACH:" tag (found by DoFusion) or a FOREACH tag for
    ''' CTR1 or OINS (found by DoFusionEch). DoFusion then drops the serial-number filter from its
    ''' totals, so they cover every equipment of the contract. bOK_Click also ends its loop after
    ''' that document.
    ''' </summary>
    Public MultiRowsDoc As Boolean = False

    ''' <summary>
    ''' Inline form definition: a picture, a caption, a single-selection matrix bound to the NomFic
    ''' user data source with a second oldNomFic column two units wide, and the Ok and Interrompre
    ''' buttons. Item uid "2" is the form's cancel button. frmSelectionModeleContrat_Load builds its
    ''' forms from frmSelection.srf under AppPath.
    ''' </summary>
    Public STRXML As String = "<?xml version=""1.0"" encoding=""UTF-16"" ?><Application><forms><action type=""add""><form appformnumber=""IXVINOR_SelModCont"" FormType=""IXVINOR_SelModCont"" type=""0"" BorderStyle=""0"" uid=""SBOFormEditor_13"" title=""Sélection du modèle à utiliser"" visible=""1"" default_button="""" pane=""0"" color=""0"" left=""440"" top=""113"" width=""514"" height=""246"" client_width=""506"" client_height=""219"" AutoManaged=""0"" SupportedModes=""15"" ObjectType="""">" & _
        "<datasources><dbdatasources><action type=""add""/></dbdatasources><userdatasources><action type=""add""><datasource uid=""dsMatrix"" type=""0"" size=""4""/><datasource uid=""NomFic"" type=""9"" size=""250""/></action></userdatasources></datasources>" & _
        "<Menus><action type=""enable""/><action type=""disable""><Menu uid=""5890""/></action></Menus>" & _
        "<items><action type=""add"">" & _
        "<item uid=""image"" type=""117"" left=""10"" tab_order=""0"" width=""64"" top=""10"" height=""64"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific picture=""F:\Valdanor\MG2S\Opti-One\Dev_VB.NET\Common Library\Images\winword.jpg""><databind databound=""0"" table="""" alias=""""/></specific></item>" & _
        "<item uid=""label1"" type=""8"" left=""110"" tab_order=""0"" width=""310"" top=""26"" height=""14"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific caption=""Sélectionnez le modèle que vous souhaitez utiliser""/></item>" & _
        "<item uid=""Matrix"" type=""127"" left=""84"" tab_order=""0"" width=""414"" top=""49"" height=""130"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific SelectionMode=""1"" layout=""0"" titleHeight=""3"" cellHeight=""16""><columns><action type=""add"">" & _
        "<column uid=""NomFic"" type=""16"" title="""" description="""" visible=""1"" AffectsFormMode=""1"" width=""394"" disp_desc=""0"" editable=""0"" right_just=""0"" val_on=""Y"" val_off=""N"" backcolor=""-1"" forecolor=""-1"" text_style=""0"" font_size=""-1""><databind databound=""1"" table="""" alias=""NomFic""/><ExtendedObject/></column>" & _
        "<column uid=""oldNomFic"" type=""16"" title="""" description="""" visible=""1"" AffectsFormMode=""1"" width=""2"" disp_desc=""0"" editable=""0"" right_just=""0"" val_on=""Y"" val_off=""N"" backcolor=""-1"" forecolor=""-1"" text_style=""0"" font_size=""-1""><databind databound=""1"" table="""" alias=""oldNomFic""/><ExtendedObject/></column>" & _
        "</action></columns></specific></item>" & _
        "<item uid=""bOk"" type=""4"" left=""350"" tab_order=""0"" width=""65"" top=""192"" height=""19"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific caption=""&amp;Ok""/></item>" & _
        "<item uid=""2"" type=""4"" left=""420"" tab_order=""0"" width=""65"" top=""192"" height=""19"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific caption=""Interrompre""/></item>" & _
        "</action></items><ChooseFromListCollection><action type=""add""><ChooseFromList UniqueID=""-1"" ObjectType=""-1"" MultiSelection=""0"" IsSystem=""1""/></action></ChooseFromListCollection><DataBrowser/><Settings Enabled=""0"" MatrixUID=""Matrix"" EnableRowFormat=""1""/></form></action></forms></Application>"

    ''' <summary>
    ''' Routes the selection form's item events. A click on bOk is refused while any quote in
    ''' ListeOfFrmDevisToUpdate is not updated; otherwise it hands over to bOK_Click. A click in the
    ''' matrix manages the row selection, and closing the form saves its settings. pBubbleEvent is
    ''' left as received, so the platform's own handling always continues.
    ''' </summary>
    Public Sub frmSelectionModeleContrat_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, _
                                                    ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType

            Case SAPbouiCOM.BoEventTypes.et_CLICK

                Select Case pEvent.ItemUID
                    Case "bOk"
                        ' With no list set, the check is skipped and Ok goes straight to
                        ' bOK_Click.
                        If Not ListeOfFrmDevisToUpdate Is Nothing Then
                            For Each UnDevis As frmDevis In ListeOfFrmDevisToUpdate
                                If Not UnDevis Is Nothing AndAlso Not UnDevis.Updated Then
                                    SBOapp.MessageBox("Vous devez d'abord modifier les devis modèles avant de lancer la génération des avenants.", , "Ok")
                                    ' Leaving here keeps the form open and the list intact, so the
                                    ' user can update the quote and press Ok again.
                                    Exit Sub
                                End If
                            Next
                            ' Dropped only when every quote passed, so the next click, even after
                            ' a failed merge, goes straight to bOK_Click.
                            ListeOfFrmDevisToUpdate = Nothing
                        End If
                        bOK_Click(pFormUID)
                    Case "Matrix"


                        ' A click in the matrix selects the clicked row, which bOK_Click later
                        ' reads as the chosen template.
                        frmSelectionModeleContrat_ItemPressed(pFormUID, pEvent)


                End Select

            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Stores the form's settings under the LocaOne key, so
                ' SBOTools.FormXMLLoadSettings can reapply them when the next selection form is
                ' built.
                SBOTools.FormSaveSettings("LocaOne", pFormUID, True, False)
        End Select
    End Sub


    ''' <summary>
    ''' Opens the template selection form for TypeModele and returns its UID. It returns Nothing
    ''' when no form was opened or an error occurred. For Contrat, a partner that already has an
    ''' existing contract file gets that file opened in Word instead of the form. The optional
    ''' argument is stored for bOK_Click.
    ''' </summary>
    Public Function frmSelectionModeleContrat_Load(Optional ByVal pEditionAutorisationPrelevement As Boolean = False) As String
        Dim xDoc As New Xml.XmlDocument
        Dim NomFormulaire As String = Nothing
        EditionAutorisationPrelevement = pEditionAutorisationPrelevement

        Try
            Select Case TypeModele

                Case EnumTypeModele.Contrat

                    ' Becomes True only when the partner row exists and its U_IXVINOR_ContratC
                    ' names a file present on disk. An empty or stale path shows the selection
                    ' form, so a new contract is generated.
                    Dim BParleProfond As Boolean = False
                    Dim rsetTiers As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    rsetTiers.DoQuery("SELECT U_IXVINOR_ContratC FROM OCRD WHERE CardCode='" & Objets.StrClean(CardCode) & "'")
                    If Not rsetTiers.EoF Then
                        If System.IO.File.Exists(rsetTiers.Fields.Item("U_IXVINOR_ContratC").Value.ToString) Then
                            BParleProfond = True
                        End If
                    End If
                    If BParleProfond Then
                        ' Opens the stored contract read-only. NomFormulaire stays Nothing, so the
                        ' method returns Nothing and no form is shown.
                        ShowContrat(rsetTiers.Fields.Item("U_IXVINOR_ContratC").Value.ToString)
                    Else

                        ' The UID uses the counter before it is incremented, so the first contract
                        ' form gets the prefix followed by 0.
                        NomFormulaire = "IXVINOR_SelModCont" & MG2S_SelModCont_Count.ToString
                        MG2S_SelModCont_Count += 1
                        xDoc.Load(AppPath & "frmSelection.srf")
                        ' Replaces the image folder written in the form file with AppPath, so the
                        ' picture is found beside the installed add-on.
                        xDoc.InnerXml = xDoc.InnerXml.Replace("F:\Valdanor\MG2S\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)

                        ' Gives the form its unique UID before it is created. All three kinds are
                        ' built from the same file, so only the UID and the title tell them apart.
                        xDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = NomFormulaire
                        ' Saved settings are merged into the XML before LoadBatchActions creates
                        ' the form.
                        SBOTools.FormXMLLoadSettings("LocaOne", xDoc, True, False)
                        SBOapp.LoadBatchActions(xDoc.InnerXml)
                    End If

                Case EnumTypeModele.Avenant

                    ' Built the same way as for Contrat, with its own UID prefix; the counter is
                    ' shared.
                    NomFormulaire = "IXVINOR_SelModAvt" & MG2S_SelModCont_Count.ToString
                    MG2S_SelModCont_Count += 1
                    xDoc.Load(AppPath & "frmSelection.srf")
                    xDoc.InnerXml = xDoc.InnerXml.Replace("F:\Valdanor\MG2S\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)

                    xDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = NomFormulaire
                    SBOTools.FormXMLLoadSettings("LocaOne", xDoc, True, False)
                    SBOapp.LoadBatchActions(xDoc.InnerXml)

                Case EnumTypeModele.AutorisationDePrelevement

                    ' Built like the two others; only the UID prefix differs.
                    NomFormulaire = "IXVINOR_SelModPre" & MG2S_SelModCont_Count.ToString
                    MG2S_SelModCont_Count += 1
                    xDoc.Load(AppPath & "frmSelection.srf")
                    xDoc.InnerXml = xDoc.InnerXml.Replace("F:\Valdanor\MG2S\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)

                    xDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = NomFormulaire
                    SBOTools.FormXMLLoadSettings("LocaOne", xDoc, True, False)
                    SBOapp.LoadBatchActions(xDoc.InnerXml)

            End Select

            ' NomFormulaire is still Nothing only after the stored contract was opened.
            If NomFormulaire IsNot Nothing Then

                ' The matrix is filled before the title is set; both steps address the form by the
                ' UID just created.
                ListeModeles(NomFormulaire)
                'Titre de l'entête
                SBOapp.Forms.Item(NomFormulaire).Title = TitreEcrans
                ' The UID is returned so the caller can reach the form it has just opened.
                Return NomFormulaire
            Else

                Return Nothing

            End If


        Catch ex As Exception
            SBOTools.StatusBarSetText("LocaOne : frmSelectionModeleContrat_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            ' Returns Nothing after the error is shown. A form already created by LoadBatchActions
            ' stays open with whatever rows it received, for instance when ListeModeles cannot
            ' read its folder.
            frmSelectionModeleContrat_Load = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Keeps exactly one template selected. A click on the title row (Row -1) clears the selection,
    ''' and a click on a data row selects that row alone. Clicks in the RowsHeader column are left
    ''' to the matrix.
    ''' </summary>
    Sub frmSelectionModeleContrat_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim MaMatrice As SAPbouiCOM.Matrix = SBOforms.Item(pFormUID).Items.Item("Matrix").Specific
            If pEvent.ColUID <> "RowsHeader" Then
                If pEvent.Row = -1 Then
                    MaMatrice.ClearSelections()
                Else
                    ' The third argument False replaces any earlier selection, so
                    ' GetNextSelectedRow in bOK_Click finds only this row.
                    MaMatrice.SelectRow(pEvent.Row, True, False)
                End If
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmSelectionModeleContrat_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20, True)
        End Try
    End Sub


    ''' <summary>
    ''' Runs the merge for the template chosen in the matrix. Without a selection it only shows a
    ''' message and leaves the form open. Otherwise it picks DoFusionEch, DoFusionDemande or
    ''' DoFusion from TypeModele, PrefixDoc and insID, closes the form, and may chain the
    ''' direct-debit authorisation.
    ''' </summary>
    Public Sub bOK_Click(ByVal pFormUID As String)

        Dim iNdx As Integer = 0
        Dim MaMatrice As SAPbouiCOM.Matrix
        Dim FileName As String

        ' Letters for SousAvenant, one per insID position; the table covers positions 0 to 25.
        Dim stbLettre() As String = New String() {"a", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l", "m", _
                                          "n", "o", "p", "q", "r", "s", "t", "u", "v", "w", "x", "y", "z"}


        Try
            MaMatrice = SBOforms.Item(pFormUID).Items.Item("Matrix").Specific
            ' Returns the first selected row in selection order, or -1 when no row is selected,
            ' which the check below turns into a message.
            iNdx = MaMatrice.GetNextSelectedRow(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)
            If iNdx < 0 Then
                SBOapp.MessageBox("Veuillez selectionner un modèle puis valider", , "Ok")
            Else
                ' Copies the selected row's cells into the NomFic user data source, which
                ' GetValDataSource reads next. Without this call, the source would still hold the
                ' last row written by ListeModeles.
                MaMatrice.GetLineData(iNdx)
                FileName = SBOTools.GetValDataSource(pFormUID, "NomFic", True)
                ' iNdx is reused as the insID position for the loop.
                iNdx = 0
                SousAvenant = ""

                ' Av_Ech and Av_Demande bypass the insID handling below: DoFusionEch reads insID
                ' itself, and DoFusionDemande works from ContractID.
                If TypeModele = EnumTypeModele.Avenant And (PrefixDoc = "Av_Ech") Then
                    DoFusionEch(SBOTools.GetValDataSource(pFormUID, "NomFic", True))
                ElseIf TypeModele = EnumTypeModele.Avenant And (PrefixDoc = "Av_Demande") Then
                    DoFusionDemande(SBOTools.GetValDataSource(pFormUID, "NomFic", True))
                ElseIf Not insID Is Nothing Then
                    If insID.Length > 1 Then
                        ' The loop stops early once DoFusion has found a "<FOREACH:" tag and set
                        ' MultiRowsDoc. That single document already covers every entry of insID,
                        ' so no per-equipment documents follow. MultiRowsDoc is cleared before and
                        ' after the loop, so each run starts per equipment.
                        MultiRowsDoc = False
                        While iNdx < insID.Length AndAlso MultiRowsDoc = False
                            ' A zero ID is skipped, but iNdx still advances, so the letters follow
                            ' positions: insID {5, 0, 7} produces documents lettered a and c.
                            If Not insID(iNdx) = 0 Then
                                SousAvenant = stbLettre(iNdx)

                                ' Example: ContractID is 0 and the table maps 5 to 12. For
                                ' equipment 5, ContractID becomes 12 and ForceLectureInfosCS makes
                                ' DoFusion read the contract tables by contract 12 rather than by
                                ' equipment. ContractID then returns to 0, so equipment 7 does its
                                ' own lookup.
                                If ContractID = 0 AndAlso Not CorrespondanceInsIDContractID Is Nothing AndAlso Not CorrespondanceInsIDContractID(insID(iNdx)) Is Nothing Then
                                    ForceLectureInfosCS = True
                                    ContractID = CorrespondanceInsIDContractID(insID(iNdx))
                                    DoFusion(SBOTools.GetValDataSource(pFormUID, "NomFic", True), insID(iNdx))
                                    ContractID = 0
                                    ForceLectureInfosCS = False
                                Else

                                    ' DoFusion may set ContractID from the equipment's contract.
                                    ' Restoring the saved value keeps one equipment's contract
                                    ' from carrying over to the next.
                                    Dim ContractIDAvant As Integer = ContractID
                                    DoFusion(SBOTools.GetValDataSource(pFormUID, "NomFic", True), insID(iNdx))
                                    ContractID = ContractIDAvant
                                    ForceLectureInfosCS = False
                                End If

                            End If
                            iNdx = iNdx + 1
                        End While
                        MultiRowsDoc = False
                    Else
                        ' A single equipment: ContractID keeps any value DoFusion found.
                        DoFusion(SBOTools.GetValDataSource(pFormUID, "NomFic", True), insID(0))
                    End If
                Else
                    ' No equipment: DoFusion loads only the company, partner and address tables,
                    ' plus the contract tables when ContractID is set.
                    DoFusion(SBOTools.GetValDataSource(pFormUID, "NomFic", True), 0)
                End If
                ' Reached after the merge routine returns, including when it reported its own
                ' error, since each routine handles its own exceptions. An exception in this
                ' method before this point leaves the form open.
                SBOforms.Item(pFormUID).Close()

                If EditionAutorisationPrelevement Then

                    ' Runs after the form is closed, with the module fields as the merge left
                    ' them.
                    EditAuthPrelevSuiteAvenant()

                End If

            End If
        Catch ex As Exception
            ' Reached by errors in this method itself, such as reading the matrix or closing the
            ' form; the merge routines report their own errors.
            SBOTools.StatusBarSetText("LocaOne : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the matrix with the .doc entries of the folder that TypeModele selects in the
    ''' parameter table, one row per entry. The full path is kept in NomFic for bOK_Click.
    ''' </summary>
    Public Sub ListeModeles(ByVal pFormUID As String)
        Dim oMatrix As SAPbouiCOM.Matrix 'ici on ne le déclare pas WithEvent donc dans le form_DataLoad il ne le recréera jamais donc il conserve l'état
        Dim NomFic() As String = Nothing

        Dim i As Integer

        oMatrix = SBOforms.Item(pFormUID).Items.Item("Matrix").Specific
        ' Positions the parameter table on record "1", so the U_DossCont and U_DossAven reads
        ' below return that record's folders.
        SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey("1")

        Select Case TypeModele
            Case EnumTypeModele.Contrat
                ' Returns full paths. A missing folder makes GetFileSystemEntries throw, which
                ' reaches frmSelectionModeleContrat_Load's handler. The "*.doc" pattern also
                ' matches ".docx" files, as .NET does for three-letter extensions, and matches
                ' directories whose names end that way.
                NomFic = System.IO.Directory.GetFileSystemEntries(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_DossCont").Value.ToString, "*.doc")
            ' Amendments and direct-debit authorisations share the U_DossAven folder, so the same
            ' templates are offered for both.
            Case EnumTypeModele.Avenant, EnumTypeModele.AutorisationDePrelevement
                NomFic = System.IO.Directory.GetFileSystemEntries(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_DossAven").Value.ToString, "*.doc")

        End Select


        ' NomFic stays Nothing only when TypeModele matches neither case. An empty folder gives an
        ' empty array and no rows.
        If Not NomFic Is Nothing Then
            For i = 0 To NomFic.Length - 1
                ' Data source values are set before AddRow, which copies the current values into
                ' the new row.
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomFic").Value = NomFic(i)

                Select Case TypeModele
                    Case EnumTypeModele.Contrat
                        ' The folder part and every backslash are removed: folder C:\Modeles with
                        ' entry C:\Modeles\Bail.doc gives "Bail.doc".
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Fichier").Value = NomFic(i).Replace(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_DossCont").Value.ToString, "").Replace("\", "")

                    ' Same trimming against the amendment folder.
                    Case EnumTypeModele.Avenant, EnumTypeModele.AutorisationDePrelevement
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Fichier").Value = NomFic(i).Replace(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_DossAven").Value.ToString, "").Replace("\", "")

                End Select

                ' Appends one row holding the values just written to the data sources.
                oMatrix.AddRow(1)

            Next i
        End If

        ' Column widths are fitted once every row is in.
        oMatrix.AutoResizeColumns()


    End Sub

    ''' <summary>
    ''' Merges one Word template for CardCode, the equipment IdFe (0 for none) and ContractID. It
    ''' names the output and, for Contrat, stores its path on the partner. It then copies the
    ''' template, opens it in a new visible Word instance, and fills a DataSet of named tables that
    ''' BelmeZo.BelmeZo.FusionWord merges into the document. Equipment tables are read first and
    ''' contract tables only where still absent, so equipment data takes precedence. For Avenant and
    ''' AutorisationDePrelevement the document is saved, closed, attached and reopened from the
    ''' attachment folder; no Save is called here for Contrat.
    ''' </summary>
    Public Sub DoFusion(ByVal pCheminFichierWordModele As String, Optional ByVal IdFe As Integer = 0)
        Dim DocPath As String
        Dim rs As Integer
        Dim Nrow As Integer
        Dim oContract As SAPbobsCOM.ServiceContracts
        Dim DossMod As String
        Dim aDSdata As DataSet
        Dim FileExt As String
        Dim fichier As StreamWriter
        Dim FileName As String
        Dim IEM As SAPbobsCOM.CustomerEquipmentCards
        Dim Err_Desc As String
        Dim oBP As SAPbobsCOM.BusinessPartners
        Dim oAttachMent As SAPbobsCOM.Attachments2
        Dim oAttachMent_Line As SAPbobsCOM.Attachments2_Lines
        Dim mySqlCmd As String
        Dim Err_Desc_RS As String
        Dim rsetBp As SAPbobsCOM.Recordset
        Dim wrdApplication As Word.Application
        Dim wrdDoc As Word.Document
        Dim LibDoc As New BelmeZo.BelmeZo
        Err_Desc_RS = ""
        Nrow = 0
        aDSdata = New DataSet
        ' Extension used both in DocPath and on the attachment lines, which are built from
        ' FileName plus FileExt.
        FileExt = "doc"
        Try
            ' The log records the template path and the equipment ID of every call, one line per
            ' document in the per-equipment loop.
            SBOTools.AddLog("DoFusion(" & pCheminFichierWordModele.ToString & ", " & IdFe.ToString & ")", LogType.Detail)

            Select Case TypeModele
                Case EnumTypeModele.Contrat, EnumTypeModele.AutorisationDePrelevement

                    ' Contrat and AutorisationDePrelevement write to the U_DossAve2 folder under
                    ' the name prefix_card_timestamp. The timestamp has minute resolution and the
                    ' copy below is made without overwrite. A second run producing the same name
                    ' within the same minute therefore throws, and the handler reports it.
                    DossMod = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_DossAve2").Value.ToString & "\"
                    FileName = PrefixDoc & "_" & CardCode & "_" & Format(Now, "yyyyMMddHHmm")
                    DocPath = DossMod & "\" & FileName & ".doc"

                Case EnumTypeModele.Avenant

                    DocPath = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_DossAve2").Value.ToString & "\"
                    DossMod = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_DossAve2").Value.ToString & "\"
                    FileName = PrefixDoc & "_" & CardCode
                    ' Example: PrefixDoc "Av_Pose", CardCode "C001", ContractID 12 and IdFe 34
                    ' give "Av_Pose_C001_Cnt12_FE34_" followed by the twelve-digit timestamp. The
                    ' _FE part keeps the files of the per-equipment loop apart.
                    If ContractID <> 0 Then FileName = FileName & "_Cnt" & ContractID.ToString
                    If IdFe <> 0 Then FileName = FileName & "_FE" & IdFe.ToString
                    FileName = FileName & "_" & Format(Now, "yyyyMMddHHmm")
                    ' Only this branch passes the name through Objets.CleanNomChamp; the Contrat
                    ' and AutorisationDePrelevement names are used as built.
                    FileName = Objets.CleanNomChamp(FileName)

                    DocPath = DocPath & "\" & FileName & ".doc"
                Case Else
                    ' Any other TypeModele value stops before any partner change, file copy or
                    ' Word start.
                    SBOTools.StatusBarSetText("LocaOne : Fusion Word impossible : TypeModele non reconnu", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    Exit Sub
            End Select


            ' enregistrer l'association du fichier sur la fiche du tiers
            If TypeModele = EnumTypeModele.Contrat Then
                ' The partner's U_IXVINOR_ContratC receives the path before the file exists;
                ' frmSelectionModeleContrat_Load later opens that path instead of showing the
                ' selection form. If the partner is not found, the update is skipped and the merge
                ' still runs.
                oBP = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
                If oBP.GetByKey(CardCode) Then

                    ' The value written is DocPath as built above: the folder, a separator and the
                    ' .doc name.
                    oBP.UserFields.Fields.Item("U_IXVINOR_ContratC").Value = DocPath
                    rs = oBP.Update

                    If rs = 0 Then

                    Else

                        ' GetLastError fills rs and Err_Desc through its ByRef arguments.
                        SBOcomp.GetLastError(rs, Err_Desc)
                        SBOapp.MessageBox("LocaOne : erreur " & rs.ToString & " lors de la mise à jour du tiers" & " " & "(" & Err_Desc & ")", , "Ok")
                        SBOTools.StatusBarSetText("LocaOne : " & SBOcomp.GetLastErrorDescription, 5, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)

                        ' Leaving on a failed update creates no document, so no file is produced
                        ' for a partner whose record did not change.
                        Exit Sub

                    End If

                End If

            End If

            ' copier le modèle dans un nouveau fichier
            System.IO.File.Copy(pCheminFichierWordModele, DocPath)

            'lancer MS Word
            SBOTools.StatusBarSetText("Chargement de MS Word...", 5, -1)
            ' A new Word instance is started on each call, so the per-equipment loop opens one
            ' instance per document.
            wrdApplication = New Word.ApplicationClass

            wrdApplication.Visible = True

            'ouvrir le document
            SBOTools.StatusBarSetText("Chargement du modèle de document...", 5, -1)
            ' The third argument opens the copy writable, so the later Save writes back to
            ' DocPath.
            wrdDoc = wrdApplication.Documents.Open(DocPath.ToString, , False)


            'fusionner le document
            SBOTools.StatusBarSetText("Fusion du document...", 5, -1)
            With wrdDoc
                ' Variable  : <FOREACH:
                If wrdDoc.Range.Find.Execute("<FOREACH:") Then
                    MultiRowsDoc = True
                Else
                    MultiRowsDoc = False
                End If


                .Range.SetRange(0, .Characters.Last.End)

            End With

            'Chargement des données


            Dim mySQLcmdCNC As String


            ' ADOda is shared, and its SelectCommand is replaced before every Fill. Fill creates a
            ' table under the given name or appends rows to an existing one, which is why the
            ' guarded fills below test Tables.Contains first.
            ADOda.SelectCommand = New OleDb.OleDbCommand("select * from oadm", ADOcnSBO)
            ' OADM: the company's general settings row.
            ADOda.Fill(aDSdata, "OADM")

            ' Company address lines, with Street, Block and City converted to upper case for the
            ' document.
            mySQLcmdCNC = "SELECT [CurrPeriod]," & _
                      "UPPER([Street]) AS [Street]," & _
                      "[StreetF],UPPER([Block]) AS [Block]," & _
                      "[BlockF]," & _
                      "UPPER([City]) as [City]," & _
                      "[CityF]," & _
                      "[ZipCode]," & _
                      "[ZipCodeF]," & _
                      "[County]," & _
                      "[CountyF]," & _
                      "[State]," & _
                      "[Country], [IntrntAdrs],[Code],[AssType],[CompnyType],[NatureBiz],[TaxIdNum4],[TaxIdNum5],[TaxIdNum6],[LogInstanc],[AddrType],[AddrTypeF], [StreetNo],[StreetNoF],[Building],[BuildingF],[EccNo],[CERegNo],[CERange],[CEDivision],[CeComRate],[MenuCode],[Jurisd], [STDCode],[STDCodeF],[CompNature],[EconActT],[CredCOrig],[IPIPeriod],[CoopAssocT],[DspIBPDoc],[DspIITMDoc]" & _
                      "FROM [ADM1] "


            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
            ADOda.Fill(aDSdata, "ADM1")


            ' V_RCS holds the first nine characters of AddID, alongside all partner columns.
            ADOda.SelectCommand = New OleDb.OleDbCommand("select LEFT(AddID,9) as V_RCS, * from ocrd where cardcode='" & Objets.StrClean(CardCode) & "'", ADOcnSBO)
            ADOda.Fill(aDSdata, "OCRD")


            'Fusion de(s) adresse(s) du client
            ADOda.SelectCommand = New OleDb.OleDbCommand("select * from crd1 where cardcode='" & Objets.StrClean(CardCode) & "' and adrestype='B' and address in (select billtodef from ocrd where cardcode='" & Objets.StrClean(CardCode) & "')", ADOcnSBO)
            ' The partner's default billing address. The same rows are filled as both CRD1 and
            ' CRD1B, so templates can use either name.
            ADOda.Fill(aDSdata, "CRD1")
            ADOda.Fill(aDSdata, "CRD1B")

            'Fusion de(s) adresse(s) de livraison
            ADOda.SelectCommand = New OleDb.OleDbCommand("select * from crd1 where cardcode='" & Objets.StrClean(CardCode) & "' and adrestype='S' and address in (select shiptodef from ocrd where cardcode='" & Objets.StrClean(CardCode) & "')", ADOcnSBO)
            ' The partner's default ship-to address.
            ADOda.Fill(aDSdata, "CRD1S")



            ' Equipment tables are filled only for a non-zero equipment ID. With IdFe 0, only the
            ' contract block below can add contract data.
            If IdFe <> 0 Then

                ' OINS gets computed columns. locataire is U_IXVINOR_Agence when it has more than
                ' one character, otherwise the customer name. Entrepot is the internal agency
                ' name. The _Prec and _New columns describe the equipment this one replaced and
                ' the one replacing it, and are empty when there is none. The rest date is
                ' formatted dd/mm/yyyy (style 103).
                ADOda.SelectCommand = New OleDb.OleDbCommand("select oins.*, (case when len(OINS.U_IXVINOR_Agence)>1 then OINS.U_IXVINOR_Agence else OINS.custmrname end) as locataire, isnull(AG.Name,'') as Entrepot, convert(varchar,OINS.U_IXVINOR_RESTDATE,103) as SmallU_IXVINOR_RESTDATE, isnull(PrevSN.InternalSN,'') as 'InternalSN_Prec', isnull(PrevSN.itemName,'') as 'ItemName_Prec' , isnull(PrevSN.ItemCode,'') as 'ItemCode_Prec', isnull(NewSN.InternalSN,'') as 'InternalSN_New', isnull(NewSN.ItemName,'') as 'ItemName_New' , isnull(NewSN.ItemCode,'') as 'ItemCode_New'" & _
                                                             " from oins" & _
                                                             " left Join [@IXVINOR_AgencesInt] AG on AG.Code=OINS.U_IXVINOR_AgenceInt" & _
                                                             " left Join OINS PrevSN on PrevSN.InsId = OINS.replcIns" & _
                                                             " left Join OINS NewSN on NewSN.InsId = OINS.repByIns " & _
                                                             " where OINS.insID='" & IdFe.ToString & "'", ADOcnSBO)
                ADOda.Fill(aDSdata, "OINS")

                'Chargement des données de CTR
                mySqlCmd = "SELECT * FROM dbo.MG2S_fnLocaOne_FusionOCTRbyFE(" & IdFe.ToString & ")"
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySqlCmd, ADOcnSBO)
                ' Skipped while ForceLectureInfosCS is True, so the contract block fills OCTR by
                ' ContractID instead.
                If ForceLectureInfosCS = False Then ADOda.Fill(aDSdata, "OCTR")


                ' CTR1 holds this equipment's rental contract lines (SrvcType 'R'), joined with
                ' their contract header.
                ADOda.SelectCommand = New OleDb.OleDbCommand("select * from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R'", ADOcnSBO)
                If ForceLectureInfosCS = False Then ADOda.Fill(aDSdata, "CTR1")

                'Fusion de(s) adresse(s) de livraison Tout
                ADOda.SelectCommand = New OleDb.OleDbCommand("select * from crd1 where cardcode='" & Objets.StrClean(CardCode) & "' and adrestype='S' and Address IN (select U_IXVINOR_Agence from OINS where InsID=" & IdFe.ToString & ")", ADOcnSBO)
                ' CRD1L: ship-to addresses named by the equipment's U_IXVINOR_Agence. It is always
                ' filled here, so the contract block's CRD1L fill is skipped.
                ADOda.Fill(aDSdata, "CRD1L")

                'Fusion de(s) adresse(s) de livraison Devis
                ADOda.SelectCommand = New OleDb.OleDbCommand("select * from crd1 where cardcode='" & Objets.StrClean(CardCode) & "' and adrestype='S' " & _
                                                             "and Address IN (select ShipToCode FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis WHERE t0.code in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID =" & IdFe.ToString & " AND SrvcType='R')  )", ADOcnSBO)

                ' CRD1D: ship-to addresses of the quotes behind the equipment's rental contracts.
                ' The contract block fills CRD1D without a Contains check, so when both IdFe and
                ' ContractID are set its rows are appended to these.
                ADOda.Fill(aDSdata, "CRD1D")


                'Fusion de(s) événement(s) fe ayant permis de basculer la config PAC
                ADOda.SelectCommand = New OleDb.OleDbCommand("select top 1 T1.*, convert(varchar,T1.U_Date1,103) as SmallDate1, convert(varchar,T1.U_Date2,103) as SmallDate2, isnull(T2.Name,'') as 'AncienEntrepot' " & _
                                                             " from [@IXVINOR_LOCAONE_EVTFE] T1 left Join [@IXVINOR_AgencesInt] T2 on T2.Code=T1.U_Libelle1 and T1.U_Nature='14'" & _
                                                             " where T1.U_insID=" & IdFe.ToString & " order by cast(T1.code as int) desc", ADOcnSBO)
                ' The equipment's latest event, by numeric code. A second EVTFE fill follows;
                ' since Fill appends, the table can end up with two rows.
                ADOda.Fill(aDSdata, "EVTFE")


                ' LOY totals the rental lines of the contract quotes, meaning codes beginning with
                ' FA other than FA90000. Total is the sum of LineTotal and Mens the sum of
                ' LineTotal/Quantity: one line of 360 over 12 units gives Total 360.00 and Mens
                ' 30.00. COALESCE returns 0.00 when no line matches.
                mySqlCmd = "SELECT CAST(COALESCE(SUM(LineTotal),0) AS  numeric(19,2)) AS Total, CAST(COALESCE(SUM(LineTotal/Quantity),0) AS  numeric(19,2)) AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode LIKE 'FA%') AND (ItemCode<>'FA90000') AND t0.code In (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R') "
                ' For a per-equipment document, the totals are narrowed to the lines carrying this
                ' equipment's serial number, read from OINS's first row. An equipment ID with no
                ' OINS row makes that read throw, and the handler reports it.
                If MultiRowsDoc = False Then
                    mySqlCmd = mySqlCmd & " AND (U_IXVINOR_SERIAL='" & Objets.StrClean(aDSdata.Tables("OINS").Rows(0).Item("internalSN").ToString) & "') "
                End If
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySqlCmd, ADOcnSBO)
                If ForceLectureInfosCS = False Then ADOda.Fill(aDSdata, "LOY")

                'Fusion de(s) événement(s) fe ayant permis de basculer la config PAC
                ADOda.SelectCommand = New OleDb.OleDbCommand("select top 1 *, convert(varchar,U_Date1,103) as SmallDate1, convert(varchar,U_Date2,103) as SmallDate2" & _
                                                             " from [@IXVINOR_LOCAONE_EVTFE]" & _
                                                             " where U_insID=" & IdFe.ToString & " order by cast(code as int) desc", ADOcnSBO)
                ADOda.Fill(aDSdata, "EVTFE")

                ' LOYBRUT is the same total before discounts: PriceBefDi times Quantity for Total,
                ' and PriceBefDi for the per-unit amount.
                mySqlCmd = "SELECT CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS  numeric(19,2)) AS Total, CAST(COALESCE(SUM(PriceBefDi),0) AS  numeric(19,2)) AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode LIKE 'FA%') AND (ItemCode<>'FA90000') AND t0.code In (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R') "
                If MultiRowsDoc = False Then
                    mySqlCmd = mySqlCmd & " AND (U_IXVINOR_SERIAL='" & Objets.StrClean(aDSdata.Tables("OINS").Rows(0).Item("internalSN").ToString) & "') "
                End If
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySqlCmd, ADOcnSBO)
                If ForceLectureInfosCS = False Then ADOda.Fill(aDSdata, "LOYBRUT")


                ' SRV: net totals of the lines whose code begins with FE.
                mySqlCmd = "SELECT CAST(COALESCE(SUM(LineTotal),0) AS  numeric(19,2)) AS Total, CAST(COALESCE(SUM(LineTotal/Quantity),0) AS  numeric(19,2)) AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode LIKE 'FE%') AND t0.code in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID =" & IdFe.ToString & " AND SrvcType='R')"
                If MultiRowsDoc = False Then
                    mySqlCmd = mySqlCmd & " AND (U_IXVINOR_SERIAL='" & Objets.StrClean(aDSdata.Tables("OINS").Rows(0).Item("internalSN").ToString) & "') "
                End If
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySqlCmd, ADOcnSBO)
                If ForceLectureInfosCS = False Then ADOda.Fill(aDSdata, "SRV")

                ' SRVBRUT: the FE totals before discounts.
                mySqlCmd = "SELECT CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS  numeric(19,2)) AS Total, CAST(COALESCE(SUM(PriceBefDi),0) AS  numeric(19,2)) AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode LIKE 'FE%') AND t0.code in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID =" & IdFe.ToString & " AND SrvcType='R')"
                If MultiRowsDoc = False Then
                    mySqlCmd = mySqlCmd & " AND (U_IXVINOR_SERIAL='" & Objets.StrClean(aDSdata.Tables("OINS").Rows(0).Item("internalSN").ToString) & "') "
                End If
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySqlCmd, ADOcnSBO)
                If ForceLectureInfosCS = False Then ADOda.Fill(aDSdata, "SRVBRUT")

                'Service loyers
                mySqlCmd = "SELECT CASE WHEN CAST(COALESCE(SUM(LineTotal),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' " & _
                                                             "ELSE REPLACE(CAST(CAST(COALESCE(SUM(LineTotal),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' " & _
                                                             "END AS Total, CASE WHEN CAST(COALESCE(SUM(LineTotal/Quantity),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' " & _
                                                             "ELSE REPLACE(CAST(CAST(COALESCE(SUM(LineTotal/Quantity),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' " & _
                                                             "END AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode = 'FA90000') AND t0.code in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                If MultiRowsDoc = False Then
                    mySqlCmd = mySqlCmd & " AND (U_IXVINOR_SERIAL='" & Objets.StrClean(aDSdata.Tables("OINS").Rows(0).Item("internalSN").ToString) & "') "
                End If
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySqlCmd, ADOcnSBO)
                If ForceLectureInfosCS = False Then ADOda.Fill(aDSdata, "RA")

                ' RABRUT: the same text for FA90000, before discounts.
                mySqlCmd = "SELECT CASE WHEN CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' " & _
                                                             "ELSE REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' " & _
                                                             "END AS Total, CASE WHEN CAST(COALESCE(SUM(PriceBefDi),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' " & _
                                                             "ELSE REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' " & _
                                                             "END AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode = 'FA90000') AND t0.code in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                If MultiRowsDoc = False Then
                    mySqlCmd = mySqlCmd & " AND (U_IXVINOR_SERIAL='" & Objets.StrClean(aDSdata.Tables("OINS").Rows(0).Item("internalSN").ToString) & "') "
                End If
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySqlCmd, ADOcnSBO)
                If ForceLectureInfosCS = False Then ADOda.Fill(aDSdata, "RABRUT")

                'premier service loyers
                mySqlCmd = "SELECT N'du 1er au 24ème mois' as Periode, REPLACE(CAST(CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Total, REPLACE(CAST(CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2)) as VARCHAR),'.',',')+N' € H.T.' AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE t0.code  in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                If MultiRowsDoc = False Then
                    mySqlCmd = mySqlCmd & " AND (U_IXVINOR_SERIAL='" & Objets.StrClean(aDSdata.Tables("OINS").Rows(0).Item("internalSN").ToString) & "') "
                End If
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySqlCmd, ADOcnSBO)

                If ForceLectureInfosCS = False Then ADOda.Fill(aDSdata, "1ER")
                'premier service loyers
                mySqlCmd = "SELECT N'du 1er au 24ème mois' as Periode, REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Total, REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2)) as VARCHAR),'.',',')+N' € H.T.' AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE t0.code  in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                If MultiRowsDoc = False Then
                    mySqlCmd = mySqlCmd & " AND (U_IXVINOR_SERIAL='" & Objets.StrClean(aDSdata.Tables("OINS").Rows(0).Item("internalSN").ToString) & "') "
                End If
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySqlCmd, ADOcnSBO)

                If ForceLectureInfosCS = False Then ADOda.Fill(aDSdata, "1ERBRUT")

                'second service loyers
                mySqlCmd = "SELECT N'du 25ème au '+Cast(MAX(DATEDIFF(m,T2.startdate,DATEADD(d,1,T2.enddate))) as varchar(2))+N'ème mois' as Periode, REPLACE(CAST(CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) as VARCHAR),'.',',')+N' € H.T.' AS Total, REPLACE(CAST(CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2))  as VARCHAR),'.',',')+N' € H.T.' AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 INNER JOIN OCTR T2 ON t0.code =T2.ContractID LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode <> 'FA90000') AND t0.code  in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                If MultiRowsDoc = False Then
                    mySqlCmd = mySqlCmd & " AND (U_IXVINOR_SERIAL='" & Objets.StrClean(aDSdata.Tables("OINS").Rows(0).Item("internalSN").ToString) & "') "
                End If
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySqlCmd, ADOcnSBO)

                If ForceLectureInfosCS = False Then ADOda.Fill(aDSdata, "2ND")
                'second service loyers
                mySqlCmd = "SELECT N'du 25ème au '+Cast(MAX(DATEDIFF(m,T2.startdate,DATEADD(d,1,T2.enddate))) as varchar(2))+N'ème mois' as Periode, REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) as VARCHAR),'.',',')+N' € H.T.' AS Total, REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2))  as VARCHAR),'.',',')+N' € H.T.' AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 INNER JOIN OCTR T2 ON t0.code =T2.ContractID LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode <> 'FA90000') AND t0.code  in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                If MultiRowsDoc = False Then
                    mySqlCmd = mySqlCmd & " AND (U_IXVINOR_SERIAL='" & Objets.StrClean(aDSdata.Tables("OINS").Rows(0).Item("internalSN").ToString) & "') "
                End If
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySqlCmd, ADOcnSBO)

                If ForceLectureInfosCS = False Then ADOda.Fill(aDSdata, "2NDBRUT")


                ' echeancier
                mySqlCmd = "select (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) " & _
                "AS NBECH,  CAST((OQUT.DocTotal-OQUT.VatSum) as Numeric(19,2)) AS MNTECH, CAST((OQUT.DocTotal) as Numeric(19,2)) AS MNTECHTTC, CAST((OQUT.DocTotal-OQUT.VatSum) / U_frequQTE as Numeric(19,2)) " & _
                "AS MENS,CAST(((OQUT.DocTotal-OQUT.VatSum) / U_frequQTE)*12 as Numeric(19,2)) " & _
                "AS AN,CAST((OQUT.DocTotal-OQUT.VatSum) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECH, " & _
                "CAST((OQUT.DocTotal) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECHTTC" & _
                                         " from [@IXVINOR_ContratService] t0" & _
                                         " inner join octr on octr.contractid=t0.code" & _
                                         " inner join oqut on oqut.docnum=t0.U_numdevis" & _
                                         " where t0.code  in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySqlCmd, ADOcnSBO)
                If ForceLectureInfosCS = False Then ADOda.Fill(aDSdata, "ECH")

                ' echeancier
                mySqlCmd = "select (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) " & _
                "AS NBECH,  CAST((oqutbrut.TotalHTBefDI) as Numeric(19,2)) AS MNTECH, CAST((oqutbrut.TotalTTCBefDI) as Numeric(19,2)) AS MNTECHTTC, CAST((oqutbrut.TotalHTBefDI) / U_frequQTE as Numeric(19,2)) " & _
                "AS MENS,CAST(((oqutbrut.TotalHTBefDI) / U_frequQTE)*12 as Numeric(19,2)) " & _
                "AS AN,CAST((oqutbrut.TotalHTBefDI) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECH, " & _
                "CAST((oqutbrut.TotalTTCBefDI) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECHTTC" & _
                                         " from [@IXVINOR_ContratService] t0" & _
                                         " inner join octr on octr.contractid=t0.code" & _
                                         " inner join (select qut1.docentry, docnum, sum(PriceBefDi*Quantity) as TotalHTBefDI, sum(LineTotal) as TotalHT, sum(PriceBefDi*Quantity*(1+(VatPrcnt/100))) as TotalTTCBefDI, sum(LineTotal*(1+(VatPrcnt/100))) as TotalTTC from qut1 inner join oqut on oqut.docentry=qut1.docentry group by qut1.docentry, docnum) oqutbrut on oqutbrut.docnum=t0.U_numdevis" & _
                                         " where t0.code  in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySqlCmd, ADOcnSBO)
                If ForceLectureInfosCS = False Then ADOda.Fill(aDSdata, "ECHBRUT")

                ' Modes de réglement
                mySqlCmd = "SELECT PymntGroup, OPYM.Descript+' ('+Replace(Replace(PymntGroup,'Cl - ',''),'Fr - ','')+')' AS ModePaiement, OPYM2.Descript+' ('+Replace(Replace(U_IXVINOR_CCLI_DST,'Cl - ',''),'Fr - ','')+')' AS ModePaiement2, CASE WHEN OPYM2.Descript IS NULL THEN OPYM.Descript+' ('+Replace(Replace(PymntGroup,'Cl - ',''),'Fr - ','')+')' ELSE OPYM2.Descript+' ('+Replace(Replace(U_IXVINOR_CCLI_DST,'Cl - ',''),'Fr - ','')+')' END AS ModePaiementAuto, * FROM [@IXVINOR_ContratService] T0 INNER JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN OCTG ON OCTG.GroupNum=OQUT.GroupNum INNER JOIN OPYM ON OPYM.PayMethCod=OQUT.PeyMethod LEFT JOIN OPYM OPYM2 ON OPYM2.PayMethCod=OQUT.U_IXVINOR_PCLI_DST WHERE T0.Code IN (SELECT OCTR.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE CTR1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySqlCmd, ADOcnSBO)
                If ForceLectureInfosCS = False Then ADOda.Fill(aDSdata, "OQUT")


            End If


            ' Contract tables, each filled only when the equipment block has not already produced
            ' it; CRD1D is the exception and is always appended.
            If ContractID <> 0 Then


                'Chargement des données de CTR
                mySqlCmd = "SELECT * FROM dbo.MG2S_fnLocaOne_FusionOCTRbyContractID(" & ContractID.ToString & ")"
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySqlCmd, ADOcnSBO)
                ' OCTR comes from a database function keyed by the contract ID.
                If Not aDSdata.Tables.Contains("OCTR") Then ADOda.Fill(aDSdata, "OCTR")

                ADOda.SelectCommand = New OleDb.OleDbCommand("select * from ctr1 where ctr1.contractid=" & ContractID.ToString, ADOcnSBO)
                If Not aDSdata.Tables.Contains("CTR1") Then ADOda.Fill(aDSdata, "CTR1")

                ' OINS for the whole contract: every equipment on its lines whose item group name
                ' starts with A, IMO or OCC, with the same computed columns as the equipment
                ' version.
                ADOda.SelectCommand = New OleDb.OleDbCommand("select *, (case when len(OINS.U_IXVINOR_Agence)>1 then OINS.U_IXVINOR_Agence else OINS.custmrname end) as locataire ," & _
                                                             " isnull(AG.Name,'') as Entrepot , isnull(PrevSN.InternalSN,'') as 'InternalSN_Prec', isnull(PrevSN.itemName,'') as 'itemName_Prec' , isnull(PrevSN.itemCode,'') as 'itemCode_Prec', isnull(NewSN.InternalSN,'') as 'InternalSN_New', isnull(NewSN.itemName,'') as 'itemName_New' , isnull(NewSN.itemCode,'') as 'itemCode_New' " & _
                                                             " from OINS left Join [@IXVINOR_AgencesInt] AG on AG.Code=OINS.U_IXVINOR_AgenceInt" & _
                                                             " left join ctr1 on ctr1.insID=OINS.InsId " & _
                                                             " left Join OINS PrevSN on PrevSN.InsId = OINS.replcIns" & _
                                                             " left Join OINS NewSN on NewSN.InsId = OINS.repByIns " & _
                                                             " left join oitm on oitm.itemcode=oins.itemcode" & _
                                                             " left join oitb on oitb.itmsgrpcod=oitm.itmsgrpcod" & _
                                                             " where (OITB.ItmsGrpNam LIKE 'A%' OR OITB.ItmsGrpNam LIKE 'IMO%' OR OITB.ItmsGrpNam LIKE 'OCC%') and ctr1.contractid=" & ContractID.ToString, ADOcnSBO)
                ' Skipped when the equipment block already loaded OINS, so a per-equipment
                ' document shows only its own card.
                If Not aDSdata.Tables.Contains("OINS") Then ADOda.Fill(aDSdata, "OINS")

                ADOda.SelectCommand = New OleDb.OleDbCommand("select * from crd1 where cardcode='" & Objets.StrClean(CardCode) & "' and adrestype='S' and Address IN (select U_IXVINOR_Agence from OINS left join ctr1 on ctr1.insID=OINS.InsId where ctr1.contractid=" & ContractID.ToString & ")", ADOcnSBO)
                If Not aDSdata.Tables.Contains("CRD1L") Then ADOda.Fill(aDSdata, "CRD1L")

                'Fusion de(s) adresse(s) de livraison Devis
                mySQLcmdCNC = "select * from crd1 where cardcode='" & Objets.StrClean(CardCode) & "' and adrestype='S' and Address IN (select ShipToCode FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis WHERE t0.code =" & ContractID.ToString & " )"
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                ' Appended to any CRD1D rows from the equipment block.
                ADOda.Fill(aDSdata, "CRD1D")

                'Fusion de(s) événement(s) fe ayant permis de basculer la config PAC
                ADOda.SelectCommand = New OleDb.OleDbCommand("select top 1 *, convert(varchar,U_Date1,103) as SmallDate1, convert(varchar,U_Date2,103) as SmallDate2" & _
                                                             " from [@IXVINOR_LOCAONE_EVTCS]" & _
                                                             " where U_ContractID=" & ContractID.ToString & " order by cast(code as int) desc", ADOcnSBO)
                ' EVTCS: the contract's latest event, by numeric code.
                If Not aDSdata.Tables.Contains("EVTCS") Then ADOda.Fill(aDSdata, "EVTCS")

                'Fusion de(s) événement(s) fe ayant permis de basculer la config PAC
                ADOda.SelectCommand = New OleDb.OleDbCommand("select top 1 T1.*, convert(varchar,T1.U_Date1,103) as SmallDate1, convert(varchar,T1.U_Date2,103) as SmallDate2, isnull(T2.Name,'') as 'AncienEntrepot' " & _
                                                             " from [@IXVINOR_LOCAONE_EVTFE] T1 left Join [@IXVINOR_AgencesInt] T2 on T2.Code=T1.U_Libelle1 and T1.U_Nature='14'" & _
                                                             " where T1.U_insID IN (select InsID from ctr1 where contractid=" & ContractID.ToString & ") order by cast(T1.code as int) desc", ADOcnSBO)
                ' EVTFE: the latest event across all equipment of the contract.
                If Not aDSdata.Tables.Contains("EVTFE") Then ADOda.Fill(aDSdata, "EVTFE")


                'fusion de lechéancier mensuel
                mySQLcmdCNC = "select (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) " & _
                "AS NBECH,  CAST((OQUT.DocTotal-OQUT.VatSum) as Numeric(19,2)) AS MNTECH, CAST((OQUT.DocTotal) as Numeric(19,2)) AS MNTECHTTC, CAST((OQUT.DocTotal-OQUT.VatSum) / U_frequQTE as Numeric(19,2)) " & _
                "AS MENS,CAST(((OQUT.DocTotal-OQUT.VatSum) / U_frequQTE)*12 as Numeric(19,2)) " & _
                "AS AN,CAST((OQUT.DocTotal-OQUT.VatSum) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECH, " & _
                "CAST((OQUT.DocTotal) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECHTTC" & _
                                         " from [@IXVINOR_ContratService] t0" & _
                                         " inner join octr on octr.contractid=t0.code" & _
                                         " inner join oqut on oqut.docnum=t0.U_numdevis" & _
                                         " where t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                ' ECH and ECHBRUT repeat the equipment block's schedule formulas, keyed directly
                ' by the contract ID.
                If Not aDSdata.Tables.Contains("ECH") Then ADOda.Fill(aDSdata, "ECH")


                ' echeancier Bruts des lignes
                mySQLcmdCNC = "select (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) " & _
                "AS NBECH,  CAST((oqutbrut.TotalHTBefDI) as Numeric(19,2)) AS MNTECH, CAST((oqutbrut.TotalTTCBefDI) as Numeric(19,2)) AS MNTECHTTC, CAST((oqutbrut.TotalHTBefDI) / U_frequQTE as Numeric(19,2)) " & _
                "AS MENS,CAST(((oqutbrut.TotalHTBefDI) / U_frequQTE)*12 as Numeric(19,2)) " & _
                "AS AN,CAST((oqutbrut.TotalHTBefDI) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECH, " & _
                "CAST((oqutbrut.TotalTTCBefDI) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECHTTC" & _
                                         " from [@IXVINOR_ContratService] t0" & _
                                         " inner join octr on octr.contractid=t0.code" & _
                                         " inner join (select qut1.docentry, docnum, sum(PriceBefDi*Quantity) as TotalHTBefDI, sum(LineTotal) as TotalHT, sum(PriceBefDi*Quantity*(1+(VatPrcnt/100))) as TotalTTCBefDI, sum(LineTotal*(1+(VatPrcnt/100))) as TotalTTC" & _
                                         " from qut1 inner join oqut on oqut.docentry=qut1.docentry group by qut1.docentry, docnum) oqutbrut on oqutbrut.docnum=t0.U_numdevis" & _
                                         " where t0.code  =" & ContractID.ToString
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                If Not aDSdata.Tables.Contains("ECHBRUT") Then ADOda.Fill(aDSdata, "ECHBRUT")

                ' Unlike the equipment version, these LOY and LOYBRUT sums have no COALESCE, so a
                ' contract without matching lines gives NULL instead of 0.00.
                mySQLcmdCNC = "SELECT CAST(SUM(LineTotal) AS Numeric(19,2)) AS Total, CAST(SUM(LineTotal/Quantity) AS Numeric(19,2)) AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode LIKE 'FA%') AND (ItemCode<>'FA90000') AND t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                If Not aDSdata.Tables.Contains("LOY") Then ADOda.Fill(aDSdata, "LOY")


                mySQLcmdCNC = "SELECT CAST(SUM(PriceBefDi*Quantity) AS Numeric(19,2)) AS Total, CAST(SUM(PriceBefDi) AS Numeric(19,2)) AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode LIKE 'FA%') AND (ItemCode<>'FA90000') AND t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                If Not aDSdata.Tables.Contains("LOYBRUT") Then ADOda.Fill(aDSdata, "LOYBRUT")


                ' SRV, RA, 1ER, 2ND and their BRUT versions mirror the equipment queries, keyed by
                ' the contract.
                mySQLcmdCNC = "SELECT CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) AS Total, CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2)) AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode LIKE 'FE%') AND t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                If Not aDSdata.Tables.Contains("SRV") Then ADOda.Fill(aDSdata, "SRV")

                mySQLcmdCNC = "SELECT CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) AS Total, CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2)) AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode LIKE 'FE%') AND t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                If Not aDSdata.Tables.Contains("SRVBRUT") Then ADOda.Fill(aDSdata, "SRVBRUT")


                'Service loyers
                mySQLcmdCNC = "SELECT CASE WHEN CAST(COALESCE(SUM(LineTotal),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' " & _
                                                             "ELSE REPLACE(CAST(CAST(COALESCE(SUM(LineTotal),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' " & _
                                                             "END AS Total, CASE WHEN CAST(COALESCE(SUM(LineTotal/Quantity),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' " & _
                                                             "ELSE REPLACE(CAST(CAST(COALESCE(SUM(LineTotal/Quantity),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' " & _
                                                             "END AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode = 'FA90000') AND t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                If Not aDSdata.Tables.Contains("RA") Then ADOda.Fill(aDSdata, "RA")

                mySQLcmdCNC = "SELECT CASE WHEN CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' " & _
                                                             "ELSE REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' " & _
                                                             "END AS Total, CASE WHEN CAST(COALESCE(SUM(PriceBefDi),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' " & _
                                                             "ELSE REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' " & _
                                                             "END AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode = 'FA90000') AND t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                If Not aDSdata.Tables.Contains("RABRUT") Then ADOda.Fill(aDSdata, "RABRUT")


                'premier service loyers
                mySQLcmdCNC = "SELECT N'du 1er au 24ème mois' as Periode, REPLACE(CAST(CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Total, REPLACE(CAST(CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                If Not aDSdata.Tables.Contains("1ER") Then ADOda.Fill(aDSdata, "1ER")

                'premier service loyers
                mySQLcmdCNC = "SELECT N'du 1er au 24ème mois' as Periode, REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Total, REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                If Not aDSdata.Tables.Contains("1ERBRUT") Then ADOda.Fill(aDSdata, "1ERBRUT")

                'second service loyers
                mySQLcmdCNC = "SELECT N'du 25ème au '+Cast(MAX(DATEDIFF(m,T2.startdate,DATEADD(d,1,T2.enddate))) as varchar(2))+N'ème mois' as Periode, REPLACE(CAST(CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Total, REPLACE(CAST(CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 INNER JOIN OCTR T2 ON t0.code =T2.ContractID LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode <> 'FA90000') AND t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                If Not aDSdata.Tables.Contains("2ND") Then ADOda.Fill(aDSdata, "2ND")
                'second service loyers
                mySQLcmdCNC = "SELECT N'du 25ème au '+Cast(MAX(DATEDIFF(m,T2.startdate,DATEADD(d,1,T2.enddate))) as varchar(2))+N'ème mois' as Periode, REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Total, REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 INNER JOIN OCTR T2 ON t0.code =T2.ContractID LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode <> 'FA90000') AND t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                If Not aDSdata.Tables.Contains("2NDBRUT") Then ADOda.Fill(aDSdata, "2NDBRUT")

                ' Modes de réglement
                mySQLcmdCNC = "SELECT PymntGroup, OPYM.Descript+' ('+Replace(Replace(PymntGroup,'Cl - ',''),'Fr - ','')+')' AS ModePaiement, OPYM2.Descript+' ('+Replace(Replace(U_IXVINOR_CCLI_DST,'Cl - ',''),'Fr - ','')+')' AS ModePaiement2, CASE WHEN OPYM2.Descript IS NULL THEN OPYM.Descript+' ('+Replace(Replace(PymntGroup,'Cl - ',''),'Fr - ','')+')' ELSE OPYM2.Descript+' ('+Replace(Replace(U_IXVINOR_CCLI_DST,'Cl - ',''),'Fr - ','')+')' END AS ModePaiementAuto, * FROM [@IXVINOR_ContratService] T0 INNER JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN OCTG ON OCTG.GroupNum=OQUT.GroupNum INNER JOIN OPYM ON OPYM.PayMethCod=OQUT.PeyMethod LEFT JOIN OPYM OPYM2 ON OPYM2.PayMethCod=OQUT.U_IXVINOR_PCLI_DST WHERE T0.Code = " & ContractID.ToString
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                If Not aDSdata.Tables.Contains("OQUT") Then ADOda.Fill(aDSdata, "OQUT")

            End If

            ' With several equipment, a <FOREACH:CTR1> tag replaces CTR1's rows with the rental
            ' lines of every ID in insID. Clear keeps the columns, so the new rows fill the same
            ' schema. The table must already exist, which is the case when IdFe or ContractID is
            ' set.
            If insID IsNot Nothing Then
                If insID.Length > 1 Then

                    With wrdDoc


                        ' Variable  : <FOREACH:CTR1>
                        If wrdDoc.Range.Find.Execute("<FOREACH:CTR1>") Then
                            aDSdata.Tables("CTR1").Clear()

                            mySQLcmdCNC = "select * from ctr1 left join octr on octr.ContractID=ctr1.ContractID where SrvcType='R' and ctr1.insID in ("
                            For iNdx As Integer = 0 To insID.Length - 1
                                mySQLcmdCNC = mySQLcmdCNC & insID(iNdx).ToString & ", "
                            Next
                            ' Left drops the trailing ", ": insID {5, 7} gives "... insID in (5,
                            ' 7)".
                            mySQLcmdCNC = Left(mySQLcmdCNC, mySQLcmdCNC.Length - 2) & ")"
                            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                            ADOda.Fill(aDSdata, "CTR1")

                        End If

                    End With

                End If
            End If

            If insID IsNot Nothing Then

                If insID.Length > 1 Then

                    With wrdDoc


                        ' Variable  : <FOREACH:OINS>
                        If wrdDoc.Range.Find.Execute("<FOREACH:OINS>") Then
                            ' Replaces OINS's rows with plain rows for every ID. Columns computed
                            ' by the earlier query, such as locataire, stay in the schema but are
                            ' empty in these rows.
                            aDSdata.Tables("OINS").Clear()


                            mySQLcmdCNC = "select * from OINS where insID in ("
                            For iNdx As Integer = 0 To insID.Length - 1
                                mySQLcmdCNC = mySQLcmdCNC & insID(iNdx).ToString & ", "
                            Next
                            mySQLcmdCNC = Left(mySQLcmdCNC, mySQLcmdCNC.Length - 2) & ")"
                            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                            ADOda.Fill(aDSdata, "OINS")

                        End If

                    End With

                End If
            End If
            ' The formatted monthly amounts of both periods are compared. When they are equal, one
            ' period covers the whole contract: "50,00 € H.T." on both sides with NBMOIS 36 gives
            ' "du 1er au 36ème mois", and the second row is blanked. 1ER, 2ND, their BRUT tables and
            ' OCTR exist only when IdFe or ContractID is non-zero (a customer's framework contract
            ' has neither), so both comparisons are skipped without them. "And" evaluates both
            ' sides, so 1ER and 2ND are read even when OCTR has no rows.
            If aDSdata.Tables.Contains("OCTR") AndAlso (aDSdata.Tables("1ER").Rows(0).Item("Mens").ToString = aDSdata.Tables("2ND").Rows(0).Item("Mens").ToString And aDSdata.Tables("OCTR").Rows.Count > 0) Then
                aDSdata.Tables("1ER").Rows(0).Item("Periode") = "du 1er au " & aDSdata.Tables("OCTR").Rows(0).Item("NBMOIS").ToString & "ème mois"
                aDSdata.Tables("2ND").Rows(0).Item("Periode") = ""
                aDSdata.Tables("2ND").Rows(0).Item("Mens") = ""
                aDSdata.Tables("2ND").Rows(0).Item("Total") = ""
            End If

            If aDSdata.Tables.Contains("OCTR") AndAlso (aDSdata.Tables("1ERBRUT").Rows(0).Item("Mens").ToString = aDSdata.Tables("2NDBRUT").Rows(0).Item("Mens").ToString And aDSdata.Tables("OCTR").Rows.Count > 0) Then
                aDSdata.Tables("1ERBRUT").Rows(0).Item("Periode") = "du 1er au " & aDSdata.Tables("OCTR").Rows(0).Item("NBMOIS").ToString & "ème mois"
                aDSdata.Tables("2NDBRUT").Rows(0).Item("Periode") = ""
                aDSdata.Tables("2NDBRUT").Rows(0).Item("Mens") = ""
                aDSdata.Tables("2NDBRUT").Rows(0).Item("Total") = ""
            End If


            'Info complémentaires
            If Not aDSdata.Tables.Contains("CRD1D") OrElse aDSdata.Tables("CRD1D").Rows.Count = 0 OrElse GetStr(aDSdata.Tables("CRD1D").Rows(0).Item("U_CONTACT"), False) = "" Then
                ' Builds a one-row INFOS table as a literal select. CONTACT comes from U_CONTACT
                ' on the quote's ship-to address, falling back to the customer's contact person
                ' (always without a card or a contract, where CRD1D is not loaded).
                ' With no OCRD row the column is absent. Single quotes are doubled so the value
                ' stays inside the SQL literal.
                mySqlCmd = "Select 1 as code"
                If aDSdata.Tables("OCRD").Rows.Count <> 0 Then
                    mySqlCmd = mySqlCmd & ", '" & aDSdata.Tables("OCRD").Rows(0).Item("CntctPrsn").ToString.Replace("'", "''") & "' AS CONTACT"
                End If
            Else
                mySqlCmd = "Select 1 as code, '" & aDSdata.Tables("CRD1D").Rows(0).Item("U_CONTACT").ToString.Replace("'", "''") & "' AS CONTACT"
            End If

            If aDSdata.Tables.Contains("OCTR") AndAlso aDSdata.Tables("OCTR").Rows.Count <> 0 Then
                ' With Option Strict Off, the EndDate cell is compared with Now late-bound. An
                ' ended contract gets 'fin de contrat' and a running one 'perte du chantier'.
                If aDSdata.Tables("OCTR").Rows(0).Item("EndDate") < Now Then
                    mySqlCmd = mySqlCmd & ", 'fin de contrat' AS Observation"
                    ' The FROM clause turns the literal select into a count of the contract's
                    ' lines. "Select 1 as code, 'X' AS CONTACT, 'fin de contrat' AS Observation,
                    ' count(*) as NBFE from ctr1 where ctr1.contractId=12" still returns one row,
                    ' because constants need no GROUP BY.
                    mySqlCmd = mySqlCmd & ", count(*) as NBFE " & _
                                            " from ctr1 where ctr1.contractId=" & aDSdata.Tables("OCTR").Rows(0).Item("ContractId").ToString


                Else

                    mySqlCmd = mySqlCmd & ", 'perte du chantier' AS Observation"
                    mySqlCmd = mySqlCmd & ", count(*) as NBFE " & _
                                            " from ctr1 where ctr1.contractId=" & aDSdata.Tables("OCTR").Rows(0).Item("ContractId").ToString


                End If

            Else

                ' Without a contract row, Observation and NBFE are empty and the select has no
                ' FROM, giving one row.
                mySqlCmd = mySqlCmd & ", '' AS Observation, '' AS NBFE"

            End If


            ADOda.SelectCommand = New OleDb.OleDbCommand(mySqlCmd, ADOcnSBO)

            ' INFOS always holds one row for the template.
            ADOda.Fill(aDSdata, "INFOS")

            SBOTools.AddLog("LocaOne : DoFusion>Start", LogType.Debug)
            ' FusionWord receives the open document and every table filled above.
            BelmeZo.BelmeZo.FusionWord(wrdDoc, aDSdata)
            SBOTools.AddLog("LocaOne : DoFusion>Done", LogType.Debug)


            ' Clear empties every table but keeps the tables in the DataSet.
            aDSdata.Clear()

            If TypeModele = EnumTypeModele.Avenant OrElse TypeModele = EnumTypeModele.AutorisationDePrelevement Then
                ' Attachments2.Add copies the file from SourcePath into the company attachment
                ' folder, so the output folder must differ from it. The comparison is plain text
                ' against DossMod, which ends with a backslash. Leaving here skips Save, so the
                ' merged document stays open in Word.
                If SBOcomp.AttachMentPath = DossMod Then
                    SBOTools.SetStatusBarMessage("LocaOne : Erreur de paramétrage, le dossier des avenant ne peut etre identique à celui des pièces jointes SBO", 20, True)
                    Exit Sub
                End If
                'Ajout de la pièce jointe

                SBOTools.AddLog("LocaOne : Word>Save&Close&Quit", LogType.Debug)
                ' Saved and closed before attaching, so the file in DossMod is complete when the
                ' attachment copies it.
                wrdDoc.Save()
                wrdDoc.Close()

                ' rsetBp serves the contract lookup below, and oBP the direct-debit update.
                oBP = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
                rsetBp = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                'Afectation de l'avenant au contrat
                oContract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
                ' si On créé un Avenant Deplacement + Destruction Donc au niveau equipement
                If TypeModele = EnumTypeModele.Avenant And (PrefixDoc = "Av_Destruction" Or PrefixDoc = "Av_TrfDepot") Then


                    IEM = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
                    If IdFe <> 0 Then
                        If IEM.GetByKey(IdFe) Then
                            oAttachMent = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
                            ' AttachmentEntry 0 means the card has no attachment yet: a new
                            ' attachment with this one line is added and its key written to the
                            ' card. Otherwise a line is appended to the existing attachment.
                            If IEM.AttachmentEntry = 0 Then
                                oAttachMent_Line = oAttachMent.Lines
                                oAttachMent_Line.FileName = FileName
                                oAttachMent_Line.FileExtension = FileExt
                                oAttachMent_Line.SourcePath = DossMod
                                rs = oAttachMent.Add()
                                If rs = 0 Then
                                    ' GetNewObjectKey returns the key of the object just added, so
                                    ' it is read before any other Add.
                                    IEM.AttachmentEntry = SBOcomp.GetNewObjectKey
                                    rs = IEM.Update
                                    ' If the card update fails after a successful Add, the
                                    ' attachment exists but is not linked, and the manual-attach
                                    ' message is shown.
                                    If rs = 0 Then
                                        ' Ajout de la Pieces Jointes sur SBO Annulation On supprime la Piece Jointes
                                        clsAnnulation.AddPieceJointes(Operation, IdFe.ToString, clsAnnulation.enTypeElement.FicheEquipement, FileName)


                                        ' Reopens the copy kept in the attachment folder, leaving
                                        ' the Word instance on it.
                                        wrdDoc = wrdApplication.Documents.Open(SBOcomp.AttachMentPath & "\" & FileName & "." & FileExt)
                                    Else
                                        GenereMsgBox("la fiche equipement n°" & IdFe.ToString & "(Code Article : " & IEM.ItemCode & "; SN : " & IEM.InternalSerialNum & ")", DossMod & "\" & FileName & "." & FileExt)
                                    End If
                                Else
                                    GenereMsgBox("la fiche equipement n°" & IdFe.ToString & "(Code Article : " & IEM.ItemCode & "; SN : " & IEM.InternalSerialNum & ")", DossMod & "\" & FileName & "." & FileExt)
                                End If
                            Else
                                rs = oAttachMent.GetByKey(IEM.AttachmentEntry)
                                ' rs is an Integer, so GetByKey's True arrives as -1, which If
                                ' treats as true under Option Strict Off.
                                If rs Then
                                    oAttachMent_Line = oAttachMent.Lines
                                    ' Lines.Add appends an empty line and makes it current, so the
                                    ' following assignments fill the new line.
                                    oAttachMent_Line.Add()
                                    oAttachMent_Line.FileName = FileName
                                    oAttachMent_Line.FileExtension = FileExt
                                    oAttachMent_Line.SourcePath = DossMod
                                    rs = oAttachMent.Update()
                                    If rs = 0 Then
                                        ' Ajout de la Pieces Jointes sur SBO Annulation On supprime la Piece Jointes
                                        clsAnnulation.AddPieceJointes(Operation, IdFe.ToString, clsAnnulation.enTypeElement.FicheEquipement, FileName)

                                        wrdDoc = wrdApplication.Documents.Open(SBOcomp.AttachMentPath & "\" & FileName & "." & FileExt)
                                    Else
                                        ' The entry is passed so the message lists the files
                                        ' already attached to the card.
                                        GenereMsgBox("la fiche equipement n°" & IdFe.ToString & "(Code Article : " & IEM.ItemCode & "; SN : " & IEM.InternalSerialNum & ")", DossMod & "\" & FileName & "." & FileExt, IEM.AttachmentEntry)
                                    End If
                                End If
                            End If
                        End If
                    End If
                ElseIf TypeModele = EnumTypeModele.Avenant Or TypeModele = EnumTypeModele.AutorisationDePrelevement Then

                    ' The contract is looked up from the equipment's rental contract only when
                    ' none was given.
                    If ContractID = 0 And Not IdFe = 0 Then

                        ' Reads the contract header joined to CTR1; the first matching row gives
                        ' ContractID.
                        rsetBp.DoQuery("select * from octr left join ctr1 on octr.ContractID=ctr1.ContractID where ctr1.InsID=" & IdFe.ToString & " AND SrvcType='R'")
                        If Not rsetBp.EoF Then
                            ' ContractID is a module field, so the contract found here stays set
                            ' after DoFusion returns. bOK_Click's loop puts the previous value
                            ' back after each equipment; otherwise ResetParam puts it back to 0.
                            ContractID = Integer.Parse(rsetBp.Fields.Item("ContractID").Value.ToString)
                        End If
                    End If

                    If Not ContractID = 0 Then
                        ' rs receives GetByKey's Boolean as described for the equipment card.
                        rs = oContract.GetByKey(ContractID)
                        If rs Then
                            oAttachMent = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
                            ' The same two cases as for the equipment card: a new attachment, or a
                            ' line added to the existing one.
                            If oContract.AttachmentEntry = 0 Then
                                oAttachMent_Line = oAttachMent.Lines
                                oAttachMent_Line.FileName = FileName
                                oAttachMent_Line.FileExtension = FileExt
                                oAttachMent_Line.SourcePath = DossMod

                                rs = oAttachMent.Add()
                                If rs = 0 Then
                                    oContract.AttachmentEntry = SBOcomp.GetNewObjectKey

                                    rs = oContract.Update

                                    If rs = 0 Then
                                        ' Ajout de la Pieces Jointes sur SBO Annulation On supprime la Piece Jointes
                                        clsAnnulation.AddPieceJointes(Operation, ContractID.ToString, clsAnnulation.enTypeElement.ContratDeService, FileName)


                                        ' The contract's first attachment is reopened writable,
                                        ' unlike the read-only reopen after an added line.
                                        wrdDoc = wrdApplication.Documents.Open(SBOcomp.AttachMentPath & "\" & FileName & "." & FileExt)
                                    Else

                                        GenereMsgBox("le contrat n°" & oContract.ContractID.ToString, DossMod & "\" & FileName & "." & FileExt)

                                    End If
                                Else
                                    GenereMsgBox("le contrat n°" & oContract.ContractID.ToString, DossMod & "\" & FileName & "." & FileExt)
                                End If
                            Else
                                rs = oAttachMent.GetByKey(oContract.AttachmentEntry)
                                If rs Then
                                    oAttachMent_Line = oAttachMent.Lines
                                    For iNdx As Integer = 1 To oAttachMent_Line.Count
                                        oAttachMent_Line.SetCurrentLine(iNdx - 1)
                                        Try
                                            ' Opening in append mode and closing at once tests
                                            ' whether the attached file can be written. A
                                            ' StreamWriter in append mode creates a missing file,
                                            ' so only a locked file or a folder without write
                                            ' access sets Override to tNO.
                                            fichier = New StreamWriter(SBOcomp.AttachMentPath & oAttachMent_Line.FileName & "." & oAttachMent_Line.FileExtension, True)
                                            fichier.Close()
                                            oAttachMent_Line.Override = SAPbobsCOM.BoYesNoEnum.tYES
                                        Catch ex As Exception
                                            oAttachMent_Line.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                        End Try
                                    Next
                                    ' The new line is added without Override.
                                    oAttachMent_Line.Add()
                                    oAttachMent_Line.FileName = FileName
                                    oAttachMent_Line.FileExtension = FileExt
                                    oAttachMent_Line.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                    oAttachMent_Line.SourcePath = DossMod

                                    ' Update saves the existing lines with their Override flags,
                                    ' together with the new line.
                                    rs = oAttachMent.Update()
                                    If rs = 0 Then
                                        ' Ajout de la Pieces Jointes sur SBO Annulation On supprime la Piece Jointes
                                        clsAnnulation.AddPieceJointes(Operation, ContractID.ToString, clsAnnulation.enTypeElement.ContratDeService, FileName)

                                        ' FileExt is set to "doc" at the top, so the attached copy
                                        ' is reopened, this time read-only.
                                        If FileExt.StartsWith("doc") Then
                                            wrdDoc = wrdApplication.Documents.Open(SBOcomp.AttachMentPath & "\" & FileName & "." & FileExt, , True)
                                        End If
                                    Else

                                        ' The entry is passed so the message lists the files of
                                        ' the existing attachment.
                                        GenereMsgBox("le contrat n°" & oContract.ContractID.ToString, DossMod & "\" & FileName & "." & FileExt, oContract.AttachmentEntry)

                                    End If
                                End If
                            End If

                        Else
                            ' GetByKey found no contract for this ID.
                            SBOTools.SetStatusBarMessage("LocaOne : DoFusion : Impossible d'affecter l'avenant en piece jointe (id du contrat non valide)", 5, True)

                        End If

                    Else
                        ' No contract was given, and none was found from the equipment.
                        SBOTools.SetStatusBarMessage("LocaOne : DoFusion : Impossible d'affecter l'avenant en piece jointe (Pas de contrat concerné)", 5, True)

                    End If


                    'Mise à jour de l'autorisation de prélevement
                    If TypeModele = EnumTypeModele.AutorisationDePrelevement Then

                        If oBP.GetByKey(CardCode) Then
                            ' Compared late-bound under Option Strict Off; the update and the
                            ' record for clsAnnulation happen only when the path changes.
                            If oBP.UserFields.Fields.Item("U_IXVINOR_AuthPrel").Value <> SBOcomp.AttachMentPath & "\" & FileName & "." & FileExt Then

                                oBP.UserFields.Fields.Item("U_IXVINOR_AuthPrel").Value = SBOcomp.AttachMentPath & "\" & FileName & "." & FileExt
                                rs = oBP.Update
                                If rs = 0 Then

                                    ' The full attached path is recorded here, not just FileName
                                    ' as for contracts and cards.
                                    clsAnnulation.AddPieceJointes(Operation, CardCode, clsAnnulation.enTypeElement.FichePartenaire, SBOcomp.AttachMentPath & "\" & FileName & "." & FileExt)

                                Else

                                    SBOTools.SetStatusBarMessage("LocaOne : DoFusion : " & SBOcomp.GetLastErrorDescription, 5, True)

                                End If

                            End If

                        End If

                    End If

                End If

            End If

        Catch ex As Exception
            ' Rows are dropped; Word and the copied file stay as the failure left them.
            aDSdata.Clear()
            SBOTools.StatusBarSetText("LocaOne : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)

        End Try

    End Sub


    ''' <summary>
    ''' Shows the attachment failure to the user, with the file to attach by hand. When given an
    ''' attachment entry (the default -1 means none), it also lists every file of that entry from
    ''' ATC1 as path\name.ext. It then appends the DI API's last error text.
    ''' </summary>
    Private Sub GenereMsgBox(ByVal pObjectName As String, ByVal pFileName As String, Optional ByVal pAttachementEntry As Integer = -1)
        Dim strMsg As String

        strMsg = "Une erreur s'est produite lors de l'ajout de la pièce jointe sur " & pObjectName & vbCrLf
        strMsg = strMsg & "Veuillez ajouter la pièce jointe suivante manuellement : " & vbCrLf
        strMsg = strMsg & pFileName & vbCrLf


        If pAttachementEntry <> -1 Then

            Dim Rset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim Result As String
            ' trgtPath is cast to nvarchar(max) so it can be concatenated.
            Rset.DoQuery("select cast(trgtPath as nvarchar(max))+'\'+FileName +'.'+FileExt  from ATC1 where AbsEntry = " & pAttachementEntry.ToString)
            Result = ""
            While Not Rset.EoF
                ' One line per attached file; the first column is the concatenated path.
                Result = Result & Rset.Fields.Item(0).Value.ToString & vbCrLf
                Rset.MoveNext()
            End While

            ' An entry with no lines adds no list header.
            If Result <> "" Then
                strMsg = strMsg & "Liste des pièces jointes inaccessibles : " & vbCrLf
                strMsg = strMsg & Result
            End If


        End If
        strMsg = strMsg & vbCrLf
        strMsg = strMsg & "Détail de l'erreur : " & SBOcomp.GetLastErrorDescription
        SBOTools.SetMessageBox(strMsg, "Echec à l'ajout de la pièce jointe")

    End Sub


    ''' <summary>
    ''' Amendment merge driven by ContractID, itemCode and chantier, without equipment; any other
    ''' type stops at once. It loads the company, partner, billing address, item and site tables,
    ''' plus the contract header and events when ContractID is set. It then runs
    ''' BelmeZo.BelmeZo.FusionWord, saves the document, attaches it to the contract and reopens the
    ''' copy from the attachment folder. ContractID is not looked up here, so with 0 nothing is
    ''' attached.
    ''' </summary>
    Public Sub DoFusionDemande(ByVal pCheminFichierWordModele As String)
        Dim DocPath As String
        Dim rs As Integer
        Dim Nrow As Integer
        Dim oContract As SAPbobsCOM.ServiceContracts
        Dim DossMod As String
        Dim aDSdata As DataSet
        Dim FileExt As String
        Dim fichier As StreamWriter
        Dim FileName As String
        Dim oBP As SAPbobsCOM.BusinessPartners
        Dim oAttachMent As SAPbobsCOM.Attachments2
        Dim oAttachMent_Line As SAPbobsCOM.Attachments2_Lines
        Dim mySqlCmd As String
        Dim Err_Desc_RS As String
        Dim rsetBp As SAPbobsCOM.Recordset
        Dim wrdApplication As Word.Application
        Dim wrdDoc As Word.Document
        Dim LibDoc As New BelmeZo.BelmeZo

        Err_Desc_RS = ""
        Nrow = 0
        aDSdata = New DataSet
        FileExt = "doc"

        Try
            SBOTools.AddLog("DoFusionDemande(" & pCheminFichierWordModele.ToString, LogType.Detail)

            ' charger le chemin du fichier à sauvegarder
            Select Case TypeModele

                Case EnumTypeModele.Avenant

                    '######################
                    '## Dossier cible    ##
                    '######################
                    DocPath = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_DossAve2").Value.ToString & "\"
                    DossMod = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_DossAve2").Value.ToString & "\"
                    ' Example: PrefixDoc "Av_Demande", CardCode "C001" and ContractID 12 give
                    ' "Av_Demande_C001_Cnt12_" followed by the twelve-digit timestamp.
                    FileName = PrefixDoc & "_" & CardCode
                    If ContractID <> 0 Then FileName = FileName & "_Cnt" & ContractID.ToString
                    FileName = FileName & "_" & Format(Now, "yyyyMMddHHmm")
                    FileName = Objets.CleanNomChamp(FileName)
                    ' DocPath is the U_DossAve2 folder, a separator, and the cleaned name with
                    ' .doc.
                    DocPath = DocPath & "\" & FileName & ".doc"

                Case Else
                    SBOTools.StatusBarSetText("LocaOne : Fusion Word impossible : TypeModele non reconnu", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    Exit Sub
            End Select


            ' copier le modèle dans un nouveau fichier
            System.IO.File.Copy(pCheminFichierWordModele, DocPath)

            'lancer MS Word
            SBOTools.StatusBarSetText("Chargement de MS Word...", 5, -1)
            wrdApplication = New Word.ApplicationClass

            wrdApplication.Visible = True

            'ouvrir le document
            SBOTools.StatusBarSetText("Chargement du modèle de document...", 5, -1)
            ' Opened writable so the Save before attaching writes the merged copy.
            wrdDoc = wrdApplication.Documents.Open(DocPath.ToString, , False)


            'fusionner le document
            SBOTools.StatusBarSetText("Fusion du document...", 5, -1)
            'Chargement des données


            ADOda.SelectCommand = New OleDb.OleDbCommand("select * from oadm", ADOcnSBO)
            ADOda.Fill(aDSdata, "OADM")

            Dim mySQLcmdCNC As String = "SELECT [CurrPeriod]," & _
                     "UPPER([Street]) AS [Street]," & _
                     "[StreetF],UPPER([Block]) AS [Block]," & _
                     "[BlockF]," & _
                     "UPPER([City]) as [City]," & _
                     "[CityF]," & _
                     "[ZipCode]," & _
                     "[ZipCodeF]," & _
                     "[County]," & _
                     "[CountyF]," & _
                     "[State]," & _
                     "[Country], [IntrntAdrs],[Code],[AssType],[CompnyType],[NatureBiz],[TaxIdNum4],[TaxIdNum5],[TaxIdNum6],[LogInstanc],[AddrType],[AddrTypeF], [StreetNo],[StreetNoF],[Building],[BuildingF],[EccNo],[CERegNo],[CERange],[CEDivision],[CeComRate],[MenuCode],[Jurisd], [STDCode],[STDCodeF],[CompNature],[EconActT],[CredCOrig],[IPIPeriod],[CoopAssocT],[DspIBPDoc],[DspIITMDoc]" & _
                     "FROM [ADM1] "

            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
            ADOda.Fill(aDSdata, "ADM1")

            ADOda.SelectCommand = New OleDb.OleDbCommand("select LEFT(AddID,9) as V_RCS, * from ocrd where cardcode='" & Objets.StrClean(CardCode) & "'", ADOcnSBO)
            ADOda.Fill(aDSdata, "OCRD")

            'Fusion de(s) adresse(s) du client
            ADOda.SelectCommand = New OleDb.OleDbCommand("select * from crd1 where cardcode='" & Objets.StrClean(CardCode) & "' and adrestype='B' and street in (select address from ocrd where cardcode='" & Objets.StrClean(CardCode) & "')", ADOcnSBO)
            ADOda.Fill(aDSdata, "CRD1")

            ADOda.SelectCommand = New OleDb.OleDbCommand("select * from OITM where ItemCode='" & Objets.StrClean(itemCode) & "'", ADOcnSBO)
            ' OITM: the item named by itemCode.
            ADOda.Fill(aDSdata, "OITM")

            ' Site rows matching both the chantier name and the customer.
            ADOda.SelectCommand = New OleDb.OleDbCommand("select * from [@IXVINOR_CHANTIERS] where U_Nom='" & Objets.StrClean(chantier) & "' and U_CodeCli='" & Objets.StrClean(CardCode) & "'", ADOcnSBO)
            ADOda.Fill(aDSdata, "CHANTIER")


            ' Without a contract, only partner, item and site data reach the template, and the
            ' attachment step reports that no contract applies.
            If ContractID <> 0 Then

                'Chargement des données de contrats
                mySQLcmdCNC = "select *, convert(varchar,U_N_VISITE_1,103) as SmallU_N_VISITE_1, convert(varchar,U_N_VISITE_2,103) as SmallU_N_VISITE_2, convert(varchar,U_N_VISITE_3,103) as SmallU_N_VISITE_3, convert(varchar,U_N_VISITE_4,103) as SmallU_N_VISITE_4, " & _
                "convert(varchar,U_N1_VISITE_1,103) as SmallU_N1_VISITE_1, convert(varchar,U_N1_VISITE_2,103) as SmallU_N1_VISITE_2, convert(varchar,U_N1_VISITE_3,103) as SmallU_N1_VISITE_3, convert(varchar,U_N1_VISITE_4,103) as SmallU_N1_VISITE_4, " & _
                "convert(varchar,U_N2_VISITE_1,103) as SmallU_N2_VISITE_1, convert(varchar,U_N2_VISITE_2,103) as SmallU_N2_VISITE_2, convert(varchar,U_N2_VISITE_3,103) as SmallU_N2_VISITE_3, convert(varchar,U_N2_VISITE_4,103) as SmallU_N2_VISITE_4, " & _
                "convert(varchar,startdate,103) as SmallStartDate, convert(varchar,enddate,103) as SmallEndDate, convert(varchar,U_IXVINOR_FININIT,103) as SmallU_IXVINOR_FININIT, convert(varchar,U_IXVINOR_FINCTR,103) as SmallU_IXVINOR_FINCTR," & _
                "DATEDIFF(m,startdate,DATEADD(d,1,enddate)) AS NBMOIS, " & _
                "CASE when U_FrequUnite='M' and U_FrequQTE=1 then 'Mensuelle' when U_FrequUnite='M' and U_FrequQTE=2 then 'Bimestrielle' when U_FrequUnite='M' and U_FrequQTE=3 then 'Trimestrielle' when U_FrequUnite='M' and U_FrequQTE>3 then cast(U_FrequQTE as varchar(3))+' mois' when U_FrequUnite='A' then 'Annuelle' when U_FrequUnite='S' then 'Hebdomadaire' when U_FrequUnite='J' then 'Journalière'END as Periodicite" & _
                                         " from octr LEFT JOIN [@IXVINOR_ContratService] ON [@IXVINOR_ContratService].Code=octr.ContractID" & _
                                         " where octr.contractid=" & ContractID.ToString
                ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                If Not aDSdata.Tables.Contains("OCTR") Then ADOda.Fill(aDSdata, "OCTR")


                'Chargement des données de EVT CS
                ADOda.SelectCommand = New OleDb.OleDbCommand("select top 1 *, convert(varchar,U_Date1,103) as SmallDate1, convert(varchar,U_Date2,103) as SmallDate2" & _
                                                             " from [@IXVINOR_LOCAONE_EVTCS]" & _
                                                             " where U_ContractID=" & ContractID.ToString & " order by cast(code as int) desc", ADOcnSBO)
                If Not aDSdata.Tables.Contains("EVTCS") Then ADOda.Fill(aDSdata, "EVTCS")

                'Fusion du dernier(s) événement(s) fe
                ADOda.SelectCommand = New OleDb.OleDbCommand("select top 1 *, convert(varchar,U_Date1,103) as SmallDate1, convert(varchar,U_Date2,103) as SmallDate2" & _
                                                             " from [@IXVINOR_LOCAONE_EVTFE]" & _
                                                             " where U_InsID IN (select InsID from ctr1 where contractid=" & ContractID.ToString & ") order by cast(code as int) desc", ADOcnSBO)
                ' The latest event across the contract's equipment.
                If Not aDSdata.Tables.Contains("EVTFE") Then ADOda.Fill(aDSdata, "EVTFE")

            End If

            'Fusion proprement dite
            BelmeZo.BelmeZo.FusionWord(wrdDoc, aDSdata)

            aDSdata.Clear()


            ' Only Avenant reaches this point, since the Select above exits for any other type.
            If TypeModele = EnumTypeModele.Avenant Then

                ' Stops before Save when the output folder is the attachment folder, leaving the
                ' document open in Word.
                If SBOcomp.AttachMentPath = DossMod Then
                    SBOTools.SetStatusBarMessage("LocaOne : Erreur de paramétrage, le dossier des avenant ne peut etre identique à celui des pièces jointes SBO", 20, True)
                    Exit Sub
                End If
                'Ajout de la pièce jointe
                wrdDoc.Save()
                wrdDoc.Close()

                oBP = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
                rsetBp = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                'Afectation de l'avenant au contrat
                oContract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                If TypeModele = EnumTypeModele.Avenant Or TypeModele = EnumTypeModele.AutorisationDePrelevement Then

                    ' Here ContractID comes only from the caller.
                    If ContractID <> 0 Then
                        rs = oContract.GetByKey(ContractID)
                        If rs Then
                            oAttachMent = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
                            If oContract.AttachmentEntry = 0 Then
                                oAttachMent_Line = oAttachMent.Lines
                                oAttachMent_Line.FileName = FileName
                                oAttachMent_Line.FileExtension = FileExt
                                oAttachMent_Line.SourcePath = DossMod

                                rs = oAttachMent.Add()
                                If rs = 0 Then
                                    oContract.AttachmentEntry = SBOcomp.GetNewObjectKey

                                    rs = oContract.Update

                                    If rs = 0 Then
                                        ' Ajout de la Pieces Jointes sur SBO Annulation On supprime la Piece Jointes
                                        clsAnnulation.AddPieceJointes(Operation, ContractID.ToString, clsAnnulation.enTypeElement.ContratDeService, FileName)

                                        ' Reopens the attached copy from the attachment folder.
                                        wrdDoc = wrdApplication.Documents.Open(SBOcomp.AttachMentPath & "\" & FileName & ".doc")
                                    Else
                                        GenereMsgBox("le contrat n°" & oContract.ContractID.ToString, DossMod & "\" & FileName & "." & FileExt)
                                    End If
                                Else

                                    GenereMsgBox("le contrat n°" & oContract.ContractID.ToString, DossMod & "\" & FileName & "." & FileExt)

                                End If
                            Else
                                rs = oAttachMent.GetByKey(oContract.AttachmentEntry)
                                If rs Then
                                    oAttachMent_Line = oAttachMent.Lines
                                    For iNdx As Integer = 1 To oAttachMent_Line.Count
                                        ' The same writability test as in DoFusion sets each
                                        ' existing line's Override.
                                        oAttachMent_Line.SetCurrentLine(iNdx - 1)
                                        Try
                                            fichier = New StreamWriter(SBOcomp.AttachMentPath & oAttachMent_Line.FileName & "." & oAttachMent_Line.FileExtension, True)
                                            fichier.Close()
                                            oAttachMent_Line.Override = SAPbobsCOM.BoYesNoEnum.tYES
                                        Catch ex As Exception
                                            oAttachMent_Line.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                        End Try
                                    Next
                                    oAttachMent_Line.Add()
                                    oAttachMent_Line.FileName = FileName
                                    oAttachMent_Line.FileExtension = FileExt
                                    oAttachMent_Line.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                    oAttachMent_Line.SourcePath = DossMod
                                    rs = oAttachMent.Update()
                                    If rs = 0 Then
                                        ' Ajout de la Pieces Jointes sur SBO Annulation On supprime la Piece Jointes
                                        clsAnnulation.AddPieceJointes(Operation, ContractID.ToString, clsAnnulation.enTypeElement.ContratDeService, FileName)

                                        ' Reopened read-only after an added line.
                                        wrdDoc = wrdApplication.Documents.Open(SBOcomp.AttachMentPath & "\" & FileName & ".doc", , True)
                                    Else

                                        GenereMsgBox("le contrat n°" & oContract.ContractID.ToString, DossMod & "\" & FileName & "." & FileExt)
                                        ' After the manual-attach message, the status bar also
                                        ' shows the DI error text.
                                        SBOTools.SetStatusBarMessage("LocaOne : DoFusion : erreur a l' ajout d'une nouvelle pièce jointe (" & SBOcomp.GetLastErrorDescription & ")", 5, True)

                                    End If
                                End If
                            End If


                        Else
                            SBOTools.SetStatusBarMessage("LocaOne : DoFusion : Impossible d'affecter l'avenant en piece jointe (id du contrat non valide)", 5, True)

                        End If

                    Else
                        SBOTools.SetStatusBarMessage("LocaOne : DoFusion : Impossible d'affecter l'avenant en piece jointe (Pas de contrat concerné)", 5, True)

                    End If

                End If

            End If

        Catch ex As Exception
            ' Rows are dropped; the copied file and Word stay as left.
            aDSdata.Clear()
            SBOTools.StatusBarSetText("LocaOne : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)

        End Try

    End Sub

    ''' <summary>
    ''' Merge for an exchange between two equipment, insID(0) and insID(1), loaded as OINS1 and
    ''' OINS2; the contract data come from the rental contract of insID(1). insID must hold at least
    ''' two entries, otherwise the first read throws and the handler reports it. After the
    ''' attachment step, the copy is reopened from the attachment folder whatever the outcome, and
    ''' ContractID keeps any contract found here.
    ''' </summary>
    Public Sub DoFusionEch(ByVal pCheminFichierWord As String)
        Dim DocPath As String
        Dim rs As Integer
        Dim Nrow As Integer
        Dim oContract As SAPbobsCOM.ServiceContracts
        Dim DossMod As String
        Dim aDSdata As DataSet
        Dim FileExt As String
        Dim FileName As String
        Dim oAttachMent As SAPbobsCOM.Attachments2
        Dim oAttachMent_Line As SAPbobsCOM.Attachments2_Lines
        Dim rsetBp As SAPbobsCOM.Recordset
        Dim wrdApplication As Word.Application
        Dim wrdDoc As Word.Document
        Dim LibDoc As New BelmeZo.BelmeZo


        Nrow = 0
        aDSdata = New DataSet


        FileExt = "doc"

        Try

            DocPath = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_DossAve2").Value.ToString & "\"

            DossMod = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_DossAve2").Value.ToString & "\"
            FileName = PrefixDoc & "_" & CardCode
            ' Example: "Av_Ech", CardCode "C001" and insID {5, 7} give "Av_Ech_C001_FE5-7_"
            ' followed by the timestamp.
            FileName = FileName & "_FE" & insID(0).ToString & "-" & insID(1).ToString
            FileName = FileName & "_" & Format(Now, "yyyyMMddHHmm")
            FileName = Objets.CleanNomChamp(FileName)

            DocPath = DocPath & "\" & FileName & ".doc"


            ' copier le modèle dans un nouveau fichier
            System.IO.File.Copy(pCheminFichierWord, DocPath)

            'lancer MS Word
            SBOTools.StatusBarSetText("Chargement de MS Word...", 5, -1)
            ' A new visible Word instance, as in DoFusion.
            wrdApplication = New Word.ApplicationClass

            wrdApplication.Visible = True

            'ouvrir le document
            SBOTools.StatusBarSetText("Chargement du modèle de document...", 5, -1)
            wrdDoc = wrdApplication.Documents.Open(DocPath.ToString, , False)


            'fusionner le document
            SBOTools.StatusBarSetText("Fusion du document...", 5, -1)
            'Chargement des données


            ADOda.SelectCommand = New OleDb.OleDbCommand("select * from oadm", ADOcnSBO)
            ADOda.Fill(aDSdata, "OADM")

            Dim mySQLcmdCNC As String = "SELECT [CurrPeriod]," & _
                     "UPPER([Street]) AS [Street]," & _
                     "[StreetF],UPPER([Block]) AS [Block]," & _
                     "[BlockF]," & _
                     "UPPER([City]) as [City]," & _
                     "[CityF]," & _
                     "[ZipCode]," & _
                     "[ZipCodeF]," & _
                     "[County]," & _
                     "[CountyF]," & _
                     "[State]," & _
                     "[Country], [IntrntAdrs],[Code],[AssType],[CompnyType],[NatureBiz],[TaxIdNum4],[TaxIdNum5],[TaxIdNum6],[LogInstanc],[AddrType],[AddrTypeF], [StreetNo],[StreetNoF],[Building],[BuildingF],[EccNo],[CERegNo],[CERange],[CEDivision],[CeComRate],[MenuCode],[Jurisd], [STDCode],[STDCodeF],[CompNature],[EconActT],[CredCOrig],[IPIPeriod],[CoopAssocT],[DspIBPDoc],[DspIITMDoc]" & _
                     "FROM [ADM1] "

            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
            ADOda.Fill(aDSdata, "ADM1")

            ADOda.SelectCommand = New OleDb.OleDbCommand("select LEFT(AddID,9) as V_RCS, * from ocrd where cardcode='" & Objets.StrClean(CardCode) & "'", ADOcnSBO)
            ADOda.Fill(aDSdata, "OCRD")

            'Fusion de(s) adresse(s) du client
            ADOda.SelectCommand = New OleDb.OleDbCommand("select * from crd1 where cardcode='" & Objets.StrClean(CardCode) & "' and adrestype='B'", ADOcnSBO)
            ADOda.Fill(aDSdata, "CRD1")

            'OINS1
            ADOda.SelectCommand = New OleDb.OleDbCommand("select * from oins oins1 where insID='" & insID(0).ToString & "'", ADOcnSBO)
            ' OINS1 and OINS2 alias OINS in their queries; each table holds the card at one
            ' position.
            ADOda.Fill(aDSdata, "OINS1")
            'OINS2
            ADOda.SelectCommand = New OleDb.OleDbCommand("select * from oins oins2 where insID='" & insID(1).ToString & "'", ADOcnSBO)
            ADOda.Fill(aDSdata, "OINS2")



            'Chargement des données de contrats
            mySQLcmdCNC = "select *,  convert(varchar,U_N_VISITE_1,103) as SmallU_N_VISITE_1, convert(varchar,U_N_VISITE_2,103) as SmallU_N_VISITE_2, convert(varchar,U_N_VISITE_3,103) as SmallU_N_VISITE_3, convert(varchar,U_N_VISITE_4,103) as SmallU_N_VISITE_4, " & _
                "convert(varchar,U_N1_VISITE_1,103) as SmallU_N1_VISITE_1, convert(varchar,U_N1_VISITE_2,103) as SmallU_N1_VISITE_2, convert(varchar,U_N1_VISITE_3,103) as SmallU_N1_VISITE_3, convert(varchar,U_N1_VISITE_4,103) as SmallU_N1_VISITE_4, " & _
                "convert(varchar,U_N2_VISITE_1,103) as SmallU_N2_VISITE_1, convert(varchar,U_N2_VISITE_2,103) as SmallU_N2_VISITE_2, convert(varchar,U_N2_VISITE_3,103) as SmallU_N2_VISITE_3, convert(varchar,U_N2_VISITE_4,103) as SmallU_N2_VISITE_4, " & _
                "convert(varchar,startdate,103) as SmallStartDate, convert(varchar,enddate,103) as SmallEndDate, convert(varchar,U_IXVINOR_FININIT,103) as SmallU_IXVINOR_FININIT, convert(varchar,U_IXVINOR_FINCTR,103) as SmallU_IXVINOR_FINCTR," & _
                "DATEDIFF(m,startdate,DATEADD(d,1,enddate)) AS NBMOIS, " & _
                "CASE when U_FrequUnite='M' and U_FrequQTE=1 then 'Mensuelle' when U_FrequUnite='M' and U_FrequQTE=2 then 'Bimestrielle' when U_FrequUnite='M' and U_FrequQTE=3 then 'Trimestrielle' when U_FrequUnite='M' and U_FrequQTE>3 then cast(U_FrequQTE as varchar(3))+' mois' when U_FrequUnite='A' then 'Annuelle' when U_FrequUnite='S' then 'Hebdomadaire' when U_FrequUnite='J' then 'Journalière'END as Periodicite" & _
                                         " from octr LEFT JOIN [@IXVINOR_ContratService] ON [@IXVINOR_ContratService].Code=octr.ContractID" & _
                                         " where octr.contractid=(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
            ' OCTR is filled even when the subquery finds no contract, in which case it has no
            ' rows; the merge of the two periods checks that row count.
            ADOda.Fill(aDSdata, "OCTR")

            'Chargement des données de EVT CS
            ADOda.SelectCommand = New OleDb.OleDbCommand("select * from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R'", ADOcnSBO)
            ' CTR1: the rental lines of insID(1), replaced below when the template has
            ' <FOREACH:CTR1>.
            ADOda.Fill(aDSdata, "CTR1")

            ' DATE: the date (dd/mm/yyyy) of the event with the highest code among all events of
            ' nature 6, whatever the equipment.
            ADOda.SelectCommand = New OleDb.OleDbCommand("select convert(varchar,U_date1,103) as Ope from [@IXVINOR_LOCAONE_EVTFE] where U_Nature=6 and code=(select max(cast(code as integer)) from [@IXVINOR_LOCAONE_EVTFE] where U_Nature=6)", ADOcnSBO)
            ADOda.Fill(aDSdata, "DATE")
            'fusion de lechéancier mensuel
            mySQLcmdCNC = "select (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) " & _
                "AS NBECH,  CAST((OQUT.DocTotal-OQUT.VatSum) as Numeric(19,2)) AS MNTECH, CAST((OQUT.DocTotal) as Numeric(19,2)) AS MNTECHTTC, CAST((OQUT.DocTotal-OQUT.VatSum) / U_frequQTE as Numeric(19,2)) " & _
                "AS MENS,CAST((OQUT.DocTotal-OQUT.VatSum) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECH, " & _
                "CAST((OQUT.DocTotal) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECHTTC" & _
                                         " from [@IXVINOR_ContratService] t0" & _
                                         " inner join octr on octr.contractid=t0.code" & _
                                         " inner join oqut on oqut.docnum=t0.U_numdevis" & _
                                         " where t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
            ADOda.Fill(aDSdata, "ECH")

            mySQLcmdCNC = "SELECT CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) AS Total, CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2)) AS Mens " & _
                                         "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                         "WHERE (ItemCode LIKE 'FA%') AND (ItemCode<>'FA90000') AND t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
            ADOda.Fill(aDSdata, "LOY")


            mySQLcmdCNC = "SELECT CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) AS Total, CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2)) AS Mens " & _
                                         "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                         "WHERE (ItemCode LIKE 'FA%') AND (ItemCode<>'FA90000') AND t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
            ADOda.Fill(aDSdata, "LOYBRUT")

            mySQLcmdCNC = "SELECT CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) AS Total, CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2)) AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode LIKE 'FE%') AND t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
            ADOda.Fill(aDSdata, "SRV")

            mySQLcmdCNC = "SELECT CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) AS Total, CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2)) AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode LIKE 'FE%') AND t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
            ADOda.Fill(aDSdata, "SRVBRUT")

            'Service loyers
            mySQLcmdCNC = "SELECT CASE WHEN CAST(COALESCE(SUM(LineTotal),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' " & _
                                                             "ELSE REPLACE(CAST(CAST(COALESCE(SUM(LineTotal),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' " & _
                                                             "END AS Total, CASE WHEN CAST(COALESCE(SUM(LineTotal/Quantity),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' " & _
                                                             "ELSE REPLACE(CAST(CAST(COALESCE(SUM(LineTotal/Quantity),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' " & _
                                                             "END AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode = 'FA90000') AND t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
            ADOda.Fill(aDSdata, "RA")

            mySQLcmdCNC = "SELECT CASE WHEN CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' " & _
                                                             "ELSE REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' " & _
                                                             "END AS Total, CASE WHEN CAST(COALESCE(SUM(PriceBefDi),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' " & _
                                                             "ELSE REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' " & _
                                                             "END AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode = 'FA90000') AND t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
            ADOda.Fill(aDSdata, "RABRUT")

            'premier service loyers
            mySQLcmdCNC = "SELECT N'du 1er au 24ème mois' as Periode, cast (CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) as Varchar(15))+N' € H.T.' AS Total, Cast (CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2))  as Varchar(15))+N' € H.T.' AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
            ADOda.Fill(aDSdata, "1ER")
            'premier service loyers
            mySQLcmdCNC = "SELECT N'du 1er au 24ème mois' as Periode, cast (CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) as Varchar(15))+N' € H.T.' AS Total, Cast (CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2))  as Varchar(15))+N' € H.T.' AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
            ADOda.Fill(aDSdata, "1ERBRUT")

            'second service loyers
            mySQLcmdCNC = "SELECT N'du 25ème au '+Cast(MAX(DATEDIFF(m,T2.startdate,DATEADD(d,1,T2.enddate))) as varchar(2))+N'ème mois' as Periode, cast (CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) as Varchar(15))+N' € H.T.' AS Total, Cast (CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2))  as Varchar(15))+N' € H.T.' AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 INNER JOIN OCTR T2 ON t0.code =T2.ContractID LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode <> 'FA90000') AND t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
            ADOda.Fill(aDSdata, "2ND")
            'second service loyers
            mySQLcmdCNC = "SELECT N'du 25ème au '+Cast(MAX(DATEDIFF(m,T2.startdate,DATEADD(d,1,T2.enddate))) as varchar(2))+N'ème mois' as Periode, cast (CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) as Varchar(15))+N' € H.T.' AS Total, Cast (CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2))  as Varchar(15))+N' € H.T.' AS Mens " & _
                                                             "FROM [@IXVINOR_ContratService] T0 INNER JOIN OCTR T2 ON t0.code =T2.ContractID LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry " & _
                                                             "WHERE (ItemCode <> 'FA90000') AND t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
            ADOda.Fill(aDSdata, "2NDBRUT")

            ' OCTR's first row is read only when OCTR holds a row.
            If aDSdata.Tables("1ER").Rows(0).Item("Mens").ToString = aDSdata.Tables("2ND").Rows(0).Item("Mens").ToString And aDSdata.Tables("OCTR").Rows.Count > 0 Then
                aDSdata.Tables("1ER").Rows(0).Item("Periode") = "du 1er au " & aDSdata.Tables("OCTR").Rows(0).Item("NBMOIS").ToString & "ème mois"
                aDSdata.Tables("2ND").Rows(0).Item("Periode") = ""
                aDSdata.Tables("2ND").Rows(0).Item("Mens") = ""
                aDSdata.Tables("2ND").Rows(0).Item("Total") = ""
            End If

            ' The same merge for the gross tables. All four tables always hold one row, since an
            ' aggregate without GROUP BY returns a row even when nothing matches.
            If aDSdata.Tables("1ERBRUT").Rows(0).Item("Mens").ToString = aDSdata.Tables("2NDBRUT").Rows(0).Item("Mens").ToString And aDSdata.Tables("OCTR").Rows.Count > 0 Then
                aDSdata.Tables("1ERBRUT").Rows(0).Item("Periode") = "du 1er au " & aDSdata.Tables("OCTR").Rows(0).Item("NBMOIS").ToString & "ème mois"
                aDSdata.Tables("2NDBRUT").Rows(0).Item("Periode") = ""
                aDSdata.Tables("2NDBRUT").Rows(0).Item("Mens") = ""
                aDSdata.Tables("2NDBRUT").Rows(0).Item("Total") = ""
            End If


            ' Reset here and set only by the FOREACH tags found below; no query in this method
            ' reads it.
            MultiRowsDoc = False

            If Not insID Is Nothing Then
                If insID.Length > 1 Then

                    With wrdDoc


                        ' Variable  : <FOREACH:CTR1>
                        If wrdDoc.Range.Find.Execute("<FOREACH:CTR1>") Then
                            ' Unlike in DoFusion, CTR1 always exists here because it was filled
                            ' above.
                            MultiRowsDoc = True
                            aDSdata.Tables("CTR1").Clear()

                            mySQLcmdCNC = "select * from ctr1 left join octr on octr.ContractID=ctr1.ContractID where SrvcType='R' and ctr1.insID in ("
                            For iNdx As Integer = 0 To insID.Length - 1
                                mySQLcmdCNC = mySQLcmdCNC & insID(iNdx).ToString & ", "
                            Next
                            mySQLcmdCNC = Left(mySQLcmdCNC, mySQLcmdCNC.Length - 2) & ")"
                            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                            ADOda.Fill(aDSdata, "CTR1")

                        End If

                    End With

                End If
            End If

            If Not insID Is Nothing Then
                If insID.Length > 1 Then

                    With wrdDoc


                        ' Variable  : <FOREACH:OINS>
                        If wrdDoc.Range.Find.Execute("<FOREACH:OINS>") Then
                            MultiRowsDoc = True
                            aDSdata.Tables("OINS").Clear()


                            mySQLcmdCNC = "select * from OINS where insID in ("
                            For iNdx As Integer = 0 To insID.Length - 1
                                mySQLcmdCNC = mySQLcmdCNC & insID(iNdx).ToString & ", "
                            Next
                            mySQLcmdCNC = Left(mySQLcmdCNC, mySQLcmdCNC.Length - 2) & ")"
                            ADOda.SelectCommand = New OleDb.OleDbCommand(mySQLcmdCNC, ADOcnSBO)
                            ADOda.Fill(aDSdata, "OINS")

                        End If

                    End With

                End If
            End If


            BelmeZo.BelmeZo.FusionWord(wrdDoc, aDSdata)

            aDSdata.Clear()
            ' As in DoFusion, the output folder must not be the attachment folder; leaving here
            ' skips the save and the attachment.
            If SBOcomp.AttachMentPath = DossMod Then
                SBOTools.SetStatusBarMessage("LocaOne : Erreur de paramétrage, le dossier des avenant ne peut etre identique à celui des pièces jointes SBO", 20, True)
                Exit Sub
            End If
            'Ajout de la pièce jointe

            wrdDoc.Save()
            wrdDoc.Close()

            'Afectation de l'avenant au contrat
            oContract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            rsetBp = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Without a given contract, the contract of insID(1)'s rental lines is used, and it
            ' stays in ContractID.
            If ContractID = 0 And Not insID(1) = 0 Then

                rsetBp.DoQuery("select * from octr left join ctr1 on octr.ContractID=ctr1.ContractID where ctr1.InsID=" & insID(1).ToString & " AND SrvcType='R'")
                If Not rsetBp.EoF Then
                    ContractID = Integer.Parse(rsetBp.Fields.Item("ContractID").Value.ToString)
                End If
            End If

            If Not ContractID = 0 Then
                rs = oContract.GetByKey(ContractID)
                If rs Then
                    oAttachMent = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
                    If oContract.AttachmentEntry = 0 Then
                        oAttachMent_Line = oAttachMent.Lines
                        oAttachMent_Line.FileName = FileName
                        oAttachMent_Line.FileExtension = FileExt
                        oAttachMent_Line.SourcePath = DossMod
                        rs = oAttachMent.Add()
                        If rs = 0 Then
                            oContract.AttachmentEntry = SBOcomp.GetNewObjectKey
                            rs = oContract.Update
                            ' A failed contract update shows the manual-attach message, and
                            ' success records the attachment for clsAnnulation; nothing is
                            ' reopened inside this branch.
                            If rs <> 0 Then
                                GenereMsgBox("le contrat n°" & oContract.ContractID.ToString, DossMod & "\" & FileName & "." & FileExt)
                            Else
                                ' Ajout de la Pieces Jointes sur SBO Annulation On supprime la Piece Jointes
                                clsAnnulation.AddPieceJointes(Operation, ContractID.ToString, clsAnnulation.enTypeElement.ContratDeService, FileName)
                            End If
                        Else
                            GenereMsgBox("le contrat n°" & oContract.ContractID.ToString, DossMod & "\" & FileName & "." & FileExt)
                            SBOTools.SetStatusBarMessage("LocaOne : DoFusion : erreur a la création de la pièce jointe (" & SBOcomp.GetLastErrorDescription & ")", 5, True)

                        End If
                    Else
                        rs = oAttachMent.GetByKey(oContract.AttachmentEntry)
                        If rs Then
                            oAttachMent_Line = oAttachMent.Lines
                            ' Unlike in DoFusion, existing lines are not tested and get no
                            ' Override setting.
                            oAttachMent_Line.Add()
                            oAttachMent_Line.FileName = FileName
                            oAttachMent_Line.FileExtension = FileExt
                            oAttachMent_Line.SourcePath = DossMod
                            rs = oAttachMent.Update()
                            If rs = 0 Then
                                ' Ajout de la Pieces Jointes sur SBO Annulation On supprime la Piece Jointes
                                clsAnnulation.AddPieceJointes(Operation, ContractID.ToString, clsAnnulation.enTypeElement.ContratDeService, FileName)
                            Else
                                GenereMsgBox("le contrat n°" & oContract.ContractID.ToString, DossMod & "\" & FileName & "." & FileExt, oContract.AttachmentEntry)

                            End If
                        End If
                    End If


                Else
                    SBOTools.SetStatusBarMessage("LocaOne : DoFusion : Impossible d'affecter l'avenant en piece jointe (id du contrat non valide)", 5, True)

                End If

            Else
                SBOTools.SetStatusBarMessage("LocaOne : DoFusion : Impossible d'affecter l'avenant en piece jointe (Pas de contrat concerné)", 5, True)

            End If

            ' Runs whatever the attachment outcome, opening the copy in the attachment folder.
            wrdDoc = wrdApplication.Documents.Open(SBOcomp.AttachMentPath & "\" & FileName & ".doc")

        Catch ex As Exception
            aDSdata.Clear()
            SBOTools.StatusBarSetText("LocaOne : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)

        End Try

    End Sub

    ''' <summary>
    ''' Opens an existing document read-only in a new visible Word instance and leaves it open for
    ''' the user.
    ''' </summary>
    Public Sub ShowContrat(ByVal pCheminFichierWord As String)

        ' ouvrir le contrat existant 
        SBOTools.StatusBarSetText("Chargement de MS Word...", 5, -1)
        Dim wrdApplication As Word.Application = New Word.ApplicationClass

        wrdApplication.Visible = True

        'ouvrir le document
        SBOTools.StatusBarSetText("Chargement du document...", 5, -1)
        With wrdApplication.Documents
            ' The third argument opens the document read-only.
            Dim wrdDoc As Word.Document = .Open(pCheminFichierWord.ToString, , True)

        End With
    End Sub


    ''' <summary>
    ''' Clears the parameters before a caller sets new ones. TypeModele, chantier, SousAvenant,
    ''' MultiRowsDoc and the form counter keep their values.
    ''' </summary>
    Public Sub ResetParam()

        CardCode = ""
        itemCode = ""
        PrefixDoc = ""
        TitreEcrans = ""
        ' 0 is the "no contract" value tested throughout the module.
        ContractID = 0
        ' Nothing makes bOK_Click run a single DoFusion call with IdFe 0.
        insID = Nothing
        ListeOfFrmDevisToUpdate = Nothing
        CorrespondanceInsIDContractID = Nothing
        EditionAutorisationPrelevement = False
        ForceLectureInfosCS = False
        Operation = Nothing

    End Sub

End Module
