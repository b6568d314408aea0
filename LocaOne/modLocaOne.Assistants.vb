Partial Module modLocaOne

    ''' <summary>
    ''' Reads the delink group of row "1" of the parameters. A group of 0 means the setting is
    ''' missing: the wizard is refused and no form is created. Otherwise the group is kept in
    ''' SBOTools for its unlinking routines.
    ''' </summary>
    Public Function AssistantParamsOK() As Boolean
        Dim oParams As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params")

        oParams.GetByKey("1")
        If oParams.UserFields.Fields.Item("U_GrpDelnk").Value = 0 Then
            SBOapp.MessageBox("Le paramètre obligatoire ""Groupe utilisé pour delink"" n'est pas renseigné. Exécution de l'assistant impossible.", 1, "Ok", "", "")
            Return False
        End If
        SBOTools.oItemGroupsDeLink = oParams.UserFields.Fields.Item("U_GrpDelnk").Value
        Return True
    End Function

    ''' <summary>
    ''' Loads a wizard's form file from AppPath under its own UID, with the saved layout. A form
    ''' type and title, when given, replace those of the file (one file serves several variants).
    ''' The Next and Previous buttons start disabled on pane 1.
    ''' </summary>
    Public Function ChargeAssistant(ByVal pFichier As String, ByVal pFormUID As String, Optional ByVal pFormType As String = Nothing, Optional ByVal pTitre As String = Nothing) As SAPbouiCOM.Form
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form

        oXmlDoc.Load(AppPath & pFichier)
        ' Image paths saved in the .srf point to the design-time folder and are redirected to
        ' AppPath.
        oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
        oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = pFormUID
        If pFormType IsNot Nothing Then oXmlDoc.SelectSingleNode("/Application/forms/action/form/@FormType").Value = pFormType
        If pTitre IsNot Nothing Then oXmlDoc.SelectSingleNode("/Application/forms/action/form/@title").Value = pTitre

        oForm = SBOTools.LoadFormWithSettings("LocaOne", oXmlDoc)
        oForm.PaneLevel = 1
        oForm.Items.Item("bSuivant").Enabled = False
        oForm.Items.Item("bPrecedent").Enabled = False
        Return oForm
    End Function

    ''' <summary>
    ''' The source chosen in cTypeSelec of a wizard's selection pane ("" when none); with pReinit (a
    ''' new source) its filter tFiltre is cleared and named in lNomFiltre.
    ''' </summary>
    Public Function TypeSelection(ByVal pFormUID As String, ByVal pReinit As Boolean) As String
        Dim oItems As SAPbouiCOM.Items = SBOforms.Item(pFormUID).Items
        If CType(oItems.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then Return ""
        Dim sType As String = CType(oItems.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value
        If pReinit Then
            CType(oItems.Item("tFiltre").Specific, SAPbouiCOM.EditText).Value = ""
            CType(oItems.Item("lNomFiltre").Specific, SAPbouiCOM.StaticText).Caption = IIf(sType = "L", "N° de BL", "N° de série")
        End If
        Return sType
    End Function

    ''' <summary>
    ''' The delivery notes not yet put in service whose BL number contains pFiltre: column 0 the
    ''' key, column 1 the number, the customer in column 3.
    ''' </summary>
    Public Function ReqBLNonMisEnService(ByVal pFiltre As String) As String
        Return FiltreCles("SELECT ODLN.DocEntry AS '#', ODLN.DocNum AS 'N° BL', ODLN.DocDate AS 'Date', ODLN.CardCode AS 'Code Client', ODLN.CardName AS 'Nom Client', ODLN.NumAtCard AS 'Référence' " &
            "FROM ODLN WHERE ODLN.CANCELED='N' AND ISNULL(ODLN.U_IXVINOR_MES,'N')<>'O' AND ODLN.DocEntry IN (SELECT SRI1.BaseEntry FROM SRI1 WHERE SRI1.BaseType=15)", "ODLN.DocEntry", "SELECT DocEntry, DocNum FROM ODLN", pFiltre)
    End Function

    ''' <summary>
    ''' Keeps in a list query only the rows whose key is among those of pReqCles whose text (its
    ''' second column) contains pTexte (or equals it, with pEgal), case ignored. The text chosen by
    ''' the user never enters the SQL: the matching keys are found here and added as whole numbers.
    ''' An empty text keeps the query as it is; a text that matches nothing gives an empty list.
    ''' </summary>
    ''' <param name="pReqSql">list query, ending with its WHERE clause</param>
    ''' <param name="pCle">key column of the list query, e.g. "OINS.insID" or "OCTR.ContractID"</param>
    ''' <param name="pReqCles">query giving the key and the text searched, e.g. "SELECT insID, internalSN FROM OINS"</param>
    Public Function FiltreCles(ByVal pReqSql As String, ByVal pCle As String, ByVal pReqCles As String, ByVal pTexte As String, Optional ByVal pEgal As Boolean = False) As String
        Dim oRS As SAPbobsCOM.Recordset
        Dim lCles As String = ""

        If pTexte Is Nothing OrElse pTexte.Trim = "" Then Return pReqSql
        oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRS.DoQuery(pReqCles)
        While Not oRS.EoF
            If IIf(pEgal, String.Compare(oRS.Fields.Item(1).Value.ToString, pTexte.Trim, True) = 0, InStr(oRS.Fields.Item(1).Value.ToString, pTexte.Trim, CompareMethod.Text) > 0) Then
                lCles &= "," & CInt(oRS.Fields.Item(0).Value).ToString
            End If
            oRS.MoveNext()
        End While
        ' -1 is no key, so a text that matches nothing empties the list.
        Return pReqSql & " AND " & pCle & " IN (-1" & lCles & ")"
    End Function

    ''' <summary>
    ''' Refreshes a wizard's selection grid: the rows whose serial number contains the text of
    ''' "numserie" (cards by insID, contracts by any of their lines), sorted on the column whose
    ''' title was clicked. The selection is lost, so Next is disabled until a row is chosen again.
    ''' </summary>
    Public Sub ChargeListeFiltree(ByVal pFormUID As String, ByVal pReqSql As String, ByVal pCle As String, ByVal pOrderBy As String)
        Dim lReq As String

        If pCle = "OINS.insID" Then
            lReq = FiltreCles(pReqSql, pCle, "SELECT insID, internalSN FROM OINS", SBOTools.GetValEditText(pFormUID, "numserie"))
        Else
            lReq = FiltreCles(pReqSql, pCle, "SELECT ContractID, InternalSN FROM CTR1", SBOTools.GetValEditText(pFormUID, "numserie"))
        End If
        ' The column UID of a grid is the alias of the query column, so it sorts by name.
        If pOrderBy <> "" Then lReq &= " ORDER BY [" & pOrderBy.Replace("]", "]]") & "]"
        CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(lReq)
        SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
    End Sub

    ''' <summary>
    ''' Fills the card grid of a wizard (gSelFe) with the cards of one contract, all selected: the
    ''' whole contract is handled unless the user unselects some cards. pCondition adds a
    ''' condition on OINS (e.g. cards not yet asked back).
    ''' </summary>
    Public Sub ChargeFEContrat(ByVal pFormUID As String, ByVal pGrid As String, ByVal pContractID As Integer, Optional ByVal pCondition As String = "")
        Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item(pGrid).Specific

        oGrid.DataTable.ExecuteQuery("SELECT OINS.insID AS 'FE', OINS.itemCode AS 'Code Article', OINS.itemName AS 'Description article', OINS.internalSN AS 'Numero de serie', OINS.manufSN AS 'Num. série fabric.', OINS.instLction AS 'Lieu d''installation' FROM CTR1 INNER JOIN OINS ON OINS.insID=CTR1.InsID WHERE CTR1.ContractID=" & pContractID.ToString & pCondition)
        oGrid.Rows.SelectedRows.Clear()
        For i As Integer = 0 To oGrid.Rows.Count - 1
            oGrid.Rows.SelectedRows.Add(i)
        Next
    End Sub

End Module
