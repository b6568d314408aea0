' Functions that work on service contracts, equipment cards and sales quotations through the SAP
' Business One DI API, mixing business objects with direct SQL on CTR1, OCTR, OINS, OQUT and user
' tables. ScindeContrat does most of the work: it reduces an existing contract to a single line,
' then builds a second contract from a chosen set of equipment cards and copies the contract's
' header, user fields and extension row onto it. The quotation helpers rewrite a site line from a
' header user field, and link the quotation saved for a contract back to that contract. Every
' function uses the shared SBOcomp company connection.
Imports System.Security.Cryptography

Imports LorriNo
Imports LorriNo.SBOTools
Imports ObsaTix
Imports BelmeZo




Partial Module modLocaOne


    '#####################################################################################################################################
    '                                               !!REMARQUE!!
    ' Certaines procédures ont été copiées depuis les Framework MG2S et TorviVex
    ' ======> Attention à ne pas écarter ces procédures lors de la maj des Framework MG2S et TorviVex
    '#####################################################################################################################################


    Public Function GetCSLocFromFE(pInsID As Integer) As Integer
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Finds the contract, of service type 'R', that lists the equipment card on one of its
        ' CTR1 lines.
        oRs.DoQuery("SELECT CTR1.ContractID FROM CTR1" &
                 " INNER JOIN OCTR ON OCTR.ContractID=CTR1.ContractID" &
                 " WHERE CTR1.InsID=" & pInsID.ToString & " AND OCTR.SrvcType='R'")

        If oRs.EoF Then
            ' -1 means no matching contract, so callers must test for it before using the value as
            ' a key.
            Return -1
        Else
            ' When several contracts match, the first row returned is used.
            Return oRs.Fields.Item(0).Value
        End If
    End Function

    ''' <summary>
    ''' Same lookup as GetCSLocFromFE, but for contracts of service type 'W'; returns -1 when none
    ''' matches.
    ''' </summary>
    Public Function GetCSWarantyFromFE(pInsID As Integer) As Integer
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRs.DoQuery("SELECT CTR1.ContractID FROM CTR1" &
                 " INNER JOIN OCTR ON OCTR.ContractID=CTR1.ContractID" &
                 " WHERE CTR1.InsID=" & pInsID.ToString & " AND OCTR.SrvcType='W'")

        If oRs.EoF Then
            Return -1
        Else
            Return oRs.Fields.Item(0).Value
        End If
    End Function


    ''' <summary>
    ''' Splits a contract in two. The cards in ColFeScindees go to a new contract and those in
    ''' ColFeConservees stay on the original. Returns the new contract's key, or an empty string on
    ''' any failure. Both collections are 1-based VB Collections of equipment card IDs.
    ''' </summary>
    Public Function ScindeContrat(ByVal ContractID As String, ByVal ColFeConservees As Collection, ByVal ColFeScindees As Collection) As String
        Dim ServiceContractor As SAPbobsCOM.ServiceContracts
        Dim i As Integer
        Dim ContratManuel As String = ""
        Try
            '1-Mettre le contrat en type de Groupe Article
            AddLog("ScindeContrat : Début", 3)

            ServiceContractor = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            AddLog("ScindeContrat : contrat : " & ContractID & " : Passage du contrat en type groupe article ", 4)
            ' If the contract is not found, step 1 is skipped, the second GetByKey below fails
            ' too, and the function returns "".
            If ServiceContractor.GetByKey(ContractID) Then

                ' The contract type is set from numeric code 1 and each line is pointed at
                ' SBOTools.oItemGroupsDeLink before saving, so the object's rules accept lines
                ' with no serial number.
                ServiceContractor.ContractType = CType(1, SAPbobsCOM.BoContractTypes)

                For i = 0 To ServiceContractor.Lines.Count - 1
                    ServiceContractor.Lines.SetCurrentLine(i)
                    ServiceContractor.Lines.ItemGroup = SBOTools.oItemGroupsDeLink
                Next
                ServiceContractor.Update()
                ' GetLastErrorCode is 0 only when the Update above succeeded.
                If SBOcomp.GetLastErrorCode = 0 Then
                    ' Direct SQL clears the item and serial fields on every line, then deletes all
                    ' lines numbered above 1. The original contract is left without its equipment
                    ' cards before the split.
                    oRs.DoQuery("Update CTR1 set ManufSN=null, InternalSN=null, ItemCode=Null,ItemName=null,InsId=null WHERE ContractID=" & ContractID.ToString)
                    oRs.DoQuery("DELETE FROM CTR1 WHERE ContractID=" & ContractID.ToString & " and Line>1")

                    AddLog("ScindeContrat : contrat : " & ContractID & " : Passage du contrat en type groupe article : OK", 5)
                Else
                    SBOTools.SetStatusBarMessage("ScindeContrat : contrat : " & ContractID & " : Erreur au passage du contrat en type groupe d'article : " & SBOcomp.GetLastErrorDescription, CType(20, SAPbouiCOM.BoMessageTime), True)
                    Return ""
                End If
            End If
            AddLog("ScindeContrat : contrat : " & ContractID & " : Scindage du contrat", 4)

            '2-Scindage du contrat
            ' pour chaque article dans le conrat Initial créer un contrat classique
            Dim NewServiceContractor As SAPbobsCOM.ServiceContracts

            NewServiceContractor = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            ' The contract is reloaded, so it reflects the SQL edits made above rather than the
            ' object state from step 1.
            If ServiceContractor.GetByKey(ContractID) Then
                ServiceContractor.ContractType = CType(2, SAPbobsCOM.BoContractTypes)
                ' Information d'entete du nouveau Contrat
                NewServiceContractor.CustomerCode = ServiceContractor.CustomerCode
                NewServiceContractor.StartDate = ServiceContractor.StartDate
                ' EndDate starts equal to StartDate. The real end date is set only after the Add,
                ' through a second update (see below).
                NewServiceContractor.EndDate = ServiceContractor.StartDate
                NewServiceContractor.ContractTemplate = ServiceContractor.ContractTemplate
                NewServiceContractor.ServiceType = ServiceContractor.ServiceType
                NewServiceContractor.Status = ServiceContractor.Status
                ' A termination date is copied only when the status carries code 3.
                If NewServiceContractor.Status = CType(3, SAPbobsCOM.BoSvcContractStatus) Then
                    NewServiceContractor.TerminationDate = ServiceContractor.TerminationDate
                End If
                'ajout des informations User Défined
                NewServiceContractor.UserFields.Fields.Item("U_IXVINOR_TermEchu").Value = ServiceContractor.UserFields.Fields.Item("U_IXVINOR_TermEchu").Value
                NewServiceContractor.UserFields.Fields.Item("U_TypeLoc").Value = ServiceContractor.UserFields.Fields.Item("U_TypeLoc").Value
                NewServiceContractor.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = ServiceContractor.UserFields.Fields.Item("U_IXVINOR_FININIT").Value
                NewServiceContractor.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = ServiceContractor.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value
                NewServiceContractor.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value = ServiceContractor.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value
                NewServiceContractor.UserFields.Fields.Item("U_IXVINOR_CTRREN").Value = ServiceContractor.UserFields.Fields.Item("U_IXVINOR_CTRREN").Value
                NewServiceContractor.UserFields.Fields.Item("U_IXVINOR_RIB_ID").Value = ServiceContractor.UserFields.Fields.Item("U_IXVINOR_RIB_ID").Value
                NewServiceContractor.UserFields.Fields.Item("U_IXVINOR_RIB_NAME").Value = ServiceContractor.UserFields.Fields.Item("U_IXVINOR_RIB_NAME").Value
                NewServiceContractor.UserFields.Fields.Item("U_IXVINOR_RIB_BANK").Value = ServiceContractor.UserFields.Fields.Item("U_IXVINOR_RIB_BANK").Value
                NewServiceContractor.UserFields.Fields.Item("U_IXVINOR_RIB_BRCH").Value = ServiceContractor.UserFields.Fields.Item("U_IXVINOR_RIB_BRCH").Value
                NewServiceContractor.UserFields.Fields.Item("U_IXVINOR_RIB_ACCT").Value = ServiceContractor.UserFields.Fields.Item("U_IXVINOR_RIB_ACCT").Value
                NewServiceContractor.UserFields.Fields.Item("U_IXVINOR_RIB_KEY").Value = ServiceContractor.UserFields.Fields.Item("U_IXVINOR_RIB_KEY").Value
                NewServiceContractor.UserFields.Fields.Item("U_IXVINOR_RIB_BIC").Value = ServiceContractor.UserFields.Fields.Item("U_IXVINOR_RIB_BIC").Value
                NewServiceContractor.UserFields.Fields.Item("U_IXVINOR_RIB_IBAN").Value = ServiceContractor.UserFields.Fields.Item("U_IXVINOR_RIB_IBAN").Value
                NewServiceContractor.UserFields.Fields.Item("U_IXVINOR_RUM_NO").Value = ServiceContractor.UserFields.Fields.Item("U_IXVINOR_RUM_NO").Value

                NewServiceContractor.Owner = ServiceContractor.Owner

                'Ajout des Fiches équipement de la colection dans le nouveau contrat
                For i = 1 To ColFeScindees.Count
                    AddLog("ScindeContrat : contrat : " & ContractID & " : Scindage du contrat : Transfert de la FE " & ColFeScindees(i).ToString & " vers le nouveau Contrat", 4)
                    ' The card ID is quoted with single quotes doubled, so a quote inside the
                    ' value does not end the SQL string.
                    oRs.DoQuery("Select ItemCode, InternalSN from OINS where InsId='" & ColFeScindees(i).ToString.Replace("'", "''") & "'")
                    If Not oRs.EoF Then
                        NewServiceContractor.Lines.ItemCode = oRs.Fields.Item(0).Value.ToString
                        NewServiceContractor.Lines.InternalSerialNum = oRs.Fields.Item(1).Value.ToString
                        If NewServiceContractor.Status = CType(3, SAPbobsCOM.BoSvcContractStatus) Then
                            NewServiceContractor.Lines.TerminationDate = ServiceContractor.TerminationDate
                        End If
                        If ColFeScindees.Count > NewServiceContractor.Lines.Count Then
                            NewServiceContractor.Lines.Add()
                        End If
                    End If
                Next

                ' Kept cards are written into the current line of the reloaded original, which
                ' starts from the line left by the SQL delete. Lines are added by the same count
                ' rule as the new contract.
                For i = 1 To ColFeConservees.Count
                    AddLog("ScindeContrat : contrat : " & ContractID & " : Scindage du contrat : FE conservée : " & ColFeConservees(i).ToString, 4)
                    oRs.DoQuery("Select ItemCode, InternalSN from OINS where InsId='" & ColFeConservees(i).ToString.Replace("'", "''") & "'")
                    If Not oRs.EoF Then
                        ServiceContractor.Lines.ItemCode = oRs.Fields.Item(0).Value.ToString
                        ServiceContractor.Lines.InternalSerialNum = oRs.Fields.Item(1).Value.ToString
                        If ColFeConservees.Count > ServiceContractor.Lines.Count Then
                            ServiceContractor.Lines.Add()
                        End If
                    End If
                Next

                '2-Création du nouveau contrat           
                If NewServiceContractor.Add() = 0 Then
                    ' GetNewObjectKey returns the key of the contract just created by Add. That
                    ' key is the function's result, and it is also the Code of the extension row.
                    ContratManuel = SBOcomp.GetNewObjectKey().ToString
                    If NewServiceContractor.GetByKey(ContratManuel) Then
                        ' The new contract and each of its lines now take the original's end date.
                        NewServiceContractor.EndDate = ServiceContractor.EndDate
                        For i = 0 To NewServiceContractor.Lines.Count - 1
                            NewServiceContractor.Lines.SetCurrentLine(i)
                            NewServiceContractor.Lines.EndDate = NewServiceContractor.EndDate
                        Next
                        ' Update returns 0 on success, so a nonzero error code converts to True
                        ' and returns "".
                        If NewServiceContractor.Update() Then
                            Return ""
                        End If

                        AddLog("ScindeContrat : contrat : " & ContractID & " : Création du nouveau contrat effectuée (Contrat : " & ContratManuel & ")", 5)

                        ' Ajouter l'extention du nouveau contrat après scindage
                        Dim UsertableService As SAPbobsCOM.UserTable
                        AddLog("ScindeContrat : Ajout d'une extention du nouveau contrat (" & ContratManuel & ") dans IXVINOR_ContratService", 4)
                        ' Reads the original contract's extension row (Code = original
                        ' ContractID). When it exists, its fields are copied into a new row whose
                        ' Code and Name are the new contract key. When it is absent, this copy is
                        ' skipped.
                        oRs.DoQuery(" select * from [@IXVINOR_ContratService] where code=" & ServiceContractor.ContractID.ToString)
                        If Not oRs.EoF Then
                            UsertableService = SBOcomp.UserTables.Item("IXVINOR_ContratService")
                            UsertableService.Code = ContratManuel
                            UsertableService.Name = ContratManuel
                            UsertableService.UserFields.Fields.Item("U_AlerteTxt").Value = oRs.Fields.Item("U_AlerteTxt").Value
                            UsertableService.UserFields.Fields.Item("U_AlerteDate").Value = oRs.Fields.Item("U_AlerteDate").Value
                            UsertableService.UserFields.Fields.Item("U_FrequQte").Value = oRs.Fields.Item("U_FrequQte").Value
                            UsertableService.UserFields.Fields.Item("U_FrequUnite").Value = oRs.Fields.Item("U_FrequUnite").Value
                            UsertableService.UserFields.Fields.Item("U_JourGen").Value = oRs.Fields.Item("U_JourGen").Value
                            UsertableService.UserFields.Fields.Item("U_TypeDoc").Value = oRs.Fields.Item("U_TypeDoc").Value
                            UsertableService.UserFields.Fields.Item("U_NumDevis").Value = oRs.Fields.Item("U_NumDevis").Value
                            UsertableService.UserFields.Fields.Item("U_Souche").Value = oRs.Fields.Item("U_Souche").Value
                            ' A nonzero result from UserTable.Add means failure, and "" is
                            ' returned. By then the new contract already exists.
                            If UsertableService.Add() Then
                                Return ""
                            End If
                            AddLog("ScindeContrat :  Ajout d'une extention du nouveau contrat (" & ContratManuel & ")  dans IXVINOR_ContratService effectuée", 5)
                        End If

                        'mise a jour du contrat initial
                        If ServiceContractor.Update() Then
                            Return ""
                        Else
                            Return ContratManuel
                        End If
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            Else
                Return ""
            End If

        Catch ex As Exception
            ' Any exception rolls back through SBOTools.EndTransaction with the error message, and
            ' the function returns "".
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, "ScindeContrat : contrat : " & ex.Message, "Opération annulée")
            Return ""
        End Try
    End Function


    '#############################################################################################################################
    'Function GestionAgencesInternes()
    '   Par défaut, dans LocaOne, les agences internes sont utilisées pour gérer les pools de flottes
    '   Si la tables des agences internes est vieds, se n'est pas obligatoire d'utiliser les agences internes
    '#############################################################################################################################
    Public Function GestionAgencesInternes() As Boolean
        Try
            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRs.DoQuery("SELECT COUNT(*) FROM [@IXVINOR_AGENCESINT]")
            ' COUNT(*) always returns one row, so the EoF branch only guards against an empty
            ' result.
            If oRs.EoF Then
                Return False
            Else
                Return (oRs.Fields.Item(0).Value > 0)
            End If
        Catch ex As Exception
            ' On a query error, internal agencies are treated as optional and the error is logged
            ' at level 2.
            AddLog("GestionAgencesInternes : une erreur s'est produite lors du test des agences internes, les agences internes ne sont pas obligatoires. " & ex.Message, 2)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets up the shared template-selection form for a direct-debit authorization, then opens it.
    ''' The form fields must be assigned before frmSelectionModeleContrat_Load runs, because loading
    ''' reads them.
    ''' </summary>
    Public Sub EditAuthPrelevSuiteAvenant()
        ' An insID longer than 1 is cleared, so the form opens without a preset card.
        If frmSelectionModeleContrat.insID IsNot Nothing AndAlso frmSelectionModeleContrat.insID.Length > 1 Then frmSelectionModeleContrat.insID = Nothing
        frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.AutorisationDePrelevement
        frmSelectionModeleContrat.PrefixDoc = "AutorisPrelev"
        frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'autorisation de prélèvement"

        frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
    End Sub
    ''' <summary>
    ''' Rewrites the first quotation line whose item code is "-" and whose description starts with
    ''' "chantier" or "site" (any case). Its text becomes "SITE : " followed by the header field
    ''' U_IXVINOR_Chantier.
    ''' </summary>
    Public Function UpdateQuotationLineChantierByDocEntry(docentry As Integer) As Boolean
        Dim oDoc As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
        If oDoc.GetByKey(docentry) Then
            For i = 0 To oDoc.Lines.Count - 1
                oDoc.Lines.SetCurrentLine(i)
                ' Or evaluates both StartsWith calls, which is harmless here. ToLower makes the
                ' match ignore case, so "Site B" and "CHANTIER" both qualify.
                If oDoc.Lines.ItemCode = "-" AndAlso (oDoc.Lines.ItemDescription.ToLower.StartsWith("chantier") Or oDoc.Lines.ItemDescription.ToLower.StartsWith("site")) Then
                    oDoc.Lines.ItemDescription = "SITE : " & oDoc.UserFields.Fields.Item("U_IXVINOR_Chantier").Value.ToString
                    ' Only the first matching line is changed. The method returns as soon as the
                    ' Update reports 0 (success) or an error code.
                    If oDoc.Update = 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Next
            ' A quotation with no matching line is left unchanged and still counts as success.
            ' Only a missing quotation returns False.
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Links back to the contract the quotation number stored in that contract's extension row.
    ''' </summary>
    Public Sub UpdateDevisModeleContractID(pContractid As Integer)
        Dim oRset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' The extension row is keyed by the contract ID as text. Rows with a NULL or 0 quotation
        ' number are ignored, so nothing is updated for them.
        oRset.DoQuery("SELECT U_NumDevis from [@IXVINOR_CONTRATSERVICE] where Code ='" & pContractid.ToString & "' and COALESCE(U_NumDevis,0) <>0")
        If Not oRset.EoF Then
            ' Matches on DocNum, the quotation number that users see, not on DocEntry.
            oRset.DoQuery("Update OQUT SET U_IXVINOR_ContractID = " & pContractid.ToString & " where DocNum=" & oRset.Fields.Item(0).Value.ToString)
        End If
    End Sub
    ''' <summary>
    ''' Translates a quotation number (DocNum) into its DocEntry, then delegates to
    ''' UpdateQuotationLineChantierByDocEntry. Returns False when no quotation has that number.
    ''' </summary>
    Public Function UpdateQuotationLineChantierByDocNum(ByVal DocNum As String) As Boolean
        Dim oRset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Single quotes in DocNum are doubled before being placed inside the quoted SQL literal.
        oRset.DoQuery("Select DocEntry from OQUT where docNum='" & Replace(DocNum, "'", "''") & "'")
        If Not oRset.EoF Then
            Return UpdateQuotationLineChantierByDocEntry(oRset.Fields.Item(0).Value)
        Else
            Return False
        End If
    End Function


End Module
