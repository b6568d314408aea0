' Pushes the values entered in the commissioning assistant form onto an equipment card and its
' linked service contracts through the SAP Business One DI API. ModifFEetGarantie drives the work:
' it gathers every contract that lists the card and every card those contracts list, registers
' them with the cancellation object, and unlinks the card. It then updates the card through
' frmAssistantMiseEnService_Maj_FE, moves contracts and sibling cards to the customer code held in
' frmAssistantMiseEnService_CardCode, and relinks the card. Maj_FE reads text boxes, a combo box
' and the gDataFE grid. SetCSUserFields maps an option button and user data sources onto contract
' user fields.
Imports LorriNo

Partial Module frmAssistantMiseEnService

    ''' <summary>
    ''' Copies form values onto pFE and returns 1 if a customer, address, agency or market field
    ''' changed, else 0; the caller must still call Update. Each field is compared before
    ''' assignment, so bModif only turns true on a real difference. When pSvg is given, the card is
    ''' registered and passed to SaveInfoFE before any field is touched.
    ''' </summary>
    Public Function frmAssistantMiseEnService_Maj_FE(pFormUID As String, ByRef pFE As SAPbobsCOM.CustomerEquipmentCards, strAgence As String, pSvg As Object, pInsID As Integer) As Integer
        Dim bModif As Boolean = False
        Dim OGRowIdx As Integer, OGColIdx As Integer
        Dim strColID As String
        Dim stCol As SAPbouiCOM.GridColumn
        Dim OGatriver As SAPbouiCOM.Grid

        ' CType of Nothing yields Nothing, so the cast works when pSvg is absent; l is only used
        ' inside the check below.
        Dim l As clsAnnulMiseEnService_generic = CType(pSvg, clsAnnulMiseEnService_generic)
        If Not pSvg Is Nothing Then
            l.AddElements(pInsID, clsAnnulation.enTypeElement.FicheEquipement)
            l.SaveInfoFE(pInsID, pFE)
        End If

        SBOTools.AddLog("frmAssistantMiseEnService_Maj_FE(" & pInsID.ToString & ") : Cardcode '" _
        & pFE.CustomerCode & "' -> '" & frmAssistantMiseEnService_CardCode & "'", 5)

        ' A blank CardCode leaves the customer as it is rather than clearing it.
        If (frmAssistantMiseEnService_CardCode.Trim() <> "") AndAlso (pFE.CustomerCode <> frmAssistantMiseEnService_CardCode) Then
            pFE.CustomerCode = frmAssistantMiseEnService_CardCode
            bModif = True
        End If

        If pFE.InstallLocation <> SBOTools.GetValEditText(pFormUID, "tNom") Then
            pFE.InstallLocation = SBOTools.GetValEditText(pFormUID, "tNom")
            bModif = True
        End If

        If pFE.Street <> SBOTools.GetValEditText(pFormUID, "tAdr1") Then
            pFE.Street = SBOTools.GetValEditText(pFormUID, "tAdr1")
            bModif = True
        End If

        If pFE.Block <> SBOTools.GetValEditText(pFormUID, "tAdr2") Then
            pFE.Block = SBOTools.GetValEditText(pFormUID, "tAdr2")
            bModif = True
        End If

        If pFE.County <> SBOTools.GetValEditText(pFormUID, "tAdr3") Then
            pFE.County = SBOTools.GetValEditText(pFormUID, "tAdr3")
            bModif = True
        End If

        If pFE.City <> SBOTools.GetValEditText(pFormUID, "tVille") Then
            pFE.City = SBOTools.GetValEditText(pFormUID, "tVille")
            bModif = True
        End If

        If pFE.ZipCode <> SBOTools.GetValEditText(pFormUID, "tCP") Then
            pFE.ZipCode = SBOTools.GetValEditText(pFormUID, "tCP")
            bModif = True
        End If

        ' The internal agency field is always emptied; this counts as a change only when it held a
        ' value.
        If pFE.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value <> "" Then
            pFE.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value = ""
            bModif = True
        End If


        ' Nothing means leave the agency as is, whereas an empty string clears it.
        If strAgence IsNot Nothing AndAlso pFE.UserFields.Fields.Item("U_IXVINOR_AGENCE").Value <> strAgence Then
            pFE.UserFields.Fields.Item("U_IXVINOR_AGENCE").Value = strAgence
            bModif = True
        End If

        ' An empty market selection stores a null instead of an empty string.
        If pFE.UserFields.Fields.Item("U_Marche").Value.ToString <> SBOTools.GetValComboBox(pFormUID, "cMarche") Then
            If SBOTools.GetValComboBox(pFormUID, "cMarche") <> "" Then
                pFE.UserFields.Fields.Item("U_Marche").Value = SBOTools.GetValComboBox(pFormUID, "cMarche")
            Else
                pFE.UserFields.Fields.Item("U_Marche").SetNullValue()
            End If
            bModif = True
        End If

        OGatriver = SBOforms.Item(pFormUID).Items.Item("gDataFE").Specific

        ' Finds the first grid row whose Article and No Série match the card, and copies every
        ' column whose UniqueID starts with U_ into the user field of the same name. These copies
        ' leave bModif unchanged, so they alone never make the function return 1.
        For OGRowIdx = 0 To OGatriver.Rows.Count - 1
            If OGatriver.DataTable.GetValue("Article", OGRowIdx) = pFE.ItemCode AndAlso _
                OGatriver.DataTable.GetValue("No Série", OGRowIdx) = pFE.InternalSerialNum Then
                For OGColIdx = 0 To OGatriver.Columns.Count - 1
                    stCol = OGatriver.Columns.Item(OGColIdx)
                    strColID = stCol.UniqueID
                    If strColID.StartsWith("U_") Then
                        pFE.UserFields.Fields.Item(strColID).Value = OGatriver.DataTable.GetValue(strColID, OGRowIdx)
                    End If
                Next OGColIdx
                Exit For
            End If
        Next OGRowIdx
        SBOTools.AddLog("frmAssistantMiseEnService_Maj_FE(" & pInsID.ToString & ") : Modif=" & bModif.ToString, 5)

        If Not bModif Then Return 0

        'ITS0707 21/09/2012 -- Deb
        If pSvg IsNot Nothing Then
            ' Only when pSvg is set, the new install location and a carriage return are prepended
            ' to the history; for example, location A over history B gives A, vbCr, B.
            pFE.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value = _
            (pFE.InstallLocation & vbCr) + pFE.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value
        End If
        'ITS0707 -- FIN
        Return 1
    End Function

    'ITS0789 -- Deb
    Public Sub frmAssistantMiseEnService_SetCSUserFields(pFormUID As String, ByRef pCS As SAPbobsCOM.ServiceContracts)

        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)

        ' cDosNCmpl selected marks the file incomplete, otherwise complete; the two flags are
        ' always set as opposites.
        If CType(oForm.Items.Item("cDosNCmpl").Specific, SAPbouiCOM.OptionBtn).Selected Then
            pCS.UserFields.Fields.Item("U_DOS_COMPLET").Value = "N"
            pCS.UserFields.Fields.Item("U_DOS_INCOMPLET").Value = "Y"
        Else
            pCS.UserFields.Fields.Item("U_DOS_COMPLET").Value = "Y"
            pCS.UserFields.Fields.Item("U_DOS_INCOMPLET").Value = "N"
        End If

        ' The justification comes from the cAttentRef combo only when AttRefCli is Y; otherwise it
        ' reverts to the field's default value.
        If oForm.DataSources.UserDataSources.Item("AttRefCli").ValueEx = "Y" Then
            pCS.UserFields.Fields.Item("U_ATTE_REF_CL").Value = "Y"
            pCS.UserFields.Fields.Item("U_JUSTIF_ATT_REF").Value = SBOTools.GetValComboBox(pFormUID, "cAttentRef")
        Else
            pCS.UserFields.Fields.Item("U_ATTE_REF_CL").Value = "N"
            pCS.UserFields.Fields.Item("U_JUSTIF_ATT_REF").Value = pCS.UserFields.Fields.Item("U_JUSTIF_ATT_REF").DefaultValue
        End If

        ' Same pattern for the other reason, except that the free-text justification is cleared to
        ' an empty string rather than a default.
        If oForm.DataSources.UserDataSources.Item("AutreIcplt").ValueEx = "Y" Then
            pCS.UserFields.Fields.Item("U_DOS_INCOMP_AUT").Value = "Y"
            pCS.UserFields.Fields.Item("U_JUSTIF_ATT_REF_T").Value = SBOTools.GetValEditText(pFormUID, "tAttentAut")
        Else
            pCS.UserFields.Fields.Item("U_DOS_INCOMP_AUT").Value = "N"
            pCS.UserFields.Fields.Item("U_JUSTIF_ATT_REF_T").Value = ""
        End If

    End Sub
    'ITS0789 -- Fin

    ' ITS0947 - 01/06/2012
    Public Function ModifFEetGarantie(pFormUID As String, pinsID As Integer, strAgence As String, pSvg As Object) As Boolean
        ' Returns True only when the card update, every contract and sibling card update, and the
        ' final relink all succeed. Every early return after the unlink calls
        ' ReLinkCustomerEquipmentCard first, so a failure does not leave the card unlinked.
        Dim c_Ctr As New Collection
        Dim c_Ins As New Collection
        Dim oFEWork As SAPbobsCOM.CustomerEquipmentCards
        Dim oCSWork As SAPbobsCOM.ServiceContracts
        Dim strQuery As String
        Dim oRst1 As SAPbobsCOM.Recordset
        Dim oRst2 As SAPbobsCOM.Recordset
        Dim iCSID As Integer
        Dim iFEDestID As Integer

        Dim l As clsAnnulMiseEnService_generic = CType(pSvg, clsAnnulMiseEnService_generic)

        oFEWork = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards), SAPbobsCOM.CustomerEquipmentCards)
        oCSWork = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts), SAPbobsCOM.ServiceContracts)
        oRst1 = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        oRst2 = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

        ' The join filtered on insID keeps only contracts with a CTR1 line for this card; a
        ' contract listing the card on two lines comes back twice.
        strQuery = "SELECT OCTR.ContractID AS NumContrat FROM OCTR LEFT JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID WHERE insID=" & pinsID.ToString

        oRst1.DoQuery(strQuery)


        While Not oRst1.EoF
            c_Ctr.Add(oRst1.Fields.Item(0).Value)
            l.AddElements(oRst1.Fields.Item(0).Value, clsAnnulation.enTypeElement.ContratDeService)

            ' For each contract, all its cards, pinsID included, go into c_Ins and are registered;
            ' a card shared by two contracts appears twice.
            oRst2.DoQuery("SELECT InsID FROM CTR1 WHERE ContractID=" & oRst1.Fields.Item(0).Value.ToString)
            While Not oRst2.EoF
                c_Ins.Add(oRst2.Fields.Item(0).Value)
                l.AddElements(oRst2.Fields.Item(0).Value, clsAnnulation.enTypeElement.FicheEquipement)
                oRst2.MoveNext()
            End While

            oRst1.MoveNext()
        End While

        ' Unlinking comes before any update is attempted; if it fails, nothing has been written
        ' yet.
        If Not SBOTools.UnLinkCustomerEquipmentCard(pinsID) Then Return False

        If Not oFEWork.GetByKey(pinsID) Then
            SBOTools.LastErrorNum = -1
            SBOTools.LastErrorString = "Fiche équipement " & pinsID.ToString & " introuvable."
            SBOTools.LastErrorSource = "ModifFEetGarantie"
            SBOTools.ReLinkCustomerEquipmentCard(pinsID)
            Return False
        End If
        ' First pass: registers and saves the card's state, and extends HistoChantier if a field
        ' changed; the return value is ignored and Update runs regardless.
        frmAssistantMiseEnService_Maj_FE(pFormUID, oFEWork, strAgence, pSvg, pinsID)

        If oFEWork.Update() <> 0 Then
            SBOcomp.GetLastError(SBOTools.LastErrorNum, SBOTools.LastErrorString)
            SBOTools.LastErrorSource = "ModifFEetGarantie"
            SBOTools.ReLinkCustomerEquipmentCard(pinsID)
            Return False
        End If

        ' The card is reloaded and the form values are applied again without pSvg, so nothing is
        ' registered twice and HistoChantier is not extended again. Update then runs only if a
        ' field still differs after the first save.
        If Not oFEWork.GetByKey(pinsID) Then
            SBOTools.LastErrorNum = -1
            SBOTools.LastErrorString = "Fiche équipement " & pinsID.ToString & " introuvable."
            SBOTools.LastErrorSource = "ModifFEetGarantie"
            SBOTools.ReLinkCustomerEquipmentCard(pinsID)
            Return False
        End If
        If frmAssistantMiseEnService_Maj_FE(pFormUID, oFEWork, strAgence, Nothing, pinsID) = 1 Then
            If oFEWork.Update() <> 0 Then
                SBOcomp.GetLastError(SBOTools.LastErrorNum, SBOTools.LastErrorString)
                SBOTools.LastErrorSource = "ModifFEetGarantie"
                SBOTools.ReLinkCustomerEquipmentCard(pinsID)
                Return False
            End If
        End If

        ' A contract that fails to update is reported in the status bar; the loop goes on and
        ' the function then returns False.
        Dim bRetour As Boolean = True
        ' Each contract is passed to SaveInfoCS before its customer code is replaced.
        For Each iCSID In c_Ctr
            oCSWork.GetByKey(iCSID)

            l.SaveInfoCS(oCSWork)

            oCSWork.CustomerCode = frmAssistantMiseEnService_CardCode
            If oCSWork.Update() <> 0 Then
                bRetour = False
                SBOcomp.GetLastError(SBOTools.LastErrorNum, SBOTools.LastErrorString)
                SBOTools.LastErrorSource = "ModifFEetGarantie"
                SBOTools.SetStatusBarMessage("LocaOne : ModifFEetGarantie : Impossible de modifier le contrat " & iCSID.ToString & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            End If
        Next iCSID

        For Each iFEDestID In c_Ins
            ' pinsID was already saved above and is skipped here. A card whose customer already
            ' matches is still passed to SaveInfoFE but is not updated. Example: contract 12 lists
            ' cards 5 (pinsID) and 7, so c_Ins holds 5 and 7, and only card 7 can receive the new
            ' customer code.
            If iFEDestID <> pinsID Then
                If oFEWork.GetByKey(iFEDestID) = True Then
                    l.SaveInfoFE(iFEDestID, oFEWork)

                    If Not (oFEWork.CustomerCode = frmAssistantMiseEnService_CardCode) Then
                        oFEWork.CustomerCode = frmAssistantMiseEnService_CardCode
                        If oFEWork.Update <> 0 Then
                            bRetour = False
                            SBOcomp.GetLastError(SBOTools.LastErrorNum, SBOTools.LastErrorString)
                            SBOTools.LastErrorSource = "ModifFEetGarantie"
                            SBOTools.SetStatusBarMessage("LocaOne : ModifFEetGarantie : Impossible de modifier le partenaire de la fiche équipement " & iFEDestID.ToString & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        End If
                    End If
                End If
            End If
        Next

        ' Relinking runs even after contract or card failures; if it fails, False is returned
        ' whatever bRetour holds.
        If Not SBOTools.ReLinkCustomerEquipmentCard(pinsID) Then Return False

        Return bRetour
    End Function
    'END ITS0947 - 01/06/2012


End Module
