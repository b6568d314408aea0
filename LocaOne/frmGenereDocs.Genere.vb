' Builds a filtered list of service contracts from the SAP Business One database and runs one of
' five contract-processing routines on each to produce orders, deliveries or invoices. Genere
' first checks the form's inputs, then adds one SQL condition for each filled-in filter field and
' each checked box. It then walks the recordset, choosing the routine from the engine combo. Alert
' text gathered across contracts is shown once at the end. Printing follows unless the run is a
' preview. Module-level flags and sheet collections are reset at the start of every run.
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.Office.Interop
Imports ObsaTix.Objets
Imports LorriNo
Imports System.Runtime.InteropServices
Imports System.Reflection

Partial Module frmGenereDocs


#Region "Fonctions élémentaires"


    ''' <summary>
    ''' Runs one generation pass for the form pFormUID; with pPrevisu True the same contracts are
    ''' processed but Impression is not called afterwards.
    ''' </summary>
    Public Sub Genere(ByVal pFormUID As String, Optional ByVal pPrevisu As Boolean = False)

        Dim rs As SAPbobsCOM.Recordset = Nothing
        Dim ProgBar As SAPbouiCOM.ProgressBar = Nothing
        Dim strQuery As String
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim sAlerte As String
        ' Starts empty so the check after the loop shows the alerts dialog only if something added
        ' text during the run.
        Dim sAlerteMsg As String = ""
        Dim Moteur As String


        Try

            ' Reset at the start of each call so flags and collections from an earlier run on the
            ' same module do not carry over into this one.
            OnAGenereDesFactures = False
            OnAGenereDesBL = False
            OnAGenereDesBC = False
            ColSouchesBC = New ObsaTix.IXVINORCollectionArrayList
            ColSouchesBL = New ObsaTix.IXVINORCollectionArrayList
            ColSouchesFactures = New ObsaTix.IXVINORCollectionArrayList

            ' The Then branch is empty on purpose; the run goes on only when at least one of the
            ' two end dates is filled, otherwise focus moves to DateAu and the method returns.
            If Not SBOTools.GetValEditText(pFormUID, "DateAu").Trim = "" Or Not SBOTools.GetValEditText(pFormUID, "DateDocAu").Trim = "" Then

            Else
                SBOforms.Item(pFormUID).ActiveItem = "DateAu"
                SBOapp.MessageBox("Vous devez au minimum indiquer soit une date de fin de période, soit une date de fin de pièce à générer.")
                Exit Sub
            End If

            ' At least one document type must be checked, which guarantees that the U_TypeDoc IN
            ' list built below is never empty.
            If Not SBOTools.GetValCheckBox(pFormUID, "cCdes") And Not SBOTools.GetValCheckBox(pFormUID, "cLivr") And Not SBOTools.GetValCheckBox(pFormUID, "cFact") Then
                SBOapp.MessageBox("Vous devez indiquer au moins un type de document à générer. (Commande, Livraison, Facture)")
                Exit Sub
            End If

            ' The result matrix is cleared before processing; its final RowCount is written to the
            ' log once the loop ends.
            oMatrix = SBOforms.Item(pFormUID).Items.Item("Matrix").Specific
            oMatrix.Clear()

            ' Recordset obtained from the company connection; it is released in Finally on every
            ' exit path, including the early returns above where it is still Nothing.
            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Base filter: only contracts with a quote number, excluding service type 'W', with
            ' status 'A' or 'T', joined to the user table holding the generation settings.
            strQuery = "SELECT * FROM OCTR LEFT JOIN [@IXVINOR_CONTRATSERVICE] ON Code=ContractID WHERE U_NumDevis<>'' AND U_NumDevis IS NOT NULL AND SrvcType<>'W' AND Status in('A','T') "

            ' A contract's effective end is TermDate when it is later than 1900-01-01, else
            ' EndDate; the start of the period keeps contracts that end on or after it.
            If Not SBOTools.GetValEditText(pFormUID, "DateDu").Trim = "" Then
                strQuery += " AND (case when TermDate >'19000101' then termDate else EndDate end)>='" & StrClean(SBOTools.GetValEditText(pFormUID, "DateDu")) & "' "
            End If

            ' DateAu and DateDocAu both bound StartDate; when both are filled, both conditions
            ' apply, so the earlier date is the one that counts.
            If Not SBOTools.GetValEditText(pFormUID, "DateAu").Trim = "" Then
                strQuery += " AND StartDate<='" & StrClean(SBOTools.GetValEditText(pFormUID, "DateAu")) & "' "
            End If
            If Not SBOTools.GetValEditText(pFormUID, "DateDocAu").Trim = "" Then
                strQuery += " AND StartDate<='" & StrClean(SBOTools.GetValEditText(pFormUID, "DateDocAu")) & "' "
            End If

            If Not SBOTools.GetValEditText(pFormUID, "DateDocDu").Trim = "" Then
                strQuery += " AND (case when TermDate >'19000101' then termDate else EndDate end)>='" & StrClean(SBOTools.GetValEditText(pFormUID, "DateDocDu")) & "' "
            End If

            If Not SBOTools.GetValEditText(pFormUID, "ClientDu").Trim = "" Then
                strQuery += " AND CstmrCode>='" & StrClean(SBOTools.GetValEditText(pFormUID, "ClientDu")) & "' "
            End If
            If Not SBOTools.GetValEditText(pFormUID, "ClientAu").Trim = "" Then
                strQuery += " AND CstmrCode<='" & StrClean(SBOTools.GetValEditText(pFormUID, "ClientAu")) & "' "
            End If

            If Not SBOTools.GetValEditText(pFormUID, "ContractID").Trim = "" Then
                strQuery += " AND ContractID='" & StrClean(SBOTools.GetValEditText(pFormUID, "ContractID")) & "' "
            End If

            ' Builds the document-type list from the three boxes. For example, with Commande and
            ' Livraison checked the text is "'C','L'," and the trailing comma is trimmed to give
            ' IN ('C','L').
            strQuery += " AND U_TypeDoc IN ("
            If SBOTools.GetValCheckBox(pFormUID, "cCdes") Then
                strQuery += "'C',"
            End If
            If SBOTools.GetValCheckBox(pFormUID, "cLivr") Then
                strQuery += "'L',"
            End If
            If SBOTools.GetValCheckBox(pFormUID, "cFact") Then
                strQuery += "'F'"
            End If
            If strQuery.EndsWith(",") Then
                strQuery = Left(strQuery, strQuery.Length - 1)
            End If
            strQuery += ")"

            ' Each checked frequency box adds its own OR term. With cMensu and cAnnu checked the
            ' result is " AND ((U_FrequUnite='M' AND U_FrequQte=1) OR (U_FrequUnite='A' AND
            ' U_FrequQte=1))". cAutres adds the negation of all four standard frequencies.
            strQuery += " AND ("
            If SBOTools.GetValCheckBox(pFormUID, "cMensu") Then
                strQuery += "(U_FrequUnite='M' AND U_FrequQte=1) OR "
            End If
            If SBOTools.GetValCheckBox(pFormUID, "cTrime") Then
                strQuery += "(U_FrequUnite='M' AND U_FrequQte=3) OR "
            End If
            If SBOTools.GetValCheckBox(pFormUID, "cSemes") Then
                strQuery += "(U_FrequUnite='M' AND U_FrequQte=6) OR "
            End If
            If SBOTools.GetValCheckBox(pFormUID, "cAnnu") Then
                strQuery += "(U_FrequUnite='A' AND U_FrequQte=1) OR "
            End If
            If SBOTools.GetValCheckBox(pFormUID, "cAutres") Then
                strQuery += "NOT ((U_FrequUnite='M' AND U_FrequQte=1) OR (U_FrequUnite='M' AND U_FrequQte=3) OR (U_FrequUnite='M' AND U_FrequQte=6) OR (U_FrequUnite='A' AND U_FrequQte=1))"
            End If
            ' Removes the dangling " OR " left by the last checked frequency box; cAutres adds
            ' none, so nothing is trimmed when it is checked.
            If strQuery.EndsWith(" OR ") Then
                strQuery = Left(strQuery, strQuery.Length - " OR ".Length)
            End If
            strQuery += ")"
            ' With no frequency box checked the clause is " AND ()", which is removed completely,
            ' so no frequency filter applies.
            If strQuery.EndsWith(" AND ()") Then
                strQuery = Left(strQuery, strQuery.Length - " AND ()".Length)
            End If

            oCombo = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific
            ' An empty selection or "(tous)" means every contract template is accepted.
            If Not oCombo.Selected Is Nothing AndAlso (Not oCombo.Selected.Value = "" And Not oCombo.Selected.Value = "(tous)") Then
                strQuery += " AND CntrcTmplt='" & StrClean(oCombo.Selected.Value) & "'"
            End If

            ' Customer groups come as a comma-separated list; entries that are not integers are
            ' dropped. For example "100, abc,102" becomes "100,102". If no entry is valid the list
            ' becomes NULL, and IN (NULL) matches no customer.
            If Not SBOTools.GetValDataSource(pFormUID, "GrpClients", True) = "" Then
                Dim sGroupes As String = ""
                For Each sGrp As String In SBOTools.GetValDataSource(pFormUID, "GrpClients", True).Split(","c)
                    Dim iGrp As Integer
                    If Integer.TryParse(sGrp.Trim(), iGrp) Then sGroupes &= If(sGroupes = "", "", ",") & iGrp.ToString()
                Next
                strQuery += " And CstmrCode in (Select CardCode from OCRD where GroupCode in (" + If(sGroupes = "", "NULL", sGroupes) + "))"
            End If

            ' Starts from "1=0" so that each valid property number can be added as " or
            ' QryGroupN='Y'". For example "3,7" keeps customers with property 3 or 7. If no entry
            ' parses, the condition stays false and no contract is selected.
            If Not SBOTools.GetValDataSource(pFormUID, "CarClients", True) = "" Then
                strQuery += " And CstmrCode in (Select CardCode from OCRD Where 1=0 "
                Dim y As String
                Dim x As String
                y = SBOTools.GetValDataSource(pFormUID, "CarClients", True)
                Dim chrTab(0) As Char
                chrTab(0) = ","
                Dim strArr() As String = y.Split(chrTab)
                For Each x In strArr
                    Dim iPropriete As Integer
                    If Integer.TryParse(x.Trim(), iPropriete) Then
                        strQuery += " or QryGroup" & iPropriete.ToString() & "='Y' "
                    End If
                Next
                strQuery += ")"
            End If


            ' The full query is logged at level 5 before it runs, which helps trace why a contract
            ' was or was not picked up.
            SBOTools.AddLog("Liste des contrats pour lesquels générer des docs : " & strQuery, 5)
            rs.DoQuery(strQuery)


            ' The bar's maximum is the number of contracts returned, and each loop pass adds one
            ' step.
            ProgBar = SBOapp.StatusBar.CreateProgressBar("Génération des documents en cours...", rs.RecordCount, False)
            ProgBar.Value = 0

            If Not rs.EoF Then
                ' The bGenererS button is enabled only when the query returned at least one
                ' contract; it is never disabled here.
                SBOforms.Item(pFormUID).Items.Item("bGenererS").Enabled = True
            End If


            Dim DateDeb As Date = Now
            Dim DateFin As Date

            Dim AfficheDernierEtatSuperviseur As Boolean
            ' The engine code chosen in cMoteur decides which routine handles every contract. Any
            ' value other than V1 to V5 processes no contract, but the loop still walks all rows.
            Moteur = CType(SBOforms.Item(pFormUID).Items.Item("cMoteur").Specific, SAPbouiCOM.ComboBox).Value
            AfficheDernierEtatSuperviseur = False

            ' Progress updates are wrapped in a Try. Once an exception whose message contains the
            ' code "[66000-88]" is caught, later updates are skipped for the rest of the loop, and
            ' other update errors are ignored.
            While Not rs.EoF
                Try
                    'Gestion progress bar
                    If Not AfficheDernierEtatSuperviseur Then
                        ProgBar.Value = ProgBar.Value + 1
                    End If
                Catch ex As Exception
                    If ex.Message.Contains("[66000-88]") Then
                        AfficheDernierEtatSuperviseur = True
                    End If
                End Try

                'Récupération de l'alerte
                sAlerte = GetStr(rs.Fields.Item("U_AlerteTxt").Value, False).Trim
                'Récupéraiton de la date de facturation de l'alerte
                Dim DateAlerte As String = CType(GetDate(rs.Fields.Item("U_AlerteDate").Value, #12/31/1899#), Date)
                ' sAlerte and DateAlerte come from the contract's alert fields, with #12/31/1899#
                ' passed to GetDate as the fallback date. Every engine receives the same
                ' arguments: contract fields, install location, the TermEchu flag made Boolean by
                ' comparing to "Y", the preview flag, the recordset positioned on the current row,
                ' the alert values and the shared sAlerteMsg.
                Select Case Moteur
                    ' Engine V1.
                    Case "V1"
                        'Idic=0 derouler les alert_coches /0 générer les documents
                        oldoldTraiteContrat(pFormUID,
                                            rs.Fields.Item("Code").Value,
                                            rs.Fields.Item("CstmrCode").Value,
                                            rs.Fields.Item("CstmrName").Value,
                                            SBOTools.GetInstallLocationContrat(rs.Fields.Item("Code").Value.ToString()),
                                            rs.Fields.Item("Descriptio").Value,
                                            rs.Fields.Item("U_TypeDoc").Value,
                                            rs.Fields.Item("StartDate").Value,
                                            rs.Fields.Item("EndDate").Value,
                                            rs.Fields.Item("TermDate").Value,
                                            rs.Fields.Item("U_FrequQte").Value,
                                            rs.Fields.Item("U_FrequUnite").Value,
                                            rs.Fields.Item("U_JourGen").Value,
                                            rs.Fields.Item("U_NumDevis").Value,
                                            rs.Fields.Item("U_IXVINOR_TermEchu").Value.ToString = "Y",
                                            pPrevisu, rs, DateAlerte, sAlerte, sAlerteMsg)
                    ' Engine V2; same arguments as V1.
                    Case "V2"
                        'Idic=0 derouler les alert_coches /0 générer les documents
                        oldTraiteContrat(pFormUID,
                                            rs.Fields.Item("Code").Value,
                                            rs.Fields.Item("CstmrCode").Value,
                                            rs.Fields.Item("CstmrName").Value,
                                            SBOTools.GetInstallLocationContrat(rs.Fields.Item("Code").Value.ToString()),
                                            rs.Fields.Item("Descriptio").Value,
                                            rs.Fields.Item("U_TypeDoc").Value,
                                            rs.Fields.Item("StartDate").Value,
                                            rs.Fields.Item("EndDate").Value,
                                            rs.Fields.Item("TermDate").Value,
                                            rs.Fields.Item("U_FrequQte").Value,
                                            rs.Fields.Item("U_FrequUnite").Value,
                                            rs.Fields.Item("U_JourGen").Value,
                                            rs.Fields.Item("U_NumDevis").Value,
                                            rs.Fields.Item("U_IXVINOR_TermEchu").Value.ToString = "Y",
                                            pPrevisu, rs, DateAlerte, sAlerte, sAlerteMsg)


                    ' Engine V3; same arguments.
                    Case "V3"
                        TraiteContrat_V3(pFormUID,
                                            rs.Fields.Item("Code").Value,
                                            rs.Fields.Item("CstmrCode").Value,
                                            rs.Fields.Item("CstmrName").Value,
                                            SBOTools.GetInstallLocationContrat(rs.Fields.Item("Code").Value.ToString()),
                                            rs.Fields.Item("Descriptio").Value,
                                            rs.Fields.Item("U_TypeDoc").Value,
                                            rs.Fields.Item("StartDate").Value,
                                            rs.Fields.Item("EndDate").Value,
                                            rs.Fields.Item("TermDate").Value,
                                            rs.Fields.Item("U_FrequQte").Value,
                                            rs.Fields.Item("U_FrequUnite").Value,
                                            rs.Fields.Item("U_JourGen").Value,
                                            rs.Fields.Item("U_NumDevis").Value,
                                            rs.Fields.Item("U_IXVINOR_TermEchu").Value.ToString = "Y",
                                            pPrevisu, rs, DateAlerte, sAlerte, sAlerteMsg)
                    ' Engine V4; same arguments.
                    Case "V4"
                        TraiteContrat_V4(pFormUID,
                                            rs.Fields.Item("Code").Value,
                                            rs.Fields.Item("CstmrCode").Value,
                                            rs.Fields.Item("CstmrName").Value,
                                            SBOTools.GetInstallLocationContrat(rs.Fields.Item("Code").Value.ToString()),
                                            rs.Fields.Item("Descriptio").Value,
                                            rs.Fields.Item("U_TypeDoc").Value,
                                            rs.Fields.Item("StartDate").Value,
                                            rs.Fields.Item("EndDate").Value,
                                            rs.Fields.Item("TermDate").Value,
                                            rs.Fields.Item("U_FrequQte").Value,
                                            rs.Fields.Item("U_FrequUnite").Value,
                                            rs.Fields.Item("U_JourGen").Value,
                                            rs.Fields.Item("U_NumDevis").Value,
                                            rs.Fields.Item("U_IXVINOR_TermEchu").Value.ToString = "Y",
                                            pPrevisu, rs, DateAlerte, sAlerte, sAlerteMsg)

                    ' Engine V5, calling TraiteContrat with the same arguments.
                    Case "V5"
                        TraiteContrat(pFormUID,
                                          rs.Fields.Item("Code").Value,
                                          rs.Fields.Item("CstmrCode").Value,
                                          rs.Fields.Item("CstmrName").Value,
                                          SBOTools.GetInstallLocationContrat(rs.Fields.Item("Code").Value.ToString()),
                                          rs.Fields.Item("Descriptio").Value,
                                          rs.Fields.Item("U_TypeDoc").Value,
                                          rs.Fields.Item("StartDate").Value,
                                          rs.Fields.Item("EndDate").Value,
                                          rs.Fields.Item("TermDate").Value,
                                          rs.Fields.Item("U_FrequQte").Value,
                                          rs.Fields.Item("U_FrequUnite").Value,
                                          rs.Fields.Item("U_JourGen").Value,
                                          rs.Fields.Item("U_NumDevis").Value,
                                          rs.Fields.Item("U_IXVINOR_TermEchu").Value.ToString = "Y",
                                          pPrevisu, rs, DateAlerte, sAlerte, sAlerteMsg)


                End Select





                ' Moves to the next contract only after the routine returns. An exception from a
                ' routine is not caught per contract, so it goes to the outer Catch and the
                ' remaining contracts are not processed.
                rs.MoveNext()
            End While

            ' Elapsed time is counted in whole seconds from DateDeb, which is taken just before
            ' the loop, so building the query is not included.
            DateFin = Now
            SBOTools.AddLog("Genere avec moteur " & Moteur & " : " & DateDiff(DateInterval.Second, DateDeb, DateFin).ToString & " secs ; " & oMatrix.RowCount.ToString & " lignes", 5)

            'Affichage des alertes de facture
            If Not sAlerteMsg = "" Then

                ' All alerts collected during the loop are shown together in one dialog rather
                ' than once per contract.
                SBOTools.SetMessageBox(sAlerteMsg, "Alertes de génération")

            End If

            ' Printing runs only for a real generation, never for a preview.
            If Not pPrevisu Then
                'Lancement de l'impression avec option login sap b1 actuelle et locaone
                Impression(pFormUID)
            End If

            ' Errors from stopping the progress bar are ignored so that the final confirmation is
            ' still shown.
            Try
                ProgBar.Stop()
            Catch ex As Exception

            End Try

            SBOapp.MessageBox("Traitements terminés.")

        Catch ex As Exception
            ' On any failure the progress bar is stopped, any error from that is ignored, and the
            ' message and stack trace go to the status bar.
            Try
                If Not ProgBar Is Nothing Then ProgBar.Stop()
            Catch exB As Exception

            End Try
            SBOTools.StatusBarSetText("LocaOne : Genere : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            ' Unfreezes the form so it stays usable after an error.
            SBOforms.Item(pFormUID).Freeze(False)
        Finally
            ' Releases the COM recordset in every case, whether the method succeeds, fails or
            ' returns early.
            If Not rs Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(rs)
        End Try
    End Sub





#End Region


End Module
