' Starts, runs and shuts down the LocaOne add-in inside the SAP Business One client, and holds a
' few database helpers. Main shows a splash bubble, connects through SBOTools, copies its
' application, company and forms objects into SBOapp, SBOcomp and SBOforms, checks the licence and
' builds the menus, reads parameters and a user permission, then pumps messages with
' Application.Run. Every other method here works through those module-level objects, so none of
' them can run before Main has assigned them. DoQuit and DoUrgentQuit stop the watchdog timer,
' show a bubble and end the process with End; only DoQuit removes the menus first. The remaining
' functions fill a combo box, detect service calls on a contract or equipment card, and read a
' numeric parameter.
Partial Module modLocaOne

    '/// Variable globale. Contient l'instance de l'aplication SAP Business One
    '/// Variable globale. Contient l'instance du SDK des fonctions DI API
    '/// Variable globale. Contient l'instance des fonctions UI API

    Private Const H As Integer = 30


    ''' <summary>
    ''' Replaces every valid value of the given combo box with the rows of the agencies table: first
    ''' column as value, second as description, so the table needs at least two columns in that
    ''' order.
    ''' </summary>
    Public Sub loadAgence(pFormUID As String, pItemUID As String)
        Try
            Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery("select * from [@IXVINOR_AgencesInt]")

            ' i runs from -Count to -1, so -i-1 walks the indexes from last to first; removing
            ' from the end keeps the indexes still to be removed from shifting. With 3 values it
            ' removes index 2, then 1, then 0. With an empty combo the range 0 To -1 is empty and
            ' nothing is removed.
            For i As Integer = -CType(SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.ComboBox).ValidValues.Count To -1
                CType(SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.ComboBox).ValidValues.Remove(-i - 1, SAPbouiCOM.BoSearchKey.psk_Index)
            Next

            While Not rs.EoF
                ' Adding a value that already exists throws, which ends the loop and leaves the
                ' combo only partly filled.
                CType(SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.ComboBox).ValidValues.Add(CStr(rs.Fields.Item(0).Value), CStr(rs.Fields.Item(1).Value))
                rs.MoveNext()
            End While

        Catch ex As Exception
            ' Errors are reported on the status bar and not rethrown, so the caller cannot tell
            ' whether the combo was filled.
            SBOTools.SetStatusBarMessage("LocaOne : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the add-in's whole menu tree in one XML batch. Both top-level entries are removed
    ''' first so that a second call does not collide with entries left by an earlier run.
    ''' </summary>
    Public Sub InitMenu()
        If SBOapp.Menus.Exists("IXVINOR_LocaOne_MainMenu") Then
            SBOapp.Menus.RemoveEx("IXVINOR_LocaOne_MainMenu")
        End If
        If SBOapp.Menus.Exists("IXVINOR_LocaOne_Definition") Then
            SBOapp.Menus.RemoveEx("IXVINOR_LocaOne_Definition")
        End If

        Dim sXMLString As String
        ' Each Menu element names its parent through FatherUID, so a parent must appear in the
        ' string before its children. Type 2 makes a popup that holds children, Type 1 a plain
        ' selectable entry. The UniqueID is what the client reports when the entry is chosen.
        sXMLString = "<Application>"
        sXMLString = sXMLString + "<Menus><action type=""add"">"

        ' Hangs the definition popup under an existing client menu identified by this FatherUID.
        sXMLString = sXMLString + "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""43525"" String=""LocaOne"" Type=""2"" UniqueID=""IXVINOR_LocaOne_Definition""></Menu>"

        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Definition"" String=""Chantiers"" Type=""1"" UniqueID=""IXVINOR_LocaOne_Chantiers""></Menu>"


        ' The icon path is built from AppPath, which Main sets before it calls InitMenu; called
        ' earlier, the path would lack the folder. Position fixes where this popup appears among
        ' its siblings.
        sXMLString = sXMLString + "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""43520"" Image=""" + AppPath + "LocaOne.bmp" + """ String=""Loca-One"" Type=""2"" UniqueID=""IXVINOR_LocaOne_MainMenu"" Position=""11""></Menu>"
        sXMLString = sXMLString + "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_MainMenu"" String=""Fiche équipement client"" Type=""1"" UniqueID=""IXVINOR_LocaOne_FicheEquipement""></Menu>"
        sXMLString = sXMLString + "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_MainMenu"" String=""Contrat de service""  Type=""1"" UniqueID=""IXVINOR_LocaOne_ContratService""></Menu>"
        sXMLString = sXMLString + "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_MainMenu"" String=""Génération des documents périodiques"" Type=""1"" UniqueID=""IXVINOR_LocaOne_GenereDocuments""></Menu>"

        '---------------------
        sXMLString = sXMLString + "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_MainMenu"" String=""Locations longues durées"" Type=""2"" UniqueID=""IXVINOR_LocaOne_Assistants""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Assistants"" String=""Mise en service"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssMES""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Assistants"" String=""Transfert de matériel"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssTrf""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Assistants"" String=""Geler un contrat"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssGel""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Assistants"" String=""Dégeler un contrat"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssDGel""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Assistants"" String=""Rompre un contrat"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssRup""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Assistants"" String=""Echange de matériel"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssEch""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Assistants"" String=""Prolonger un contrat"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssProl""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Assistants"" String=""Renouveler un contrat"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssRen""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Assistants"" String=""Renouvelement matériel engagé"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssRenDEAL""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Assistants"" String=""Demande de restitution de matériel"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssREST""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Assistants"" String=""Liste des matériels demandés en restitution"" Type=""1"" UniqueID=""IXVINOR_LocaOne_LResLD""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Assistants"" String=""Réintégration en stock"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssReint""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Assistants"" String=""Destruction d'un matériel"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssDest""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Assistants"" String=""Rachat d'un matériel"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssRach""></Menu>"

        '-------------------------------

        sXMLString = sXMLString + "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_MainMenu"" String=""Locations ponctuelles"" Type=""2"" UniqueID=""IXVINOR_LocaOne_LocPonct""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_LocPonct"" String=""Demande de location"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssDLP""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_LocPonct"" String=""Mise en service"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssMesP""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_LocPonct"" String=""Prolonger un contrat"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssPrlC""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_LocPonct"" String=""Fin de contrat"" Type=""1"" UniqueID=""IXVINOR_LocaOne_AssFinC""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_LocPonct"" String=""Demandes de locations ponctuelles en attente"" Type=""1"" UniqueID=""IXVINOR_LocaOne_LDemLP""></Menu>"

        '-----------------------------


        sXMLString = sXMLString + "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_MainMenu"" String=""Contrats d'entretien"" Type=""2"" UniqueID=""IXVINOR_LocaOne_CntEnt""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_CntEnt"" String=""Création"" Type=""1"" UniqueID=""IXVINOR_LocaOne_ceMes""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_CntEnt"" String=""Transfert de contrat"" Type=""1"" UniqueID=""IXVINOR_LocaOne_ceTrf""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_CntEnt"" String=""Rompre un contrat"" Type=""1"" UniqueID=""IXVINOR_LocaOne_ceRup""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_CntEnt"" String=""Prolonger un contrat"" Type=""1"" UniqueID=""IXVINOR_LocaOne_cePrl""></Menu>"


        sXMLString = sXMLString + "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_MainMenu"" String=""Contrats de garantie"" Type=""2"" UniqueID=""IXVINOR_LocaOne_CntGar""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_CntGar"" String=""Transfert de matériel"" Type=""1"" UniqueID=""IXVINOR_LocaOne_cgTrf""></Menu>"

        sXMLString = sXMLString + "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_MainMenu"" String=""Gestion de parc client"" Type=""2"" UniqueID=""IXVINOR_LocaOne_ParcC""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_ParcC"" String=""Destruction de matériel client"" Type=""1"" UniqueID=""IXVINOR_LocaOne_pcDes""></Menu>"

        sXMLString = sXMLString + "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_MainMenu"" String=""Gestion de dépôt"" Type=""2"" UniqueID=""IXVINOR_LocaOne_Depot""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Depot"" String=""Transfert de dépôt"" Type=""1"" UniqueID=""IXVINOR_LocaOne_deTrf""></Menu>"

        sXMLString = sXMLString + "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_MainMenu"" String=""Outils"" Type=""2"" UniqueID=""IXVINOR_LocaOne_Outils""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Outils"" String=""Annuler une opération"" Type=""1"" UniqueID=""IXVINOR_LocaOne_Annuler""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Outils"" String=""Modifier les souches des contrats"" Type=""1"" UniqueID=""IXVINOR_LocaOne_RenumSouches""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Outils"" String=""Actualisation des tarifs dans les devis modèles"" Type=""1"" UniqueID=""IXVINOR_LocaOne_ActuTarifs""></Menu>"
        sXMLString = sXMLString + "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_LocaOne_Outils"" String=""Paramètres"" Type=""1"" UniqueID=""IXVINOR_LocaOne_Params""></Menu>"

        sXMLString = sXMLString + "</action></Menus>"
        sXMLString = sXMLString + "</Application>"
        ' The client applies the whole batch in one call.
        SBOapp.LoadBatchActions(sXMLString)
    End Sub

    ''' <summary>
    ''' Removes only the two top-level entries. The Exists guards let it run whether or not InitMenu
    ''' ever ran.
    ''' </summary>
    Public Sub CloseMenu()
        ' Without a licence no menu was built.
        If SBOapp.Menus.Exists("IXVINOR_LocaOne_MainMenu") Then SBOapp.Menus.RemoveEx("IXVINOR_LocaOne_MainMenu")
        If SBOapp.Menus.Exists("IXVINOR_LocaOne_Definition") Then SBOapp.Menus.RemoveEx("IXVINOR_LocaOne_Definition")
    End Sub

    ''' <summary>
    ''' Orderly shutdown. It shows a bottom-centred bubble, pauses about a second, removes the menus
    ''' and then ends the process.
    ''' </summary>
    Public Sub DoQuit()
        Dim oBullet As frmMessageBulle
        Dim fQuit As New Form1

        ' Stops the watchdog timer first so it cannot tick while the process is being torn down.
        frmStart.TimerWatchDog.Enabled = False

        SBOTools.StatusBarSetText("LocaOne : Fermeture en cours... merci de bien vouloir patienter...", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_None)

        ' Drops the splash reference and forces a collection before the closing UI is built.
        fSplash = Nothing
        System.GC.Collect()


        fQuit.ShowInTaskbar = False
        fQuit.Show()


        oBullet = New frmMessageBulle
        ' The load handler is called directly, with Nothing arguments, so the bubble is set up
        ' before its opacity and position are set.
        oBullet.frmMessageBulle_Load(Nothing, Nothing)

        oBullet.OpaciteNominale = 128
        oBullet.SetOpacite(128)

        oBullet.SetInfos("Fermeture de LocaOne en cours..." + vbCrLf + "Merci de bien vouloir patienter (1/2)")
        ' Places the bubble H pixels above the bottom of the working area. With a working height
        ' of 1040 and a bubble 100 high, Top = 1040 - 100 - 30 = 910.
        oBullet.Top = Screen.PrimaryScreen.WorkingArea.Height - oBullet.Height - H
        ' Centres horizontally. With a width of 1920 and a bubble 400 wide, Left = (1920 - 400) /
        ' 2 = 760. The "/" gives a Double that is converted back to an Integer.
        oBullet.Left = (Screen.PrimaryScreen.WorkingArea.Width - oBullet.Width) / 2
        oBullet.Show()
        oBullet.Visible = True
        oBullet.Refresh()
        System.Windows.Forms.Application.DoEvents()

        ' 91 passes of DoEvents plus a 10 ms sleep, about 0.9 s, keep the bubble painting while
        ' the thread waits.
        For i As Integer = 0 To 90
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Next

        ' Menus are removed only after the pause and before End, because End stops the process at
        ' once.
        CloseMenu()
        ' The "2/2" text is set right before End, which terminates the process without running
        ' further code.
        oBullet.SetInfos("Fermeture de LocaOne en cours..." + vbCrLf + "Merci de bien vouloir patienter (2/2)")

        End
    End Sub

    ''' <summary>
    ''' Immediate shutdown showing the caller's text. Unlike DoQuit it writes nothing to the status
    ''' bar, does not pause and does not remove the menus.
    ''' </summary>
    Public Sub DoUrgentQuit(ByVal pStr As String)
        Dim oBullet As frmMessageBulle
        Dim fQuit As New Form1

        frmStart.TimerWatchDog.Enabled = False

        fSplash = Nothing
        System.GC.Collect()

        fQuit.ShowInTaskbar = False
        fQuit.Show()

        oBullet = New frmMessageBulle
        oBullet.frmMessageBulle_Load(Nothing, Nothing)

        oBullet.OpaciteNominale = 128
        ' The bubble is shown at 204 while OpaciteNominale stays at 128.
        oBullet.SetOpacite(204)

        oBullet.SetInfos(pStr)
        ' Centres the bubble vertically as well as horizontally.
        oBullet.Top = (Screen.PrimaryScreen.WorkingArea.Height - oBullet.Height) / 2
        oBullet.Left = (Screen.PrimaryScreen.WorkingArea.Width - oBullet.Width) / 2
        oBullet.Show()
        oBullet.Visible = True
        oBullet.Refresh()
        System.Windows.Forms.Application.DoEvents()
        End
    End Sub

    ''' <summary>
    ''' Entry point. Any exception during startup reaches the Catch at the end, which shows the
    ''' message and ends the process.
    ''' </summary>
    Public Sub Main()
        Dim bConnected As Boolean

        '/// Etablissement de la connexion à la bonne base par rapport au lancement
        Try
            ' The splash starts at opacity 0, 200 pixels left of centre near the bottom.
            ' BackGround_Move is given the centred bottom position as its target before GoUp and
            ' Show.
            fSplash = New frmMessageBulle
            fSplash.frmMessageBulle_Load(Nothing, Nothing)

            fSplash.OpaciteNominale = 128
            fSplash.SetOpacite(0)
            fSplash.SetInfos("Initialisation de LocaOne..." + vbCrLf + "Préparation de la connexion...")
            fSplash.Top = Screen.PrimaryScreen.WorkingArea.Height - fSplash.Height - H
            fSplash.Left = (Screen.PrimaryScreen.WorkingArea.Width - fSplash.Width) / 2 - 200
            fSplash.BackGround_Move((Screen.PrimaryScreen.WorkingArea.Width - fSplash.Width) / 2, Screen.PrimaryScreen.WorkingArea.Height - fSplash.Height - H, 3)
            fSplash.GoUp()
            fSplash.Show()

            ' About 0.9 s of message pumping so the splash can be drawn before the connection work
            ' blocks the thread.
            For i As Integer = 0 To 90
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(10)
            Next


            ' AppPath ends with a backslash, so InitMenu can append a file name directly.
            AppPath = Application.StartupPath + "\"

            fSplash.SetInfos("Initialisation de LocaOne..." + vbCrLf + "Connexion UI API && DI API en cours...")


            ' Element 0 of the command-line arguments is the executable itself, so a length above
            ' 1 means an argument was passed. That first argument becomes the connection string;
            ' without one, the fixed string below is used.
            If Environment.GetCommandLineArgs.Length > 1 Then
                bConnected = SBOTools.Connect(Environment.GetCommandLineArgs.GetValue(1).ToString, False)
            Else
                bConnected = SBOTools.Connect("0030002C0030002C00530041005000420044005F00440061007400650076002C0050004C006F006D0056004900490056", False) '0 , 0 , SAPBD_Dev , PLomVIIV
            End If


            ' A failed connection shows SBOTools.LastErrorString and ends, because everything
            ' after this needs a live connection.
            If Not bConnected Then
                MsgBox("Erreur à la connexion : " + SBOTools.LastErrorString, MsgBoxStyle.Critical)
                End
            End If

            ' GetSetting reads the registry key stored under the product name, falling back to
            ' True and 3 when the value is absent.
            SBOTools.LogInDB = GetSetting(My.Application.Info.ProductName, "Config", "LogInDB", CStr(True))
            SBOTools.LogLevel = GetSetting(My.Application.Info.ProductName, "Config", "LogLevel", CStr(3))
            SBOTools.SaveSettings("")
            SBOTools.AddLog("Démarrage de LocaOne", 3)

            ' These module-level copies are the objects every other method in this module uses;
            ' they exist only from this point on.
            SBOapp = SBOTools.SBOapp
            SBOcomp = SBOTools.SBOcomp
            SBOforms = SBOTools.SBOforms

            fSplash.SetInfos("Initialisation de LocaOne..." + vbCrLf + "Connexion ADO en cours...")

            ' Opens a separate ADO.NET connection, kept in ADOcnSBO.
            ADOcnSBO = SBOTools.GetADONETcnx()

            fSplash.SetInfos("Initialisation de LocaOne..." + vbCrLf + "Initialisation...")
            ' CheckInstall runs only when the company user name is exactly "manager"; the
            ' comparison is case-sensitive.
            If SBOcomp.UserName = "manager" Then
                CheckInstall()

            End If

            SBOTools.LoadSettings("")

            '/// Controle de la licence
            If LorriNo.LicenseLib.CheckLicense(CType(0, LorriNo.LicenseLib.en_StorageType)) = LorriNo.LicenseLib.enLicenseStatut.enLicenseOK Then
                ' The menus are built only when the licence check returns enLicenseOK. Otherwise
                ' the licence form is shown and startup continues without menus, which the Exists
                ' guards in CloseMenu allow.
                InitMenu()
            Else
                LorriNo.LicenseLib.ShowFrmLicense()
            End If

            ' Started here and stopped again by DoQuit and DoUrgentQuit.
            frmStart.TimerWatchDog.Enabled = True
            Dim oTmpRS As SAPbobsCOM.SBObob
            Dim oTmpRr As SAPbobsCOM.Recordset

            ' Reads row "1" of the parameters user table. The result of GetByKey is not checked
            ' before its field is read.
            Dim oParams As SAPbobsCOM.IUserTable = CType(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params"), SAPbobsCOM.IUserTable)
            oParams.GetByKey("1")
            ' U_GrpDelnk is stored on SBOTools as an Integer.
            SBOTools.oItemGroupsDeLink = CType(oParams.UserFields.Fields.Item("U_GrpDelnk").Value, Integer)

            fSplash.SetInfos("LocaOne initialisé.")

            ' Asks the SBObob bridge for the current user's setting on system permission "404".
            oTmpRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)

            oTmpRr = oTmpRS.GetSystemPermission(SBOcomp.UserName, "404")

            '----------------------
            Dim sTmp As String
            ' Turns the numeric permission into its letter code. Only "F" makes CSmodifiables
            ' True; every other letter makes it False.
            sTmp = oTmpRS.ConvertEnumValueToValidValue("BoPermission", CInt(oTmpRr.Fields.Item(0).Value))
            If sTmp = "F" Then
                CSmodifiables = True
            Else
                CSmodifiables = False
            End If

            ' Sends the splash toward an x position just past the right edge of the working area
            ' before GoAway.
            fSplash.BackGround_Move(Screen.PrimaryScreen.WorkingArea.Width + 5, Screen.PrimaryScreen.WorkingArea.Height - fSplash.Height - H, 3)
            fSplash.GoAway()

            SBOTools.LogSystemInfos(3)

            SBOTools.StatusBarSetText("LocaOne initialisé", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            ApplyFilterOnApplication()
            ' Application.Run with no form keeps this thread pumping messages. The process ends
            ' only through End in DoQuit, DoUrgentQuit or this Catch.
            ObsaTix.Objets.MaximizeRam(True)

            ' Serves the host's events until DoQuit or DoUrgentQuit ends the process.
            Application.Run()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            End
        End Try 'tentative de connexion à la base
    End Sub

#Region "Tests"
    ''' <summary>
    ''' Loads service call 4, overwrites its customer, item, serial numbers, contract and status
    ''' with fixed values and saves it. The outcome is reported on the status bar.
    ''' </summary>
    Public Sub Test()

        Try

            Dim moc As SAPbobsCOM.ServiceCalls
            moc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceCalls)

            If Not moc.GetByKey(4) Then
                SBOTools.SetStatusBarMessage("LocaOne : Test : Impossible d'accéder à l'appel de service '4'", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Return
            End If

            moc.CustomerCode = "C0000"
            moc.ContactCode = -1
            moc.ItemCode = "ZTRFLOCA1"
            moc.InternalSerialNum = "NE PAS UTILISER"
            moc.ManufacturerSerialNum = ""
            moc.ContractID = -1
            moc.Status = -3
            ' Update returns 0 on success. Any other value is followed by the company's last error
            ' text.
            If moc.Update <> 0 Then
                SBOTools.SetStatusBarMessage("LocaOne : Test : Erreur à la mise à jour : " + SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Return
            End If

            SBOTools.SetStatusBarMessage("LocaOne : Test : Ca marche :)", SAPbouiCOM.BoMessageTime.bmt_Short, False)

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : Test : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Returns True when the contract has a service call of its own or any of its equipment lines
    ''' has one. It stops at the first hit.
    ''' </summary>
    Public Function checkServicesCallsOnCS(ByVal ContractID As String) As Boolean
        Try

            Dim rs As SAPbobsCOM.Recordset
            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' CLng turns the id text into a number before it goes into the SQL. Non-numeric text
            ' throws and lands in the Catch.
            rs.DoQuery("Select * from OSCL where ContractID=" + CLng(ContractID).ToString())

            If rs.RecordCount > 0 Then checkServicesCallsOnCS = True : Exit Function

            ' Reads the equipment card ids linked to the contract and checks each one with
            ' checkServicesCallsOnFE.
            rs.DoQuery("select insID from ctr1 where ContractID=" + CLng(ContractID).ToString())
            While Not rs.EoF
                If checkServicesCallsOnFE(rs.Fields.Item("INSID").Value.ToString) Then
                    checkServicesCallsOnCS = True
                    Exit Function
                End If
                rs.MoveNext()
            End While

            checkServicesCallsOnCS = False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("CheckServicesCallsOnCS : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            ' On any error the function answers True, so callers treat a failed check as "service
            ' calls exist".
            checkServicesCallsOnCS = True
        End Try
    End Function
    ''' <summary>
    ''' Returns True when at least one service call row references the given equipment card id.
    ''' </summary>
    Public Function checkServicesCallsOnFE(ByVal InsId As String) As Boolean
        Try

            Dim rs As SAPbobsCOM.Recordset
            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' As in checkServicesCallsOnCS, CLng must accept the id text; otherwise the Catch
            ' runs.
            rs.DoQuery("Select * from OSCL where InsId=" + CLng(InsId).ToString())

            If rs.RecordCount > 0 Then
                checkServicesCallsOnFE = True
                Exit Function
            End If

            checkServicesCallsOnFE = False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("CheckServicesCallsOnCS : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            ' Errors also answer True here.
            checkServicesCallsOnFE = True
        End Try
    End Function

    ''' <summary>
    ''' Reads an integer field, by default U_Souche, from row "1" of the parameters table. With no
    ''' Try block, any error from the table or from CInt reaches the caller.
    ''' </summary>
    Public Function GetSoucheDevisModele(Optional ByVal Champs As String = "U_Souche") As Integer
        Dim oParams As SAPbobsCOM.IUserTable = CType(SBOcomp.UserTables.Item("IXVINOR_LocaOne_Params"), SAPbobsCOM.IUserTable)
        oParams.GetByKey("1")
        Return CInt(oParams.UserFields.Fields.Item(Champs).Value)
    End Function

End Module
