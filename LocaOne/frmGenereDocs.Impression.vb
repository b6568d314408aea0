' Finishes a document-generation run in the SAP Business One client and remembers the form's last
' entries. Impression activates a menu item and then fills the form that becomes active: it
' presets the document type and series to print, copies the period dates, and warns the user in
' message boxes about extra series and document kinds. It relies on module-level flags and series
' collections (OnAGenereDesFactures, ColSouchesFactures and their BL and BC counterparts) that the
' generation step must fill before it is called. SaveSettings and LoadSettings write and read the
' same keys under LocaOne / GenereDocs_LastParams using VB's SaveSetting and GetSetting. Each
' method catches its own exceptions and reports them on the status bar instead of passing them on.
Imports ObsaTix.Objets
Imports LorriNo
Imports LorriNo.SBOTools

Partial Module frmGenereDocs

    '************************************************************************************************
    '* Methode d'impression
    '************************************************************************************************
    Public Sub Impression(ByVal pFormUID As String)
        ' The If/ElseIf chain below runs at most one branch, tested in the order invoices, BL, BC.
        ' When several flags are set, the print form is preset for invoices, and the summary boxes
        ' at the end report the other kinds.
        Try
            ' Collects the quoted labels of the extra series. Only one branch fills it, so it
            ' always starts empty.
            Dim ChaineSouches As String = ""
            Dim loForm As SAPbouiCOM.Form
            ' The print form is taken to be whatever form is active right after this menu item
            ' runs, so nothing may open another form between these two calls. Items 3, 25, 7 and 9
            ' below are all looked up on that form.
            SBOapp.ActivateMenuItem("2058")
            loForm = SBOforms.ActiveForm()

            'Recuperer pour la Serie pour les docu et cadres generés
            Dim SerieDoc As SAPbouiCOM.ComboBox = loForm.Items.Item("3").Specific
            Dim txtSerieToPrint As SAPbouiCOM.ComboBox = loForm.Items.Item("25").Specific   'champ txtSerieToPrint

            If OnAGenereDesFactures Then
                ' Presets combo 3 for the invoice case. Each branch passes its own entry, so the
                ' print form matches the kind of document that was generated.
                SerieDoc.Select("13 --", SAPbouiCOM.BoSearchKey.psk_Index)
                If ColSouchesFactures.Count > 0 Then
                    ' psk_ByValue selects the entry whose value is the series code. The
                    ' message then reads the chosen series back through Selected.Value.
                    txtSerieToPrint.Select(ColSouchesFactures.Item(0).ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
                    'Construction du message avrtissant la création de factures sur plusieurs souches 
                    'par rapport à la souche que l'utilisateur avait sélectionnée au départ 
                    If ColSouchesFactures.Count > 1 Then
                        ' Starts at the second element (zero-based Item(I - 1) for I = 2 to
                        ' Count), because the first is already the preselected series. Each label
                        ' is quoted and followed by ", ".
                        For I = 2 To ColSouchesFactures.Count
                            ChaineSouches = ChaineSouches & "'" & GetIntituleSerie(ColSouchesFactures.Item(I - 1).ToString, SAPbobsCOM.BoObjectTypes.oInvoices) & "', "
                        Next
                        ' Drops the trailing ", ". Example: series A, B and C give "'labelB',
                        ' 'labelC', ", which becomes "'labelB', 'labelC'". The loop has run at
                        ' least once here, so the string is always longer than the two characters
                        ' removed.
                        ChaineSouches = ChaineSouches.Substring(0, ChaineSouches.Length - 2)
                        ' Three or more series mean at least two extra labels, hence the plural
                        ' wording. Exactly two series give the singular message.
                        If ColSouchesFactures.Count > 2 Then
                            ' The preselected label is read back from the combo rather than from
                            ' the collection, so the message shows the entry the combo actually
                            ' holds after Select.
                            SBOapp.MessageBox("Attention : En plus de la souche '" & GetIntituleSerie(txtSerieToPrint.Selected.Value, SAPbobsCOM.BoObjectTypes.oInvoices) & "' préselectionnée, des factures ont également été générées sur les souches " & ChaineSouches & ".", 1, "Ok")
                        Else
                            SBOapp.MessageBox("Attention : En plus de la souche '" & GetIntituleSerie(txtSerieToPrint.Selected.Value, SAPbobsCOM.BoObjectTypes.oInvoices) & "' préselectionnée, des factures ont également été générées sur la souche " & ChaineSouches & ".", 1, "Ok")
                        End If
                    End If
                End If
            ElseIf OnAGenereDesBL Then
                ' Mirrors the invoice branch, with series labels looked up as delivery notes.
                SerieDoc.Select("15 --", SAPbouiCOM.BoSearchKey.psk_Index)
                If ColSouchesBL.Count > 0 Then
                    txtSerieToPrint.Select(ColSouchesBL.Item(0).ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
                    'Construction du message avrtissant la création de BL sur plusieurs souches 
                    'par rapport à la souche que l'utilisateur avait sélectionnée au départ 
                    If ColSouchesBL.Count > 1 Then
                        For I = 2 To ColSouchesBL.Count
                            ' Labels here are resolved with oDeliveryNotes. The preselected label
                            ' in the messages below uses the same type, so both lookups agree.
                            ChaineSouches = ChaineSouches & "'" & GetIntituleSerie(ColSouchesBL.Item(I - 1).ToString, SAPbobsCOM.BoObjectTypes.oDeliveryNotes) & "', "
                        Next
                        ChaineSouches = ChaineSouches.Substring(0, ChaineSouches.Length - 2)
                        ' Same rule as for invoices: plural wording for two or more extra series,
                        ' singular for exactly one.
                        If ColSouchesBL.Count > 2 Then
                            SBOapp.MessageBox("Attention : En plus de la souche '" & GetIntituleSerie(txtSerieToPrint.Selected.Value, SAPbobsCOM.BoObjectTypes.oDeliveryNotes) & "' préselectionnée, des BL ont également été générés sur les souches " & ChaineSouches & ".", 1, "Ok")
                        Else
                            SBOapp.MessageBox("Attention : En plus de la souche '" & GetIntituleSerie(txtSerieToPrint.Selected.Value, SAPbobsCOM.BoObjectTypes.oDeliveryNotes) & "' préselectionnée, des BL ont également été générés sur la souche " & ChaineSouches & ".", 1, "Ok")
                        End If
                    End If
                End If
            ElseIf OnAGenereDesBC Then
                ' Same pattern again for BC, with series labels looked up as orders.
                SerieDoc.Select("23 --", SAPbouiCOM.BoSearchKey.psk_Index)
                If ColSouchesBC.Count > 0 Then
                    txtSerieToPrint.Select(ColSouchesBC.Item(0).ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
                    'Construction du message avrtissant la création de BC sur plusieurs souches 
                    'par rapport à la souche que l'utilisateur avait sélectionnée au départ 
                    If ColSouchesBC.Count > 1 Then
                        For I = 2 To ColSouchesBC.Count
                            ' Each extra BC series is resolved with oOrders, the same type used
                            ' for the preselected label in the messages below.
                            ChaineSouches = ChaineSouches & "'" & GetIntituleSerie(ColSouchesBC.Item(I - 1).ToString, SAPbobsCOM.BoObjectTypes.oOrders) & "', "
                        Next
                        ChaineSouches = ChaineSouches.Substring(0, ChaineSouches.Length - 2)
                        If ColSouchesBC.Count > 2 Then
                            SBOapp.MessageBox("Attention : En plus de la souche '" & GetIntituleSerie(txtSerieToPrint.Selected.Value, SAPbobsCOM.BoObjectTypes.oOrders) & "' préselectionnée, des BC ont également été générés sur les souches " & ChaineSouches & ".", 1, "Ok")
                        Else
                            SBOapp.MessageBox("Attention : En plus de la souche '" & GetIntituleSerie(txtSerieToPrint.Selected.Value, SAPbobsCOM.BoObjectTypes.oOrders) & "' préselectionnée, des BC ont également été générés sur la souche " & ChaineSouches & ".", 1, "Ok")
                        End If
                    End If
                End If
            End If

            'Afficher les paramètres de periode utilisés pour pouvoir comprendre ce qui a été généré
            CType(loForm.Items.Item("7").Specific, SAPbouiCOM.EditText).Value = GetValEditText(pFormUID, "DateDu")
            ' Copies the period bounds from the generation form (pFormUID) into items 7 and 9 of
            ' the print form. They are read through GetValEditText, whereas the settings methods
            ' go through data sources.
            CType(loForm.Items.Item("9").Specific, SAPbouiCOM.EditText).Value = GetValEditText(pFormUID, "DateAu")

            'Afficher un message résumant les docs générées ainsi 
            'que les impressions qui vont être générées
            If OnAGenereDesFactures And OnAGenereDesBL And OnAGenereDesBC Then
                ' This test and the three after it are mutually exclusive and cover every case
                ' where at least two kinds were generated, so at most one summary box appears. A
                ' single kind, or none, shows nothing here.
                SBOapp.MessageBox("Attention : En plus des factures, des BL et des BC ont également été générés.", 1, "Ok")
            End If
            If OnAGenereDesFactures And OnAGenereDesBL And Not OnAGenereDesBC Then
                SBOapp.MessageBox("Attention : En plus des factures, des BL ont également été générés.", 1, "Ok")
            End If
            If OnAGenereDesFactures And Not OnAGenereDesBL And OnAGenereDesBC Then
                SBOapp.MessageBox("Attention : En plus des factures, des BC ont également été générés.", 1, "Ok")
            End If
            If Not OnAGenereDesFactures And OnAGenereDesBL And OnAGenereDesBC Then
                SBOapp.MessageBox("Attention : En plus des BL, des BC ont également été générés.", 1, "Ok")
            End If
        Catch ex As Exception
            ' Errors are only reported with their stack trace and not rethrown. A failure midway
            ' leaves the print form partly filled, and the later messages are never shown.
            SBOTools.StatusBarSetText("LocaOne : Impression : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    '************************************************************************************************
    '* Sauvegarde des derniers paramètres saisis dans la fenètre
    '************************************************************************************************
    Public IXVINOR_GenDoc_DoNotSave As Boolean

    ''' <summary>
    ''' Stores the form's current parameters so that LoadSettings can restore them when the form is
    ''' next used.
    ''' </summary>
    Sub SaveSettings(ByVal pFormUID As String)
        Try
            ' When IXVINOR_GenDoc_DoNotSave is True, nothing is written and previously stored
            ' values stay as they were. The flag is never changed in this method.
            If IXVINOR_GenDoc_DoNotSave Then
                Exit Sub
            End If

            ' SaveSetting stores strings in the per-user VB program settings under application
            ' LocaOne, section GenereDocs_LastParams. Each key name matches its data-source name,
            ' so LoadSettings can restore the values one to one.
            SaveSetting("LocaOne", "GenereDocs_LastParams", "DateDu", GetValDataSource(pFormUID, "DateDu"))
            SaveSetting("LocaOne", "GenereDocs_LastParams", "DateAu", GetValDataSource(pFormUID, "DateAu"))

            SaveSetting("LocaOne", "GenereDocs_LastParams", "DateDocDu", GetValDataSource(pFormUID, "DateDocDu"))
            SaveSetting("LocaOne", "GenereDocs_LastParams", "DateDocAu", GetValDataSource(pFormUID, "DateDocAu"))

            SaveSetting("LocaOne", "GenereDocs_LastParams", "ClientDu", GetValDataSource(pFormUID, "ClientDu"))
            SaveSetting("LocaOne", "GenereDocs_LastParams", "ClientAu", GetValDataSource(pFormUID, "ClientAu"))

            SaveSetting("LocaOne", "GenereDocs_LastParams", "cCdes", GetValDataSource(pFormUID, "cCdes"))
            SaveSetting("LocaOne", "GenereDocs_LastParams", "cLivr", GetValDataSource(pFormUID, "cLivr"))
            SaveSetting("LocaOne", "GenereDocs_LastParams", "cFact", GetValDataSource(pFormUID, "cFact"))

            SaveSetting("LocaOne", "GenereDocs_LastParams", "oPre", GetValDataSource(pFormUID, "oPre"))

            SaveSetting("LocaOne", "GenereDocs_LastParams", "cVerif", GetValDataSource(pFormUID, "cVerif"))
            SaveSetting("LocaOne", "GenereDocs_LastParams", "cImpr", GetValDataSource(pFormUID, "cImpr"))

            SaveSetting("LocaOne", "GenereDocs_LastParams", "cMensu", GetValDataSource(pFormUID, "cMensu"))
            SaveSetting("LocaOne", "GenereDocs_LastParams", "cTrime", GetValDataSource(pFormUID, "cTrime"))
            SaveSetting("LocaOne", "GenereDocs_LastParams", "cSemes", GetValDataSource(pFormUID, "cSemes"))
            SaveSetting("LocaOne", "GenereDocs_LastParams", "cAnnu", GetValDataSource(pFormUID, "cAnnu"))
            SaveSetting("LocaOne", "GenereDocs_LastParams", "cAutres", GetValDataSource(pFormUID, "cAutres"))

            ' cModeleCon is the only field read with the extra False argument. LoadSettings passes
            ' the same False when writing it back.
            SaveSetting("LocaOne", "GenereDocs_LastParams", "cModeleCon", GetValDataSource(pFormUID, "cModeleCon", False))
            SaveSetting("LocaOne", "GenereDocs_LastParams", "ContractID", GetValDataSource(pFormUID, "ContractID"))

        Catch ex As Exception
            ' Failures go to the status bar. Keys written before the error keep their new values,
            ' and the ones after keep their old values.
            SBOTools.StatusBarSetText("LocaOne : SaveSettings : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Restores what SaveSettings stored, key by key, into the data sources of the given form.
    ''' </summary>
    Sub LoadSettings(ByVal pFormUID As String)
        Try

            ' Dates are restored only when a non-empty value was saved, and they pass through
            ' Date2SQL before being set. A key that was never saved leaves the form's current date
            ' untouched. Each key is read twice: once for the test and once for the value.
            If GetSetting("LocaOne", "GenereDocs_LastParams", "DateDu", "") <> "" Then
                SetValDataSource(pFormUID, "DateDu", Date2SQL(GetSetting("LocaOne", "GenereDocs_LastParams", "DateDu", "")))
            End If
            If GetSetting("LocaOne", "GenereDocs_LastParams", "DateAu", "") <> "" Then
                SetValDataSource(pFormUID, "DateAu", Date2SQL(GetSetting("LocaOne", "GenereDocs_LastParams", "DateAu", "")))
            End If

            If GetSetting("LocaOne", "GenereDocs_LastParams", "DateDocDu", "") <> "" Then
                SetValDataSource(pFormUID, "DateDocDu", Date2SQL(GetSetting("LocaOne", "GenereDocs_LastParams", "DateDocDu", "")))
            End If
            If GetSetting("LocaOne", "GenereDocs_LastParams", "DateDocAu", "") <> "" Then
                SetValDataSource(pFormUID, "DateDocAu", Date2SQL(GetSetting("LocaOne", "GenereDocs_LastParams", "DateDocAu", "")))
            End If

            ' All other fields are written unconditionally. A key that was never saved yields the
            ' empty default, which overwrites whatever the field held.
            SetValDataSource(pFormUID, "ClientDu", GetSetting("LocaOne", "GenereDocs_LastParams", "ClientDu", ""))
            SetValDataSource(pFormUID, "ClientAu", GetSetting("LocaOne", "GenereDocs_LastParams", "ClientAu", ""))

            SetValDataSource(pFormUID, "cCdes", GetSetting("LocaOne", "GenereDocs_LastParams", "cCdes", ""))
            SetValDataSource(pFormUID, "cLivr", GetSetting("LocaOne", "GenereDocs_LastParams", "cLivr", ""))
            SetValDataSource(pFormUID, "cFact", GetSetting("LocaOne", "GenereDocs_LastParams", "cFact", ""))

            SetValDataSource(pFormUID, "oPre", GetSetting("LocaOne", "GenereDocs_LastParams", "oPre", ""))
            SetValDataSource(pFormUID, "cImpr", GetSetting("LocaOne", "GenereDocs_LastParams", "cImpr", ""))

            ' cVerif and cImpr are restored in a different order than they are saved. Each key is
            ' independent, so the order of these calls does not change the stored values.
            SetValDataSource(pFormUID, "cVerif", GetSetting("LocaOne", "GenereDocs_LastParams", "cVerif", ""))

            SetValDataSource(pFormUID, "cMensu", GetSetting("LocaOne", "GenereDocs_LastParams", "cMensu", ""))
            SetValDataSource(pFormUID, "cTrime", GetSetting("LocaOne", "GenereDocs_LastParams", "cTrime", ""))
            SetValDataSource(pFormUID, "cSemes", GetSetting("LocaOne", "GenereDocs_LastParams", "cSemes", ""))
            SetValDataSource(pFormUID, "cAnnu", GetSetting("LocaOne", "GenereDocs_LastParams", "cAnnu", ""))
            SetValDataSource(pFormUID, "cAutres", GetSetting("LocaOne", "GenereDocs_LastParams", "cAutres", ""))

            SetValDataSource(pFormUID, "ContractID", GetSetting("LocaOne", "GenereDocs_LastParams", "ContractID", ""))
            ' As in SaveSettings, cModeleCon alone takes the extra False argument.
            SetValDataSource(pFormUID, "cModeleCon", GetSetting("LocaOne", "GenereDocs_LastParams", "cModeleCon", ""), False)
        Catch ex As Exception
            ' Errors are reported the same way as in the other methods. Fields set before the
            ' failure keep their restored values.
            SBOTools.StatusBarSetText("LocaOne : LoadSettings : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub


End Module
