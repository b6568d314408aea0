' Brings the SAP Business One company database up to the schema the LocaOne add-on relies on.
' CheckInstall walks through user tables, user fields, valid values and indexes in a fixed order.
' It tests each one and creates or extends only what is missing, and every structural change
' raises the local _Reboot flag. Next it registers formatted searches and makes sure a placeholder
' item and a placeholder equipment card exist. When _Reboot is set, it turns metadata refresh back
' on, waits for the frmTemoin form to close, runs the OCTR backfill statements queued in
' _RequeteKO and calls the parameters form loader.
Imports System.IO.StringReader
Imports System.IO
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.Serialization
Imports LorriNo

''' <summary>
''' Fonctions générales de LocaOne
''' </summary>
Partial Module modLocaOne

#Region "Install"

  ''' <summary>
  ''' Runs as one pass, in an order where each step can rely on the ones before it. The log table
  ''' comes before any AddLog, and the parameter table comes before its row and columns. Each field
  ''' comes before the valid-value top-ups that reopen it. All metadata work comes before the wait
  ''' that ends with the queued OCTR updates. Failing Add, Update and CreateIndex calls do not
  ''' throw; they return codes, which are handed to Fatal or AddLog together with the DI API error
  ''' text. Only exceptions reach the Catch at the end, where they become a status bar message.
  ''' </summary>
  Public Sub CheckInstall()
    ' Twelve spinner frames for the wait loop near the end. The bar has three slots, and the
    ' marker sits in slot one, then two, then three, turning through the characters |, /, - and \
    ' in each slot. One frame is shown every 250 ms, so a full sweep of the twelve frames takes
    ' three seconds and the status bar text changes four times a second while the loop waits.
    Dim Barre() As String = {"[|  ]", "[/  ]", "[-  ]", "[\  ]", "[ | ]", "[ / ]", "[ - ]", "[ \ ]", "[  |]", "[  /]", "[  -]", "[  \]"}
    ' Index into Barre. It is incremented before each use and reset to 0 once it passes
    ' Barre.Length - 1, which is 11. The first frame shown is therefore index 1, "[/  ]". After
    ' index 11, "[  \]", the next pass wraps to 0, "[|  ]", and the cycle starts again.
    Dim _temoin As Integer = 0
    ' Becomes True once anything in the schema was added or extended during this pass, and it
    ' alone decides whether the reload wait, the queued updates and the parameters form call
    ' happen. The helper calls further down combine it with VB's Or, which evaluates both
    ' operands. Every CheckInstall_ helper therefore still runs when an earlier step has already
    ' set the flag; OrElse would skip them.
    Dim _Reboot As Boolean = False
    ' Holds SQL statements that must wait until the metadata reload is over. Only the two OCTR
    ' date blocks add to it, and only after their Add returned 0. Both of those blocks raise
    ' _Reboot before Add, so whatever is queued here always reaches the loop that executes it,
    ' unless an exception ends the pass first.
    Dim _RequeteKO As New Collection

    Try
      ' Turned off before the first metadata change, so the client does not refresh its metadata
      ' while the long series of fields is being added. Both branches near the end set it back to
      ' True. In the reload branch this happens while frmTemoin is open, and the wait loop then
      ' holds until that form is gone.
      SBOapp.MetadataAutoRefresh = False

      ' The service-contract user table is used as the first-run marker: when it is absent, the
      ' user gets a hint that the coming pass will take a while. The short status message is the
      ' only effect of this test. Nothing else in the method depends on its result.
      If SBOTools.UDTExists("IXVINOR_ContratService") = False Then
        SBOTools.StatusBarSetText("LocaOne : Préparation à la première utilisation... Merci de bien vouloir patienter.", SAPbouiCOM.BoMessageTime.bmt_Short)
      End If

      'Nécessaire dès le début de la procédure car utilisé de suite...
      If SBOTools.InitLogTable() = False Then
        ' A failed initialisation is only logged at level 1, the same level used later for index
        ' failures, and the pass goes on with the licence module and the table helpers. The text
        ' comes from GetLastErrorDescription, which reports the most recent DI API error.
        SBOTools.AddLog("Echec à l'initialisation de la table de log : " & SBOcomp.GetLastErrorDescription, 1)
      End If

      'Module Gestion de licences
      LicenseLib.CheckInstall(_Reboot)

      'Table des contrats de service
      _Reboot = _Reboot Or CheckInstall_IXVINOR_ContratService()

      'Table des agences int
      _Reboot = _Reboot Or CheckInstall_IXVINOR_AgencesInt()

      'Table des chantiers
      _Reboot = _Reboot Or CheckInstall_IXVINOR_Chantiers()

      'Table des FE
      _Reboot = _Reboot Or CheckInstall_IXVINOR_DealFE()

      'Table des motifs
      _Reboot = _Reboot Or CheckInstall_IXVINOR_LocaOne_MotPrl()

      'Champs suplémentaires de la table des num de série
      _Reboot = _Reboot Or CheckInstall_OINS()

      'Champs suplémentaires de la table des articles
      _Reboot = _Reboot Or CheckInstall_OITM()

      'Champs suplémentaires de la table des lignes de devis
      _Reboot = _Reboot Or CheckInstall_QUT1()

      'ID Contrat de la facture
      If SBOTools.UDFExists("OINV", "IXVINOR_ContractID") = False Then
        ' The flag is raised before Add, so it is True even when Add returns an error code. The
        ' numeric field links an invoice to a service contract number and gets the IXVINOR_CtrID
        ' index below.
        _Reboot = True
        ' From here on, each missing field is created inline with the same steps. The block gets a
        ' fresh UserFieldsMD and sets its table, name, description and type, then calls Add. A
        ' non-zero result goes to Fatal with GetLastErrorDescription, and the COM object is
        ' released. A block is skipped entirely when UDFExists already finds the field, so running
        ' the install again after a partial run picks up only the fields that are still missing.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OINV"
        _userfd.Name = "IXVINOR_ContractID"
        _userfd.Description = "Num. Contrat de service"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
        Dim _er As Integer
        ' Add returns 0 on success and an error code otherwise. GetLastErrorDescription is read in
        ' the same branch, before any other DI API call, because it only reports the most recent
        ' error.
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_ContractID' pour la table 'OINV' : " & SBOcomp.GetLastErrorDescription)
        End If
        ' Released after success and after failure alike, before the next block asks SBOcomp for
        ' another metadata object. The DI API is known to reject metadata operations while a
        ' previous UserFieldsMD or UserTablesMD object is still referenced, so every block here
        ' ends with this call.
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If
      If SBOTools.IndexExists("OINV", "IXVINOR_CtrID") = False Then
        ' The index is tested apart from its field, so a database where IXVINOR_ContractID already
        ' exists without the index still gets it. CreateIndex receives the table, the index name
        ' and the column name as declared, without the U_ prefix. An index failure is only logged
        ' at level 1, while field failures go to Fatal. No index block raises _Reboot.
        Dim _er As Integer = SBOTools.CreateIndex("OINV", "IXVINOR_CtrID", "IXVINOR_ContractID", False)
        If _er <> 0 Then
          SBOTools.AddLog("Impossible de créer l'index 'IXVINOR_CtrID' sur la table 'OINV' : " & SBOcomp.GetLastErrorDescription, 1)
        End If
      End If

      'Chantier
      If SBOTools.UDFExists("OINV", "IXVINOR_Chantier") = False Then
        ' Free-text site name on invoices, up to 50 characters. No valid values, default or index
        ' are defined for it, so any text that fits is accepted as typed.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OINV"
        _userfd.Name = "IXVINOR_Chantier"
        _userfd.Description = "Nom du chantier"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 50
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_Chantier' pour la table 'OINV' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Date de début de période
      If SBOTools.UDFExists("OINV", "IXVINOR_DebPer") = False Then
        ' Start of the period the invoice covers, a plain date with no default. Together with
        ' IXVINOR_FinPer below it bounds the period, and each of the two dates gets its own
        ' single-column index, IXVINOR_DebP and IXVINOR_FinP.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OINV"
        _userfd.Name = "IXVINOR_DebPer"
        _userfd.Description = "Date de début de période"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Date
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_DebPer' pour la table 'OINV' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If
      ' Same pattern as the contract index: it is checked on its own and created from the column
      ' name without U_, and a failure is only logged.
      If SBOTools.IndexExists("OINV", "IXVINOR_DebP") = False Then
        Dim _er As Integer = SBOTools.CreateIndex("OINV", "IXVINOR_DebP", "IXVINOR_DebPer", False)
        If _er <> 0 Then
          SBOTools.AddLog("Impossible de créer l'index 'IXVINOR_DebP' sur la table 'OINV' : " & SBOcomp.GetLastErrorDescription, 1)
        End If
      End If

      'Date de fin de période
      If SBOTools.UDFExists("OINV", "IXVINOR_FinPer") = False Then
        ' End date matching IXVINOR_DebPer. Like it, this is a plain date with no default set
        ' here, indexed separately as IXVINOR_FinP.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OINV"
        _userfd.Name = "IXVINOR_FinPer"
        _userfd.Description = "Date de fin de période"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Date
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_FinPer' pour la table 'OINV' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If
      If SBOTools.IndexExists("OINV", "IXVINOR_FinP") = False Then
        Dim _er As Integer = SBOTools.CreateIndex("OINV", "IXVINOR_FinP", "IXVINOR_FinPer", False)
        If _er <> 0 Then
          SBOTools.AddLog("Impossible de créer l'index 'IXVINOR_FinP' sur la table 'OINV' : " & SBOcomp.GetLastErrorDescription, 1)
        End If
      End If

      'MiseEnService
      If SBOTools.UDFExists("OINV", "IXVINOR_MES") = False Then
        ' Yes/no flag on invoices that uses the letters O and N, not Y and N. It is mandatory with
        ' default N, so an invoice that never sets it gets N.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OINV"
        _userfd.Name = "IXVINOR_MES"
        _userfd.Description = "Mis en service"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 1
        ' Valid values are filled through a cursor. O and its label go into the current entry, Add
        ' appends a fresh entry and moves to it, and N with its label fills that entry. The last
        ' pair needs no Add of its own, so two values result here; the same scheme gives four
        ' values in IXVINOR_FUnite with three Add calls.
        _userfd.ValidValues.Value = "O"
        _userfd.ValidValues.Description = "Oui"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "N"
        _userfd.ValidValues.Description = "Non"
        _userfd.DefaultValue = "N"
        _userfd.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_MES' pour la table 'OINV' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Depôt de livraison
      If SBOTools.UDFExists("OINV", "DEP_LIV") = False Then
        ' Delivery department code, 10 characters. Unlike the fields above, this one has no
        ' IXVINOR_ prefix, so code reading it uses U_DEP_LIV.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OINV"
        _userfd.Name = "DEP_LIV"
        _userfd.Description = "Dept. de livraison"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 10
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'DEP_LIV' pour la table 'OINV' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Table des conditions de location
      'Souche
      If SBOTools.UDFExists("OCTT", "IXVINOR_Souche") = False Then
        ' Document series number on the rental terms. It is filled through the Liste_Souches query
        ' below, which offers different series depending on U_IXVINOR_TypeDoc.
        _Reboot = True
        ' Stored as text of up to 10 characters, even though Liste_Souches offers the numeric
        ' NNM1.Series values in its Code column.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTT"
        _userfd.Name = "IXVINOR_Souche"
        _userfd.Description = "Souche"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 10
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_Souche' pour la table 'OCTT' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Frequence (Qte)
      If SBOTools.UDFExists("OCTT", "IXVINOR_FQte") = False Then
        ' Numeric frequency count with a default of 1. The field descriptions pair it with
        ' IXVINOR_FUnite: a count of 3 with unit M reads as every three months.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTT"
        _userfd.Name = "IXVINOR_FQte"
        _userfd.Description = "Frequence (qte)"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
        _userfd.DefaultValue = "1"
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_FQte' pour la table 'OCTT' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Type de document
      If SBOTools.UDFExists("OCTT", "IXVINOR_TypeDoc") = False Then
        ' Document type letter C, F or L, with no default and not mandatory. Liste_Souches
        ' branches on exactly these three letters. An empty value or any other letter makes every
        ' IF in that query false, so the search returns no rows.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTT"
        _userfd.Name = "IXVINOR_TypeDoc"
        _userfd.Description = "Type de document"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 1
        _userfd.ValidValues.Value = "C"
        _userfd.ValidValues.Description = "Commande"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "F"
        _userfd.ValidValues.Description = "Facture"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "L"
        _userfd.ValidValues.Description = "Livraison"
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_TypeDoc' pour la table 'OCTT' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Frequence (Unité)
      If SBOTools.UDFExists("OCTT", "IXVINOR_FUnite") = False Then
        ' Frequency unit J, S, M or A, defaulting to M, with four entries written using three Add
        ' calls. A template that sets neither frequency field starts at a count of 1 and the unit
        ' M.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTT"
        _userfd.Name = "IXVINOR_FUnite"
        _userfd.Description = "Frequence (unité)"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 1
        _userfd.ValidValues.Value = "J"
        _userfd.ValidValues.Description = "Jour(s)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "S"
        _userfd.ValidValues.Description = "Semaine(s)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "M"
        _userfd.ValidValues.Description = "Mois"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "A"
        _userfd.ValidValues.Description = "An(s)"
        _userfd.DefaultValue = "M"
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_FUnite' pour la table 'OCTT' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'TypeLoc : Long/Cout
      If SBOTools.UDFExists("OCTT", "TypeLoc") = False Then
        ' Rental kind on contract templates: L, C or A, mandatory with default A, with its width
        ' set through EditSize 1. The name has no IXVINOR_ prefix, so the column is U_TypeLoc. The
        ' OCTR block that follows defines the same column with identical letters, labels and
        ' default.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTT"
        _userfd.Name = "TypeLoc"
        _userfd.Description = "Type de location"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.EditSize = 1
        _userfd.ValidValues.Value = "L"
        _userfd.ValidValues.Description = "Locations de longue durée"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "C"
        _userfd.ValidValues.Description = "Locations ponctuelles"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "A"
        _userfd.ValidValues.Description = "Autres"
        _userfd.DefaultValue = "A"
        _userfd.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'TypeLoc' pour la table 'OCTT' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Table des contrats de location
      'TypeLoc : Long/Cout
      If SBOTools.UDFExists("OCTR", "TypeLoc") = False Then
        ' Same letters, labels and default as on OCTT. Liste_DemandeLP_EnAttente, registered near
        ' the end, filters on this column and keeps only contracts whose U_TypeLoc is C.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "TypeLoc"
        _userfd.Description = "Type de location"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.EditSize = 1
        _userfd.ValidValues.Value = "L"
        _userfd.ValidValues.Description = "Locations de longue durée"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "C"
        _userfd.ValidValues.Description = "Locations ponctuelles"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "A"
        _userfd.ValidValues.Description = "Autres"
        _userfd.DefaultValue = "A"
        _userfd.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'TypeLoc' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Facturation à terme échu
      If SBOTools.UDFExists("OCTR", "IXVINOR_TermEchu") = False Then
        ' This yes/no field uses Y for yes, while IXVINOR_MES on OINV uses O. Code testing each
        ' field must use that field's own letter.
        _Reboot = True
        ' Mandatory with default N, so a contract that never sets it reads as N.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_TermEchu"
        _userfd.Description = "Facturation à terme échu"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.EditSize = 1
        _userfd.ValidValues.Value = "Y"
        _userfd.ValidValues.Description = "Oui"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "N"
        _userfd.ValidValues.Description = "Non"
        _userfd.DefaultValue = "N"
        _userfd.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_TermEchu' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Date de fin initiale
      If SBOTools.UDFExists("OCTR", "IXVINOR_FININIT") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_FININIT"
        _userfd.Description = "Date de fin initiale"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Date
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_FININIT' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        Else
          ' Queued only when the column was added in this run. It runs after the reload wait, so
          ' it copies EndDate into U_IXVINOR_FININIT only once the client knows the new column.
          _RequeteKO.Add("Update OCTR set U_IXVINOR_FININIT=EndDate")
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'FINCTR
      If SBOTools.UDFExists("OCTR", "IXVINOR_FINCTR") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_FINCTR"
        _userfd.Description = "Date de fin contractuelle"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Date
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_FINCTR' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        Else
          ' Same back-fill as for IXVINOR_FININIT. On existing contracts both dates therefore
          ' start equal to EndDate.
          _RequeteKO.Add("Update OCTR set U_IXVINOR_FINCTR=EndDate")
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Etat du renouvellement
      If SBOTools.UDFExists("OCTR", "IXVINOR_SUIVIREN") = False Then
        ' Renewal status in two characters, enough for the two-letter codes SI, PR, NC, PL and FO
        ' as well as the one-letter P and R. No default is set and the field is not mandatory, so
        ' a contract has no status here until one is chosen.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_SUIVIREN"
        _userfd.Description = "Suivi de renouvellement"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 2
        _userfd.ValidValues.Value = "SI"
        _userfd.ValidValues.Description = "Sans infos"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "PR"
        _userfd.ValidValues.Description = "Proposition de renouvellement"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "NC"
        _userfd.ValidValues.Description = "Négociation en cours"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "P"
        _userfd.ValidValues.Description = "Perdu"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "R"
        _userfd.ValidValues.Description = "Renouvelé"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "PL"
        _userfd.ValidValues.Description = "Prolongé"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "FO"
        _userfd.ValidValues.Description = "Facturé d'office"
        _userfd.ValidValues.Add()
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_SUIVIREN' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Contrat à renouveler
      If SBOTools.UDFExists("OCTR", "IXVINOR_CTRREN") = False Then
        ' Holds a contract reference as text and is sized by TailleCode, like the three OITM
        ' article fields and IDElement in IXVINOR_PJAnnulation, so all of them follow that one
        ' value. The empty default means a contract starts with no renewal contract filled in.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_CTRREN"
        _userfd.Description = "Contrat de renouvellement"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = TailleCode

        _userfd.DefaultValue = ""
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_CTRREN' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Ajout des propositions de renouvellement de mise en prélèvement automatique de LocaOne 
      If SBOTools.ValidValueExists("OCTR", "U_AUTO_PRELVT", "0") = False Then
        ' U_AUTO_PRELVT is not created anywhere in this method; the block only adds the value 0 to
        ' it. GetFieldID turns the column name into the field ID, and GetByKey loads the field
        ' definition by table and ID. If that load fails, Fatal is called instead of creating the
        ' field.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If _userfd.GetByKey("OCTR", SBOTools.GetFieldID("OCTR", "U_AUTO_PRELVT")) Then
          ' On a loaded field the cursor sits on an existing entry, so Add comes first to open a
          ' new one before 0 and its label are written. This is the reverse of the order in the
          ' creation blocks; writing first would overwrite the current entry.
          _userfd.ValidValues.Add()
          _userfd.ValidValues.Value = "0"
          _userfd.ValidValues.Description = "A générer"
          Dim _er As Integer
          _er = _userfd.Update()
          If _er <> 0 Then
            Fatal("Impossible de modifier le champ 'U_AUTO_PRELVT' pour la table 'OCTR' pour y rajouter la validvalue 0 : " & SBOcomp.GetLastErrorDescription)
          End If
          ' Raised only in the branch where GetByKey succeeded, after Update, whatever Update
          ' returned.
          _Reboot = True
        Else
          Fatal("Impossible de d'accéder au champ 'U_AUTO_PRELVT' pour la table 'OCTR' pour y rajouter les validvalues 0 : " & SBOcomp.GetLastErrorDescription)
        End If
        ' Released after both branches, including the one where GetByKey failed.
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Historique des chantiers
      If SBOTools.UDFExists("OCTR", "IXVINOR_HISTO") = False Then
        ' This block and the two that follow, IXVINOR_DMDMAT and IXVINOR_DMDREM, are memo fields
        ' holding long free text on the contract. None has a Size, and all three share the same
        ' empty default.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_HISTO"
        _userfd.Description = "Historique chantier/FE"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Memo
        _userfd.DefaultValue = ""
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_HISTO' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Demande matériel pour le contrat
      If SBOTools.UDFExists("OCTR", "IXVINOR_DMDMAT") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_DMDMAT"
        _userfd.Description = "Matériel demandé"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Memo
        _userfd.DefaultValue = ""
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_DMDMAT' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Remarques sur la demande
      If SBOTools.UDFExists("OCTR", "IXVINOR_DMDREM") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_DMDREM"
        _userfd.Description = "Remarques sur la demande"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Memo
        _userfd.DefaultValue = ""
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_DMDREM' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'RIB Id
      If SBOTools.UDFExists("OCTR", "IXVINOR_RIB_ID") = False Then
        ' First of the RIB fields stored on each contract. The ID is numeric with EditSize 10. The
        ' fields after it are text, sized in order: name 250, bank code 10, branch code 10,
        ' account number 15, key 2, BIC 250 and IBAN 250, followed by the RUM at 35.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_RIB_ID"
        _userfd.Description = "RIB : Id"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
        _userfd.EditSize = 10
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_RIB_ID' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'RIB Nom
      If SBOTools.UDFExists("OCTR", "IXVINOR_RIB_NAME") = False Then
        ' Account holder name, first of the RIB text fields. None of them has valid values or a
        ' default, so any text that fits the size is stored as typed.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_RIB_NAME"
        _userfd.Description = "RIB : Nom"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 250
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_RIB_NAME' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'RIB Code Banque
      If SBOTools.UDFExists("OCTR", "IXVINOR_RIB_BANK") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_RIB_BANK"
        _userfd.Description = "RIB : Code Banque"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 10
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_RIB_BANK' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'RIB Code Guichet
      If SBOTools.UDFExists("OCTR", "IXVINOR_RIB_BRCH") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_RIB_BRCH"
        _userfd.Description = "RIB : Code Guichet"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 10
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_RIB_BRCH' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'RIB Numéro Compte
      If SBOTools.UDFExists("OCTR", "IXVINOR_RIB_ACCT") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_RIB_ACCT"
        _userfd.Description = "RIB : Numéro Compte"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 15
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_RIB_ACCT' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'RIB Clé
      If SBOTools.UDFExists("OCTR", "IXVINOR_RIB_KEY") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_RIB_KEY"
        _userfd.Description = "RIB : Clé"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        ' Two characters, the shortest of the RIB fields.
        _userfd.Size = 2
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_RIB_KEY' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'RIB BIC
      If SBOTools.UDFExists("OCTR", "IXVINOR_RIB_BIC") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_RIB_BIC"
        _userfd.Description = "RIB : BIC/SWIFT"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 250
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_RIB_BIC' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'RIB IBAN
      If SBOTools.UDFExists("OCTR", "IXVINOR_RIB_IBAN") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_RIB_IBAN"
        _userfd.Description = "RIB : IBAN"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 250
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_RIB_IBAN' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'RUM No
      If SBOTools.UDFExists("OCTR", "IXVINOR_RUM_NO") = False Then
        ' Up to 35 characters. Like the RIB fields, it sits on the contract and not on the
        ' business partner record.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCTR"
        _userfd.Name = "IXVINOR_RUM_NO"
        _userfd.Description = "RUM"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 35
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_RUM_NO' pour la table 'OCTR' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Contrat Cadre
      If SBOTools.UDFExists("OCRD", "IXVINOR_ContratC") = False Then
        ' Framework contract reference on business partners, free text up to 253 characters. This
        ' is the same length as the folder paths, ClientInt and GrpFin in the parameter table.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCRD"
        _userfd.Name = "IXVINOR_ContratC"
        _userfd.Description = "Contrat Cadre"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 253
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_ContratC' pour la table 'OCRD' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Autorisation de prélèvement
      If SBOTools.UDFExists("OCRD", "IXVINOR_AuthPrel") = False Then
        ' Memo with the st_Link subtype, so the client treats the content as a link rather than as
        ' plain text. No Size is set, as with the other memo fields.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCRD"
        _userfd.Name = "IXVINOR_AuthPrel"
        _userfd.Description = "Autorisation de prélèvement"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Memo
        _userfd.SubType = SAPbobsCOM.BoFldSubTypes.st_Link
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_AuthPrel' pour la table 'OCRD' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Condition de paiement Contrat Cadre
      If SBOTools.UDFExists("OCRD", "IXVINOR_CntCdtPay") = False Then
        ' Payment terms for the framework contract, in 25 characters. Liste_Conditions_Paiements
        ' is registered below for item U_IXVINOR_CntCdtPay on form 134 and lists GroupNum and
        ' PymntGroup from OCTG, sorted by name.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCRD"
        _userfd.Name = "IXVINOR_CntCdtPay"
        _userfd.Description = "Cdt paiement contrat cadre"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 25
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_CntCdtPay' pour la table 'OCRD' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Mode paiement contrat cadre
      If SBOTools.UDFExists("OCRD", "IXVINOR_CntModPay") = False Then
        ' Payment method for the framework contract, also 25 characters. It is paired with
        ' Liste_Mode_Paiements, which lists PayMethCod and Descript from OPYM for item
        ' U_IXVINOR_CntModPay.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OCRD"
        _userfd.Name = "IXVINOR_CntModPay"
        _userfd.Description = "Mode paiement contrat cadre"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 25
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_CntModPay' pour la table 'OCRD' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Article location
      If SBOTools.UDFExists("OITM", "IXVINOR_ArtLoc") = False Then
        ' First of three item fields: rental, maintenance and buy-back article. Each holds an item
        ' code sized by TailleCode, with no default and no valid values.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OITM"
        _userfd.Name = "IXVINOR_ArtLoc"
        _userfd.Description = "Article location"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = TailleCode
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_ArtLoc' pour la table 'OITM' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Article Entretien
      If SBOTools.UDFExists("OITM", "IXVINOR_ArtEnt") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OITM"
        _userfd.Name = "IXVINOR_ArtEnt"
        _userfd.Description = "Article entretien"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = TailleCode
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_ArtEnt' pour la table 'OITM' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Article rachat
      If SBOTools.UDFExists("OITM", "IXVINOR_ArtRac") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "OITM"
        _userfd.Name = "IXVINOR_ArtRac"
        _userfd.Description = "Article rachat"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = TailleCode
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IXVINOR_ArtRac' pour la table 'OITM' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Table des paramètres
      If SBOTools.UDTExists("IXVINOR_LocaOne_Params") = False Then
        ' bott_NoObject makes a plain user table with Code and Name columns and no registered
        ' object. The table is created only when UDTExists finds nothing. Its fields follow in
        ' separate blocks, so an existing table still gets any of them that are missing.
        Dim _usertd As SAPbobsCOM.UserTablesMD
        _usertd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        _usertd.TableName = "IXVINOR_LocaOne_Params"
        _usertd.TableDescription = "Paramètres LocaOne"
        _usertd.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
        Dim _er As Integer
        _er = _usertd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer la table IXVINOR_LocaOne_Params : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_usertd)
        _Reboot = True
        ' A single row with Code and Name 1 is inserted, but only when the table was created in
        ' this run; an existing table never gets a row from here. Liste_Chantier_Devis reads
        ' U_Souche with SELECT @LaSouche = U_Souche and no WHERE clause. With this one row, that
        ' gives the row's value.
        Dim oParams As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params")
        oParams.Code = "1"
        oParams.Name = "1"
        oParams.Add()
      End If

      'Numero de la souche des devis modeles
      If SBOTools.UDFExists("IXVINOR_LocaOne_Params", "Souche") = False Then
        ' Numeric series number for model quotations. Liste_Chantier_Devis compares it with the
        ' quotation's series, so only quotations in this series get a site list.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_Params"
        _userfd.Name = "Souche"
        _userfd.Description = "Souche des devis modèles"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'SoucheModele' pour la table 'IXVINOR_LocaOne_Params' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Numero de la souche des BL de Locations Ponctuelles
      If SBOTools.UDFExists("IXVINOR_LocaOne_Params", "SoucheP") = False Then
        ' SoucheP and SoucheE below follow the same shape as Souche: numeric series settings with
        ' no default set here.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_Params"
        _userfd.Name = "SoucheP"
        _userfd.Description = "Souche des BL de Loc. Ponc."
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'SoucheP' pour la table 'IXVINOR_LocaOne_Params' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Numero de la souche des devis modeles pour entretien
      If SBOTools.UDFExists("IXVINOR_LocaOne_Params", "SoucheE") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_Params"
        _userfd.Name = "SoucheE"
        _userfd.Description = "Souche devis modl. pr entret."
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'SoucheE' pour la table 'IXVINOR_LocaOne_Params' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Dossier des Contrats Modeles
      If SBOTools.UDFExists("IXVINOR_LocaOne_Params", "DossCont") = False Then
        ' First of four folder settings: contract models, stored contracts, amendment models and
        ' stored amendments, each up to 253 characters of text. DossCon2 and DossAve2 hold the
        ' storage folders next to DossCont and DossAven.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_Params"
        _userfd.Name = "DossCont"
        _userfd.Description = "Dossier modeles de contrats"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 253
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'DossierContrats' pour la table 'IXVINOR_LocaOne_Params' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Dossier des Contrats
      If SBOTools.UDFExists("IXVINOR_LocaOne_Params", "DossCon2") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_Params"
        _userfd.Name = "DossCon2"
        _userfd.Description = "Dossier stockage de contrats"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 253
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'DossierContrats' pour la table 'IXVINOR_LocaOne_Params' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Dossier des Avenants Modeles
      If SBOTools.UDFExists("IXVINOR_LocaOne_Params", "DossAven") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_Params"
        _userfd.Name = "DossAven"
        _userfd.Description = "Dossier modeles d'avenants"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 253
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'DossierAvenants' pour la table 'IXVINOR_LocaOne_Params' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Dossier des Avenants
      If SBOTools.UDFExists("IXVINOR_LocaOne_Params", "DossAve2") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_Params"
        _userfd.Name = "DossAve2"
        _userfd.Description = "Dossier stockage avenants"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 253
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'DossierAvenants' pour la table 'IXVINOR_LocaOne_Params' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Compte client interne pour les contrats longues durées
      If SBOTools.UDFExists("IXVINOR_LocaOne_Params", "ClientInt") = False Then
        ' Internal customer account used for long-term contracts, stored as text of up to 253
        ' characters. GrpFin below uses the same length and sets Mandatory to tNO explicitly.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_Params"
        _userfd.Name = "ClientInt"
        _userfd.Description = "Client Interne"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 253
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'ClientInt' pour la table 'IXVINOR_LocaOne_Params' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Compte partenaire pour la facturation directe (lors du transfert de fe)
      If SBOTools.UDFExists("IXVINOR_LocaOne_Params", "GrpFin") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_Params"
        _userfd.Name = "GrpFin"
        _userfd.Description = "Organisme de financement"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
        _userfd.Size = 253
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'GrpFin' pour la table 'IXVINOR_LocaOne_Params' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Article pour penalites
      If SBOTools.UDFExists("IXVINOR_LocaOne_Params", "ArtPen") = False Then
        ' Item code for penalties in 25 characters. ArtLocP below holds the one-off rental item
        ' with the same size, and both are optional.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_Params"
        _userfd.Name = "ArtPen"
        _userfd.Description = "Article pour pénatlités"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
        _userfd.Size = 25
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'ArtPen' pour la table 'IXVINOR_LocaOne_Params' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Article pour locations ponctuelles
      If SBOTools.UDFExists("IXVINOR_LocaOne_Params", "ArtLocP") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_Params"
        _userfd.Name = "ArtLocP"
        _userfd.Description = "Article Location Ponctuelle"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
        _userfd.Size = 25
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'ArtPen' pour la table 'IXVINOR_LocaOne_Params' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Grp de liaison pour le delink
      If SBOTools.UDFExists("IXVINOR_LocaOne_Params", "GrpDelnk") = False Then
        ' Numeric, optional, with default 0. VB turns the integer 0 into the text "0" that
        ' DefaultValue holds.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_Params"
        _userfd.Name = "GrpDelnk"
        _userfd.Description = "Groupe utilisé pour delink"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
        _userfd.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
        _userfd.DefaultValue = 0
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'GrpDelnk' pour la table 'IXVINOR_LocaOne_Params' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Condition de paiement par défaut
      If SBOTools.UDFExists("IXVINOR_LocaOne_Params", "DfCdtPay") = False Then
        ' Default payment terms, 25 characters, the same length as IXVINOR_CntCdtPay on OCRD.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_Params"
        _userfd.Name = "DfCdtPay"
        _userfd.Description = "Condition paiement par défaut"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
        _userfd.Size = 25
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'DfCdtPay' pour la table 'IXVINOR_LocaOne_Params' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Mode de paiement par défaut
      If SBOTools.UDFExists("IXVINOR_LocaOne_Params", "DfModPay") = False Then
        ' Default payment method, 25 characters, the same length as IXVINOR_CntModPay on OCRD.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_Params"
        _userfd.Name = "DfModPay"
        _userfd.Description = "Mode de paiement par défaut"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
        _userfd.Size = 25
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'DfModPay' pour la table 'IXVINOR_LocaOne_Params' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Table des evenements sur les fiches équipements
      If SBOTools.UDTExists("IXVINOR_LocaOne_EvtFE") = False Then
        ' Event log for equipment cards, one row per event. Its columns are card number, customer,
        ' date, time, user, computer, nature, two dates, four labels, contract, cancellation flag
        ' and cancellation comment. Liste_DemandeRestitutions reads it by card, nature and
        ' cancellation, and two indexes are added, on InsId and ContractID.
        Dim _usertd As SAPbobsCOM.UserTablesMD
        _usertd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        _usertd.TableName = "IXVINOR_LocaOne_EvtFE"
        _usertd.TableDescription = "Evenements Fiches Equipement"
        _usertd.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
        Dim _er As Integer
        _er = _usertd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer la table IXVINOR_LocaOne_EvtFE : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_usertd)
        _Reboot = True
      End If

      'Numéro de la fiche équipement concernée
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtFE", "insID") = False Then
        ' Numeric equipment card number. Liste_DemandeRestitutions joins OINS.insid to it and also
        ' compares it between event rows of the same card in its subquery.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtFE"
        _userfd.Name = "insID"
        _userfd.Description = "Numero Fiche Equipement"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'insID' pour la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Code client
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtFE", "CardCode") = False Then
        ' Customer code in 15 characters, the same size as in IXVINOR_LocaOne_EvtCS. The
        ' restitution query joins OCRD.CardCode to it, so an event whose code has no partner does
        ' not show there.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtFE"
        _userfd.Name = "CardCode"
        _userfd.Description = "Code Client"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 15
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'CardCode' pour la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Date
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtFE", "Date") = False Then
        ' Event date; Liste_DemandeRestitutions shows it as the request date.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtFE"
        _userfd.Name = "Date"
        _userfd.Description = "Date"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Date
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Date' pour la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Heure
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtFE", "Heure") = False Then
        ' db_Date with the st_Time subtype gives a time-of-day field, so the date and the time of
        ' an event sit in two separate columns.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtFE"
        _userfd.Name = "Heure"
        _userfd.Description = "Heure"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Date
        _userfd.SubType = SAPbobsCOM.BoFldSubTypes.st_Time
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Heure' pour la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'User SBO
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtFE", "User") = False Then
        ' User name here and computer name in the next block, 50 characters each, both plain text
        ' with no lookup.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtFE"
        _userfd.Name = "User"
        _userfd.Description = "Utilisateur SBO"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 50
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'User' pour la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Nom de PC
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtFE", "Computer") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtFE"
        _userfd.Name = "Computer"
        _userfd.Description = "Ordinateur"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 50
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Computer' pour la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Nature de l'événement : Mise en service/Transfert/...
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtFE", "Nature") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        ' Nature codes are text, so "10" to "12" are strings, and Size 2 fits codes up to "99".
        ' Twelve values are written with eleven Add calls. Codes 9 and 12 matter elsewhere in this
        ' method: Liste_DemandeRestitutions ignores 9 when it looks for a card's latest event and
        ' lists cards whose latest event is 12.
        _userfd.TableName = "IXVINOR_LocaOne_EvtFE"
        _userfd.Name = "Nature"
        _userfd.Description = "Nature"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 2
        _userfd.ValidValues.Value = "1"
        _userfd.ValidValues.Description = "Mise en service"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "2"
        _userfd.ValidValues.Description = "Transfert"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "3"
        _userfd.ValidValues.Description = "Gel"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "4"
        _userfd.ValidValues.Description = "Réactivation"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "5"
        _userfd.ValidValues.Description = "Rupture"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "6"
        _userfd.ValidValues.Description = "Echange"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "7"
        _userfd.ValidValues.Description = "Réintégration"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "8"
        _userfd.ValidValues.Description = "Destruction"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "9"
        _userfd.ValidValues.Description = "Rachat"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "10"
        _userfd.ValidValues.Description = "Prolongation"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "11"
        _userfd.ValidValues.Description = "Renouvellement"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "12"
        _userfd.ValidValues.Description = "Restitution"

        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Nature' pour la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If
      'Nature : MIGRATION ENTRETIEN
      If SBOTools.ValidValueExists("@IXVINOR_LocaOne_EvtFE", "U_Nature", "11") = False Then
        ' Only code 11 is tested. When it is missing, both 11 and 12 are appended, each after its
        ' own Add, and Update writes them in one call.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If _userfd.GetByKey("@IXVINOR_LocaOne_EvtFE", SBOTools.GetFieldID("@IXVINOR_LocaOne_EvtFE", "U_Nature")) Then
          _userfd.ValidValues.Add()
          _userfd.ValidValues.Value = "11"
          _userfd.ValidValues.Description = "Renouvellement"
          _userfd.ValidValues.Add()
          _userfd.ValidValues.Value = "12"
          _userfd.ValidValues.Description = "Restitution"
          Dim _er As Integer
          _er = _userfd.Update()
          If _er <> 0 Then
            Fatal("Impossible de modifier le champ 'U_Nature' pour la table 'IXVINOR_LocaOne_EvtFE' pour y rajouter la validvalue 11/12 : " & SBOcomp.GetLastErrorDescription)
          End If
          _Reboot = True
        Else
          Fatal("Impossible de d'accéder au champ 'U_Nature' pour la table 'IXVINOR_LocaOne_EvtFE' pour y rajouter les validvalues 11/12 : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If
      ' Code 13 is not in the creation list. On a new database, this block and the one for 14
      ' therefore run right after the field is created and extend it in the same pass. Each
      ' successful GetByKey branch raises _Reboot.
      If SBOTools.ValidValueExists("@IXVINOR_LocaOne_EvtFE", "U_Nature", "13") = False Then
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If _userfd.GetByKey("@IXVINOR_LocaOne_EvtFE", SBOTools.GetFieldID("@IXVINOR_LocaOne_EvtFE", "U_Nature")) Then
          _userfd.ValidValues.Add()
          _userfd.ValidValues.Value = "13"
          _userfd.ValidValues.Description = "Destruction machine parc client"
          Dim _er As Integer
          _er = _userfd.Update()
          If _er <> 0 Then
            Fatal("Impossible de modifier le champ 'U_Nature' pour la table 'IXVINOR_LocaOne_EvtFE' pour y rajouter la validvalue 13 : " & SBOcomp.GetLastErrorDescription)
          End If
          _Reboot = True
        Else
          Fatal("Impossible de d'accéder au champ 'U_Nature' pour la table 'IXVINOR_LocaOne_EvtFE' pour y rajouter les validvalues 13 : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If
      If SBOTools.ValidValueExists("@IXVINOR_LocaOne_EvtFE", "U_Nature", "14") = False Then
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If _userfd.GetByKey("@IXVINOR_LocaOne_EvtFE", SBOTools.GetFieldID("@IXVINOR_LocaOne_EvtFE", "U_Nature")) Then
          _userfd.ValidValues.Add()
          _userfd.ValidValues.Value = "14"
          _userfd.ValidValues.Description = "Transfert de dépôt"
          Dim _er As Integer
          _er = _userfd.Update()
          If _er <> 0 Then
            Fatal("Impossible de modifier le champ 'U_Nature' pour la table 'IXVINOR_LocaOne_EvtFE' pour y rajouter la validvalue 14 : " & SBOcomp.GetLastErrorDescription)
          End If
          _Reboot = True
        Else
          Fatal("Impossible de d'accéder au champ 'U_Nature' pour la table 'IXVINOR_LocaOne_EvtFE' pour y rajouter les validvalues 14 : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Date 1
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtFE", "Date1") = False Then
        ' Two generic dates here, and four 250-character labels below, give each event free slots
        ' with no fixed meaning set by this code.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtFE"
        _userfd.Name = "Date1"
        _userfd.Description = "Date 1"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Date
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Date1' pour la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Date 2
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtFE", "Date2") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtFE"
        _userfd.Name = "Date2"
        _userfd.Description = "Date 2"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Date
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Date2' pour la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Libellé 1
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtFE", "Libelle1") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtFE"
        _userfd.Name = "Libelle1"
        _userfd.Description = "Libelle 1"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 250
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Libelle1' pour la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Libellé 2
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtFE", "Libelle2") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtFE"
        _userfd.Name = "Libelle2"
        _userfd.Description = "Libelle 2"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 250
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Libelle2' pour la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Libellé 3
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtFE", "Libelle3") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtFE"
        _userfd.Name = "Libelle3"
        _userfd.Description = "Libelle 3"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 250
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Libelle3' pour la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Libellé 4
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtFE", "Libelle4") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtFE"
        _userfd.Name = "Libelle4"
        _userfd.Description = "Libelle 4"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 250
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Libelle4' pour la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Numéro du Contrat de Service concerné
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtFE", "ContractID") = False Then
        ' Numeric service contract number. Liste_DemandeRestitutions inner-joins OCTR.ContractID
        ' to it, so an event without a matching contract does not appear there.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtFE"
        _userfd.Name = "ContractID"
        _userfd.Description = "Numero du contrat concerné"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'ContractID' pour la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Annulé
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtFE", "Annule") = False Then
        ' Cancellation flag with N listed before Y, mandatory with default N.
        ' Liste_DemandeRestitutions only counts events with U_Annule = 'N', so setting Y takes an
        ' event out of the search for a card's latest event.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtFE"
        _userfd.Name = "Annule"
        _userfd.Description = "Annulé"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 1
        _userfd.ValidValues.Value = "N"
        _userfd.ValidValues.Description = "Non"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "Y"
        _userfd.ValidValues.Description = "Oui"
        _userfd.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
        _userfd.DefaultValue = "N"
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Annule' pour la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Commentaire d'annulation
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtFE", "AnComm") = False Then
        ' Cancellation reason, up to 250 characters; nothing here ties it to the Annule flag.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtFE"
        _userfd.Name = "AnComm"
        _userfd.Description = "Commentaire annulation"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 250
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'AnComm' pour la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Index : InstID
      If SBOTools.IndexExists("@IXVINOR_LocaOne_EvtFE", "InsID") = False Then
        ' Single-column index on the card number. For every row it checks, the restitution query's
        ' subquery matches T2.U_InsId to T1.U_InsId.
        Dim _er As Integer = SBOTools.CreateIndex("IXVINOR_LocaOne_EvtFE", "InsID", "InsId", False)
        If _er <> 0 Then
          SBOTools.AddLog("Impossible de créer l'index 'InsID' sur la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription, 1)
        End If
      End If

      'Index : ContractID
      If SBOTools.IndexExists("@IXVINOR_LocaOne_EvtFE", "ContractID") = False Then
        ' Index on ContractID. Like every index in this method, a creation failure is only logged.
        Dim _er As Integer = SBOTools.CreateIndex("IXVINOR_LocaOne_EvtFE", "ContractID", "ContractID", False)
        If _er <> 0 Then
          SBOTools.AddLog("Impossible de créer l'index 'ContractID' sur la table 'IXVINOR_LocaOne_EvtFE' : " & SBOcomp.GetLastErrorDescription, 1)
        End If
      End If

      'Table des evenements sur les contrats de service
      If SBOTools.UDTExists("IXVINOR_LocaOne_EvtCS") = False Then
        ' Event log for service contracts. Its fields mirror IXVINOR_LocaOne_EvtFE without the
        ' card number, with ContractID first. It gets three indexes: ContractID, Nature, and the
        ' pair ContractID,Nature.
        Dim _usertd As SAPbobsCOM.UserTablesMD
        _usertd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        _usertd.TableName = "IXVINOR_LocaOne_EvtCS"
        _usertd.TableDescription = "Evenements Contrat de Service"
        _usertd.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
        Dim _er As Integer
        _er = _usertd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer la table IXVINOR_LocaOne_EvtCS : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_usertd)
        _Reboot = True
      End If

      'Numéro du Contrat de Service 
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtCS", "ContractID") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtCS"
        _userfd.Name = "ContractID"
        _userfd.Description = "Numero Contrat de Service"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'ContractID' pour la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Code client
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtCS", "CardCode") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtCS"
        _userfd.Name = "CardCode"
        _userfd.Description = "Code Client"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 15
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'CardCode' pour la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Date
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtCS", "Date") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtCS"
        _userfd.Name = "Date"
        _userfd.Description = "Date"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Date
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Date' pour la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Heure
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtCS", "Heure") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtCS"
        _userfd.Name = "Heure"
        _userfd.Description = "Heure"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Date
        _userfd.SubType = SAPbobsCOM.BoFldSubTypes.st_Time
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Heure' pour la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'User SBO
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtCS", "User") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtCS"
        _userfd.Name = "User"
        _userfd.Description = "Utilisateur SBO"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 50
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'User' pour la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Nom de PC
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtCS", "Computer") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtCS"
        _userfd.Name = "Computer"
        _userfd.Description = "Ordinateur"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 50
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Computer' pour la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Nature de l'événement : Mise en service/Transfert/...
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtCS", "Nature") = False Then
        ' Same codes as the equipment card events except 7, which reads Fin de contrat here and
        ' Réintégration there, so code 7 has to be read per table. Later top-ups add 13, 14 and 15
        ' to this field; 15, Actualisation tarifs, exists only on contract events.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtCS"
        _userfd.Name = "Nature"
        _userfd.Description = "Nature"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 2
        _userfd.ValidValues.Value = "1"
        _userfd.ValidValues.Description = "Mise en service"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "2"
        _userfd.ValidValues.Description = "Transfert"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "3"
        _userfd.ValidValues.Description = "Gel"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "4"
        _userfd.ValidValues.Description = "Réactivation"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "5"
        _userfd.ValidValues.Description = "Rupture"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "6"
        _userfd.ValidValues.Description = "Echange"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "7"
        _userfd.ValidValues.Description = "Fin de contrat"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "8"
        _userfd.ValidValues.Description = "Destruction"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "9"
        _userfd.ValidValues.Description = "Rachat"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "10"
        _userfd.ValidValues.Description = "Prolongation"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "11"
        _userfd.ValidValues.Description = "Renouvellement"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "12"
        _userfd.ValidValues.Description = "Restitution"

        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Nature' pour la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If
      'Nature : MIGRATION ENTRETIEN
      If SBOTools.ValidValueExists("@IXVINOR_LocaOne_EvtCS", "U_Nature", "11") = False Then
        ' Same top-up as for the equipment card events, keyed on code 11 alone and adding 11 and
        ' 12 together.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If _userfd.GetByKey("@IXVINOR_LocaOne_EvtCS", SBOTools.GetFieldID("@IXVINOR_LocaOne_EvtCS", "U_Nature")) Then
          _userfd.ValidValues.Add()
          _userfd.ValidValues.Value = "11"
          _userfd.ValidValues.Description = "Renouvellement"
          _userfd.ValidValues.Add()
          _userfd.ValidValues.Value = "12"
          _userfd.ValidValues.Description = "Restitution"
          Dim _er As Integer
          _er = _userfd.Update()
          If _er <> 0 Then
            Fatal("Impossible de modifier le champ 'U_Nature' pour la table 'IXVINOR_LocaOne_EvtCS' pour y rajouter la validvalue 11/12 : " & SBOcomp.GetLastErrorDescription)
          End If
          _Reboot = True
        Else
          Fatal("Impossible de d'accéder au champ 'U_Nature' pour la table 'IXVINOR_LocaOne_EvtCS' pour y rajouter les validvalues 11/12 : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If
      If SBOTools.ValidValueExists("@IXVINOR_LocaOne_EvtCS", "U_Nature", "13") = False Then
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If _userfd.GetByKey("@IXVINOR_LocaOne_EvtCS", SBOTools.GetFieldID("@IXVINOR_LocaOne_EvtCS", "U_Nature")) Then
          _userfd.ValidValues.Add()
          _userfd.ValidValues.Value = "13"
          _userfd.ValidValues.Description = "Destruction machine parc client"
          Dim _er As Integer
          _er = _userfd.Update()
          If _er <> 0 Then
            Fatal("Impossible de modifier le champ 'U_Nature' pour la table 'IXVINOR_LocaOne_EvtCS' pour y rajouter la validvalue 13 : " & SBOcomp.GetLastErrorDescription)
          End If
          _Reboot = True
        Else
          Fatal("Impossible de d'accéder au champ 'U_Nature' pour la table 'IXVINOR_LocaOne_EvtCS' pour y rajouter les validvalues 13 : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If
      If SBOTools.ValidValueExists("@IXVINOR_LocaOne_EvtCS", "U_Nature", "14") = False Then
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If _userfd.GetByKey("@IXVINOR_LocaOne_EvtCS", SBOTools.GetFieldID("@IXVINOR_LocaOne_EvtCS", "U_Nature")) Then
          _userfd.ValidValues.Add()
          _userfd.ValidValues.Value = "14"
          _userfd.ValidValues.Description = "Transfert de dépôt"
          Dim _er As Integer
          _er = _userfd.Update()
          If _er <> 0 Then
            Fatal("Impossible de modifier le champ 'U_Nature' pour la table 'IXVINOR_LocaOne_EvtCS' pour y rajouter la validvalue 14 : " & SBOcomp.GetLastErrorDescription)
          End If
          _Reboot = True
        Else
          Fatal("Impossible de d'accéder au champ 'U_Nature' pour la table 'IXVINOR_LocaOne_EvtCS' pour y rajouter les validvalues 14 : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If
      ' Code 15 is added only to this table; the equipment card event field stops at 14.
      If SBOTools.ValidValueExists("@IXVINOR_LocaOne_EvtCS", "U_Nature", "15") = False Then
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If _userfd.GetByKey("@IXVINOR_LocaOne_EvtCS", SBOTools.GetFieldID("@IXVINOR_LocaOne_EvtCS", "U_Nature")) Then
          _userfd.ValidValues.Add()
          _userfd.ValidValues.Value = "15"
          _userfd.ValidValues.Description = "Actualisation tarifs"
          Dim _er As Integer
          _er = _userfd.Update()
          If _er <> 0 Then
            Fatal("Impossible de modifier le champ 'U_Nature' pour la table 'IXVINOR_LocaOne_EvtCS' pour y rajouter la validvalue 15 : " & SBOcomp.GetLastErrorDescription)
          End If
          _Reboot = True
        Else
          Fatal("Impossible de d'accéder au champ 'U_Nature' pour la table 'IXVINOR_LocaOne_EvtCS' pour y rajouter les validvalues 15 : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Date 1
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtCS", "Date1") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtCS"
        _userfd.Name = "Date1"
        _userfd.Description = "Date 1"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Date
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Date1' pour la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Date 2
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtCS", "Date2") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtCS"
        _userfd.Name = "Date2"
        _userfd.Description = "Date 2"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Date
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Date2' pour la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Libellé 1
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtCS", "Libelle1") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtCS"
        _userfd.Name = "Libelle1"
        _userfd.Description = "Libelle 1"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 250
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Libelle1' pour la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Libellé 2
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtCS", "Libelle2") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtCS"
        _userfd.Name = "Libelle2"
        _userfd.Description = "Libelle 2"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 250
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Libelle2' pour la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Libellé 3
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtCS", "Libelle3") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtCS"
        _userfd.Name = "Libelle3"
        _userfd.Description = "Libelle 3"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 250
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Libelle3' pour la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Libellé 4
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtCS", "Libelle4") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtCS"
        _userfd.Name = "Libelle4"
        _userfd.Description = "Libelle 4"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 250
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Libelle4' pour la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Annulé
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtCS", "Annule") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtCS"
        _userfd.Name = "Annule"
        _userfd.Description = "Annulé"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 1
        _userfd.ValidValues.Value = "N"
        _userfd.ValidValues.Description = "Non"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "Y"
        _userfd.ValidValues.Description = "Oui"
        _userfd.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
        _userfd.DefaultValue = "N"
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Annule' pour la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Commentaire d'annulation
      If SBOTools.UDFExists("IXVINOR_LocaOne_EvtCS", "AnComm") = False Then
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_LocaOne_EvtCS"
        _userfd.Name = "AnComm"
        _userfd.Description = "Commentaire annulation"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 250
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'AnComm' pour la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Index : ContractID
      If SBOTools.IndexExists("@IXVINOR_LocaOne_EvtCS", "ContractID") = False Then
        Dim _er As Integer = SBOTools.CreateIndex("IXVINOR_LocaOne_EvtCS", "ContractID", "ContractID", False)
        If _er <> 0 Then
          SBOTools.AddLog("Impossible de créer l'index 'ContractID' sur la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription, 1)
        End If
      End If

      'Index : EvtCS_Nature
      If SBOTools.IndexExists("@IXVINOR_LocaOne_EvtCS", "Nature") = False Then
        Dim _er As Integer = SBOTools.CreateIndex("IXVINOR_LocaOne_EvtCS", "Nature", "Nature", False)
        If _er <> 0 Then
          SBOTools.AddLog("Impossible de créer l'index 'Nature' sur la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription, 1)
        End If
      End If

      'Index : EvtCS_ContNat
      If SBOTools.IndexExists("@IXVINOR_LocaOne_EvtCS", "ContNat") = False Then
        ' The column list is passed as "ContractID,Nature", which gives a two-column index with
        ' ContractID first. It can serve lookups by contract, or by contract and nature together.
        ' A search on nature alone has the separate Nature index created just above.
        Dim _er As Integer = SBOTools.CreateIndex("IXVINOR_LocaOne_EvtCS", "ContNat", "ContractID,Nature", False)
        If _er <> 0 Then
          SBOTools.AddLog("Impossible de créer l'index 'ContNat' sur la table 'IXVINOR_LocaOne_EvtCS' : " & SBOcomp.GetLastErrorDescription, 1)
        End If
      End If

      'Table des données d'annulations
      If SBOTools.UDTExists("IXVINOR_DataAnnulation") = False Then
        ' Table for cancellable operations, one row per operation. Each row holds its ID, wizard
        ' type, XML data and its version, date, time, user, computer and a cancellation flag.
        ' IXVINOR_ElementsAnnule and IXVINOR_PJAnnulation hold the items and attachments of the
        ' same operation, linked by IDOperation.
        Dim _usertd As SAPbobsCOM.UserTablesMD
        _usertd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        _usertd.TableName = "IXVINOR_DataAnnulation"
        _usertd.TableDescription = "Informations pour annulations"
        _usertd.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
        Dim _er As Integer
        _er = _usertd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer la table IXVINOR_DataAnnulation : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_usertd)
        _Reboot = True
      End If

      'Numéro d'opération
      If SBOTools.UDFExists("IXVINOR_DataAnnulation", "IDOperation") = False Then
        ' Operation number, 8 characters. IXVINOR_ElementsAnnule and IXVINOR_PJAnnulation carry an
        ' IDOperation of the same size to refer back to it.
        _Reboot = True
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_DataAnnulation"
        _userfd.Name = "IDOperation"
        _userfd.Description = "Numéro d'opérations"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 8
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IDOperation' pour la table 'IXVINOR_DataAnnulation' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
      End If

      'Type d'assistant
      If SBOTools.UDFExists("@IXVINOR_DataAnnulation", "Type") = False Then
        ' The field is created with its first list; the values added later are topped up below,
        ' on a new field as on an existing one.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        ' Wizard codes are text of up to 10 characters and go up in steps of ten, grouped by
        ' operation family, with 65 between 60 and 70 and 245 after 240. The creation list holds
        ' 26 values, from 10 to 245, written with 25 Add calls.
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "@IXVINOR_DataAnnulation"
        _userfd.Name = "Type"
        _userfd.Description = "Type d'assistant"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 10
        _userfd.ValidValues.Value = "10"
        _userfd.ValidValues.Description = "Mise en service Locations Ponctuelles"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "20"
        _userfd.ValidValues.Description = "Mise en service Loc. Longue Durée depuis un BL"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "30"
        _userfd.ValidValues.Description = "Mise en service Loc. Longue Durée depuis une FE"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "40"
        _userfd.ValidValues.Description = "Mise en service Contrat Entretien depuis une FE"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "50"
        _userfd.ValidValues.Description = "Mise en service Contrat Entretien depuis un CS"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "60"
        _userfd.ValidValues.Description = "Transfert de CS (Contrat LD)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "65"
        _userfd.ValidValues.Description = "Transfert de CS (Contrat Entretien)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "70"
        _userfd.ValidValues.Description = "Transfert de FE (Contrat LD)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "80"
        _userfd.ValidValues.Description = "Transfert de CS (Contrat Garantie)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "90"
        _userfd.ValidValues.Description = "Transfert de FE (Contrat Garantie)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "100"
        _userfd.ValidValues.Description = "Echange (Contrat LD)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "110"
        _userfd.ValidValues.Description = "Gel (Contrat LD)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "120"
        _userfd.ValidValues.Description = "Degel (Contrat LD)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "130"
        _userfd.ValidValues.Description = "Rupture de contrat(Contrat LD)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "140"
        _userfd.ValidValues.Description = "Rupture de contrat(Contrat d'entretien)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "150"
        _userfd.ValidValues.Description = "Prolongation de contrat (Contrat LD)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "160"
        _userfd.ValidValues.Description = "Prolongation de contrat (Contrat d'entretien)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "170"
        _userfd.ValidValues.Description = "Réintégration de CS (Contrat LD)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "180"
        _userfd.ValidValues.Description = "Réintégration de FE (Contrat LD)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "190"
        _userfd.ValidValues.Description = "Destruction"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "200"
        _userfd.ValidValues.Description = "Rachat"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "210"
        _userfd.ValidValues.Description = "Fin de contrat (Locations ponctuelles)"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "220"
        _userfd.ValidValues.Description = "Demande de location ponctuelle"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "230"
        _userfd.ValidValues.Description = "Renouvellement Longue Durée depuis un BL"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "240"
        _userfd.ValidValues.Description = "Renouvellement Longue Durée depuis une FE"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "245"
        _userfd.ValidValues.Description = "Renouvellement Longue Durée depuis un CS"

        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Type' pour la table '@IXVINOR_DataAnnulation' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
        _Reboot = True
      End If
        If SBOTools.ValidValueExists("@IXVINOR_DataAnnulation", "Type", "230") = False Then
          Dim _userfd As SAPbobsCOM.UserFieldsMD
          _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
          ' Codes 230 and 240 are appended together when 230 is missing. On a field created in
          ' this run both are already in the list, so this block adds nothing there.
          If _userfd.GetByKey("@IXVINOR_DataAnnulation", SBOTools.GetFieldID("@IXVINOR_DataAnnulation", "Type")) Then
            _userfd.ValidValues.Add()
            _userfd.ValidValues.Value = "230"
            _userfd.ValidValues.Description = "Renouvellement Longue Durée depuis un BL"
            _userfd.ValidValues.Add()
            _userfd.ValidValues.Value = "240"
            _userfd.ValidValues.Description = "Renouvellement Longue Durée depuis une FE"

            Dim _er As Integer
            _er = _userfd.Update()
            If _er <> 0 Then
              Fatal("Impossible de modifier le champ 'Type' pour la table '@IXVINOR_DataAnnulation' pour y rajouter les validvalues 230 et 240 : " & SBOcomp.GetLastErrorDescription)
            End If
            Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
            _Reboot = True
          Else
            Fatal("Impossible de d'accéder au champ 'Type' pour la table '@IXVINOR_DataAnnulation' pour y rajouter les validvalues 230 et 240 : " & SBOcomp.GetLastErrorDescription)
          End If
        End If

        ' Ajout de validvalue MIGRATION LOCAONE CE
        If SBOTools.ValidValueExists("@IXVINOR_DataAnnulation", "Type", "250") = False Then
          ' 250 is above 245, the last value of the creation list. A freshly created field
          ' therefore always gets 250 here and 260 in the next block, in that order, during the
          ' same pass.
          Dim _userfd As SAPbobsCOM.UserFieldsMD
          _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
          If _userfd.GetByKey("@IXVINOR_DataAnnulation", SBOTools.GetFieldID("@IXVINOR_DataAnnulation", "Type")) Then
            _userfd.ValidValues.Add()
            _userfd.ValidValues.Value = "250"
            _userfd.ValidValues.Description = "Demande de Restitution"

            Dim _er As Integer
            _er = _userfd.Update()
            If _er <> 0 Then
              Fatal("Impossible de modifier le champ 'Type' pour la table '@IXVINOR_DataAnnulation' pour y rajouter la validvalues 250 : " & SBOcomp.GetLastErrorDescription)
            End If
            Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
            _Reboot = True
          Else
            Fatal("Impossible de d'accéder au champ 'Type' pour la table '@IXVINOR_DataAnnulation' pour y rajouter les validvalues 250 : " & SBOcomp.GetLastErrorDescription)
          End If
        End If

        ' Ajout de validvalue MIGRATION Transfert de dépôt
        If SBOTools.ValidValueExists("@IXVINOR_DataAnnulation", "Type", "260") = False Then
          Dim _userfd As SAPbobsCOM.UserFieldsMD
          _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
          If _userfd.GetByKey("@IXVINOR_DataAnnulation", SBOTools.GetFieldID("@IXVINOR_DataAnnulation", "Type")) Then
            _userfd.ValidValues.Add()
            _userfd.ValidValues.Value = "260"
            _userfd.ValidValues.Description = "Transfert de dépot"

            Dim _er As Integer
            _er = _userfd.Update()
            If _er <> 0 Then
              Fatal("Impossible de modifier le champ 'Type' pour la table '@IXVINOR_DataAnnulation' pour y rajouter la validvalues 260 : " & SBOcomp.GetLastErrorDescription)
            End If
            Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
            _Reboot = True
          Else
            Fatal("Impossible de d'accéder au champ 'Type' pour la table '@IXVINOR_DataAnnulation' pour y rajouter les validvalues 260 : " & SBOcomp.GetLastErrorDescription)
          End If
        End If

        ' Ajout de validvalue MIGRATION Renouvellement Longue Durée depuis un CS
        If SBOTools.ValidValueExists("@IXVINOR_DataAnnulation", "Type", "245") = False Then
          Dim _userfd As SAPbobsCOM.UserFieldsMD
          _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
          ' 245 is tested on its own. On a field whose list ended at 240, this pass appends 250,
          ' then 260, then 245, so 245 is stored after 260 in the list order.
          If _userfd.GetByKey("@IXVINOR_DataAnnulation", SBOTools.GetFieldID("@IXVINOR_DataAnnulation", "Type")) Then
            _userfd.ValidValues.Add()
            _userfd.ValidValues.Value = "245"
            _userfd.ValidValues.Description = "Renouvellement Longue Durée depuis un CS"

            Dim _er As Integer
            _er = _userfd.Update()
            If _er <> 0 Then
              Fatal("Impossible de modifier le champ 'Type' pour la table '@IXVINOR_DataAnnulation' pour y rajouter la validvalues 245 : " & SBOcomp.GetLastErrorDescription)
            End If
            Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
            _Reboot = True
          Else
            Fatal("Impossible de d'accéder au champ 'Type' pour la table '@IXVINOR_DataAnnulation' pour y rajouter les validvalues 245 : " & SBOcomp.GetLastErrorDescription)
          End If
        End If

      'serialistion XML
      If SBOTools.UDFExists("IXVINOR_DataAnnulation", "DATA_XML") = False Then
        ' Memo for the serialised operation data, with no Size. From this block to the end of the
        ' table's fields, _Reboot is raised after the release rather than before Add; either way
        ' it is True whenever a block ran.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_DataAnnulation"
        _userfd.Name = "DATA_XML"
        _userfd.Description = "Sérialisation XML"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Memo

        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'DATA_XML' pour la table 'IXVINOR_DataAnnulation' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
        _Reboot = True
      End If

      'version de la sérialisation
      If SBOTools.UDFExists("IXVINOR_DataAnnulation", "VERSION_XML") = False Then
        ' Eight characters next to DATA_XML, labelled as the version of the stored serialisation.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_DataAnnulation"
        _userfd.Name = "VERSION_XML"
        _userfd.Description = "Version"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 8

        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'VERSION_XML' pour la table 'IXVINOR_DataAnnulation' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
        _Reboot = True
      End If

      'Date de l'opération
      If SBOTools.UDFExists("IXVINOR_DataAnnulation", "DateOperation") = False Then
        ' Operation date here and operation time in the next block, stored in two columns like
        ' Date and Heure in the event tables.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_DataAnnulation"
        _userfd.Name = "DateOperation"
        _userfd.Description = "Date opération"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Date

        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'DateOperation' pour la table 'IXVINOR_DataAnnulation' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
        _Reboot = True
      End If

      'Heure de l'opération
      If SBOTools.UDFExists("IXVINOR_DataAnnulation", "HeureOperation") = False Then
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_DataAnnulation"
        _userfd.Name = "HeureOperation"
        _userfd.Description = "Heure opération"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Date
        _userfd.SubType = SAPbobsCOM.BoFldSubTypes.st_Time

        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'HeureOperation' pour la table 'IXVINOR_DataAnnulation' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
        _Reboot = True
      End If

      'Utilisateur
      If SBOTools.UDFExists("IXVINOR_DataAnnulation", "user") = False Then
        ' User and workstation, 100 characters each, which is twice the 50 used for User and
        ' Computer in the event tables.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_DataAnnulation"
        _userfd.Name = "user"
        _userfd.Description = "Utilisateur"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 100

        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'User' pour la table 'IXVINOR_DataAnnulation' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
        _Reboot = True
      End If

      'Poste
      If SBOTools.UDFExists("IXVINOR_DataAnnulation", "Poste") = False Then
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_DataAnnulation"
        _userfd.Name = "Poste"
        _userfd.Description = "Poste"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 100

        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Poste' pour la table 'IXVINOR_DataAnnulation' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
        _Reboot = True
      End If

      'Annulé
      If SBOTools.UDFExists("IXVINOR_DataAnnulation", "Annule") = False Then
        ' Same N/Y cancellation flag as in the event tables, mandatory with default N.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_DataAnnulation"
        _userfd.Name = "Annule"
        _userfd.Description = "Annulé"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 1
        _userfd.ValidValues.Value = "N"
        _userfd.ValidValues.Description = "Non"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "Y"
        _userfd.ValidValues.Description = "Oui"
        _userfd.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
        _userfd.DefaultValue = "N"
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'Annule' pour la table 'IXVINOR_DataAnnulation' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
        _Reboot = True
      End If

      'Table des elements à annuler
      If SBOTools.UDTExists("IXVINOR_ElementsAnnule") = False Then
        ' Items touched by an operation. Each row ties an IDOperation to a Type and an IDElement.
        Dim _usertd As SAPbobsCOM.UserTablesMD
        _usertd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        _usertd.TableName = "IXVINOR_ElementsAnnule"
        _usertd.TableDescription = "Elements annulés"
        _usertd.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
        Dim _er As Integer
        _er = _usertd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer la table IXVINOR_ElementsAnnule : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_usertd)
        _Reboot = True
      End If

      'Numéro d'opération
      If SBOTools.UDFExists("IXVINOR_ElementsAnnule", "IDOperation") = False Then
        ' Same 8-character size as IDOperation in IXVINOR_DataAnnulation.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_ElementsAnnule"
        _userfd.Name = "IDOperation"
        _userfd.Description = "Numéro d'opérations"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 8
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IDOperation' pour la table 'IXVINOR_ElementsAnnule' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
        _Reboot = True
      End If

      'Type d'objet
      If SBOTools.UDFExists("IXVINOR_ElementsAnnule", "Type") = False Then
        ' Item kind: 1 is a service contract, 2 an equipment card. IXVINOR_PJAnnulation uses the
        ' same codes and adds 3.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_ElementsAnnule"
        _userfd.Name = "Type"
        _userfd.Description = "Type d'éléments"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 8
        _userfd.ValidValues.Value = "1"
        _userfd.ValidValues.Description = "Contrat de service"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "2"
        _userfd.ValidValues.Description = "Fiche équipement"

        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IDOperation' pour la table 'IXVINOR_ElementsAnnule' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
        _Reboot = True
      End If

      'ID eléments
      If SBOTools.UDFExists("IXVINOR_ElementsAnnule", "IDElement") = False Then
        ' Item IDs are text of up to 20 characters here, while IDElement in IXVINOR_PJAnnulation
        ' is sized by TailleCode.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_ElementsAnnule"
        _userfd.Name = "IDElement"
        _userfd.Description = "ID éléments"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 20

        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IDOperation' pour la table 'IXVINOR_ElementsAnnule' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
        _Reboot = True
      End If

      'Table des pieces jointes pour les annulation
      If SBOTools.UDTExists("IXVINOR_PJAnnulation") = False Then
        ' Attachments of an operation, one row each. A row holds IDOperation, the object's ID, its
        ' kind from 1 to 3 and a file name of up to 250 characters.
        Dim _usertd As SAPbobsCOM.UserTablesMD
        _usertd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        _usertd.TableName = "IXVINOR_PJAnnulation"
        _usertd.TableDescription = "Pièces jointes annulations"
        _usertd.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
        Dim _er As Integer
        _er = _usertd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer la table IXVINOR_PJAnnulation : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_usertd)
        _Reboot = True
      End If

      'Numéro d'opération
      If SBOTools.UDFExists("IXVINOR_PJAnnulation", "IDOperation") = False Then
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_PJAnnulation"
        _userfd.Name = "IDOperation"
        _userfd.Description = "Numéro d'opérations"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 8
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IDOperation' pour la table 'IXVINOR_PJAnnulation' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
        _Reboot = True
      End If

      'Numéro d'objet
      If SBOTools.UDFExists("IXVINOR_PJAnnulation", "IDElement") = False Then
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_PJAnnulation"
        _userfd.Name = "IDElement"
        _userfd.Description = "Numéro d'objet SAP"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = TailleCode
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IDElement' pour la table 'IXVINOR_PJAnnulation' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
        _Reboot = True
      End If

      'Type de pièce jointe
      If SBOTools.UDFExists("IXVINOR_PJAnnulation", "Type") = False Then
        ' Attachment kind: the two element kinds plus 3, Fiche partenaire. Three values are
        ' written with two Add calls.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_PJAnnulation"
        _userfd.Name = "Type"
        _userfd.Description = "Type de Pièce Jointe"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 8
        _userfd.ValidValues.Value = "1"
        _userfd.ValidValues.Description = "Contrat de service"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "2"
        _userfd.ValidValues.Description = "Fiche équipement"
        _userfd.ValidValues.Add()
        _userfd.ValidValues.Value = "3"
        _userfd.ValidValues.Description = "Fiche partenaire"

        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'IDOperation' pour la table 'IXVINOR_ElementsAnnule' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
        _Reboot = True
      End If

      'File Name
      If SBOTools.UDFExists("IXVINOR_PJAnnulation", "FileName") = False Then
        ' File name of up to 250 characters, the last field of the cancellation tables.
        Dim _userfd As SAPbobsCOM.UserFieldsMD
        _userfd = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        _userfd.TableName = "IXVINOR_PJAnnulation"
        _userfd.Name = "FileName"
        _userfd.Description = "File Name"
        _userfd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
        _userfd.Size = 250
        Dim _er As Integer
        _er = _userfd.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer le champ 'FileName' pour la table 'IXVINOR_PJAnnulation' : " & SBOcomp.GetLastErrorDescription)
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(_userfd)
        _Reboot = True
      End If

      'Champs supplémentaires de la table des activités
      _Reboot = _Reboot Or CheckInstall_OCLG()

      'Table des types d'opérations
      _Reboot = _Reboot Or CheckInstall_IXVINOR_LocaOne_TypOp()

      ''Requêtes formatées
      'Liste de chantiers pour mise en Service(Assistant)
      Dim Qry As String = "SELECT T0.U_Nom as 'Nom Chantier', T0.U_Adr1 as 'Adresse1', T0.U_Adr2 as 'Adresse2', T0.U_Adr3 as 'Adresse3', T0.U_CP as 'Code Postal', T0.U_Ville as 'Ville', T0.U_Pays as 'Pays' " & _
      " FROM [dbo].[@IXVINOR_Chantiers] T0 where T0.[U_CodeCli]=$[$tCardCode.0.0] order by 1 "
      ' This site list reads @IXVINOR_Chantiers for the client held in form item tCardCode,
      ' through $[$tCardCode.0.0], and sorts by the first column, the site name. The same search
      ' name and text are registered three times, each time with a different form argument and
      ' item tNom. Any non-zero return goes to Fatal.
      If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_Chantier_MES", Qry, "IXVINOR_FAssMES", "tNom", "-1", Nothing, False) <> 0 Then
        Fatal("Impossible de créer ou modifier la requête 'Liste_Chantier_MES'")
      End If

      If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_Chantier_MES", Qry, "IXVINOR_FAssMESE", "tNom", "-1", Nothing, False) <> 0 Then
        Fatal("Impossible de créer ou modifier la requête 'Liste_Chantier_MES'")
      End If

      If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_Chantier_MES", Qry, "IXVINOR_FAssREN", "tNom", "-1", Nothing, False) <> 0 Then
        Fatal("Impossible de créer ou modifier la requête 'Liste_Chantier_MES'")
      End If

      'Liste de chantiers mise en service pour location ponctuelle
      Qry = "SELECT T0.U_Nom as 'Nom Chantier', T0.U_Adr1 as 'Adresse1', T0.U_Adr2 as 'Adresse2', T0.U_Adr3 as 'Adresse3', T0.U_CP as 'Code Postal', T0.U_Ville as 'Ville', T0.U_Pays as 'Pays' " & _
      " FROM [dbo].[@IXVINOR_Chantiers] T0 where T0.[U_CodeCli]=$[$tCardCode.0.0] order by 1 "
      ' Same SQL text as Liste_Chantier_MES, under its own name, for one more form.
      If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_Chantier_MESP", Qry, "IXVINOR_FAssMESP", "tNom", "-1", Nothing, False) <> 0 Then
        Fatal("Impossible de créer ou modifier la requête 'Liste_Chantier_MESP'")
      End If

      'Liste des chantiers pour le devis modèle
      Qry = "declare @LaSouche as int select @LaSouche = U_Souche from [@IXVINOR_LOCAONE_PARAMS] " & vbNewLine & vbNewLine &
      "if $[OQUT.SERIES]=@LaSouche SELECT T0.U_Nom as 'Nom Chantier', T0.U_Adr1 as 'Adresse1', T0.U_Adr2 as 'Adresse2', T0.U_Adr3 as 'Adresse3', T0.U_CP as 'Code Postal', T0.U_Ville as 'Ville', T0.U_Pays as 'Pays' " & _
       "FROM [dbo].[@IXVINOR_Chantiers] T0 where T0.[U_CodeCli] = $[OQUT.CARDCODE] order by 1"
      ' The T-SQL first loads U_Souche from the parameter table, then returns sites only when the
      ' quotation's series, $[OQUT.SERIES], equals it. With U_Souche 5, a quotation in series 5
      ' lists the sites of its own card code, and one in series 3 gets no result set at all. The
      ' search is registered for item U_IXVINOR_Chantier.
      If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_Chantier_Devis", Qry, _
      "149", "U_IXVINOR_Chantier", "-1", Nothing, False) <> 0 _
        Then
        Fatal("Impossible de créer ou modifier la requête 'Liste_Chantier_Devis'")
      End If

      'Liste des conditions de paiement 
      Qry = "Select GroupNum, PymntGroup from OCTG order by 2"
      ' Payment terms sorted by name, column 2, with GroupNum as the first column.
      If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_Conditions_Paiements", Qry, _
      "134", "U_IXVINOR_CntCdtPay", "-1", Nothing, False) <> 0 Then
        Fatal("Impossible de créer ou modifier la requête 'Liste_Conditions_Paiements'")
      End If

      'Liste des modes de paiement 
      Qry = "Select PayMethCod,Descript from OPYM order by 2"
      ' Payment methods sorted by description, with PayMethCod as the first column.
      If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_Mode_Paiements", Qry, _
      "134", "U_IXVINOR_CntModPay", "-1", Nothing, False) <> 0 Then
        Fatal("Impossible de créer ou modifier la requête 'Liste_Mode_Paiements'")
      End If

      ' Liste des Souches
      Qry = "IF $[$U_IXVINOR_TypeDoc.0.0]='F' " & vbCrLf & _
            "SELECT T0.Series Code ,T0.[SeriesName] as Souche FROM NNM1 T0 where ObjectCode=13" & vbCrLf & _
            "IF $[$U_IXVINOR_TypeDoc.0.0]='C' " & vbCrLf & _
            "SELECT T0.Series Code ,T0.[SeriesName] as Souche FROM NNM1 T0 where ObjectCode=17 " & vbCrLf & _
            "IF $[$U_IXVINOR_TypeDoc.0.0]='L' " & vbCrLf & _
            "SELECT T0.Series Code ,T0.[SeriesName] as Souche FROM NNM1 T0 where ObjectCode=15"
      ' Three separate IF statements, each with its own SELECT, read the current U_IXVINOR_TypeDoc
      ' value. F returns NNM1 series of object code 13, C those of 17, and L those of 15. An empty
      ' or other value matches no IF and returns nothing. Each branch returns the series number as
      ' Code and its name as Souche.
      If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_Souches", Qry, _
      "60125", "U_IXVINOR_Souche", "-1", Nothing, False) <> 0 Then
        Fatal("Impossible de créer ou modifier la requête 'Liste_Souches'")
      End If

      'Chantiers pour les transfert de contrats
      Qry = "SELECT T0.[U_Nom], T0.[U_Adr1], T0.[U_Adr2], T0.[U_Adr3], T0.[U_CP], T0.[U_Ville] FROM [dbo].[@IXVINOR_CHANTIERS]  T0 WHERE T0.[U_CodeCli] =$[$cardCode.0.0]"
      ' Transfer site list. It reads the client from item cardCode, returns six columns without
      ' the country and has no ORDER BY, so row order is left to the server. It is registered for
      ' three forms with item Nom.
      If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_Chantier_TRF", Qry, _
      "IXVINOR_FAssTRF", "Nom", "-1", Nothing, False) <> 0 Then
        Fatal("Impossible de créer ou modifier la requête 'Liste_Chantier_TRF'")
      End If

      If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_Chantier_TRF", Qry, _
      "IXVINOR_FAssTRFW", "Nom", "-1", Nothing, False) <> 0 Then
        Fatal("Impossible de créer ou modifier la requête 'Liste_Chantier_TRF'")
      End If

      If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_Chantier_TRF", Qry, _
      "IXVINOR_FAssTRFE", "Nom", "-1", Nothing, False) <> 0 Then
        Fatal("Impossible de créer ou modifier la requête 'Liste_Chantier_TRF'")
      End If

      'Chantiers pour les demande de gel
      Qry = "SELECT T0.[U_Nom], T0.[U_Adr1], T0.[U_Adr2], T0.[U_Adr3], T0.[U_CP], T0.[U_Ville] FROM [dbo].[@IXVINOR_CHANTIERS]  T0 WHERE T0.[U_CodeCli] =$[$tCardCode.0.0]"
      ' Site list for freeze requests: same columns as the transfer list, but keyed on item
      ' tCardCode and registered for item tNom.
      If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_Chantier_DGEL", Qry, _
      "IXVINOR_FAssDGEL", "tNom", "-1", Nothing, False) <> 0 Then
        Fatal("Impossible de créer ou modifier la requête 'Liste_Chantier_DGEL'")
      End If

      'Chantiers pour les demande de location ponctuelle ou autre
      Qry = "SELECT T0.[U_Nom], T0.[U_Adr1], T0.[U_Adr2], T0.[U_Adr3], T0.[U_CP], T0.[U_Ville] FROM [dbo].[@IXVINOR_CHANTIERS]  T0 WHERE T0.[U_CodeCli] =$[$tCardCode.0.0]"
      ' Same SQL as the freeze-request list, registered as Liste_Chantier_DLoc for form
      ' IXVINOR_FAsDLoc.
      If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_Chantier_DLoc", Qry, _
       "IXVINOR_FAsDLoc", "tNom", "-1", Nothing, False) <> 0 Then
        Fatal("Impossible de créer ou modifier la requête 'Liste_Chantier_DLoc'")
      End If

      'Chantier pour la recherche multicriterions
      Qry = "SELECT code,T0.U_Nom as 'Nom Chantier', T0.U_Adr1 as 'Adresse1', T0.U_Adr2 as 'Adresse2', T0.U_Adr3 as 'Adresse3'," & _
      " T0.U_CP as 'Code Postal', T0.U_Ville as 'Ville', T0.U_Pays as 'Pays' FROM [dbo].[@IXVINOR_Chantiers] t0 where " & _
        "t0.U_Nom like '%'+$[$tNomChan.0.0]+'%' and " & _
        "t0.U_Adr2 like '%'+$[$tAdr2Chan.0.0]+'%' and " & _
        "t0.U_CodeCli like '%'+$[$tCodeCli.0.0]+'%' and " & _
        "t0.U_Adr3 like '%'+$[$tAdr3Chan.0.0]+'%' and " & _
        "t0.U_Adr1 like '%'+$[$tAdr1Chan.0.0]+'%' and " & _
        "t0.U_CP like '%'+$[$tCodePost.0.0]+'%' and " & _
        "t0.U_ville like '%'+$[$tVille.0.0]+'%' and " & _
        "t0.U_pays like '%'+$[$cPays.0.0]+'%' "


      ' Each search box becomes a filter of the form LIKE '%' + value + '%', and all of them are
      ' joined with AND. Typing 69 in tCodePost keeps sites whose postal code contains 69
      ' anywhere, such as 69001 or 26900. A site whose column is NULL fails that column's LIKE
      ' test and drops out.
      If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_Chantier_Chant", Qry, _
       "IXVINOR_Chant", "tcode", "-1", Nothing, False) <> 0 Then
        Fatal("Impossible de créer ou modifier la requête 'Liste_Chantier_Chant'")
      End If

      'Demandes de locations ponctuelles en attentes
      Qry = "SELECT ContractID, cntrctmplt, CardCode, CardName, StartDate, EndDate, Remarks2 as 'Détails' from OCTR inner join OCRD on octr.cstmrCode=OCRD.CardCode and OCTR.Status='D' and U_TypeLoc='C' "
      ' Pending one-off rental requests: contracts in status D whose U_TypeLoc is C, joined to
      ' OCRD on the customer code. Nothing is passed for the form and item arguments that the
      ' other searches fill.
      If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_DemandeLP_EnAttente", Qry, _
         Nothing, Nothing, "-1", Nothing, False) <> 0 Then
        Fatal("Impossible de créer ou modifier la requête 'Liste_DemandeLP_EnAttente'")
      End If

      'Demande de restitution
      Qry = "Select OCTR.ContractID, OINS.InsId, OCRD.CardCode, OCRD.CardName, OINS.InternalSN, T1.U_DATE as 'Date de la demande' from [@IXVINOR_LocaOne_EvtFE] T1 inner join OINS on OINS.insid=T1.U_InsId inner join OCRD on OCRD.CardCode=T1.U_CardCode Inner join OCTR on OCTR.ContractID=T1.U_ContractID where code=(Select MAx(Cast (code as integer)) from [@IXVINOR_LocaOne_EvtFE] T2 where T2.U_Annule='N' and T1.U_InsId=T2.U_InsId and U_Nature not in ('9')) and U_Nature='12'"
      ' For each event row, the subquery finds the highest numeric Code among the card's events
      ' that are not cancelled and not of nature 9. The row is kept only if it is that event and
      ' its nature is 12. For example, events 7 (nature 1), 15 (nature 12) and 18 (nature 9) list
      ' the card from event 15; adding event 20 of nature 2 drops it. Codes must convert to
      ' integer for the CAST.
      If SBOTools.CheckFormatedSearch("IXVINOR_LocaOne", "Liste_DemandeRestitutions", Qry, _
         Nothing, Nothing, "-1", Nothing, False) <> 0 Then
        Fatal("Impossible de créer ou modifier la requête 'Liste_DemandeRestitutions'")
      End If

      ''verification de la présence d'articles utilisés par la compta-matière (Transferts inter-chantiers)
      'Article ZTRFLOCA1
      Dim _item As SAPbobsCOM.Items

      ' Placeholder item ZTRFLOCA1, with serial numbers managed, is created only when GetByKey
      ' cannot find it. An existing item is used as it is, and its settings are not checked.
      _item = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
      If _item.GetByKey("ZTRFLOCA1") = False Then
        _item.ItemCode = "ZTRFLOCA1"
        _item.ItemName = "NE PAS UTILISER"
        _item.ManageSerialNumbers = SAPbobsCOM.BoYesNoEnum.tYES
        Dim _er As Integer = _item.Add()
        If _er <> 0 Then
          Fatal("Impossible de créer l'articles ZTRFLOCA1 nécessaire au bon fonctionnement de LocaOne : " & SBOcomp.GetLastErrorDescription)
        End If
      End If
      'Creation d'une FE a zero pour la compta matiere
      Dim _rset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
      Dim _FE As SAPbobsCOM.CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
      Dim _er1 As Integer

      ' The placeholder equipment card is looked up by its internal serial number. Any card
      ' already carrying that serial stops a second one from being made. A new card is built on
      ' ZTRFLOCA1, which the step above creates when it is missing.
      _rset.DoQuery("select * from OINS where InternalSN='NE PAS UTILISER'")
      If _rset.EoF Then
        _FE.InternalSerialNum = "NE PAS UTILISER"
        _FE.ItemCode = "ZTRFLOCA1"
        ' The card needs a customer, and the smallest customer code in string order is taken. With
        ' C0010 and C002, the result is C0010, because '1' sorts before '2' at the fourth
        ' character.
        _rset.DoQuery("select min(CardCode) as code from OCRD where cardType='C'")
        If _rset.EoF = False Then
          _FE.CustomerCode = _rset.Fields.Item("code").Value.ToString
          _er1 = _FE.Add()
          If _er1 <> 0 Then
            Fatal("Impossible de créer la FE ""NE PAS UTILISER"" nécessaire au bon fonctionnement de LocaOne : " & SBOcomp.GetLastErrorDescription)
          End If
        Else
          Fatal("Impossible de créer la FE ""NE PAS UTILISER"" nécessaire au bon fonctionnement de LocaOne : " & SBOcomp.GetLastErrorDescription)
        End If
      End If

      ' Everything below runs only when some step changed the schema. Otherwise only the refresh
      ' flag is restored.
      If _Reboot = True Then
        'Show a temp form to avoid SAP to ask to close all forms...
        Dim _Form As SAPbouiCOM.Form
        ' frmTemoin is placed at 8000, 8000, far from the usual screen area. The loop below waits
        ' for this form to disappear.
        _Form = SBOforms.Add("frmTemoin", SAPbouiCOM.BoFormTypes.ft_Fixed, -1)
        _Form.Top = 8000
        _Form.Left = 8000
        ' Turning refresh back on while frmTemoin is open is the last step before the wait. The
        ' status text asks the user to answer Oui when the client offers to close all windows.
        SBOapp.MetadataAutoRefresh = True

        'Wait for the metadata to refresh...
        Do While SBOTools.FormExists("frmTemoin") = True
          ' There is no timeout: the loop ends only when FormExists no longer finds frmTemoin.
          ' Each pass advances the spinner and sleeps 250 ms on the calling thread.
          _temoin = _temoin + 1
          If _temoin > Barre.Length - 1 Then
            _temoin = 0
          End If
          SBOTools.StatusBarSetText("LocaOne : Initialisation de la base... cliquez sur 'Oui' quand SAP vous demandera la fermeture de toutes les fenêtres... " & Barre(_temoin), SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
          System.Threading.Thread.Sleep(250)
        Loop
        SBOTools.StatusBarSetText("Loca-One : Installation terminée.", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        ' MessageBox blocks until Ok is pressed, so the queued updates run only after the user has
        ' acknowledged the end of the install.
        SBOapp.MessageBox("L'installation de Loca-One s'est terminée avec succes.", 1, "Ok", "", "")
        ' The queued OCTR statements run now, after the reload, through the recordset left over
        ' from the placeholder card check, with Qry reused as the loop variable. DoQuery raises an
        ' exception on a failing statement. That skips the rest of the list and the parameters
        ' form call, and ends in the Catch.
        For Each Qry In _RequeteKO
          _rset.DoQuery(Qry)
        Next
        ' Called only in the reload branch, after the queued updates have run.
        frmParametres.frmParametres_Load()
      Else
        ' No schema change, so only the flag that was turned off at the start is restored.
        SBOapp.MetadataAutoRefresh = True
      End If
    Catch ex As Exception
      ' The message, stack trace, source and failing method name are joined into one status bar
      ' text with bmt_Short. The report is shown briefly and is not written through AddLog.
      SBOTools.StatusBarSetText("LocaOne : " & ex.Message & vbNewLine & "Stacktrace=" & ex.StackTrace & vbNewLine & "Source=" & ex.Source & vbNewLine & "TargetSite=" & ex.TargetSite.Name, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
    End Try
  End Sub
#End Region
End Module
