Partial Module frmAssistantMiseEnService

    ''' <summary>
    ''' Loads the pane 1 list of the source chosen in cTypeSelec: delivery notes not yet put in
    ''' service ("L"), equipment cards not in an active contract ("E"; for short-term rental only
    ''' the internal customer's cards) or active warranty contracts ("G"). Column 0 is the key and
    ''' column 1 the number shown in the confirmation; the customer code is column 3 (L), 2 (G) or
    ''' 5 (E). tFiltre keeps the rows whose BL number (L) or serial number (E, G) contains its
    ''' text; cFiltreDem keeps the cards of the requested material type. pReinit (a new source)
    ''' clears the filter and names it in lNomFiltre.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_LoadSelect(ByVal pFormUID As String, ByVal pReinit As Boolean)
        Dim oItems As SAPbouiCOM.Items
        Dim sType As String
        Dim sFiltre As String
        Dim sTypeMat As String

        Try
            oItems = SBOforms.Item(pFormUID).Items
            sType = TypeSelection(pFormUID, pReinit)
            ' Nothing is listed until a source is chosen.
            If sType = "" Then Exit Sub
            sFiltre = SBOTools.GetValEditText(pFormUID, "tFiltre")

            Select Case sType
                Case "L"
                    frmAssistantMiseEnService_ReqSql = ReqBLNonMisEnService(sFiltre)
                Case "G"
                    frmAssistantMiseEnService_ReqSql = FiltreCles("SELECT OCTR.ContractID AS '#', OCTR.ContractID AS 'N° Contrat', OCTR.CstmrCode AS 'Code Client', OCTR.CstmrName AS 'Nom Client', OCTR.Descriptio AS 'Description', OCTR.StartDate AS 'Du', OCTR.EndDate AS 'Au' " &
                        "FROM OCTR WHERE OCTR.SrvcType='W' AND OCTR.Status='A' AND OCTR.CntrcType='S'", "OCTR.ContractID", "SELECT ContractID, InternalSN FROM CTR1", sFiltre)
                Case Else
                    frmAssistantMiseEnService_ReqSql = "SELECT OINS.insID AS '#', OINS.internalSN AS 'N° de série', OINS.itemCode AS 'Code Article', OINS.itemName AS 'Description article', OINS.manufSN AS 'Num. série fabric.', OINS.customer AS 'Code Client', OINS.custmrName AS 'Nom Client' " &
                        "FROM OINS WHERE OINS.Status='A' AND OINS.insID NOT IN (SELECT CTR1.InsID FROM CTR1 INNER JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE OCTR.Status='A' AND OCTR.SrvcType='R' AND OCTR.CntrcType='S')"
                    If SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssMESP" Then
                        frmAssistantMiseEnService_ReqSql &= " AND OINS.customer IN (SELECT U_ClientInt FROM [@IXVINOR_LOCAONE_PARAMS])"
                        ' With cFiltreDem ticked, only the cards whose description contains the
                        ' material type of the chosen request are offered.
                        If CType(oItems.Item("cFiltreDem").Specific, SAPbouiCOM.CheckBox).Checked AndAlso SBOTools.GetValDataSource(pFormUID, "NumDemande", True) <> "" Then
                            sTypeMat = SBOTools.GetSelect("SELECT U_IXVINOR_DMDMAT FROM OCTR WHERE ContractID=" & CInt(SBOTools.GetValDataSource(pFormUID, "NumDemande", True)).ToString).ToString
                            frmAssistantMiseEnService_ReqSql = FiltreCles(frmAssistantMiseEnService_ReqSql, "OINS.insID", "SELECT insID, itemName FROM OINS", sTypeMat)
                        End If
                    End If
                    frmAssistantMiseEnService_ReqSql = FiltreCles(frmAssistantMiseEnService_ReqSql, "OINS.insID", "SELECT insID, internalSN FROM OINS", sFiltre)
            End Select

            CType(oItems.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantMiseEnService_ReqSql & frmAssistantMiseEnService_ReqSql_OrderBy)
            ' The selection is lost, so Next waits for a new choice.
            oItems.Item("bSuivant").Enabled = False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_LoadSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Setup Control of the file pane (Tab 3): one row per chosen card in gDataFE, with the card
    ''' fields (U_...) that the validation copies back to the card, and the reasons for waiting
    ''' for the customer's reference in cAttentRef ("-" for none). Filled once per selection.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_LoadTab3(ByVal pFormUID As String)
        Dim oItems As SAPbouiCOM.Items
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim oRs As SAPbobsCOM.Recordset
        Dim oBob As SAPbobsCOM.SBObob
        Dim sInsIDs As String = "-1"
        Dim iCode As Object

        Try
            If frmAssistantMiseEnService_Tab3PreRempli Then Exit Sub
            frmAssistantMiseEnService_Tab3PreRempli = True
            oItems = SBOforms.Item(pFormUID).Items

            For Each iCode In frmAssistantMiseEnService_colListeFE
                sInsIDs &= "," & CInt(iCode).ToString
            Next
            CType(oItems.Item("gDataFE").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery("SELECT OINS.insID AS 'FE', OINS.itemCode AS 'Article', OINS.itemName AS 'Description', OINS.internalSN AS 'No Série', " &
                "U_CABINE, U_ECOFLEX, U_AUTRES_OPTIONS, U_AUTRES_OPT_TXT, U_TARIF_SPECIAL, U_TARIF_SPEC_TXT FROM OINS WHERE OINS.insID IN (" & sInsIDs & ")")

            oCombo = oItems.Item("cAttentRef").Specific
            SBOTools.ClearComboBox(oCombo)
            oCombo.ValidValues.Add("-", "")
            oBob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
            oRs = oBob.GetFieldValidValues("OCTR", "U_JUSTIF_ATT_REF")
            While Not oRs.EoF
                oCombo.ValidValues.Add(oRs.Fields.Item(0).Value, oRs.Fields.Item(1).Value)
                oRs.MoveNext()
            End While
            oCombo.Select("-", SAPbouiCOM.BoSearchKey.psk_ByValue)
            ' The reasons can be filled only once their box is ticked.
            oItems.Item("cAttentRef").Enabled = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("AttRefCli").ValueEx = "Y"
            oItems.Item("tAttentAut").Enabled = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("AutreIcplt").ValueEx = "Y"
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : frmAssistantMiseEnService_LoadTab3 : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Module
