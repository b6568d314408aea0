' Refreshes the transfer wizard's delivery-address list for the chosen customer, and writes the
' wizard's input onto a customer equipment card. frmAssistantTransfert_LoadAdresseLiv reads the
' customer code and site name from the form and rebuilds the "cAgence" combo box. It passes the
' matching site code, or Nothing, to frmAssistantTransfert_RenseigneAdresse and then restores the
' earlier selection when it can. frmAssistantTransfert_majFE loads the card by InsID and hands it
' to svg before changing anything. It then copies address, customer and agency values from the
' form, updates the card and, on success, inserts an event row holding the old and new addresses.
Imports LorriNo
Imports ObsaTix

Partial Module frmAssistantTransfert

    Public Sub frmAssistantTransfert_LoadAdresseLiv(ByVal pFormUID As String)

        ' The item lookups here sit outside any Try, so a missing "cardCode", "cAgence" or "Nom"
        ' item raises to the caller.
        Dim oForm As SAPbouiCOM.Form = SBOForms.Item(pFormUID)
        Dim oComboBox As SAPbouiCOM.ComboBox
        Dim CardCode, Nom As String

        CardCode = CType(oForm.Items.Item("cardCode").Specific, SAPbouiCOM.EditText).Value.ToString.Trim
        oComboBox = CType(oForm.Items.Item("cAgence").Specific, SAPbouiCOM.ComboBox)
        Nom = CType(oForm.Items.Item("Nom").Specific, SAPbouiCOM.EditText).Value.Trim

        '-------------------------------------------------------------------------------------------
        'Enregistre l'item sélectionnée provisoirement
        '-------------------------------------------------------------------------------------------
        Dim oldAdr As String
        Try
            ' Reading Value throws when nothing is selected; the empty-string fallback later
            ' matches the blank entry added to the list.
            oldAdr = oComboBox.Selected.Value
        Catch ex As Exception
            oldAdr = ""
        End Try

        '-------------------------------------------------------------------------------------------
        'Supprime les items de la combobox
        '-------------------------------------------------------------------------------------------
        For i As Integer = oComboBox.ValidValues.Count To 1 Step -1
            ' Removal runs from the last index down so no removal shifts an index still to be
            ' removed; with three entries it removes 2, then 1, then 0.
            oComboBox.ValidValues.Remove(i - 1, SAPbouiCOM.BoSearchKey.psk_Index)
        Next


        '-------------------------------------------------------------------------------------------
        'Si le code client est vide alors on sort'
        '-------------------------------------------------------------------------------------------
        If CardCode Is Nothing Or CardCode = "" Then
            ' With no customer, the code blanks both data sources, resets the address through
            ' RenseigneAdresse with Nothing and locks the agency and name fields; the list stays
            ' empty, with no blank entry.
            oForm.DataSources.UserDataSources.Item("cardCode").ValueEx = ""
            oForm.DataSources.UserDataSources.Item("cardName").ValueEx = ""

            frmAssistantTransfert_RenseigneAdresse(Nothing, pFormUID, Nothing)
            oForm.Items.Item("cAgence").Enabled = False
            oForm.Items.Item("Nom").Enabled = False
        Else
            'requete SQL 
            Dim oRset, oRset2 As SAPbobsCOM.Recordset

            Try
                oRset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                ' Only ship-to addresses (AdresType 'S') are listed, each address name becoming an
                ' entry value with no description.
                oRset.DoQuery("Select Address from CRD1 where cardcode='" & Objets.StrClean(CardCode) & "' AND AdresType='S'")
                While oRset.EoF = False
                    oComboBox.ValidValues.Add(oRset.Fields.Item("Address").Value.ToString(), Nothing)
                    oRset.MoveNext()
                End While


                ' oRset2 is the same Recordset object, so this query replaces the address results,
                ' which have all been read by now.
                oRset2 = oRset
                oRset2.DoQuery("Select * from [@IXVINOR_Chantiers] where U_CodeCli='" & Objets.StrClean(CardCode) & "' AND U_Nom='" & Objets.StrClean(Nom) & "'")

                ' The site must match both the customer code and the typed name; otherwise
                ' RenseigneAdresse gets Nothing, else the "code" of the first matching row.
                If oRset2.EoF = True Then
                    frmAssistantTransfert_RenseigneAdresse(Nothing, pFormUID, Nothing)
                Else
                    frmAssistantTransfert_RenseigneAdresse(Nothing, pFormUID, oRset2.Fields.Item("code").Value)
                End If
                'On ajoute une valeur vide
                oComboBox.ValidValues.Add("", "")

                oForm.Items.Item("cAgence").Enabled = True
                oForm.Items.Item("Nom").Enabled = True

                '-------------------------------------------------------------------------------------------
                'Sélectionne l'item précedemment sélectionnée
                '-------------------------------------------------------------------------------------------

                Try
                    ' When the old address is absent from the new customer's list, Select throws
                    ' and the blank entry is chosen instead.
                    oComboBox.Select(oldAdr, SAPbouiCOM.BoSearchKey.psk_ByValue)
                Catch ex As Exception
                    oComboBox.Select("", SAPbouiCOM.BoSearchKey.psk_ByValue)
                End Try


            Catch ex As Exception
                ' Errors are shown in the status bar and the method returns normally, possibly
                ' with a partly filled list.
                SBOTools.SetStatusBarMessage("LocaOne : frmAssistantTransfert_loadAdresseLiv : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, True)
            End Try
        End If


    End Sub

    ''' <summary>
    ''' Returns True only when the card update succeeds and the event insert runs without an
    ''' exception; failure details are stored in SBOTools.
    ''' </summary>
    Public Function frmAssistantTransfert_majFE(ByVal pFormUID As String, ByVal InsID As Integer, ByVal pContractID As Integer, ByRef svg As clsAnnulation) As Boolean
        Dim oForm As SAPbouiCOM.Form
        Dim oRsetFE As SAPbobsCOM.Recordset
        Dim CustCode As String = "", Addr As String
        Dim FE As SAPbobsCOM.CustomerEquipmentCards
        Dim RowsAffected As Integer

        Try
            oForm = SBOForms.Item(pFormUID)
            FE = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards), SAPbobsCOM.CustomerEquipmentCards)
            oRsetFE = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

            'Aide
            SBOTools.AddLog("frmAssistantTransfert_majFE(pFormUID=" & pFormUID & ",InsID=" & InsID.ToString & ",pContractID=" & pContractID.ToString & ")", 4)

            FE.GetByKey(InsID)
            ' svg gets the card right after loading, before any of its fields change.
            svg.SaveInfoFE(InsID, FE)

            CustCode = FE.CustomerCode
            ' Addr keeps the address as it stood before the update, one part per line, with the
            ' zip code and city sharing the last line. For example, "Site A", "1 rue X", "75001"
            ' and "Paris" give "Site A", "1 rue X", "75001 Paris".
            Addr = FE.InstallLocation & vbCrLf

            If FE.Street <> "" Then
                Addr = Addr & FE.Street & vbCrLf
            End If

            If FE.Block <> "" Then
                Addr = Addr & FE.Block & vbCrLf
            End If

            If FE.County <> "" Then
                Addr = Addr & FE.County & vbCrLf
            End If

            If FE.ZipCode <> "" Then
                Addr = Addr & FE.ZipCode & " "
            End If

            If FE.City <> "" Then
                Addr = Addr & FE.City
            End If

            If CType(oForm.DataSources.UserDataSources.Item("CardCode"), SAPbouiCOM.UserDataSource).Value.ToString.Trim <> "" Then
                ' The customer changes only when the form's code is non-blank; otherwise the card
                ' keeps its current customer.
                FE.CustomerCode = CType(oForm.DataSources.UserDataSources.Item("CardCode"), SAPbouiCOM.UserDataSource).Value
            End If

            ' The address is replaced only if at least one of the six fields has text. All six are
            ' then copied, so blank ones clear the card's values. The old location is first
            ' prepended to the history field.
            If (SBOTools.GetValEditText(pFormUID, "Nom") & SBOTools.GetValEditText(pFormUID, "Adresse1") & SBOTools.GetValEditText(pFormUID, "Adresse2") & SBOTools.GetValEditText(pFormUID, "Adresse3") & SBOTools.GetValEditText(pFormUID, "CP") & SBOTools.GetValEditText(pFormUID, "Ville")).ToString.Trim <> "" Then
                'modif pour historique
                FE.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value = FE.InstallLocation + vbCr + FE.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value
                FE.InstallLocation = SBOTools.GetValEditText(pFormUID, "Nom")
                FE.Street = SBOTools.GetValEditText(pFormUID, "Adresse1")
                FE.Block = SBOTools.GetValEditText(pFormUID, "Adresse2")
                FE.County = SBOTools.GetValEditText(pFormUID, "Adresse3")
                FE.ZipCode = SBOTools.GetValEditText(pFormUID, "CP")
                FE.City = SBOTools.GetValEditText(pFormUID, "Ville")
            End If

            'LocaOne V4.01.060803
            'EXP-000
            FE.UserFields.Fields.Item("U_IXVINOR_AgenceInt").Value = ""
            ' The internal agency is always cleared, and the agency is copied from "cAgence" even
            ' when it is blank.
            FE.UserFields.Fields.Item("U_IXVINOR_Agence").Value = SBOTools.GetValComboBox(pFormUID, "cAgence")
            'EXP-000
            'Si sélection de champ vide alors N'alimente plsu le champ
            If SBOTools.GetValComboBox(pFormUID, "cMarche") <> "" Then
                FE.UserFields.Fields.Item("U_Marche").Value = SBOTools.GetValComboBox(pFormUID, "cMarche")
            Else
                ' An empty market selection stores null rather than an empty string.
                FE.UserFields.Fields.Item("U_Marche").SetNullValue()
            End If

            'End LocaOne V4.01.060803


            RowsAffected = FE.Update


            ' Update returns 0 on success; any other value is an error code. In that case no event
            ' is written.
            If RowsAffected <> 0 Then
                SBOTools.LastErrorNum = -1
                SBOTools.LastErrorSource = "frmAssistantTransfert_majFE"
                SBOTools.LastErrorString = SBOcomp.GetLastErrorDescription

                SBOTools.AddLog("frmAssistantTransfert_majFE(pFormUID=" & pFormUID & ",InsID=" & InsID.ToString & ",pContractID=" & pContractID.ToString & ") : La mise à jour a échouée : " & SBOTools.LastErrorString, 0)

                Return False
            Else
                SBOTools.AddLog("frmAssistantTransfert_majFE(pFormUID=" & pFormUID & ",InsID=" & InsID.ToString & ",pContractID=" & pContractID.ToString & ") : Ok", 5)

                'ajout d'un eventFE pour le changement d'adresse
                Dim sql As String

                ' The new code is the highest numeric code plus one, computed in the same
                ' statement; with codes 0 to 41 it gives "42", and on an empty table coalesce
                ' yields "0". Code and name both get this value.
                sql = "INSERT INTO [@IXVINOR_LOCAONE_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID)" & _
                        " SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & InsID.ToString & ", "
                sql += "'" & Objets.StrClean(FE.CustomerCode) & "', "
                sql += "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
                sql += "'" & Format(DateTime.Now, "HHmm") & "',"
                sql += "2,"
                ' The transfer date is converted to Date; an unconvertible value throws into the
                ' Catch and returns False, even though the card is already updated.
                sql += "'" & Format(CType(CType(oForm.DataSources.UserDataSources.Item("DateTRF"), SAPbouiCOM.UserDataSource).Value, Date), "yyyyMMdd") & "',"
                sql += "'" & Objets.StrClean(Addr) & "',"
                ' The new address joins all six parts with line breaks, empty ones included,
                ' unlike Addr; the next two values are the previous and the current customer.
                sql += "'" & Objets.StrClean(FE.InstallLocation & vbCrLf & FE.Street & vbCrLf & FE.Block & vbCrLf & FE.County & vbCrLf & FE.ZipCode & vbCrLf & FE.City) & "',"
                sql += "'" & Objets.StrClean(CustCode) & "',"
                sql += "'" & Objets.StrClean(FE.CustomerCode) & "',"
                sql += "'" & Objets.StrClean(SBOcomp.UserName) & "',"
                sql += "'" & Objets.StrClean(My.Computer.Name) & "',"
                sql += pContractID.ToString
                sql += " FROM [@IXVINOR_LOCAONE_EVTFE]"

                SBOTools.AddLog(sql, 6)

                oRsetFE.DoQuery(sql)
                ' svg records the event only after the insert has run.
                svg.AddLastEvtFE()

                Return True
            End If
        Catch ex As Exception

            ' Any exception, including one raised after a successful Update, ends with False.
            SBOTools.LastErrorNum = -1
            SBOTools.LastErrorSource = "frmAssistantTransfert_majFE"
            SBOTools.LastErrorString = ex.Message


            SBOTools.AddLog("frmAssistantTransfert_majFE(pFormUID=" & pFormUID & ",InsID=" & InsID.ToString & ",pContractID=" & pContractID.ToString & ") : Une exception s'est produite : " & ex.Message & ", Stacktrace=" & ex.StackTrace, 0)

            Return False

        End Try
    End Function

End Module
