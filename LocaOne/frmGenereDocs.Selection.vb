' Handles the selection buttons and the return from a selection dialog on a document generation
' form. The three button handlers each fetch the form's "Matrix" and set, clear or flip the
' checkbox in column "mcGen" on every row. When the selection dialog completes, the numeric codes
' it returns are looked up in OCQG to get group names. The names go into the parent form's
' "CarNames" user data source and the codes into "CarClients".
Option Explicit On
Imports System.Windows.Forms

Partial Module frmGenereDocs

#Region "Gestion des évènements dans la forme"

    ''' <summary>
    ''' Matrix rows are 1-based, so the loop covers rows 1 to RowCount and does nothing for an empty
    ''' matrix; any failure, such as a missing form, item or column, is swallowed by the empty
    ''' Catch.
    ''' </summary>
    Public Sub bToutSel_Click(ByVal pFormUID As String)
        Try
            Dim mtxCible As SAPbouiCOM.Matrix
            mtxCible = CType(SBOforms.Item(pFormUID).Items.Item("Matrix").Specific, SAPbouiCOM.Matrix)
            Dim colCible As SAPbouiCOM.Column
            colCible = mtxCible.Columns.Item("mcGen")
            Dim i As Integer
            For i = 1 To mtxCible.RowCount
                CType(colCible.Cells.Item(i).Specific, SAPbouiCOM.CheckBox).Checked = True
            Next i
        Catch ex As Exception
        End Try
    End Sub

    Public Sub bToutDes_Click(ByVal pFormUID As String)
        Try
            Dim mtxCible As SAPbouiCOM.Matrix
            mtxCible = CType(SBOforms.Item(pFormUID).Items.Item("Matrix").Specific, SAPbouiCOM.Matrix)
            Dim colCible As SAPbouiCOM.Column
            colCible = mtxCible.Columns.Item("mcGen")
            Dim i As Integer
            For i = 1 To mtxCible.RowCount
                CType(colCible.Cells.Item(i).Specific, SAPbouiCOM.CheckBox).Checked = False
            Next i
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same lookup and loop as the two handlers above, but each checkbox is flipped rather than
    ''' forced.
    ''' </summary>
    Public Sub bInvSel_Click(ByVal pFormUID As String)
        Dim ch As Boolean = True
        Try
            Dim mtxCible As SAPbouiCOM.Matrix
            mtxCible = CType(SBOforms.Item(pFormUID).Items.Item("Matrix").Specific, SAPbouiCOM.Matrix)
            Dim colCible As SAPbouiCOM.Column
            colCible = mtxCible.Columns.Item("mcGen")
            Dim i As Integer
            For i = 1 To mtxCible.RowCount
                ' ch is always True, so Xor ch negates the current state: True Xor True = False,
                ' False Xor True = True.
                CType(colCible.Cells.Item(i).Specific, SAPbouiCOM.CheckBox).Checked = CType(colCible.Cells.Item(i).Specific, SAPbouiCOM.CheckBox).Checked Xor ch
            Next i
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Colselected holds the chosen codes as strings; when it is Nothing, both lists stay empty and
    ''' the parent falls back to "(Toutes)" with an empty code list.
    ''' </summary>
    Private Sub FrmSelect_SelectCompleted(ByVal ParentFormUid As String, ByVal Colselected As Collection) Handles FrmSelect.SelectCompleted
        ' Cree la liste des noms au proprios
        Dim StrNoms As String = ""
        ' Cree la liste des codes proprios
        Dim StrCodesProps As String = ""
        Dim StrSQLBase As String
        Dim rs As SAPbobsCOM.Recordset
        If Not Colselected Is Nothing Then
            StrSQLBase = "Select GroupName, GroupCode from OCQG where GroupCode in "
            ' La liste des proprios
            For Each cur_Sel As String In Colselected
                Dim codeProp As Integer
                ' Entries that do not parse as integers are dropped before they are concatenated
                ' into the SQL text.
                If Integer.TryParse(cur_Sel, codeProp) Then
                    ' The separator is only added after the first code, so codes 3 and 7 give "3,
                    ' 7".
                    If StrCodesProps <> "" Then StrCodesProps &= ", "
                    StrCodesProps &= cur_Sel
                End If
            Next cur_Sel
            If StrCodesProps <> "" Then
                ' Recupère la liste des noms
                rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' With codes 3 and 7 the query ends in "in (3, 7 )"; it only runs when at least
                ' one code parsed.
                rs.DoQuery(StrSQLBase & "(" & StrCodesProps & " )")
                Do While Not rs.EoF
                    If StrNoms <> "" Then StrNoms &= vbNewLine
                    StrNoms &= rs.Fields.Item(0).Value.ToString
                    rs.MoveNext()
                Loop
            End If
        End If
        ' This also covers codes that matched no OCQG row, in which case CarClients still receives
        ' the codes.
        If StrNoms = "" Then StrNoms = "(Toutes)"
        ' Names longer than 250 characters are cut to 247 plus "..." for exactly 250; CarClients
        ' always gets the full code list.
        SBOforms.Item(ParentFormUid).DataSources.UserDataSources.Item("CarNames").ValueEx = IIf(Len(StrNoms) > 250, Left(StrNoms, 247) & "...", StrNoms)
        SBOforms.Item(ParentFormUid).DataSources.UserDataSources.Item("CarClients").ValueEx = StrCodesProps
    End Sub

#End Region

End Module
