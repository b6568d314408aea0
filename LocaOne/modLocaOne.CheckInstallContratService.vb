' Sets up user-defined tables and their fields in a SAP Business One company through DI API
' metadata objects. Each function checks with UDTExists and UDFExists before creating anything, so
' calling it again creates only what is still missing. A table is created before its fields,
' because a field's TableName must name an existing user table. Every creation follows the same
' path: get a fresh metadata object from the shared SBOcomp connection, set its properties, call
' Add, pass any non-zero result to Fatal with the company's last error text, then release the COM
' object. The Boolean results tell the caller whether anything new was added.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports LorriNo
Imports IXVINOR_Waiter
Imports ObsaTix


Partial Module modLocaOne
#Region "Declaration"
#Region "SAP"
#End Region

#End Region

    ''' <summary>
    ''' Creates the IXVINOR_ContratService table and each of its eight fields only if it is missing,
    ''' so running it again adds only what is absent. Returns True if at least one table or field
    ''' was created, and False when everything already existed.
    ''' </summary>
    Public Function CheckInstall_IXVINOR_ContratService() As Boolean
        ' UDT is assigned only when the table is missing; otherwise it stays Nothing and is never
        ' used.
        Dim UDT As SAPbobsCOM.UserTablesMD
        ' The function's own name is its return variable; it starts False and each branch below
        ' can only set it to True, so one creation anywhere gives a True result.
        CheckInstall_IXVINOR_ContratService = False

        ' Test Table Contrat Service
        If Not LorriNo.SBOTools.UDTExists("IXVINOR_ContratService") Then

            UDT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            UDT.TableName = "IXVINOR_ContratService"
            UDT.TableDescription = "Extensions contrats de service"
            ' bott_NoObject makes a plain table that is not bound to a user-defined object, so no
            ' object registration has to follow.
            UDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject

            ' Add returns 0 on success; any other code sends the company's error description to
            ' Fatal.
            If UDT.Add <> 0 Then
                Fatal("Impossible de créer la table IXVINOR_ContratService : " & SBOcomp.GetLastErrorDescription)
            End If
            ' Releasing the COM reference at once means only one metadata object is held before
            ' the next GetBusinessObject call below.
            Runtime.InteropServices.Marshal.ReleaseComObject(UDT)
            CheckInstall_IXVINOR_ContratService = True
        End If

        ' #1 NumDevis
        If Not LorriNo.SBOTools.UDFExists("IXVINOR_ContratService", "NumDevis") Then
            ' LocalErr is declared inside each If, so every block has its own copy, used only to
            ' test the Add result.
            Dim LocalErr As Integer

            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_ContratService"
            oUDF.Name = "NumDevis"
            oUDF.Description = "Numéro du devis modèle"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ' EditSize 10 limits the numeric field to ten digits.
            oUDF.EditSize = 10

            LocalErr = oUDF.Add
            If LocalErr <> 0 Then Fatal("Impossible de créer le champ 'NumDevis' pour la table 'IXVINOR_ContratService' : " & SBOcomp.GetLastErrorDescription())
            Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            CheckInstall_IXVINOR_ContratService = True
        End If

        ' #2 FrequQte
        If Not LorriNo.SBOTools.UDFExists("IXVINOR_ContratService", "FrequQte") Then
            Dim LocalErr As Integer

            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_ContratService"
            oUDF.Name = "FrequQte"
            oUDF.Description = "Frequence (qte)"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ' DefaultValue is always passed as text, even for a numeric field, so "1" here stands
            ' for the number 1.
            oUDF.DefaultValue = "1"

            LocalErr = oUDF.Add
            If LocalErr <> 0 Then Fatal("Impossible de créer le champ 'FrequQte' pour la table 'IXVINOR_ContratService' : " & SBOcomp.GetLastErrorDescription())
            Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            CheckInstall_IXVINOR_ContratService = True
        End If

        ' #3 FrequUnite
        If Not LorriNo.SBOTools.UDFExists("IXVINOR_ContratService", "FrequUnite") Then
            Dim LocalErr As Integer

            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_ContratService"
            oUDF.Name = "FrequUnite"
            oUDF.Description = "Frequence (unité)"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 1
            ' ValidValues keeps a current entry and Add() appends a new empty one after it, so the
            ' four codes J, S, M and A need only three Add calls and A stays in the current entry.
            oUDF.ValidValues.Value = "J"
            oUDF.ValidValues.Description = "Jour(s)"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "S"
            oUDF.ValidValues.Description = "Semaine(s)"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "M"
            oUDF.ValidValues.Description = "Mois"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "A"
            oUDF.ValidValues.Description = "An(s)"
            ' The default must be one of the valid codes; M is among the four set above.
            oUDF.DefaultValue = "M"

            LocalErr = oUDF.Add
            If LocalErr <> 0 Then Fatal("Impossible de créer le champ 'FrequUnite' pour la table 'IXVINOR_ContratService' : " & SBOcomp.GetLastErrorDescription())
            Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            CheckInstall_IXVINOR_ContratService = True
        End If

        ' #4 TypeDoc
        If Not LorriNo.SBOTools.UDFExists("IXVINOR_ContratService", "TypeDoc") Then
            Dim LocalErr As Integer

            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_ContratService"
            oUDF.Name = "TypeDoc"
            oUDF.Description = "Type de doc généré"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Size 1 fits exactly the single-letter codes C, L and F listed below.
            oUDF.Size = 1
            oUDF.ValidValues.Value = "C"
            oUDF.ValidValues.Description = "Commande"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "L"
            oUDF.ValidValues.Description = "Livraison"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "F"
            oUDF.ValidValues.Description = "Facture"
            ' Same pattern as FrequUnite: three codes, two Add calls, and F left current and used
            ' as the default.
            oUDF.DefaultValue = "F"

            LocalErr = oUDF.Add
            If LocalErr <> 0 Then Fatal("Impossible de créer le champ 'TypeDoc' pour la table 'IXVINOR_ContratService' : " & SBOcomp.GetLastErrorDescription())
            Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            CheckInstall_IXVINOR_ContratService = True
        End If

        ' #5 JourGen
        If Not LorriNo.SBOTools.UDFExists("IXVINOR_ContratService", "JourGen") Then
            Dim LocalErr As Integer

            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_ContratService"
            oUDF.Name = "JourGen"
            oUDF.Description = "Jour Génération"
            ' No EditSize is set, so the platform's default size for numeric fields applies.
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric

            LocalErr = oUDF.Add
            If LocalErr <> 0 Then Fatal("Impossible de créer le champ 'JourGen' pour la table 'IXVINOR_ContratService' : " & SBOcomp.GetLastErrorDescription())
            Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            CheckInstall_IXVINOR_ContratService = True
        End If

        ' #6 Souche
        If Not LorriNo.SBOTools.UDFExists("IXVINOR_ContratService", "Souche") Then
            Dim LocalErr As Integer

            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_ContratService"
            oUDF.Name = "Souche"
            oUDF.Description = "Souche"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Size 10 allows up to ten characters of text.
            oUDF.Size = 10

            LocalErr = oUDF.Add
            If LocalErr <> 0 Then Fatal("Impossible de créer le champ 'Souche' pour la table 'IXVINOR_ContratService' : " & SBOcomp.GetLastErrorDescription())
            Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            CheckInstall_IXVINOR_ContratService = True
        End If

        ' #7 Alerte
        If Not LorriNo.SBOTools.UDFExists("IXVINOR_ContratService", "AlerteTxt") Then
            Dim LocalErr As Integer

            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_ContratService"
            oUDF.Name = "AlerteTxt"
            oUDF.Description = "Alerte"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' 250 characters is the largest length requested in this file.
            oUDF.Size = 250

            LocalErr = oUDF.Add
            If LocalErr <> 0 Then Fatal("Impossible de créer le champ 'AlerteTxt' pour la table 'IXVINOR_ContratService' : " & SBOcomp.GetLastErrorDescription())
            Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            CheckInstall_IXVINOR_ContratService = True
        End If

        ' #8 Alerte
        If Not LorriNo.SBOTools.UDFExists("IXVINOR_ContratService", "AlerteDate") Then
            Dim LocalErr As Integer

            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_ContratService"
            oUDF.Name = "AlerteDate"
            oUDF.Description = "Date de l'alerte"
            ' A db_Date field takes no Size or EditSize.
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Date

            LocalErr = oUDF.Add
            If LocalErr <> 0 Then Fatal("Impossible de créer le champ 'AlerteDate' pour la table 'IXVINOR_ContratService' : " & SBOcomp.GetLastErrorDescription())
            Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            CheckInstall_IXVINOR_ContratService = True
        End If

    End Function

    ''' <summary>
    ''' Creates only the IXVINOR_AgencesInt table, with no user fields. Returns True only when the
    ''' table was created here.
    ''' </summary>
    Public Function CheckInstall_IXVINOR_AgencesInt() As Boolean
        ' This function checks no fields, so True means exactly that the table itself was created.
        CheckInstall_IXVINOR_AgencesInt = False
        ' Test Table Agences Internes
        If Not LorriNo.SBOTools.UDTExists("IXVINOR_AgencesInt") Then
            Dim UDT As SAPbobsCOM.UserTablesMD
            UDT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)

            UDT.TableName = "IXVINOR_AgencesInt"
            UDT.TableDescription = "Agences Internes"
            UDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject

            If UDT.Add <> 0 Then
                Fatal("Impossible de créer la table IXVINOR_AgencesInt : " & SBOcomp.GetLastErrorDescription)
            End If
            Runtime.InteropServices.Marshal.ReleaseComObject(UDT)
            CheckInstall_IXVINOR_AgencesInt = True
        End If
    End Function

    ''' <summary>
    ''' Creates the IXVINOR_DealFE table and its two duration fields in months. Returns True if
    ''' anything was created. Default durations are loaded only in the same run that creates
    ''' DureeTotale.
    ''' </summary>
    Public Function CheckInstall_IXVINOR_DealFE() As Boolean
        Dim UDT As SAPbobsCOM.UserTablesMD
        ' LocalErr is declared once here at function level and shared by both field blocks.
        Dim LocalErr As Integer

        CheckInstall_IXVINOR_DealFE = False
        ' Test Table Deal FE service
        If Not LorriNo.SBOTools.UDTExists("IXVINOR_DealFE") Then
            UDT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)

            UDT.TableName = "IXVINOR_DealFE"
            UDT.TableDescription = "Engagements FE"
            UDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject

            If UDT.Add <> 0 Then
                Fatal("Impossible de créer la table IXVINOR_DealFE : " & SBOcomp.GetLastErrorDescription)
            End If
            Runtime.InteropServices.Marshal.ReleaseComObject(UDT)
            CheckInstall_IXVINOR_DealFE = True
        End If

        ' #1 Durée initialie
        If Not LorriNo.SBOTools.UDFExists("IXVINOR_DealFE", "DureeInitiale") Then
            ' The field blocks run even when the table already existed, so a table created in an
            ' earlier run still gets any field added later.
            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DealFE"
            oUDF.Name = "DureeInitiale"
            oUDF.Description = "Duree initiale en mois"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric

            LocalErr = oUDF.Add
            If LocalErr <> 0 Then
                Fatal("Impossible de créer le champ 'DureeInitiale' pour la table 'IXVINOR_DealFE' : " & SBOcomp.GetLastErrorDescription())
            End If
            Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            CheckInstall_IXVINOR_DealFE = True
        End If

        ' #2 Durée totale
        If Not LorriNo.SBOTools.UDFExists("IXVINOR_DealFE", "DureeTotale") Then
            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DealFE"
            oUDF.Name = "DureeTotale"
            oUDF.Description = "Duree totale en mois"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric

            LocalErr = oUDF.Add
            If LocalErr <> 0 Then
                Fatal("Impossible de créer le champ 'DureeTotale' pour la table 'IXVINOR_DealFE' : " & SBOcomp.GetLastErrorDescription())
            End If
            Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            CheckInstall_IXVINOR_DealFE = True

            ' Chargement données valeur par défaut
            LorriNo.SBOTools.SQLExec("UPDATE [@IXVINOR_DEALFE] SET U_DureeInitiale=48, U_DureeTotale=84")
        End If

    End Function

    ''' <summary>
    ''' Creates the IXVINOR_LocaOne_MotPrl table and its Actif field when they are missing. Returns
    ''' True if either one was created in this call.
    ''' </summary>
    Public Function CheckInstall_IXVINOR_LocaOne_MotPrl() As Boolean
        CheckInstall_IXVINOR_LocaOne_MotPrl = False
        ' Test Table Motif prolongation
        If Not LorriNo.SBOTools.UDTExists("IXVINOR_LocaOne_MotPrl") Then
            Dim UDT As SAPbobsCOM.UserTablesMD
            UDT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)

            UDT.TableName = "IXVINOR_LocaOne_MotPrl"
            UDT.TableDescription = "Motifs prolongation"
            UDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject

            If UDT.Add <> 0 Then
                Fatal("Impossible de créer la table IXVINOR_LocaOne_MotPrl : " & SBOcomp.GetLastErrorDescription)
            End If
            Runtime.InteropServices.Marshal.ReleaseComObject(UDT)
            CheckInstall_IXVINOR_LocaOne_MotPrl = True
        End If

        ' #1 Actif
        If Not LorriNo.SBOTools.UDFExists("IXVINOR_LocaOne_MotPrl", "Actif") Then
            Dim LocalErr As Integer
            ' oUDF is scoped to this block and released before the function ends, so no metadata
            ' object is held afterwards.
            Dim oUDF As SAPbobsCOM.UserFieldsMD
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_LocaOne_MotPrl"
            oUDF.Name = "Actif"
            oUDF.Description = "Actif"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 1
            ' Two codes need one Add call between them; N stays in the current entry. Rows created
            ' without a value get Y through the default.
            oUDF.ValidValues.Value = "Y"
            oUDF.ValidValues.Description = "Oui"
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = "N"
            oUDF.ValidValues.Description = "Non"
            oUDF.DefaultValue = "Y"

            LocalErr = oUDF.Add
            ' As in the other blocks, a failed Add reports the field and table names together with
            ' the company's error text.
            If LocalErr <> 0 Then Fatal("Impossible de créer le champ 'Actif' pour la table 'IXVINOR_LocaOne_MotPrl' : " & SBOcomp.GetLastErrorDescription())
            Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
            CheckInstall_IXVINOR_LocaOne_MotPrl = True
        End If

    End Function

End Module
