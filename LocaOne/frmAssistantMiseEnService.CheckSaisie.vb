' Validates the required fields of the assistant forms, limits the "CFLDemande" choose-from-list,
' and sets up the customer code on the second tab. The check picks a list of "itemName:message"
' entries by form type and returns the message of the first empty or invalid field. It returns an
' empty string when every field passes. The tab setup copies the module-level card code into the
' form and enables "bCreerCh" only when a code is present.
Imports LorriNo

Partial Module frmAssistantMiseEnService

    ''' <summary>
    ''' Check Saisie
    ''' </summary>
    ''' <param name="pformUid"></param>
    ''' <returns>Message Erreur si erreur (Vide si pas d'erreur)</returns>
    ''' <remarks></remarks>
    Public Function frmAssistantMiseEnService_CheckSaisie(ByVal pformUid As String) As String
        Dim oItem As SAPbouiCOM.Item
        Dim sName As String
        Dim i As Integer = 0
        Dim a As Integer
        Dim ChampsObligatoires() As String

        ' Form types not listed here fall back to the default required-field list.
        Select Case SBOforms.Item(pformUid).TypeEx
            Case "IXVINOR_FAssMESP"
                ChampsObligatoires = frmAssistantMiseEnService_Champs_Obligatoires_Ponctuelles
            Case "IXVINOR_FAssMES"
                ChampsObligatoires = frmAssistantMiseEnService_Champs_Obligatoires
            Case "IXVINOR_FAssMESE"
                ChampsObligatoires = frmAssistantMiseEnService_Champs_Obligatoires_Entretien
            Case Else
                ChampsObligatoires = frmAssistantMiseEnService_Champs_Obligatoires
        End Select

        For i = 0 To ChampsObligatoires.Length - 1
            ' Each entry must contain a colon: the item name comes before it and the message to
            ' return comes after it.
            sName = ChampsObligatoires(i).Substring(0, ChampsObligatoires(i).IndexOf(":"))
            oItem = SBOforms.Item(pformUid).Items.Item(sName)

            ' The first letter of the item name picks the control type: "t" is read as an edit
            ' text and "c" as a combo box. Any other prefix is not checked.
            Select Case sName.Substring(0, 1).ToLower
                Case "t"
                    If DirectCast(oItem.Specific, SAPbouiCOM.EditText).Value.Trim = "" Then
                        ' An edit text holding only blanks counts as empty, and its message is
                        ' returned unchanged.
                        Return ChampsObligatoires(i).Substring(ChampsObligatoires(i).IndexOf(":") + 1)
                    Else
                        ' The day is checked only when cTermEchu is "N", and it must be a whole
                        ' number from 1 to 31.
                        If sName.Equals("tJourGen") AndAlso SBOTools.GetValComboBox(pformUid, "cTermEchu") = "N" Then
                            ' For example, "15" passes, while "0", "32" or "abc" return the
                            ' message with "(Err)" appended.
                            If Not Integer.TryParse(DirectCast(oItem.Specific, SAPbouiCOM.EditText).Value, a) OrElse a < 1 OrElse a > 31 Then
                                Return ChampsObligatoires(i).Substring(ChampsObligatoires(i).IndexOf(":") + 1) & "(Err)"
                            End If
                        End If
                        If sName.Equals("tFrequQte") Then
                            ' Accepts whole numbers up to 12, except zero. For example, "13", "0"
                            ' or "x" return the message with "(Err)".
                            If Not Integer.TryParse(DirectCast(oItem.Specific, SAPbouiCOM.EditText).Value, a) OrElse a > 12 OrElse a = 0 Then
                                Return ChampsObligatoires(i).Substring(ChampsObligatoires(i).IndexOf(":") + 1) & "(Err)"
                            End If
                        End If
                    End If
                Case "c"
                    ' A combo box with no selection counts as missing.
                    If DirectCast(oItem.Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                        Return ChampsObligatoires(i).Substring(ChampsObligatoires(i).IndexOf(":") + 1)
                    Else
                        If sName.Equals("cSouche") Then
                            ' For "cSouche", a selection whose value is 0 is treated the same as
                            ' no selection.
                            If DirectCast(oItem.Specific, SAPbouiCOM.ComboBox).Selected Is Nothing OrElse DirectCast(DirectCast(oItem.Specific, SAPbouiCOM.ComboBox).Selected, SAPbouiCOM.ValidValue).Value = 0 Then
                                Return ChampsObligatoires(i).Substring(ChampsObligatoires(i).IndexOf(":") + 1)
                            End If
                        End If
                    End If
            End Select
        Next
        ' An empty result means every required field passed.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Modify the condition of the CFL "Demande de service"
    ''' </summary>
    ''' <param name="pForm">The form that contains the CFL</param>
    ''' <remarks></remarks>
    Public Sub ModifConditionOnCFL(ByRef pForm As SAPbouiCOM.Form, Optional ByVal CodeCanalPartenaire As String = Nothing)
        Try
            Dim oCond As SAPbouiCOM.Condition
            Dim oConds As SAPbouiCOM.Conditions = SBOApp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)

            oCond = oConds.Add
            ' The brackets group the three conditions as ((U_TypeLoc = C OR U_TypeLoc = P) AND
            ' (Status = D)). The first condition opens two levels and the last closes both.
            oCond.BracketOpenNum = 2
            oCond.Alias = "U_TypeLoc"
            oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCond.CondVal = "C"
            oCond.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR

            oCond = oConds.Add
            oCond.Alias = "U_TypeLoc"
            oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCond.CondVal = "P"
            oCond.BracketCloseNum = 1
            oCond.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND

            oCond = oConds.Add
            oCond.BracketOpenNum = 1
            oCond.Alias = "Status"
            oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCond.CondVal = "D"
            oCond.BracketCloseNum = 2

            ' Replaces any earlier conditions on the list, so repeated calls do not add to them.
            pForm.ChooseFromLists.Item("CFLDemande").SetConditions(oConds)

        Catch ex As Exception
            ' Failures are shown in the status bar and are not rethrown to the caller.
            SBOTools.SetStatusBarMessage("LocaOne : ModifConditionOnCFL : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try

    End Sub

    ''' <summary>
    ''' Setup Control of TabLocalisation (Tab 2)
    ''' </summary>
    Public Sub frmAssistantMiseEnService_LoadTab2(ByVal pFormUID As String)

        ' The value comes from the module-level field, so that field must be set before this tab
        ' is loaded.
        SBOforms.Item(pFormUID).Items.Item("tCardCode").Specific.Value = frmAssistantMiseEnService_CardCode

        If frmAssistantMiseEnService_CardCode = "" Then
            SBOforms.Item(pFormUID).Items.Item("lCardName").Specific.Value = ""
            SBOforms.Item(pFormUID).Items.Item("tCardCode").Enabled = True
        ElseIf Not (SBOforms.Item(pFormUID).TypeEx = "IXVINOR_FAssMESE") Then
            ' Clicking into the field and then sending Tab moves focus out of it before it is
            ' disabled.
            SBOforms.Item(pFormUID).Items.Item("tCardCode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            SBOapp.SendKeys("{TAB}")
            SBOforms.Item(pFormUID).Items.Item("tCardCode").Enabled = False
        End If

        ' The button is enabled only when the field holds a code, read after the steps above.
        SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = SBOforms.Item(pFormUID).Items.Item("tCardCode").Specific.Value <> ""

    End Sub

End Module
