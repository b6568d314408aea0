' Two handlers fill fields of a form when one of its combo boxes changes, and a structure holds a
' set of string constants. Each handler reads the selected combo value and the form's tCardCode,
' queries the company database through SBOcomp, and writes the result back into the form given by
' pFormUID. Any exception is caught and ignored, so the form keeps its earlier values.
Imports LorriNo
Imports ObsaTix.Objets

Partial Friend Module frmAssistantMiseEnService
    Public Structure TypeMES
        Public Const LLD As String = "IXVINOR_FAssMES"
        Public Const LCD As String = "IXVINOR_FAssMESP"
        Public Const Entretien As String = "IXVINOR_FAssMESE"
        Public EnumNew As String
    End Structure

    Public Sub frmAssistantMiseEnService_cAdrLiv_ComboSelect(ByVal pFormUID As String)
        Try
            Dim oItem As SAPbouiCOM.Items = SBOforms.Item(pFormUID).Items
            Dim oRecordset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Finds the address by the selected name together with the partner code in tCardCode,
            ' then copies that row's street, block, zip code and city into the four text items.
            oRecordset.DoQuery("SELECT Street, Block, ZipCode, City FROM CRD1 WHERE Address='" & StrClean(SBOTools.GetValComboBox(pFormUID, "cAdrLiv")) & "' AND CardCode='" & StrClean(SBOTools.GetValEditText(pFormUID, "tCardCode")) & "'")
            oItem.Item("tAdrLiv2").Specific.Value = oRecordset.Fields.Item("Street").Value
            oItem.Item("tAdrLiv3").Specific.Value = oRecordset.Fields.Item("Block").Value
            oItem.Item("tAdrLivCP").Specific.Value = oRecordset.Fields.Item("ZipCode").Value
            oItem.Item("tAdrLivVil").Specific.Value = oRecordset.Fields.Item("City").Value
        Catch ex As Exception

        End Try
    End Sub

    Public Sub frmAssistantMiseEnService_cRIB_ComboSelect(ByVal pFormUID As String)
        Try
            Dim oItem As SAPbouiCOM.Items = SBOforms.Item(pFormUID).Items
            Dim oRecordset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' The first branch matches the OCRB row whose Absentry, cast to text, equals the
            ' selected value. The second returns the partner's U_GIE_RUM only when the selected
            ' value is the literal GIE. Only field 0 of the first row is read.
            oRecordset.DoQuery("SELECT MandateId FROM OCRB WHERE cast(Absentry as nvarchar(20))='" & StrClean(SBOTools.GetValComboBox(pFormUID, "cRIB")) & "' UNION ALL " & _
                                "SELECT U_GIE_RUM FROM OCRD WHERE '" & StrClean(SBOTools.GetValComboBox(pFormUID, "cRIB")) & "'='GIE' and CardCode = '" & StrClean(SBOTools.GetValEditText(pFormUID, "tCardCode")) & "'")
            ' With no row, RUM is set to an empty string, so the previous value does not remain.
            If Not oRecordset.EoF Then
                SBOTools.SetValDataSource(pFormUID, "RUM", oRecordset.Fields.Item(0).Value.ToString, True)
            Else
                SBOTools.SetValDataSource(pFormUID, "RUM", "", True)
            End If

        Catch ex As Exception

        End Try
    End Sub

End Module
