' Checks for, and creates when missing, the SAP Business One user table and user fields that
' LocaOne needs, then fills the operation types table with default rows. Each function asks
' LorriNo.SBOTools whether a table or field already exists and builds only the missing ones,
' through metadata objects taken from the shared SBOcomp connection. Each returns True when it
' created a structure, so calling them again on a database that already has everything creates
' nothing. Within the operation types check, the table and its fields are created before any rows
' are inserted, because the inserts write to those columns.
#Region "Imports"
Imports System.Data.SqlClient
Imports BelmeZo
#End Region

Module modLocaOne

#Region "Variables Globales"
    ''' <summary>
    ''' Company connection shared by every function here. Each one gets its metadata objects from it
    ''' and reads its last error text after a failed Add, so it must be assigned and connected
    ''' before any check runs.
    ''' </summary>
    Public SBOcomp As SAPbobsCOM.Company
#End Region

#Region "Check installation des champs et tables"
    ''' <summary>
    ''' Makes sure the operation types user table, its four fields and its reference rows exist. It
    ''' returns True only when the table or a field was created, because inserting rows never sets
    ''' l_rtn.
    ''' </summary>
    Public Function CheckInstall_IXVINOR_LocaOne_TypOp() As Boolean
        Dim l_rtn As Boolean = False
        Dim l_ret As Integer
        'Table
        If Not LorriNo.SBOTools.UDTExists("IXVINOR_LocaOne_TypOp") Then
            Dim odt As SAPbobsCOM.UserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)

            odt.TableName = "IXVINOR_LocaOne_TypOp"
            odt.TableDescription = "Types d'opérations"
            ' bott_NoObject makes a plain user table with Code and Name columns that is not bound
            ' to a registered object. The rows inserted below put the same value in Code and Name.
            odt.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ' Add returns 0 on success. Any other value is an error code, and the readable message
            ' is taken from the company's last error.
            l_ret = odt.Add
            If l_ret <> 0 Then Fatal("Impossible de créer la table IXVINOR_LocaOne_TypOp : " & SBOcomp.GetLastErrorDescription)
            ' Releasing the COM metadata object right after use means it is not still held when
            ' the next field object is requested.
            Runtime.InteropServices.Marshal.ReleaseComObject(odt)
            l_rtn = True
        End If

        'Champs
        Dim oudf As SAPbobsCOM.UserFieldsMD

        'Libelle de l'opération.
        If Not LorriNo.SBOTools.UDFExists("IXVINOR_LocaOne_TypOp", "Libelle") Then 'Libelle de l'opération.
            oudf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oudf.TableName = "IXVINOR_LocaOne_TypOp"
            oudf.Name = "Libelle"
            oudf.Description = "Libellé de l'opération"
            oudf.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oudf.Size = 200
            l_ret = oudf.Add
            If l_ret <> 0 Then Fatal("Impossible de créer le champ 'Libelle' pour la table 'IXVINOR_LocaOne_TypOp' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(oudf)
            l_rtn = True
        End If

        'Requiert une activité.
        If Not LorriNo.SBOTools.UDFExists("IXVINOR_LocaOne_TypOp", "ReqAct") Then 'Requiert une activité.
            oudf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oudf.TableName = "IXVINOR_LocaOne_TypOp"
            oudf.Name = "ReqAct"
            oudf.Description = "Requiert une activité"
            oudf.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oudf.Size = 1
            ' A one-character field (Size = 1) whose allowed values are O for Oui and N for Non.
            oudf.ValidValues.Value = "O"
            oudf.ValidValues.Description = "Oui"
            oudf.ValidValues.Add()
            oudf.ValidValues.Value = "N"
            oudf.ValidValues.Description = "Non"
            l_ret = oudf.Add
            If l_ret <> 0 Then Fatal("Impossible de créer le champ 'ReqAct' pour la table 'IXVINOR_LocaOne_TypOp' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(oudf)
            l_rtn = True
        End If

        'Sujet de l'activité.
        If Not LorriNo.SBOTools.UDFExists("IXVINOR_LocaOne_TypOp", "SujetAct") Then 'Sujet de l'activité.
            oudf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oudf.TableName = "IXVINOR_LocaOne_TypOp"
            oudf.Name = "SujetAct"
            oudf.Description = "Sujet de l'activité"
            oudf.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oudf.Size = 250
            l_ret = oudf.Add
            If l_ret <> 0 Then Fatal("Impossible de créer le champ 'SujetAct' pour la table 'IXVINOR_LocaOne_TypOp' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(oudf)
            l_rtn = True
        End If

        'Vérifie sujet de l'act.
        If Not LorriNo.SBOTools.UDFExists("IXVINOR_LocaOne_TypOp", "ChkSujetAct") Then 'Vérifie sujet de l'act.
            oudf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oudf.TableName = "IXVINOR_LocaOne_TypOp"
            oudf.Name = "ChkSujetAct"
            oudf.Description = "Vérifie sujet de l'act."
            oudf.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oudf.Size = 1
            oudf.ValidValues.Value = "O"
            oudf.ValidValues.Description = "Oui"
            oudf.ValidValues.Add()
            oudf.ValidValues.Value = "N"
            oudf.ValidValues.Description = "Non"
            l_ret = oudf.Add
            If l_ret <> 0 Then Fatal("Impossible de créer le champ 'ChkSujetAct' pour la table 'IXVINOR_LocaOne_TypOp' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(oudf)
            l_rtn = True
        End If

        ' The count comes back as text and is converted with CDbl. On an empty table 0 < 1, so all
        ' fifteen default types are inserted in one batch. If the table already holds even one
        ' row, none of them are inserted, and deleted defaults are not restored.
        If CDbl(LorriNo.SBOTools.GetSelect("SELECT COUNT(*) FROM [@IXVINOR_LocaOne_TypOp]")) < 1 Then ' Dans ce cas, audit a effectué la création des tables mais pas alimenté la table.
            ' The statements are joined back to back and sent in a single call. The @ prefix and
            ' the U_ column names are how Business One names a user table and its user fields in
            ' SQL. The doubled apostrophe in d''entretien escapes it inside the SQL literal. Rows
            ' with ChkSujetAct N, such as AssDES, have a NULL subject.
            Dim l_strrq As String = "INSERT [dbo].[@IXVINOR_LOCAONE_TYPOP] ([Code], [Name], [U_Libelle], [U_ReqAct], [U_SujetAct], [U_ChkSujetAct]) VALUES (N'AssDES', N'AssDES', N'Destruction', N'O', NULL, N'N')" & _
           "INSERT [dbo].[@IXVINOR_LOCAONE_TYPOP] ([Code], [Name], [U_Libelle], [U_ReqAct], [U_SujetAct], [U_ChkSujetAct]) VALUES (N'AssDGEL', N'AssDGEL', N'Dégel', N'O', NULL, N'N')" & _
    "INSERT [dbo].[@IXVINOR_LOCAONE_TYPOP] ([Code], [Name], [U_Libelle], [U_ReqAct], [U_SujetAct], [U_ChkSujetAct]) VALUES (N'AssECH', N'AssECH', N'Echange', N'O', N'Echange', N'O')" & _
    "INSERT [dbo].[@IXVINOR_LOCAONE_TYPOP] ([Code], [Name], [U_Libelle], [U_ReqAct], [U_SujetAct], [U_ChkSujetAct]) VALUES (N'AssGEL', N'AssGEL', N'Gel', N'O', N'Gel', N'O')" & _
    "INSERT [dbo].[@IXVINOR_LOCAONE_TYPOP] ([Code], [Name], [U_Libelle], [U_ReqAct], [U_SujetAct], [U_ChkSujetAct]) VALUES (N'AssMES', N'AssMES', N'Mise en service', N'O', N'Mise en service', N'O')" & _
    "INSERT [dbo].[@IXVINOR_LOCAONE_TYPOP] ([Code], [Name], [U_Libelle], [U_ReqAct], [U_SujetAct], [U_ChkSujetAct]) VALUES (N'AssMESE', N'AssMESE', N'Creation contrat d''entretien', N'O', N'Mise en service', N'O')" & _
    "INSERT [dbo].[@IXVINOR_LOCAONE_TYPOP] ([Code], [Name], [U_Libelle], [U_ReqAct], [U_SujetAct], [U_ChkSujetAct]) VALUES (N'AssPRL', N'AssPRL', N'Prolongation', N'O', N'Prolongation', N'O')" & _
    "INSERT [dbo].[@IXVINOR_LOCAONE_TYPOP] ([Code], [Name], [U_Libelle], [U_ReqAct], [U_SujetAct], [U_ChkSujetAct]) VALUES (N'AssPRLE', N'AssPRLE', N'Prolongation (Entretien)', N'O', N'Prolongation', N'O')" & _
    "INSERT [dbo].[@IXVINOR_LOCAONE_TYPOP] ([Code], [Name], [U_Libelle], [U_ReqAct], [U_SujetAct], [U_ChkSujetAct]) VALUES (N'AssREN', N'AssREN', N'Renouvellement', N'O', NULL, N'N')" & _
    "INSERT [dbo].[@IXVINOR_LOCAONE_TYPOP] ([Code], [Name], [U_Libelle], [U_ReqAct], [U_SujetAct], [U_ChkSujetAct]) VALUES (N'AssRES', N'AssRES', N'Demande de restitution', N'O', N'Restitution', N'O')" & _
    "INSERT [dbo].[@IXVINOR_LOCAONE_TYPOP] ([Code], [Name], [U_Libelle], [U_ReqAct], [U_SujetAct], [U_ChkSujetAct]) VALUES (N'AssRIN', N'AssRIN', N'Réintégration en stock', N'O', NULL, N'N')" & _
    "INSERT [dbo].[@IXVINOR_LOCAONE_TYPOP] ([Code], [Name], [U_Libelle], [U_ReqAct], [U_SujetAct], [U_ChkSujetAct]) VALUES (N'AssRUPT', N'AssRUPT', N'Rupture', N'O', N'Rupture', N'O')" & _
    "INSERT [dbo].[@IXVINOR_LOCAONE_TYPOP] ([Code], [Name], [U_Libelle], [U_ReqAct], [U_SujetAct], [U_ChkSujetAct]) VALUES (N'AssRUPTE', N'AssRUPTE', N'Rupture (Entretient)', N'O', N'Rupture', N'O')" & _
    "INSERT [dbo].[@IXVINOR_LOCAONE_TYPOP] ([Code], [Name], [U_Libelle], [U_ReqAct], [U_SujetAct], [U_ChkSujetAct]) VALUES (N'AssTRF', N'AssTRF', N'Transfert', N'O', N'Transfert', N'O')" & _
    "INSERT [dbo].[@IXVINOR_LOCAONE_TYPOP] ([Code], [Name], [U_Libelle], [U_ReqAct], [U_SujetAct], [U_ChkSujetAct]) VALUES (N'AssTRFE', N'AssTRFE', N'Transfert (Entretien)', N'O', N'Transfert', N'O')"
            LorriNo.SBOTools.SQLExec(l_strrq)
            ' Called with True only right after the fifteen-row seed.
            BuildFMSActivites(True)
        End If

        ' AssREND is checked on its own, so it is added wherever it is missing, including tables
        ' the seed above skipped because they already had rows. The result is compared as text
        ' with "1", so any other result, including no row, leads to the insert. On a fresh
        ' database both blocks run, so BuildFMSActivites is called first with True and then with
        ' False.
        If LorriNo.SBOTools.GetSelect("SELECT 1 from [@IXVINOR_LocaOne_TypOp] where Code = N'AssREND'") <> "1" Then
            Dim l_strrq As String = "INSERT [dbo].[@IXVINOR_LOCAONE_TYPOP] ([Code], [Name], [U_Libelle], [U_ReqAct], [U_SujetAct], [U_ChkSujetAct]) VALUES (N'AssREND', N'AssREND', N'Renouvellement matériel engagé', N'O', '', N'N')"
            LorriNo.SBOTools.SQLExec(l_strrq)
            BuildFMSActivites(False)
        End If

        ' True means at least one table or field was created during this call.
        Return l_rtn
    End Function
    ''' <summary>
    ''' Adds two user fields to the activities table OCLG: an operation number and an operation
    ''' type. It returns True when either one was created, and False when both already existed.
    ''' </summary>
    Public Function CheckInstall_OCLG() As Boolean
        Dim l_rtn As Boolean = False
        Dim l_ret As Integer
        Dim oudf As SAPbobsCOM.UserFieldsMD
        'Champs

        'Numéro d'opération.
        If Not LorriNo.SBOTools.UDFExists("OCLG", "IXVINOR_LOCAONE_OPNUM") Then
            oudf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oudf.TableName = "OCLG"
            oudf.Name = "IXVINOR_LOCAONE_OPNUM"
            oudf.Description = "Numéro d'opération"
            ' Numeric field for the operation number. Unlike the alphanumeric fields, no Size is
            ' set for it.
            oudf.Type = SAPbobsCOM.BoFieldTypes.db_Numeric

            l_ret = oudf.Add
            If l_ret <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_LOCAONE_OPNUM' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(oudf)
            l_rtn = True
        End If

        'Type d'opération.
        If Not LorriNo.SBOTools.UDFExists("OCLG", "IXVINOR_LOCAONE_OPTYP") Then
            oudf = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oudf.TableName = "OCLG"
            oudf.Name = "IXVINOR_LOCAONE_OPTYP"
            oudf.Description = "Type d'opération"
            oudf.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Size 8 matches the longest seeded type code: AssRUPTE has 8 characters, while
            ' AssREND, AssMESE and AssPRLE have 7. A longer code added to the types table would
            ' not fit here.
            oudf.Size = 8

            l_ret = oudf.Add
            If l_ret <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_LOCAONE_OPTYP' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(oudf)
            l_rtn = True
        End If

        Return l_rtn
    End Function
    ''' <summary>
    ''' Adds the prolongation reason field to the quotation lines table QUT1 when it is missing. It
    ''' returns True only when the field was created on this call.
    ''' </summary>
    Public Function CheckInstall_QUT1() As Boolean
        Dim l_rtn As Boolean = False
        If Not LorriNo.SBOTools.UDFExists("QUT1", "IXVINOR_LOCAONE_MOTPR") Then 'Motif Prolongation.
            Dim l_ret As Integer
            Dim oudf As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oudf.TableName = "QUT1"
            oudf.Name = "IXVINOR_LOCAONE_MOTPR"
            oudf.Description = "Motif Prolongation"
            oudf.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oudf.EditSize = H
            ' LinkedTable ties the field to the user table IXVINOR_LocaOne_MotPrl, so the values
            ' entered in it are that table's codes.
            oudf.LinkedTable = "IXVINOR_LocaOne_MotPrl"
            l_ret = oudf.Add
            ' Same error handling as the other checks: a non-zero result from Add is reported with
            ' the company's last error text.
            If l_ret <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_LOCAONE_MOTPR' pour la table 'QUT1' : " & SBOcomp.GetLastErrorDescription)
            Runtime.InteropServices.Marshal.ReleaseComObject(oudf)
            l_rtn = True
        End If
        ' False when the field was already present and nothing was added.
        Return l_rtn
    End Function
#End Region

End Module
