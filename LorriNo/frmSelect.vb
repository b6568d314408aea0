Imports System.Xml

''' <summary>
''' Fenêtre SBO de sélection de lignes dans le résultat d'une requête
''' </summary>
''' <remarks>Le programme passe tous les événements d'items à ItemEvents.</remarks>
Public Class frmSelect

    ''' <summary>Les fenêtres de sélection ouvertes, par UID de formulaire</summary>
    Private Shared ReadOnly mOpen As New Dictionary(Of String, frmSelect)
    Private Shared mCounter As Integer = 0

    Private ReadOnly mParentFormUID As String
    Private mFormUID As String = ""

    ''' <summary>Colonne (alias SQL) dont les valeurs sont retournées</summary>
    Public KeyColumn As String = ""
    ''' <summary>Titre de la fenêtre</summary>
    Public title As String = ""

    ''' <summary>
    ''' Fin de la sélection : les valeurs de KeyColumn des lignes choisies, Nothing si abandon
    ''' </summary>
    Public Event SelectCompleted(ByVal ParentFormUid As String, ByVal Colselected As Collection)

    ''' <param name="pParentFormUID">le formulaire qui demande la sélection</param>
    Public Sub New(ByVal pParentFormUID As String)
        mParentFormUID = pParentFormUID
    End Sub

    ''' <summary>
    ''' La requête des lignes proposées ; l'affecter ouvre la fenêtre
    ''' </summary>
    ''' <param name="pMultiSelection">plusieurs lignes peuvent être choisies</param>
    Public WriteOnly Property SQL_Select(ByVal pMultiSelection As Boolean) As String
        Set(ByVal value As String)
            mCounter += 1
            mFormUID = "LorriNoSel" & mCounter.ToString
            Dim lXml As New XmlDocument
            lXml.LoadXml("<Application><forms><action type=""add""><form FormType=""LorriNo_frmSelect"" width=""500"" height=""400""><datasources><DataTables><DataTable Uid=""DT""><Query/></DataTable></DataTables></datasources><items><action type=""add""><item uid=""gSel"" type=""128""><specific DataTable=""DT""/></item><item uid=""1"" type=""4""><specific caption=""OK""/></item><item uid=""2"" type=""4""><specific caption=""Annuler""/></item></action></items></form></action></forms></Application>")
            Dim lForm As XmlElement = lXml.SelectSingleNode("//form")
            lForm.SetAttribute("uid", mFormUID)
            lForm.SetAttribute("title", title)
            lXml.SelectSingleNode("//Query").InnerText = value
            CType(lXml.SelectSingleNode("//specific[@DataTable]"), XmlElement).SetAttribute("SelectionMode", If(pMultiSelection, CInt(SAPbouiCOM.BoMatrixSelect.ms_Auto), CInt(SAPbouiCOM.BoMatrixSelect.ms_Single)).ToString)
            mOpen(mFormUID) = Me
            Try
                SBOTools.SBOapp.LoadBatchActions(lXml.InnerXml)
            Catch
                mOpen.Remove(mFormUID)
                Throw
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Reçoit tous les événements d'items et traite ceux des fenêtres de sélection
    ''' </summary>
    Public Shared Sub ItemEvents(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubble As Boolean)
        Dim lSelect As frmSelect = Nothing
        If Not mOpen.TryGetValue(pFormUID, lSelect) OrElse pEvent.BeforeAction Then Exit Sub
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                If pEvent.ItemUID = "1" Then lSelect.Complete(True)
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' A double click on a row picks that row.
                If pEvent.ItemUID = "gSel" AndAlso pEvent.Row >= 0 Then
                    Dim lGrid As SAPbouiCOM.Grid = SBOTools.SBOapp.Forms.Item(pFormUID).Items.Item("gSel").Specific
                    SBOTools.SelectGridRow(lGrid, pEvent)
                    lSelect.Complete(True)
                    SBOTools.SBOapp.Forms.Item(pFormUID).Close()
                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                lSelect.Complete(False)
        End Select
    End Sub

    ''' <summary>Lève SelectCompleted une fois : les lignes choisies, ou Nothing</summary>
    Private Sub Complete(ByVal pOK As Boolean)
        If Not mOpen.Remove(mFormUID) Then Exit Sub
        Dim lSelected As Collection = Nothing
        If pOK Then
            lSelected = New Collection
            Dim lGrid As SAPbouiCOM.Grid = SBOTools.SBOapp.Forms.Item(mFormUID).Items.Item("gSel").Specific
            For i As Integer = 0 To lGrid.Rows.SelectedRows.Count - 1
                Dim lRow As Integer = lGrid.GetDataTableRowIndex(lGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))
                lSelected.Add(CStr(lGrid.DataTable.GetValue(KeyColumn, lRow)))
            Next
        End If
        RaiseEvent SelectCompleted(mParentFormUID, lSelected)
    End Sub

End Class
