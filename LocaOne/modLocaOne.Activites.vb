' Links service-contract creation to CRM activities and bank details in SAP Business One through
' the DI API recordsets and UI forms shared as SBOcomp, SBOapp and SBOforms. The
' per-operation-type table @IXVINOR_LOCAONE_TYPOP drives both the formatted searches built for
' activity lists and the check of a chosen activity. Each search ID and each form TypeEx share the
' "IXVINOR_F" prefix, so the search and the form are tied by the type code. Bank-account selection
' runs in two steps: LoadCustomerRIB fills and preselects a combo, and SaveRIBData writes the
' chosen account or the GIE details into the contract's user fields. The My namespace part gives a
' lazily created resource manager and the settings singleton.
Imports ObsaTix.Objets
Imports ObsaTix.CryptageStr
Imports BelmeZo.IXVINOR_WordLib
Imports BelmeZo
Imports IXVINOR_Waiter.CWaitBo
Imports LorriNo.SBOforms
Imports System.Runtime.Serialization.Formatters.Soap
Imports ObsaTix

Partial Module modLocaOne
    ''' <summary>
    ''' Pairs an item code with its serial number.
    ''' </summary>
    Public Structure structBackupFE
        Dim ItemCode As String
        Dim Serial As String
    End Structure
    ''' <summary>
    ''' Explicit values 0 to 4, with NonDefini as the zero default of an unset variable.
    ''' </summary>
    Public Enum enTypeContrat
        NonDefini = 0
        LocationCourteDuree = 1
        LocationLongueDuree = 2
        Entretien = 3
        Garantie = 4
    End Enum
    ''' <summary>
    ''' Prepends a text block that describes a contract's site and machines to the OCTR history
    ''' field.
    ''' </summary>
    Public Sub AddHistoCtr(ByVal pContractID As Integer)
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim str As String = ""
        ' The inner join keeps only contract lines whose item and internal serial also exist in
        ' OINS, so lines without a matching equipment card are left out.
        Dim strsql As String = "select T1.ItemCode, T1.InternalSN, T2.instLction from ctr1 T1 inner join oins T2 on T2.itemcode=T1.itemcode and T2.internalsn=T1.internalsn where T1.ContractID=" & pContractID.ToString
        oRs.DoQuery(strsql)
        ' The site is read from the first row only, even when later lines carry another install
        ' location.
        If Not oRs.EoF Then
            str = "Chantier : " + oRs.Fields.Item("instLction").Value + vbCrLf + "Machine(s) : "
        End If
        ' With two lines A/1 and B/2 at site S, the loop yields "Chantier : S, CRLF, Machine(s) :
        ' A (1), B (2), " before trimming.
        Do Until oRs.EoF
            str += oRs.Fields.Item("ItemCode").Value + " (" + oRs.Fields.Item("InternalSN").Value + "), "
            oRs.MoveNext()
        Loop
        ' Drops the trailing ", " and ends the block with CRLF. When no line matched, str stays
        ' empty and is left as it is.
        If str.Length > 2 Then str = str.Substring(0, str.Length - 2) + vbCrLf
        ' The WHERE clause makes this idempotent: the block is prepended only when the history
        ' does not already begin with the same text, so a second call for the same contract adds
        ' nothing. When the contract has no lines, str is empty, LEFT(...,0) equals '' and no row
        ' is updated. The prefix is read from an NVARCHAR(MAX) cast, so the whole block is
        ' compared.
        strsql = "UPDATE OCTR SET U_IXVINOR_HISTO=CAST('" + StrClean(str) + "' AS NVARCHAR(MAX))+COALESCE(CAST(U_IXVINOR_HISTO AS NVARCHAR(MAX)),'') WHERE ContractID=" + pContractID.ToString + " AND LEFT(COALESCE(CAST(U_IXVINOR_HISTO AS NVARCHAR(MAX)),'')," + str.Length.ToString + ")<>'" + StrClean(str) + "'"
        oRs.DoQuery(strsql)
    End Sub

    ''' <summary>
    ''' Vérifie que l'activité sélectionnée peut être à l'origine de la création d'un contrat de service
    ''' </summary>
    ''' <param name="pFormUID">Numéro du formulaire des activités</param>
    ''' <returns>Booléen</returns>
    ''' <remarks>Vérifie éventuellement un sujet pré-défini</remarks>
    Public Function CheckActivity(ByVal pFormUID As String) As Boolean
        ' Returns True when no rule applies to the form's operation type. Returns False only when
        ' an activity is required and either it is missing or its subject does not match the
        ' configured one.
        Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
        Dim oItems As SAPbouiCOM.Items = oForm.Items
        Dim oDataSources As SAPbouiCOM.UserDataSources = oForm.DataSources.UserDataSources
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim TypeEx As String = oForm.TypeEx
        ' The code is whatever remains of the form TypeEx after removing "IXVINOR_F". For example
        ' "IXVINOR_FX1" gives "X1". This matches the FMS IDs built in BuildFMSActivites, so both
        ' prefixes must stay identical.
        Dim Code As String = TypeEx.Replace("IXVINOR_F", "")
        oRs.DoQuery("SELECT * FROM [@IXVINOR_LOCAONE_TYPOP] WHERE Code='" + StrClean(Code) + "'")
        ' An operation code with no configuration row places no constraint on the activity.
        If oRs.EoF Then Return True
        ' Only the value "O" in U_ReqAct makes an activity mandatory. Any other value accepts the
        ' form as is.
        If oRs.Fields.Item("U_ReqAct").Value <> "O" Then Return True
        Dim bl_ChkSujet As Boolean = oRs.Fields.Item("U_ChkSujetAct").Value = "O"
        Dim SsSujet As String = oRs.Fields.Item("U_SujetAct").Value
        ' The activity number comes from the form's "ClgCode" user data source, which the
        ' formatted search of BuildFMSActivites fills.
        Dim OpNum As Integer = xVal(oDataSources.Item("ClgCode").ValueEx)
        ' The left join keeps the activity row even without a subject, so EoF here means only that
        ' no activity has this number.
        oRs.DoQuery("select ocls.Name from oclg left join OCLS on ocls.Code=oclg.CntctSbjct where OCLG.ClgCode=" + OpNum.ToString)
        If oRs.EoF Then Return False
        ' The subject is compared only when U_ChkSujetAct is "O". A null subject name does not
        ' equal a configured subject.
        If bl_ChkSujet AndAlso oRs.Fields.Item(0).Value <> SsSujet Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Mise à jour des UDF IXVINOR_LOCAONE_OPNUM et IXVINOR_LOCAONE_OPTYP
    ''' </summary>
    ''' <param name="pFormUID">Formulaire des activités</param>
    ''' <param name="pNumOp">Numéro de l'opportunité attribuée à l'activité</param>
    ''' <remarks>Affecte une exception si la mise à jour est en défaut</remarks>
    Public Sub UpdateActivity(ByVal pFormUID As String, ByVal pNumOp As Integer)
        ' Stamps the chosen activity with the opportunity number and the operation code taken from
        ' the form TypeEx.
        Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
        Dim oItems As SAPbouiCOM.Items = oForm.Items
        Dim oDataSources As SAPbouiCOM.UserDataSources = oForm.DataSources.UserDataSources
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim TypeEx As String = oForm.TypeEx
        Dim Code As String = TypeEx.Replace("IXVINOR_F", "")
        Dim ClgCode As Integer = -1
        ' An unreadable ClgCode ends the method silently with no update and no error.
        Try
            ClgCode = xVal(oDataSources.Item("ClgCode").ValueEx)
        Catch ex As Exception
            Exit Sub
        End Try
        Dim oActivite As SAPbobsCOM.Contacts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
        ' An activity number not found in OCLG is also skipped silently. Only a failed Update
        ' raises an exception, with the DI API error text.
        If oActivite.GetByKey(ClgCode) Then
            oActivite.UserFields.Fields.Item("U_IXVINOR_LOCAONE_OPNUM").Value = pNumOp
            oActivite.UserFields.Fields.Item("U_IXVINOR_LOCAONE_OPTYP").Value = Code
            If oActivite.Update <> 0 Then Throw New Exception("UpdateActivity : Echec de la mise à jour de l'activité N°" + ClgCode.ToString + " : " + SBOcomp.GetLastErrorDescription)
        End If
    End Sub

    ''' <summary>
    ''' Créer/Mise à jour des requêtes formatées attachées activités non terminée à l'opportunité
    ''' </summary>
    ''' <remarks>Contient les données propres à LOCAONE</remarks>
    Public Sub BuildFMSActivites(Optional ByVal pForceRebuild As Boolean = False)
        ' Creates or refreshes one formatted search per configured operation type, so adding a
        ' TYPOP row needs a new call to take effect.
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Lists activities that are open and of type 'Contrat'. An activity stays listed when no
        ' @IXVINOR_DATAANNULATION row matches its operation number or when the matching row has
        ' U_Annule 'Y'.
        Dim baseSelect As String = "select T0.ClgCode AS '#', T0.CardCode as 'Code partenaire', T1.CardName as 'Nom partenaire', T2.Name as 'Sujet', T0.Recontact as 'Date',T4.U_NAME as 'Affecté à' " +
            " from OCLG T0 " +
            " left join OCRD T1 ON T1.CardCode=T0.CardCode " +
            " left join OCLS T2 on T2.Code=T0.CntctSbjct   " +
            " left join OCLT T3 ON T3.Code=T0.CntctType " +
            " left join OUSR T4 ON T4.USERID=T0.AttendUser " +
            " left join [@IXVINOR_DATAANNULATION] T5 ON T5.U_IDOperation=T0.U_IXVINOR_LOCAONE_OPNUM " +
            " where T0.Closed<>'Y' AND T3.Name='Contrat' AND ISNULL(T5.U_Annule,'Y')='Y' "
        oRs.DoQuery("SELECT * FROM [@IXVINOR_LOCAONE_TYPOP]")
        Do Until oRs.EoF
            Dim TypeOp As String = oRs.Fields.Item("Code").Value
            ' The ID must equal the TypeEx of the matching form, because CheckActivity and
            ' UpdateActivity remove this same prefix to get the code.
            Dim FMSID As String = "IXVINOR_F" + TypeOp
            Dim ssSujet As String = GetStr(oRs.Fields.Item("U_SujetAct").Value, False)
            Dim sqlstr As String = baseSelect
            ' A blank U_SujetAct leaves all subjects listed. Otherwise only activities with
            ' exactly that subject name appear.
            If ssSujet <> "" Then
                sqlstr += " AND T2.Name='" + StrClean(ssSujet) + "'"
            End If
            ' Any non-zero return of CheckFormatedSearch stops the add-on through Fatal, and the
            ' remaining operation types are not processed.
            If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_Activites_" + TypeOp, sqlstr, FMSID, "tClgCode", "-1", Nothing, pForceRebuild) <> 0 Then
                Fatal("Impossible de créer ou modifier la requête 'Liste_Activites_" + TypeOp + "'")
            End If
            oRs.MoveNext()
        Loop
    End Sub
    ''' <summary>
    ''' Fills a bank-account combo for a customer and selects a default value in the user data
    ''' source bound to the combo.
    ''' </summary>
    Public Sub LoadCustomerRIB(ByVal pformUID As String, ByVal pItemUID As String, ByVal pCardCode As String)
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Gets the customer's group name, which decides between the GIE account and the customer's
        ' own accounts.
        Dim sqlstr As String = SBOTools.GetSelect("Select GroupName from OCRG where GroupCode in (Select GroupCode from OCRD where CardCode = '" & StrClean(pCardCode) & "')")
        ' For groups whose name starts with "8 - CLIENT INTRAG", the combo holds either "(Aucun)"
        ' when no GIE IBAN is set or a single "GIE" entry that shows the IBAN and BIC.
        If sqlstr.ToUpper.StartsWith("8 - CLIENT INTRAG") Then
            SBOTools.UI.ComboBox.LoadValidValuesByInLine(CType(SBOforms.Item(pformUID).Items.Item(pItemUID).Specific, SAPbouiCOM.ComboBox), "Select '', '(Aucun)' FROM OCRD where CardCode='" & StrClean(pCardCode) & "' and ISNULL(U_GIE_IBAN,'') = '' union all  Select 'GIE', ISNULL(U_GIE_IBAN,'')+' '+ISNULL(U_GIE_BIC ,'') from OCRD where CardCode='" & StrClean(pCardCode) & "' and ISNULL(U_GIE_IBAN,'') <>'' ", False)
            ' The same query is run again into oRs, so its first value, either empty or "GIE",
            ' becomes the selection.
            oRs.DoQuery("Select '', '(Aucun)' FROM OCRD where CardCode='" & StrClean(pCardCode) & "' and ISNULL(U_GIE_IBAN,'') = '' union all  Select 'GIE', ISNULL(U_GIE_IBAN,'')+' '+ISNULL(U_GIE_BIC ,'') from OCRD where CardCode='" & StrClean(pCardCode) & "' and ISNULL(U_GIE_IBAN,'') <>''")
        Else
            ' For other customers, "(Aucun)" with an empty value comes first, then each OCRB
            ' account keyed by its AbsEntry as text.
            SBOTools.UI.ComboBox.LoadValidValuesByInLine(CType(SBOforms.Item(pformUID).Items.Item(pItemUID).Specific, SAPbouiCOM.ComboBox), "Select '', '(Aucun)' union all select cast(AbsEntry as varchar(10)), ISNULL(AcctName,'')+' '+ISNULL(BankCode ,'')+' '+ISNULL(Account,'')+' '+ISNULL(SwiftNum,'') from OCRB where CardCode='" & StrClean(pCardCode) & "'", False)
            ' Preselects the account that matches the partner's default bank key and account
            ' number. When none matches, the selection becomes "(Aucun)".
            oRs.DoQuery("Select T1.AbsEntry From OCRB T1 inner join OCRD T2 on T2.CardCode=T1.CardCode and T2.DflBankKey=T1.BankKey and T2.DflAccount=T1.Account where T1.CardCode='" & StrClean(pCardCode) & "'")
        End If
        If oRs.EoF = False Then
            ' The data source is found through the combo's DataBind alias, so the combo must be
            ' bound to a user data source.
            SBOforms.Item(pformUID).DataSources.UserDataSources.Item(CType(CType(SBOforms.Item(pformUID).Items.Item(pItemUID).Specific, SAPbouiCOM.IComboBox).DataBind, SAPbouiCOM.IDataBind).Alias).ValueEx = oRs.Fields.Item(0).Value.ToString
        Else
            SBOforms.Item(pformUID).DataSources.UserDataSources.Item(CType(CType(SBOforms.Item(pformUID).Items.Item(pItemUID).Specific, SAPbouiCOM.IComboBox).DataBind, SAPbouiCOM.IDataBind).Alias).ValueEx = ""
        End If
        ' Shows both the value and its description in the closed combo.
        CType(SBOforms.Item(pformUID).Items.Item(pItemUID).Specific, SAPbouiCOM.ComboBox).ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription
    End Sub

    ''' <summary>
    ''' pAbsentry holds the combo value: an OCRB AbsEntry, "GIE", or empty for none. The contract
    ''' object is only filled here, so the caller must still Add or Update it.
    ''' </summary>
    Public Sub SaveRIBData(ByRef pContratDeService As SAPbobsCOM.ServiceContracts, ByVal pAbsentry As String, ByVal pMandatNum As String)
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' A selected account needs a mandate number. Choosing none skips every mandate write.
        If pAbsentry <> "" Then
            If pMandatNum = "" Then Throw New Exception("Erreur à la mise à jour du n° de mandat partenaire : Le numéro de mandat ne peut être vide")
            If pAbsentry <> "GIE" Then
                Dim oPartenaire As SAPbobsCOM.BusinessPartners = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
                If oPartenaire.GetByKey(pContratDeService.CustomerCode) Then
                    ' Writes the mandate on the partner's bank account whose InternalKey matches
                    ' the selected value. If none matches, the partner is not updated.
                    For i As Integer = 0 To oPartenaire.BPBankAccounts.Count - 1
                        oPartenaire.BPBankAccounts.SetCurrentLine(i)
                        If oPartenaire.BPBankAccounts.InternalKey = pAbsentry Then
                            oPartenaire.BPBankAccounts.MandateID = pMandatNum
                            If oPartenaire.Update() <> 0 Then Throw New Exception("Erreur à la mise à jour du n° de mandat partenaire : " + SBOcomp.GetLastErrorDescription())
                            Exit For
                        End If
                    Next i
                End If
            Else
                ' For the GIE choice, the mandate is kept in the partner's U_GIE_RUM field.
                oRs.DoQuery("Update OCRD SET U_GIE_RUM='" & StrClean(pMandatNum) & "' where CardCode ='" & StrClean(pContratDeService.CustomerCode) & "'")
            End If
        End If
        ' The account details are copied after the mandate write, so the contract holds the same
        ' mandate that was just saved.
        If pAbsentry <> "GIE" Then
            ' When a row is found, its details and the mandate fill the contract fields. With no
            ' row, every RIB field and the mandate are cleared.
            oRs.DoQuery("Select * From OCRB where AbsEntry='" & StrClean(pAbsentry) & "'")
            With pContratDeService.UserFields.Fields
                If Not oRs.EoF Then
                    .Item("U_IXVINOR_RIB_ID").Value = oRs.Fields.Item("AbsEntry").Value.ToString
                    .Item("U_IXVINOR_RIB_NAME").Value = oRs.Fields.Item("AcctName").Value.ToString
                    .Item("U_IXVINOR_RIB_BANK").Value = oRs.Fields.Item("BankCode").Value.ToString
                    .Item("U_IXVINOR_RIB_BRCH").Value = oRs.Fields.Item("Branch").Value.ToString
                    .Item("U_IXVINOR_RIB_ACCT").Value = oRs.Fields.Item("Account").Value.ToString
                    .Item("U_IXVINOR_RIB_KEY").Value = oRs.Fields.Item("ControlKey").Value.ToString
                    .Item("U_IXVINOR_RIB_BIC").Value = oRs.Fields.Item("SwiftNum").Value.ToString
                    .Item("U_IXVINOR_RIB_IBAN").Value = oRs.Fields.Item("IBAN").Value.ToString
                    .Item("U_IXVINOR_RUM_NO").Value = pMandatNum
                Else
                    .Item("U_IXVINOR_RIB_ID").Value = ""
                    .Item("U_IXVINOR_RIB_NAME").Value = ""
                    .Item("U_IXVINOR_RIB_BANK").Value = ""
                    .Item("U_IXVINOR_RIB_BRCH").Value = ""
                    .Item("U_IXVINOR_RIB_ACCT").Value = ""
                    .Item("U_IXVINOR_RIB_KEY").Value = ""
                    .Item("U_IXVINOR_RIB_BIC").Value = ""
                    .Item("U_IXVINOR_RIB_IBAN").Value = ""
                    .Item("U_IXVINOR_RUM_NO").Value = ""
                End If
            End With
        Else
            ' Reads back U_GIE_RUM after the update above, so the contract gets the new mandate
            ' together with the GIE IBAN and BIC. The account-specific fields are left blank.
            oRs.DoQuery("Select U_GIE_RUM, U_GIE_IBAN, U_GIE_BIC FROM OCRD where CardCode ='" + StrClean(pContratDeService.CustomerCode) + "'")
            With pContratDeService.UserFields.Fields
                .Item("U_IXVINOR_RIB_ID").Value = ""
                .Item("U_IXVINOR_RIB_NAME").Value = ""
                .Item("U_IXVINOR_RIB_BANK").Value = ""
                .Item("U_IXVINOR_RIB_BRCH").Value = ""
                .Item("U_IXVINOR_RIB_ACCT").Value = ""
                .Item("U_IXVINOR_RIB_KEY").Value = ""
                .Item("U_IXVINOR_RIB_BIC").Value = oRs.Fields.Item("U_GIE_BIC").Value.ToString
                .Item("U_IXVINOR_RIB_IBAN").Value = oRs.Fields.Item("U_GIE_IBAN").Value.ToString
                .Item("U_IXVINOR_RUM_NO").Value = oRs.Fields.Item("U_GIE_RUM").Value.ToString
            End With
        End If
    End Sub

    ''' <summary>
    ''' Warns the user with the customer's specific contract conditions. Nothing is shown when the
    ''' field is null or blank.
    ''' </summary>
    Public Sub ShowContratsConditionsSpecifics(ByVal pCardCode As String)
        Dim sqlstr As String = SBOTools.GetSelect("SELECT ISNULL(U_CT_COND_SPEC,'') FROM OCRD WHERE CardCode='" & StrClean(pCardCode) & "'")
        If sqlstr.Trim <> "" Then
            SBOapp.MessageBox("ATTENTION : Conditions spécifiques du client" + vbCrLf + sqlstr)
        End If
    End Sub
End Module
Namespace My.Resources
    
    ''' <summary>
    ''' Strongly typed access to the LocaOne.Resources string table.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        ''' <summary>
        ''' Created on the first read of ResourceManager and then reused.
        ''' </summary>
        Private resourceMan As Global.System.Resources.ResourceManager
        
        ''' <summary>
        ''' Stays Nothing unless it is set. With Nothing, ResourceManager uses the thread's
        ''' CurrentUICulture.
        ''' </summary>
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '<summary>
        '  Retourne l'instance ResourceManager mise en cache utilisée par cette classe.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' The check and the assignment are not locked, so two threads may each build a
                ' manager; either one can serve lookups.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LocaOne.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '<summary>
        '  Remplace la propriété CurrentUICulture du thread actuel pour toutes
        '  les recherches de ressources à l'aide de cette classe de ressource fortement typée.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
        
        ''' <summary>
        ''' Returns the "WordDisabled" string for resourceCulture, or Nothing when the resource is
        ''' absent.
        ''' </summary>
        Friend ReadOnly Property WordDisabled() As String
            Get
                Return ResourceManager.GetString("WordDisabled", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "8.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        ''' <summary>
        ''' Single shared instance, wrapped by Synchronized so that property access is thread-safe.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)
        
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
        ''' <summary>
        ''' Records whether the shutdown handler was registered, so that it is added only once.
        ''' </summary>
        Private Shared addedHandler As Boolean

        Private Shared addedHandlerLockObject As New Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
            ' Saves only when the application's SaveMySettingsOnExit option is set.
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub
#End If
#End Region
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                
#If _MyType = "WindowsForms" Then
                   ' Double-checked lock: the outer test avoids locking on later reads, and the
                   ' inner test stops a second registration by a thread that was waiting on the
                   ' lock.
                   If Not addedHandler Then
                        SyncLock addedHandlerLockObject
                            If Not addedHandler Then
                                AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                                addedHandler = True
                            End If
                        End SyncLock
                    End If
#End If
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        ''' <summary>
        ''' Entry point for My.Settings, always returning the shared Default instance.
        ''' </summary>
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.LocaOne.My.MySettings
            Get
                Return Global.LocaOne.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
