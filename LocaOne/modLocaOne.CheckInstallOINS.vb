' Sets up, through the SAP Business One DI API, the user-defined fields this add-in needs on the
' system tables OINS and OITM, and creates the IXVINOR_Chantiers user table with its columns. Each
' of the three CheckInstall functions repeats one sequence for every field or table. It asks
' LorriNo.SBOTools whether the item already exists and, only if it does not, obtains a metadata
' object from SBOcomp, fills it in and calls Add. Any nonzero result goes to Fatal together with
' the last DI API error text, and the COM object is then released. Nothing already present is
' altered or removed. The functions share only the SBOcomp connection, and each returns a Boolean
' that reports whether any creation block ran.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports ObsaTix
Imports BelmeZo
Imports IXVINOR_Waiter

Imports System.Windows.Forms

Partial Module modLocaOne

#Region "CheckInstall DB"

    ''' <summary>
    ''' H is the length shared by IXVINOR_Deal (as Size) and IXVINOR_MotifPrl (as EditSize).
    ''' Changing it affects only fields created afterwards, because fields that already exist are
    ''' skipped and never altered.
    ''' </summary>

#Region "Tables systèmes"

#Region "OINS"

    ''' <summary>
    ''' Checks twelve OINS fields in a fixed order and creates each one that is absent. Three of
    ''' them link to user tables, so those tables must be installed before this call. Because
    ''' existing fields are skipped, calling it again after a partial failure only attempts the
    ''' fields that are still missing.
    ''' </summary>
    Public Function CheckInstall_OINS() As Boolean

        ' Stays False unless a creation block below runs to its end, so a second call on a
        ' database that is already installed returns False.
        Dim out As Boolean = False
        Dim Rtn As Integer
        ' One variable serves every field. Each block assigns it a fresh object and releases that
        ' object before the next block requests another.
        Dim oCustomObject As SAPbobsCOM.UserFieldsMD


        ' Existence is the only check made. A field that already exists with a different type or
        ' length is left exactly as it is.
        If LorriNo.SBOTools.UDFExists("OINS", "IXVINOR_Agence") = False Then

            ' GetBusinessObject returns a plain Object, and the CType to UserFieldsMD gives typed
            ' access to the field metadata properties set below.
            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "OINS"
            oCustomObject.Name = "IXVINOR_Agence"
            oCustomObject.Description = "Agence"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCustomObject.Size = 100
            ' Add returns 0 on success and a nonzero DI API error code otherwise. Rtn is kept only
            ' so it can be tested on the next line.
            Rtn = oCustomObject.Add

            ' GetLastErrorDescription is read immediately after Add, so the message carries the
            ' error from this call and not from a later DI API operation.
            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_Agence' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)

            ' The DI API expects a metadata object to be released before another metadata object
            ' is requested. If this one stayed referenced, the next field's Add would fail.
            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        ' This is the first field that depends on another table. If IXVINOR_AgencesInt is missing,
        ' creation stops failing here, while IXVINOR_Agence, added just above, stays in place. A
        ' later rerun then picks up from this field.
        If LorriNo.SBOTools.UDFExists("OINS", "IXVINOR_AgenceInt") = False Then

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "OINS"
            oCustomObject.Name = "IXVINOR_AgenceInt"
            oCustomObject.Description = "Agence Interne"
            ' A field with a LinkedTable can only be added once that user table exists.
            ' "IXVINOR_AgencesInt" must therefore be installed before this method runs.
            oCustomObject.LinkedTable = "IXVINOR_AgencesInt"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCustomObject.Size = 8
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_AgenceInt' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        If LorriNo.SBOTools.UDFExists("OINS", "IXVINOR_HistoChantier") = False Then

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "OINS"
            oCustomObject.Name = "IXVINOR_HistoChantier"
            oCustomObject.Description = "Historique Chantiers"
            ' A memo field takes no length, unlike the alphanumeric fields around it.
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_HistoChantier' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        If LorriNo.SBOTools.UDFExists("OINS", "IXVINOR_DmdRestitu") = False Then

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "OINS"
            oCustomObject.Name = "IXVINOR_DmdRestitu"
            oCustomObject.Description = "Restitution demandée"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' A length of 1 holds exactly the one-character codes "Y" and "N" declared next.
            oCustomObject.Size = 1

            ' ValidValues already holds one line, which these two assignments fill. Add() then
            ' appends a new empty line for the next pair, so the final pair ("N", "Non") is
            ' submitted with the field's own Add and needs no further ValidValues.Add().
            oCustomObject.ValidValues.Value = "Y"
            oCustomObject.ValidValues.Description = "Oui"
            oCustomObject.ValidValues.Add()
            oCustomObject.ValidValues.Value = "N"
            oCustomObject.ValidValues.Description = "Non"

            ' The default "N" is one of the two values declared above, so rows that do not set
            ' this field read as "Non".
            oCustomObject.DefaultValue = "N"

            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_DmdRestitu' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        If LorriNo.SBOTools.UDFExists("OINS", "IXVINOR_RestDate") = False Then

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "OINS"
            oCustomObject.Name = "IXVINOR_RestDate"
            oCustomObject.Description = "Date restitution prévue"
            ' Date fields take no length setting.
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Date
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_RestDate' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If


        If LorriNo.SBOTools.UDFExists("OINS", "IXVINOR_RestInfos") = False Then

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "OINS"
            oCustomObject.Name = "IXVINOR_RestInfos"
            oCustomObject.Description = "Infos restitution"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCustomObject.Size = 254
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_RestInfos' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        If LorriNo.SBOTools.UDFExists("OINS", "IXVINOR_Deal") = False Then

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "OINS"
            oCustomObject.Name = "IXVINOR_Deal"
            oCustomObject.Description = "Engagements"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCustomObject.Size = H
            ' As with the other linked fields, "IXVINOR_DealFE" must already exist when this Add
            ' runs.
            oCustomObject.LinkedTable = "IXVINOR_DealFE"
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_Deal' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        If LorriNo.SBOTools.UDFExists("OINS", "IXVINOR_RemplPar") = False Then

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "OINS"
            oCustomObject.Name = "IXVINOR_RemplPar"
            oCustomObject.Description = "Remplacé par"
            ' No length is set, so the DI API default for numeric fields applies.
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_RemplPar' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        If LorriNo.SBOTools.UDFExists("OINS", "IXVINOR_MotifPrl") = False Then

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "OINS"
            oCustomObject.Name = "IXVINOR_MotifPrl"
            oCustomObject.Description = "Motif dernière prolongation"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCustomObject.EditSize = H
            ' "IXVINOR_LocaOne_MotPrl" must already exist as a user table when this Add runs.
            oCustomObject.LinkedTable = "IXVINOR_LocaOne_MotPrl"
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_MotifPrl' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        If LorriNo.SBOTools.UDFExists("OINS", "IXVINOR_EvtGel") = False Then

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "OINS"
            oCustomObject.Name = "IXVINOR_EvtGel"
            oCustomObject.Description = "Evènement de gel"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Length 1 matches the one-character values "Y" and "N". No DefaultValue is set here,
            ' unlike IXVINOR_DmdRestitu.
            oCustomObject.EditSize = 1

            ' Same two-line ValidValues sequence as IXVINOR_DmdRestitu. "Y" and "N" become the
            ' only values the field accepts.
            oCustomObject.ValidValues.Value = "Y"
            oCustomObject.ValidValues.Description = "Oui"
            oCustomObject.ValidValues.Add()
            oCustomObject.ValidValues.Value = "N"
            oCustomObject.ValidValues.Description = "Non"

            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_EvtGel' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        If LorriNo.SBOTools.UDFExists("OINS", "IXVINOR_NbMoisFact") = False Then

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "OINS"
            oCustomObject.Name = "IXVINOR_NbMoisFact"
            oCustomObject.Description = "Nb mois facturés"
            ' Numeric with the default length, like IXVINOR_RemplPar.
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_NbMoisFact' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        If LorriNo.SBOTools.UDFExists("OINS", "IXVINOR_NbMoisGel") = False Then

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "OINS"
            oCustomObject.Name = "IXVINOR_NbMoisGel"
            oCustomObject.Description = "Nb mois gelés"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_NbMoisGel' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If


        ' True if any of the twelve blocks ran, which tells the caller that the OINS schema
        ' changed during this call.
        Return out

    End Function

#End Region

#Region "OITM"

    ''' <summary>
    ''' Adds the IXVINOR_ArtMaint field to OITM when it is absent. Returns True only when that
    ''' creation was attempted.
    ''' </summary>
    Public Function CheckInstall_OITM() As Boolean

        Dim out As Boolean = False
        Dim Rtn As Integer


        ' Same check, create, report and release sequence as each OINS block, except that the
        ' metadata variable is declared inside the If and exists only for this creation.
        If LorriNo.SBOTools.UDFExists("OITM", "IXVINOR_ArtMaint") = False Then

            Dim oCustomObject As SAPbobsCOM.UserFieldsMD

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "OITM"
            oCustomObject.Name = "IXVINOR_ArtMaint"
            oCustomObject.Description = "Article maintenance"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCustomObject.Size = 100
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_ArtMaint' pour la table 'OITM' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        ' False when IXVINOR_ArtMaint was already present on OITM.
        Return out

    End Function

#End Region

#End Region

#Region "Tables objets utilisateurs"

#Region "IXVINOR_Chantier"

    ''' <summary>
    ''' Creates the IXVINOR_Chantiers table if it is absent, then adds each missing field. The table
    ''' check comes first because fields cannot be added to a table that does not exist yet. Returns
    ''' True when any creation was attempted.
    ''' </summary>
    Public Function CheckInstall_IXVINOR_Chantiers() As Boolean

        ' out collects creation attempts from both the table itself and its eight fields.
        Dim out As Boolean = False
        Dim Rtn As Integer

        ' The table name is given without the "@" prefix. The DI API stores user tables with "@"
        ' in front, which is why the field checks below use "@IXVINOR_Chantiers".
        If LorriNo.SBOTools.UDTExists("IXVINOR_Chantiers") = False Then

            Dim oCustomObject As SAPbobsCOM.UserTablesMD

            ' UserTablesMD is a different metadata type from the field objects below, but it is
            ' released the same way before the next metadata object is obtained.
            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)

            oCustomObject.TableName = "IXVINOR_Chantiers"
            oCustomObject.TableDescription = "Chantiers"
            ' bott_NoObject makes a plain user table that is not bound to a registered
            ' user-defined object. Like every user table, it receives the standard Code and Name
            ' columns, and the fields below are added on top of those.
            oCustomObject.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            Rtn = oCustomObject.Add

            ' If creating the table fails and execution continues past Fatal, every field block
            ' below targets a table that does not exist, and each of their Add calls fails as
            ' well.
            If Rtn <> 0 Then Fatal("Impossible de créer la table IXVINOR_Chantier : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If


        ' Each field block declares its own variable inside its If. Apart from that, the sequence
        ' matches the OINS fields: a missing field is created, and an existing one is skipped
        ' unchanged.
        If LorriNo.SBOTools.UDFExists("@IXVINOR_Chantiers", "Nom") = False Then

            Dim oCustomObject As SAPbobsCOM.UserFieldsMD

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "@IXVINOR_Chantiers"
            oCustomObject.Name = "Nom"
            oCustomObject.Description = "Nom du chantier"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCustomObject.Size = 100
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'Nom' pour la table '@IXVINOR_Chantiers' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        If LorriNo.SBOTools.UDFExists("@IXVINOR_Chantiers", "CodeCli") = False Then

            Dim oCustomObject As SAPbobsCOM.UserFieldsMD

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "@IXVINOR_Chantiers"
            oCustomObject.Name = "CodeCli"
            oCustomObject.Description = "Code client"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Plain text of up to 50 characters with no LinkedTable, so the database enforces no
            ' link from this value to any other table.
            oCustomObject.Size = 50
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'CodeClient' pour la table '@IXVINOR_Chantiers' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        If LorriNo.SBOTools.UDFExists("@IXVINOR_Chantiers", "Adr1") = False Then

            Dim oCustomObject As SAPbobsCOM.UserFieldsMD

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "@IXVINOR_Chantiers"
            oCustomObject.Name = "Adr1"
            oCustomObject.Description = "Adresse 1"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCustomObject.Size = 100
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'Adr1' pour la table '@IXVINOR_Chantiers' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        If LorriNo.SBOTools.UDFExists("@IXVINOR_Chantiers", "Adr2") = False Then

            Dim oCustomObject As SAPbobsCOM.UserFieldsMD

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "@IXVINOR_Chantiers"
            oCustomObject.Name = "Adr2"
            oCustomObject.Description = "Adresse 2"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCustomObject.Size = 100
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'Adr2' pour la table '@IXVINOR_Chantiers' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        If LorriNo.SBOTools.UDFExists("@IXVINOR_Chantiers", "Adr3") = False Then

            Dim oCustomObject As SAPbobsCOM.UserFieldsMD

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "@IXVINOR_Chantiers"
            oCustomObject.Name = "Adr3"
            oCustomObject.Description = "Adresse 3"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCustomObject.Size = 100
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'Adr3' pour la table '@IXVINOR_Chantiers' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        If LorriNo.SBOTools.UDFExists("@IXVINOR_Chantiers", "CP") = False Then

            Dim oCustomObject As SAPbobsCOM.UserFieldsMD

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "@IXVINOR_Chantiers"
            oCustomObject.Name = "CP"
            oCustomObject.Description = "Code Postal"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The postal code is stored as text of up to 10 characters, so leading zeros are kept.
            oCustomObject.Size = 10
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'CP' pour la table '@IXVINOR_Chantiers' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        If LorriNo.SBOTools.UDFExists("@IXVINOR_Chantiers", "Ville") = False Then

            Dim oCustomObject As SAPbobsCOM.UserFieldsMD

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "@IXVINOR_Chantiers"
            oCustomObject.Name = "Ville"
            oCustomObject.Description = "Ville"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCustomObject.Size = 50
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'Ville' pour la table '@IXVINOR_Chantiers' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If

        If LorriNo.SBOTools.UDFExists("@IXVINOR_Chantiers", "Pays") = False Then

            Dim oCustomObject As SAPbobsCOM.UserFieldsMD

            oCustomObject = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

            oCustomObject.TableName = "@IXVINOR_Chantiers"
            oCustomObject.Name = "Pays"
            oCustomObject.Description = "Pays"
            oCustomObject.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Pays is limited to 20 characters, shorter than the 50 used for Ville.
            oCustomObject.Size = 20
            Rtn = oCustomObject.Add

            If Rtn <> 0 Then Fatal("Impossible de créer le champ 'Pays' pour la table '@IXVINOR_Chantiers' : " & SBOcomp.GetLastErrorDescription)

            Runtime.InteropServices.Marshal.ReleaseComObject(oCustomObject)

            out = True

        End If


        ' Returns True if the table or any of its eight fields was created in this call. False
        ' means all nine were already present.
        Return out

    End Function

#End Region

#End Region

#End Region


End Module
