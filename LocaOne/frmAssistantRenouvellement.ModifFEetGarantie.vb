' Renewal-assistant helpers that work on SAP Business One through the shared DI company SBOcomp
' and the UI forms SBOforms. ModifFEetGarantie first collects the service contracts and equipment
' cards tied to a card and records them in the undo object. It then unlinks the card, updates it
' through frmAssistantRenouvellement_Maj_FE, and moves every collected contract and card to
' frmAssistantRenouvellement_CardCode before relinking. RenseigneAdresse fills the form's address
' fields from the chantiers table, and VerifTab3 checks the replacement grid. Failure details are
' passed back through the shared LastErrorNum, LastErrorString and LastErrorSource.
Imports ObsaTix.clsXMLTOOLS
Imports LorriNo.SBOTools
Partial Module frmAssistantRenouvellement

    ''' <summary>
    ''' Returns True only when the card update, every contract and card update, and the final relink
    ''' all succeed. Any False return from the card check onward has already called
    ''' ReLinkCustomerEquipmentCard. pOldInsId is only passed on to
    ''' frmAssistantRenouvellement_Maj_FE.
    ''' </summary>
    Public Function ModifFEetGarantie(ByVal pFormUID As String, ByVal pinsID As Integer, ByVal strAgence As String, ByVal pSvg As Object, Optional ByVal pOldInsId As Integer = -1) As Boolean
        'Modifie toutes les fiches equipements reliées au contrat et au renouvellement

        Dim CtrColl As New Collection       'Les contrats AVANT renouvellement
        Dim CtrFEColl As New Collection     'Les fiches equipement AVANT renouvellement
        Dim SvB1 As SAPbobsCOM.CustomerEquipmentCards
        Dim Ctr As SAPbobsCOM.ServiceContracts

        '07/07/2015 - FA 2014-0419 -New- Utilisation de la classe générique pour conserver les infos
        Dim Svg As clsAnnulMiseEnService_generic

        ' pSvg is converted at run time, so it must hold a clsAnnulMiseEnService_generic. If it is
        ' Nothing, the first AddElements call fails.
        Svg = pSvg

        SvB1 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        Ctr = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

        Dim Rs As SAPbobsCOM.Recordset
        Rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim rs2 As SAPbobsCOM.Recordset
        rs2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        'Collecte de toutes les fiches equipements lies AVANT renouvellement
        Rs.DoQuery("SELECT OCTR.ContractID AS NumContrat FROM OCTR LEFT JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID WHERE insID=" & pinsID.ToString)
        ' The collection runs before the unlink call, so both lists reflect the links as they
        ' stood before renewal. Only contracts with a CTR1 row for pinsID are returned. Example:
        ' if card 500 sits in contracts 10 and 12, CtrColl gets 10 and 12. CtrFEColl gets every
        ' card of both contracts, 500 included.
        Do While Not Rs.EoF
            CtrColl.Add(Rs.Fields.Item(0).Value)
            Svg.AddElements(Rs.Fields.Item(0).Value, clsAnnulation.enTypeElement.ContratDeService)  '07/07/2015 - FA 2014-0419 -Ajout des FE dans la table suffixée

            ' rs2 is re-queried for each contract, which replaces the previous contract's card
            ' list.
            rs2.DoQuery("SELECT InsID FROM CTR1 WHERE ContractID=" & Rs.Fields.Item(0).Value.ToString)
            Do While Not rs2.EoF
                CtrFEColl.Add(rs2.Fields.Item(0).Value)
                Svg.AddElements(rs2.Fields.Item(0).Value, clsAnnulation.enTypeElement.FicheEquipement)

                rs2.MoveNext()
            Loop

            Rs.MoveNext()
        Loop

        'Deliaison du contrat
        If UnLinkCustomerEquipmentCard(pinsID) = False Then
            ' Nothing has been written yet at this point, so no relink is attempted. Svg still
            ' keeps the elements recorded above.
            Return False
        End If

        'Modifier tous les contrats de service lies
        If SvB1.GetByKey(pinsID) = False Then
            ' From here on, any False return relinks the card with ReLinkCustomerEquipmentCard first.
            ReLinkCustomerEquipmentCard(pinsID)
            ' A missing key gives no DI error, so -1 marks this case for callers.
            LastErrorNum = -1
            LastErrorString = "Fiche équipement " & pinsID.ToString & " introuvable."
            LastErrorSource = "ModifFEetGarantie"
            Return False
        Else

            ' A return of 0 from Maj_FE means the card object was filled successfully. Only then
            ' is it written to the database.
            If frmAssistantRenouvellement_Maj_FE(pFormUID, SvB1, strAgence, pSvg, pinsID, pOldInsId) = 0 Then
                If SvB1.Update() = 0 Then
                    'OK
                Else
                    SBOcomp.GetLastError(LastErrorNum, LastErrorString)
                    LastErrorSource = "ModifFEetGarantie"
                    ReLinkCustomerEquipmentCard(pinsID)
                    Return False
                End If
            Else
                SBOcomp.GetLastError(LastErrorNum, LastErrorString)
                LastErrorSource = "ModifFEetGarantie"
                ReLinkCustomerEquipmentCard(pinsID)
                Return False
            End If
        End If

        Dim i As Integer
        Dim j As Integer
        Dim bRetour As Boolean = True


        ' Collection items are Objects and are converted to Integer keys here. SaveInfoCS receives
        ' the contract as loaded, before CustomerCode is overwritten.
        For Each i In CtrColl   'contrats de service
            Ctr.GetByKey(i)
            Svg.SaveInfoCS(Ctr)

            'FA-618
            Ctr.CustomerCode = frmAssistantRenouvellement_CardCode

            ' A failed contract or card update is shown in the status bar. The loop goes on
            ' and the function then returns False.
            If Ctr.Update <> 0 Then
                bRetour = False
                SBOcomp.GetLastError(LastErrorNum, LastErrorString)
                LastErrorSource = "ModifFEetGarantie"
                SetStatusBarMessage("LocaOne : ModifFEetGarantie : Impossible de modifier le contrat " & i.ToString & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            End If

        Next

        ' SvB1 is reloaded for each key, discarding the pinsID card loaded earlier. That card is
        ' normally in CtrFEColl, so it is reloaded after its Maj_FE update and gets the new
        ' customer code here as well. Keys that cannot be loaded are skipped without any message.
        For Each j In CtrFEColl     'Fiches equipement AVANT renouvellement
            If SvB1.GetByKey(j) Then
                Svg.SaveInfoFE(j, SvB1)

                'FA-618
                SvB1.CustomerCode = frmAssistantRenouvellement_CardCode

                If SvB1.Update <> 0 Then
                    bRetour = False
                    SBOcomp.GetLastError(LastErrorNum, LastErrorString)
                    LastErrorSource = "ModifFEetGarantie"
                    SetStatusBarMessage("LocaOne : ModifFEetGarantie : Impossible de modifier le partenaire de la fiche équipement " & j.ToString & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                End If

            End If
        Next

        'Relier
        If ReLinkCustomerEquipmentCard(pinsID) = False Then
            ' A failed relink returns False even when every update above succeeded.
            Return False
        End If

        ' False here means at least one contract or card update failed. LastErrorNum and
        ' LastErrorString then hold the last failure reported by SBOcomp.
        Return bRetour

    End Function

    ''' <summary>
    ''' Fills the Nom, Adresse1-3, CP and Ville user data sources from the chantiers table. The
    ''' lookup key is chosen by precedence: quote number first, then chantier code, then the Client
    ''' data source together with the tNom text. On a quote lookup with no match, the fields are
    ''' left unchanged and no message appears. The other two branches clear the fields and show a
    ''' warning. Exceptions go to the status bar, and the recordset is released in every case.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_RenseigneAdresse(ByVal NumDevis As String, ByVal pformUID As String, Optional ByVal codeChantier As String = Nothing)
        Dim codeChantier_old As String = ""
        Dim invalidNom As String = ""
        Dim oRs As SAPbobsCOM.Recordset = Nothing
        Try
            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim strsql As String
            If NumDevis IsNot Nothing Then
                ' The chantier is matched on the quote's customer code and its chantier name
                ' field, with DocNum compared as text. Input values pass through StrClean before
                ' being concatenated.
                strsql = "Select T1.* from [@IXVINOR_Chantiers] T1 Inner Join OQUT T2 on T1.U_codecli=T2.CardCode and T1.U_Nom = T2.U_IXVINOR_Chantier where T2.DocNum='" & ObsaTix.Objets.StrClean(NumDevis) & "'"
                oRs.DoQuery(strsql)
                If oRs.EoF = False Then
                    ' When several rows match, only the first row's values are used.
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = oRs.Fields.Item("U_Nom").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = oRs.Fields.Item("U_Adr1").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = oRs.Fields.Item("U_Adr2").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = oRs.Fields.Item("U_Adr3").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = oRs.Fields.Item("U_CP").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = oRs.Fields.Item("U_Ville").Value
                End If
            Else
                If codeChantier IsNot Nothing Then
                    'qd cette méthode est appelé indépendamment du changement d'item. on utilise alors le codeChantier venant du champ de recherche devis ou abonnement.

                    oRs.DoQuery("select * from [@IXVINOR_Chantiers] where [code]='" & ObsaTix.Objets.StrClean(codeChantier) & "'")
                    If oRs.EoF = False Then
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = oRs.Fields.Item("U_Nom").Value
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = oRs.Fields.Item("U_Adr1").Value
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = oRs.Fields.Item("U_Adr2").Value
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = oRs.Fields.Item("U_Adr3").Value
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = oRs.Fields.Item("U_CP").Value
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = oRs.Fields.Item("U_Ville").Value
                    Else 'enregistrement non trouvé
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = ""
                        SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_RenseigneAdresse : Nom de chantier non valide", SAPbouiCOM.BoMessageTime.bmt_Long, False)
                    End If

                Else


                    ' The name comes from the tNom edit text as displayed, not from the Nom data
                    ' source. It is combined with the customer code held in the Client data
                    ' source.
                    strsql = "Select * from [@IXVINOR_Chantiers] where " &
                         "U_codecli='" & ObsaTix.Objets.StrClean(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Client").ValueEx) & "'" &
                         " and U_Nom = '" & ObsaTix.Objets.StrClean(CType(SBOforms.Item(pformUID).Items.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString) & "'"
                    oRs.DoQuery(strsql)
                    If oRs.EoF = False Then
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = oRs.Fields.Item("U_Nom").Value
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = oRs.Fields.Item("U_Adr1").Value
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = oRs.Fields.Item("U_Adr2").Value
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = oRs.Fields.Item("U_Adr3").Value
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = oRs.Fields.Item("U_CP").Value
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = oRs.Fields.Item("U_Ville").Value
                    Else
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = ""
                        SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_RenseigneAdresse : Nom de chantier non valide", SAPbouiCOM.BoMessageTime.bmt_Long, False)
                    End If
                End If
            End If

            ' Refreshes the form so the new data source values are displayed.
            SBOforms.Item(pformUID).Update()
        Catch ex As Exception
            SetStatusBarMessage("LocaOne : frmAssistantRenouvellement_RenseigneAdresse : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        Finally
            ' The COM recordset is released explicitly rather than left to garbage collection.
            If oRs IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the gSelFE grid before the assistant continues. Every row needs an old equipment,
    ''' and no old equipment may be assigned twice. The first failing row shows a message box and
    ''' returns False, while an empty grid returns True. Example: rows A, B, A pass rows 0 and 1,
    ''' then fail on row 2.
    ''' </summary>
    Public Function frmAssistantRenouvellement_VerifTab3(ByVal pFormUID As String) As Boolean
        Dim lMtrxFE As SAPbouiCOM.Grid = CType(SBOforms.Item(pFormUID).Items.Item("gSelFE").Specific, SAPbouiCOM.Grid)
        Dim lancienEquipement As String
        Dim hTable As New Hashtable
        For i As Integer = 0 To lMtrxFE.DataTable.Rows.Count - 1
            ' GetValue returns an Object that is converted to String here. In VB, a Nothing value
            ' also compares equal to "" and is rejected.
            lancienEquipement = lMtrxFE.DataTable.GetValue("Ancien équipement", i)
            If lancienEquipement = "" Then
                SBOapp.MessageBox("Veuillez sélectionner l'ancien équipement pour le numéro de série " & lMtrxFE.DataTable.GetValue("Numéro de Série", i).ToString & " de l'article " & lMtrxFE.DataTable.GetValue("Ref. Article", i).ToString, 1, "Ok")
                Return False
            End If

            'FA 33916 - Un ancien équipement ne doit pas être par deux fois dans le tableau
            If hTable.ContainsKey(lancienEquipement) Then
                SBOapp.MessageBox("Vous ne pouvez pas affecter un ancien équipement identique pour deux equipement de remplacement")
                Return False
            End If
            ' Only the keys matter; the default Hashtable compares strings case-sensitively, so
            ' "A" and "a" count as different equipment.
            hTable.Add(lancienEquipement, lancienEquipement)
            'fin FA 33916


        Next

        Return True

    End Function


End Module
