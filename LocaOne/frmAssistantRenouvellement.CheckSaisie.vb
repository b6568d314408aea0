' Terminates an old rental service contract during a DEAL renewal, checks the mandatory fields of
' the renewal wizards, filters the contract choose-from-list and fills the customer tab. Closing a
' contract follows a fixed order. It registers the contract, its equipment cards and every
' contract sharing those cards in pSvg, and snapshots the contract. Only then does it set the
' termination dates and update the contract. After that it closes the linked quote, stamps each
' equipment card with the new contract and writes one event row per card plus one for the
' contract, reporting each row to pSvg.
#Region "Imports"
Imports LorriNo
Imports ObsaTix
#End Region
Partial Module frmAssistantRenouvellement

    ''' <summary>Rompt l'ancien contrat de service et trace les événements des fiches équipement et du contrat</summary>
    ''' <param name="pformUID">L'id du formulaire</param>
    ''' <param name="pNewContractId">Le numéro du nouveau contrat</param>
    ''' <param name="pSvg">L'objet de sauvegarde des éléments</param>
    ''' <returns>True si la rupture a réussi</returns>
    ''' <remarks></remarks>
    Public Function frmAssistantRenouvellement_CloseOldContrat_ISS_DEAL(ByVal pformUID As String, ByVal pNewContractId As String, ByVal pSvg As Object) As Boolean

        Dim clientInterne As String
        ' Holds the insID of each equipment card on the old contract; filled by the first CTR1
        ' query and walked again after the contract update.
        Dim listeFE As Collection
        Dim numContrat As String
        Dim oContrat As SAPbobsCOM.ServiceContracts
        Dim errCode As Integer
        ' Used as the For Each variable over listeFE, so each collection item is converted to
        ' Integer.
        Dim insId As Integer
        Dim sql As String = ""
        Dim retour As Integer
        Dim oForm As SAPbouiCOM.Form
        Dim errMsg As String = ""
        listeFE = New Collection
        Dim oRs As SAPbobsCOM.Recordset
        Dim oRs2 As SAPbobsCOM.Recordset
        Dim typeEng As String
        Dim i As Integer

        Try
            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRs2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oContrat = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            oForm = SBOForms.Item(pformUID)

            ' Loads the row with key 1 of the parameter table; the next line reads its
            ' internal-client field, and an empty value stops the closing before anything is
            ' registered or changed.
            SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").GetByKey(1)
            clientInterne = Trim(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString)
            If clientInterne.Equals("") Then
                SBOTools.SetStatusBarMessage("LocaOne : CloseOldContrat_ISS_DEAL : Rupture du contrat impossible : Vous n'avez pas défini de client interne ! (paramétrage)", 20, True)
                Return False
            End If
            SBOTools.AddLog("CloseOldContrat_ISS_DEAL : ClientInt=" & clientInterne, 4)

            ' CInt on this value throws if it is not numeric; the exception lands in the Catch
            ' below and the function returns False.
            numContrat = SBOTools.GetValDataSource(pformUID, "NumContrat", True).ToString
            pSvg.AddElements(numContrat, clsAnnulation.enTypeElement.ContratDeService)

            ' Each equipment card line of the old contract goes both into pSvg and into listeFE.
            oRs.DoQuery("SELECT insID FROM CTR1 WHERE ContractID=" & CInt(numContrat))
            While Not oRs.EoF
                pSvg.AddElements(oRs.Fields.Item("insID").Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                listeFE.Add(oRs.Fields.Item("insID").Value)
                oRs.MoveNext()
            End While

            ' Registers every contract that shares at least one equipment card with the old one;
            ' the old contract matches too, so it can be registered twice.
            oRs.DoQuery("SELECT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" & CInt(numContrat) & ")")
            While Not oRs.EoF
                pSvg.AddElements(oRs.Fields.Item("ContractID").Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                oRs.MoveNext()
            End While

            ' A failed lookup returns False after pSvg has already received the elements above.
            If Not oContrat.GetByKey(CInt(numContrat)) Then
                SBOTools.SetStatusBarMessage("LocaOne : CloseOldContrat_ISS_DEAL : Impossible d'accéder au contrat de service numéro " & numContrat.ToString, 20, True)
                Return False
            End If

            ' Must run before the status and dates change below, so the saved information reflects
            ' the contract as it was.
            pSvg.SaveInfoCS(oContrat)

            oContrat.Status = SAPbobsCOM.BoSvcContractStatus.scs_Terminated
            ' The termination date is the day before the wizard's start date; a start on the first
            ' of a month ends the old contract on the last day of the previous month.
            oContrat.TerminationDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pformUID, "tDateDeb")).AddDays(-1)
            oContrat.EndDate = oContrat.TerminationDate
            oContrat.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = oContrat.TerminationDate
            oContrat.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value = "-"

            ' Each contract line gets the header end date so lines and header agree when Update
            ' runs.
            For i = 0 To oContrat.Lines.Count - 1
                oContrat.Lines.SetCurrentLine(i)
                oContrat.Lines.EndDate = oContrat.EndDate
            Next

            ' Update returns a nonzero value on failure; GetLastError then supplies the code and
            ' message shown in the status bar.
            retour = oContrat.Update
            If retour <> 0 Then
                SBOcomp.GetLastError(errCode, errMsg)
                SBOTools.SetStatusBarMessage("LocaOne : Impossible de rompre le contrat de service de location ! Err#" & errCode.ToString & ":" & errMsg, 5, True)
                Return False
            End If
            SBOTools.AddLog("CloseOldContrat_ISS_DEAL : Mise à jour terminé du contrat effectuée", 5)

            ' The quote number is read from the contract user table row whose Code is the contract
            ' number; no row means no quote is closed.
            oRs.DoQuery("Select U_NumDevis from [@IXVINOR_CONTRATSERVICE] where Code='" & Objets.StrClean(numContrat) & "'")
            If Not oRs.EoF Then
                frmDevis.CloseDevis(oRs.Fields.Item(0).Value.ToString)
            End If

            typeEng = "Renouvellement DEAL " & oForm.DataSources.UserDataSources.Item("TypeEng").ValueEx

            For Each insId In listeFE
                ' Clears the two DEAL-related fields on the equipment card and records the new
                ' contract number as its replacement.
                oRs2.DoQuery("Update OINS set  U_IXVINOR_MotifPrl = '', U_IXVINOR_DEAL='' , U_IXVINOR_RemplPar='" & Objets.StrClean(pNewContractId.ToString) & "' where insid = " & insId.ToString)

                SBOTools.AddLog("CloseOldContrat_ISS_DEAL : Création d'un enregistrement dans IXVINOR_LOCAONE_EVTFE pour la FE " & insId.ToString, 4)
                ' Code and name are computed inside the same statement as the largest numeric code
                ' plus one, or '0' on an empty table; with codes 1 to 41 the new row gets 42. Any
                ' non-integer code makes the cast fail.
                sql = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & insId.ToString & ", "
                sql = sql & "'" & Objets.StrClean(oContrat.CustomerCode) & "', "
                sql = sql & "'" & Format(Now, "yyyyMMdd") & "',"
                sql = sql & "'" & Format(Now, "HHmm") & "',"
                sql &= "5,"
                ' U_Date1 repeats the termination date computed for the contract: the start date
                ' minus one day.
                sql = sql & "'" & Format(SBOTools.DStr2Date(SBOTools.GetValEditText(pformUID, "tDateDeb")).AddDays(-1), "yyyyMMdd") & "',"
                ' Libelle1 holds the old contract number, Libelle2 the renewal text, Libelle3 the
                ' commitment label and Libelle4 stays empty.
                sql = sql & "'" & Objets.StrClean(numContrat.ToString) & "',"
                sql = sql & "'" & Objets.StrClean("Matériel renouvelé sur contrat " & pNewContractId.ToString) & "',"
                sql = sql & "'" & Objets.StrClean(typeEng) & "',"
                sql &= "'',"
                sql = sql & "'" & Objets.StrClean(SBOcomp.UserName) & "',"
                sql = sql & "'" & Objets.StrClean(My.Computer.Name) & "',"
                ' The trailing U_ContractID column receives the old contract number as an integer.
                sql &= CInt(numContrat).ToString
                sql &= " FROM [@IXVINOR_LOCAONE_EVTFE]"
                SBOTools.AddLog("CloseOldContrat_ISS_DEAL : " & sql, 6)
                oRs2.DoQuery(sql)
                ' Called once per inserted row, so pSvg learns of each equipment event just
                ' written.
                pSvg.AddLastEvtFE()
            Next

            SBOTools.AddLog("CloseOldContrat_ISS_DEAL : Création d'un enregistrement dans IXVINOR_LOCAONE_EVTCS pour le CS " & numContrat.ToString, 4)
            ' Uses the same max-plus-one code scheme as the equipment events; here the renewal
            ' text goes in Libelle1 and the commitment label in Libelle3.
            sql = "INSERT INTO [@IXVINOR_LOCAONE_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & CInt(numContrat) & ", "
            sql = sql & "'" & Objets.StrClean(oContrat.CustomerCode) & "', "
            sql = sql & "'" & Format(Now, "yyyyMMdd") & "',"
            sql = sql & "'" & Format(Now, "HHmm") & "',"
            sql &= "5,"
            sql = sql & "'" & Format(SBOTools.DStr2Date(SBOTools.GetValEditText(pformUID, "tDateDeb")).AddDays(-1), "yyyyMMdd") & "',"
            sql = sql & "'" & Objets.StrClean("Matériel renouvelé sur contrat " & pNewContractId.ToString) & "',"
            sql &= "'',"
            sql = sql & "'" & Objets.StrClean(typeEng) & "',"
            sql &= "'',"
            sql = sql & "'" & Objets.StrClean(SBOcomp.UserName) & "',"
            sql = sql & "'" & Objets.StrClean(My.Computer.Name) & "'"
            sql &= " FROM [@IXVINOR_LOCAONE_EVTCS]"
            SBOTools.AddLog("CloseOldContrat_ISS_DEAL : " & sql, 6)
            oRs2.DoQuery(sql)
            pSvg.AddLastEvtCS()

        Catch ex As Exception
            ' Changes already made before the exception, such as the contract update or earlier
            ' inserts, are not undone here; the caller only sees False.
            SBOTools.SetStatusBarMessage("LocaOne : CloseOldContrat_ISS_DEAL : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20, True)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>Cette fonction hybride permet de vérifier les champs obligatoire sur les 3 assistants de renouvellement</summary>
    ''' <param name="pformUid">L'id du formulaire</param>
    ''' <returns>Retourne le nom du premier champs obligatoire vide.</returns>
    ''' <remarks></remarks>
    Public Function frmAssistantRenouvellement_CheckSaisie(ByVal pformUid As String) As String

        Dim i As Integer = 0
        Dim j As Integer

        Dim myChamps As SAPbouiCOM.Item
        Dim myChampsDisplayName As String
        Dim myChampsObligatoire() As String

        ' The form type selects the list of mandatory fields; any unknown type falls back to the
        ' general renewal list.
        Select Case SBOForms.Item(pformUid).TypeEx

            Case "IXVINOR_FAssRENP"
                myChampsObligatoire = frmAssistantRenouvellement_Champs_Obligatoires_Ponctuelles
            Case "IXVINOR_FAssREN"
                myChampsObligatoire = frmAssistantRenouvellement_Champs_Obligatoires
            Case "IXVINOR_FAssRENE"
                myChampsObligatoire = frmAssistantRenouvellement_Champs_Obligatoires_Entretien
            Case Else
                myChampsObligatoire = frmAssistantRenouvellement_Champs_Obligatoires
        End Select
        For i = 0 To myChampsObligatoire.Length - 1
            ' Each entry has the form "itemUID:label"; the part before the colon names the form
            ' item and the part after it is returned when the check fails, so "tX:Label" checks
            ' item tX and returns "Label". An entry without a colon makes Substring throw.
            myChampsDisplayName = myChampsObligatoire(i).Substring(0, myChampsObligatoire(i).IndexOf(":"))
            myChamps = SBOForms.Item(pformUid).Items.Item(myChampsDisplayName)
            ' The first letter of the item UID selects the control type: "t" for edit texts, "c"
            ' for combo boxes; items with other prefixes are looked up but not checked.
            Select Case myChampsDisplayName.Substring(0, 1).ToLower
                Case "t"
                    If CType(myChamps.Specific, SAPbouiCOM.EditText).Value.Trim = "" Then Return myChampsObligatoire(i).Substring(myChampsObligatoire(i).IndexOf(":") + 1)
                    ' The day is validated only when cTermEchu is "N", and then it must be an
                    ' integer from 1 to 31.
                    If myChampsDisplayName.Equals("tJourGen") AndAlso SBOTools.GetValComboBox(pformUid, "cTermEchu") = "N" Then
                        ' The "(Err)" suffix separates a badly formed value from an empty one for
                        ' the caller.
                        If Not Integer.TryParse(CType(myChamps.Specific, SAPbouiCOM.EditText).Value, j) OrElse j < 1 OrElse j > 31 Then Return myChampsObligatoire(i).Substring(myChampsObligatoire(i).IndexOf(":") + 1) & "(Err)"
                    End If
                    If myChampsDisplayName.Equals("tFrequQte") Then
                        ' Accepts any integer up to 12 except 0; a non-numeric value is rejected.
                        If Not Integer.TryParse(CType(myChamps.Specific, SAPbouiCOM.EditText).Value, j) OrElse j > 12 OrElse j = 0 Then Return myChampsObligatoire(i).Substring(myChampsObligatoire(i).IndexOf(":") + 1) & "(Err)"
                    End If
                Case "c"
                    If CType(myChamps.Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then Return myChampsObligatoire(i).Substring(myChampsObligatoire(i).IndexOf(":") + 1)
                    If myChampsDisplayName.Equals("cSouche") Then
                        ' For cSouche, a selected value of 0 counts as no selection.
                        If CType(myChamps.Specific, SAPbouiCOM.ComboBox).Selected Is Nothing OrElse CDbl(CType(myChamps.Specific, SAPbouiCOM.ComboBox).Selected.Value) = 0 Then Return myChampsObligatoire(i).Substring(myChampsObligatoire(i).IndexOf(":") + 1)
                    End If
            End Select
        Next
        ' An empty string means every mandatory field passed.
        Return String.Empty

    End Function

    ''' <summary>
    ''' Builds the contract filter and applies it to the form's CFL_CTR choose-from-list, replacing
    ''' the conditions it had.
    ''' </summary>
    Public Sub ModifConditionOnCFL(ByRef pForm As SAPbouiCOM.Form, Optional ByVal Partenaire As String = Nothing)

        Try
            Dim oCon As SAPbouiCOM.Condition
            Dim oCons As SAPbouiCOM.Conditions = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)

            ' The conditions built here amount to ((U_TypeLoc = 'L' AND Status op 'A' AND
            ' CntrcType = 'S') AND (U_IXVINOR_CTRREN = '' OR IS NULL)). The bracket counts on the
            ' first, third, fourth and last conditions must stay paired.
            oCon = oCons.Add
            ' Two brackets open here: one closes after CntrcType and the other after the IS NULL
            ' test.
            oCon.BracketOpenNum = 2
            oCon.Alias = "U_TypeLoc"
            oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCon.CondVal = "L"
            oCon.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND

            oCon = oCons.Add
            oCon.Alias = "Status"
            ' The IXVINOR_FAssREND wizard offers only contracts with status A. All other wizards
            ' exclude them.
            If pForm.TypeEx = "IXVINOR_FAssREND" Then
                oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            Else
                oCon.Operation = SAPbouiCOM.BoConditionOperation.co_NOT_EQUAL
            End If

            oCon.CondVal = "A"
            oCon.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND

            oCon = oCons.Add
            oCon.Alias = "CntrcType"
            oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCon.CondVal = "S"
            oCon.BracketCloseNum = 1
            oCon.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND

            oCon = oCons.Add
            oCon.BracketOpenNum = 1
            oCon.Alias = "U_IXVINOR_CTRREN"
            oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            ' Both the empty-string test and the IS NULL test are needed, because an unset field
            ' can hold either.
            oCon.CondVal = ""
            oCon.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR

            oCon = oCons.Add
            oCon.Alias = "U_IXVINOR_CTRREN"
            oCon.Operation = SAPbouiCOM.BoConditionOperation.co_IS_NULL
            ' The last condition has no relationship and closes the outer bracket opened on the
            ' first one.
            oCon.BracketCloseNum = 2


            pForm.ChooseFromLists.Item("CFL_CTR").SetConditions(oCons)

        Catch ex As Exception
            ' Errors, such as a missing CFL_CTR, are only shown in the status bar and are not
            ' rethrown.
            SBOTools.SetStatusBarMessage("LocaOne : ModifConditionOnCFL : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20, True)
        End Try

    End Sub

    ''' <summary>Renseigne les champs d'onglets de configuration de la maintenance pour le client sélectionné</summary>
    ''' <param name="pFormUID">L'ID du formulaire</param>
    ''' <remarks></remarks>
    Public Sub frmAssistantRenouvellement_LoadTab4(ByVal pFormUID As String)

        ' The field is enabled first so its value can be written even if a previous call disabled
        ' it.
        SBOForms.Item(pFormUID).Items.Item("tCardCode").Enabled = True
        SBOForms.Item(pFormUID).Items.Item("tCardCode").Specific.Value = frmAssistantRenouvellement_CardCode

        ' With no stored customer, the name label is cleared and the code stays editable for
        ' manual entry.
        If frmAssistantRenouvellement_CardCode = "" Then
            SBOForms.Item(pFormUID).Items.Item("lCardName").Specific.Value = ""
            SBOForms.Item(pFormUID).Items.Item("tCardCode").Enabled = True
        Else
            ' Clicking and then sending Tab makes the field lose focus, so the form's exit
            ' handling runs for the written code before the field is locked.
            SBOForms.Item(pFormUID).Items.Item("tCardCode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            SBOapp.SendKeys("{TAB}")
            SBOForms.Item(pFormUID).Items.Item("tCardCode").Enabled = False
        End If

    End Sub

End Module
