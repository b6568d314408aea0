' Fills form fields when two combo boxes change: the delivery-address combo copies the partner's
' matching address into four text fields, and the bank combo writes a mandate reference into the
' "RUM" data source. Both handlers read the selection and the partner code from the form, run one
' recordset query and discard any exception. A structure groups four form-type identifier
' constants.
Imports LocaOne.modLocaOne
Imports LocaOne.modDocLienLOC500
Imports LocaOne.modGlobal
Imports LorriNo.SBOTools
Imports LorriNo.modgeneric
Imports ObsaTix.Objets
Imports LocaOne.modSBO

Partial Module frmAssistantRenouvellement

    Public Sub frmAssistantRenouvellement_cAdrLiv_ComboSelect(ByVal pFormUID As String)
        Try
            Dim oForm As SAPbouiCOM.IItems = SBOforms.Item(pFormUID).Items
            Dim rst As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The address name and partner code both pass through StrClean before being placed in
            ' the SQL text.
            rst.DoQuery("SELECT Street, Block, ZipCode, City FROM CRD1 WHERE Address='" & StrClean(GetValComboBox(pFormUID, "cAdrLiv")) & "' AND CardCode='" & StrClean(GetValEditText(pFormUID, "tCardCode")) & "'")
            oForm.Item("tAdrLiv2").Specific.Value = rst.Fields.Item("Street").Value
            oForm.Item("tAdrLiv3").Specific.Value = rst.Fields.Item("Block").Value
            oForm.Item("tAdrLivCP").Specific.Value = rst.Fields.Item("ZipCode").Value
            oForm.Item("tAdrLivVil").Specific.Value = rst.Fields.Item("City").Value

        Catch ex As Exception

        End Try

    End Sub

    Public Sub frmAssistantRenouvellement_cRIB_ComboSelect(ByVal pFormUID As String)
        Try
            Dim oForm As SAPbouiCOM.IItems = SBOforms.Item(pFormUID).Items
            Dim rst As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The first branch matches a bank entry by its key cast to text. The second branch
            ' returns a row only when the combo value is literally "GIE", taking the partner's
            ' U_GIE_RUM instead.
            rst.DoQuery("SELECT MandateId FROM OCRB WHERE cast(Absentry as nvarchar(20))='" & StrClean(GetValComboBox(pFormUID, "cRIB")) & "' UNION ALL SELECT U_GIE_RUM FROM OCRD WHERE '" & StrClean(GetValComboBox(pFormUID, "cRIB")) & "'='GIE' and CardCode = '" & StrClean(GetValEditText(pFormUID, "tCardCode")) & "'")
            If Not rst.EoF Then
                ' Only the first returned row is used.
                SetValDataSource(pFormUID, "RUM", rst.Fields.Item(0).Value.ToString, True)
            Else
                ' No match clears RUM rather than leaving the previous value.
                SetValDataSource(pFormUID, "RUM", "", True)
            End If

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Holds four form-type identifier strings as constants, plus one per-instance field, EnumNew.
    ''' </summary>
    Public Structure TypeREN
        Public Const LLD As String = "IXVINOR_FAssREN"
        Public Const LCD As String = "IXVINOR_FAssRENP"
        Public Const Entretien As String = "IXVINOR_FAssRENE"
        Public Const DEAL As String = "IXVINOR_FAssREND"
        Public EnumNew As String
    End Structure


End Module
