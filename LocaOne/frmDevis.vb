Option Explicit On

Imports SAPbobsCOM
Imports SAPbouiCOM
Imports LorriNo

''' <summary>
''' Tracks one quotation form opened from a template and refuses to let it close until that
''' quotation has been updated.
''' </summary>
Public Class frmDevis

    Private FormUID As String
    Private _Updated As Boolean
    Private DocEntry As String

    ''' <summary>
    ''' Holds the instances not yet updated; timer_Tick drops the updated ones and keeps only the
    ''' rest.
    ''' </summary>
    Public Shared colFormsDevis As New Collection

    'Le timer permet de ne désactiver les devis qu'après la fermeture du modèle et pas au cours de leur ouverture
    'Sinon on demanderai sans arrêt "le devis est déjà ouvert etc..."
    Private Shared WithEvents timer As New Timer
    ''' <summary>
    ''' CloseDevis sets this back to False only after a close attempt that did not throw.
    ''' </summary>
    Public Shared DevisClosing As Boolean = False


    ReadOnly Property Updated() As Boolean
        Get
            Return _Updated
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no quotation has this number, or when DocNum is not numeric: Long.Parse
    ''' throws, and the Catch reports it.
    ''' </summary>
    Public Shared Function OpenDevisUpdate(ByVal DocNum As String, Optional ByVal titre As String = "") As frmDevis

        Try
            Dim Recordset As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            Recordset.DoQuery("select docentry from OQUT where docnum=" & Long.Parse(DocNum))
            If Not Recordset.EoF Then

                OpenDevisUpdate = OpenDevisUpdateByDocEntry(CStr(Recordset.Fields.Item("DocEntry").Value), titre)
            Else
                'doc non créé depuis un modèle
                OpenDevisUpdate = Nothing
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : OpenDevisUpdate : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            OpenDevisUpdate = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Every instance created here goes into colFormsDevis, and the shared timer then watches it
    ''' until it is updated.
    ''' </summary>
    Public Shared Function OpenDevisUpdateByDocEntry(ByVal DocEntry As String, Optional ByVal titre As String = "") As frmDevis
        OpenDevisUpdateByDocEntry = Nothing
        Try
            OpenDevisUpdateByDocEntry = New frmDevis(DocEntry, titre)
            colFormsDevis.Add(OpenDevisUpdateByDocEntry)
            'si le timer n'est pas déjà lancé, on le démarre
            If Not timer.Enabled Then
                timer.Interval = 5000
                timer.Start()
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : OpenDevisUpdate : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)

        End Try
    End Function

    ''' <summary>
    ''' Only a quotation with docStatus other than 'C' is closed. An unknown or already closed
    ''' number does nothing but reset DevisClosing. A failed Close, or a non-numeric DocNum, throws
    ''' to the caller with DevisClosing left unchanged.
    ''' </summary>
    Public Shared Sub CloseDevis(ByVal DocNum As String)

        Dim BusinessObject As Documents = CType(modLocaOne.SBOcomp.GetBusinessObject(BoObjectTypes.oQuotations), Documents)
        Dim Recordset As Recordset = CType(modLocaOne.SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), Recordset)

        Recordset.DoQuery("Select Docentry from OQUT where docNum=" & Long.Parse(DocNum) & " and docStatus<>'C'")
        If Not Recordset.EoF Then
            If BusinessObject.GetByKey(CType(Recordset.Fields.Item(0).Value, Integer)) Then
                'on ferme le devis
                If BusinessObject.Close <> 0 Then
                    Throw New Exception(modLocaOne.SBOcomp.GetLastErrorDescription)
                End If
            End If
        End If

        'modèle de devis fermé
        DevisClosing = False
    End Sub

    ''' <summary>
    ''' Private, so instances come only from OpenDevisUpdateByDocEntry. An empty titre keeps the
    ''' standard window title.
    ''' </summary>
    Private Sub New(ByVal DocEntry As String, Optional ByVal titre As String = "")

        Try

            Me.DocEntry = DocEntry
            SBOTools.AddLog("LocaOne : Ouverture du devis DocEntry=" & DocEntry, 4)

            FormUID = modLocaOne.SBOapp.OpenForm(BoFormObjectEnum.fo_Quotation, "", DocEntry).UniqueID

            If titre <> "" Then
                modLocaOne.SBOforms.Item(FormUID).Title = "Devis Modèle " & titre
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("Ouverture du devis " & DocEntry & " : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' ObjectKey is an XML string. The DocEntry inside it is compared as text with the DocEntry
    ''' this instance opened.
    ''' </summary>
    Sub frmDevis_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)

        Try
            Dim xmlDoc As New Xml.XmlDocument

            xmlDoc.InnerXml = BusinessObjectInfo.ObjectKey
            'on met à jour si c'est bien le devis modifié
            If BusinessObjectInfo.FormTypeEx = "149" AndAlso _
                BusinessObjectInfo.FormUID = FormUID AndAlso _
                xmlDoc.SelectSingleNode("//DocumentParams//DocEntry").InnerText = DocEntry AndAlso _
                BusinessObjectInfo.EventType = BoEventTypes.et_FORM_DATA_UPDATE AndAlso _
                Not BusinessObjectInfo.BeforeAction AndAlso _
                BusinessObjectInfo.ActionSuccess Then

                ' All tests must hold: form type 149, the same form UID, the same DocEntry,
                ' and a successful after-action update event. Saving any other form or document leaves the flag false.
                _Updated = True
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : sboappDevis_FormDataEvent : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub


    Public Sub frmDevis_ItemEvent(ByVal pFormUID As String, ByRef pEvent As ItemEvent, ByRef BubbleEvent As Boolean)

        Try
            ' The check runs only before the action, so that setting BubbleEvent to False cancels
            ' the close.
            If pFormUID = FormUID AndAlso pEvent.EventType = BoEventTypes.et_FORM_CLOSE And pEvent.BeforeAction = True Then
                If Not _Updated Then   'on bloque la fermeture sauf à l'issue d'une mise à jour
                    SBOapp.MessageBox("Vous devez modifier le devis avant de fermer la fenêtre")
                    BubbleEvent = False
                End If
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : sboappDevis_ItemEvent : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub


    ''' <summary>
    ''' If this throws, the timer stays disabled until OpenDevisUpdateByDocEntry starts it again.
    ''' </summary>
    Private Shared Sub timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timer.Tick
        Try

            ' Updated instances are left out of a new collection, and the new collection replaces
            ' the old one.
            Dim newColFormsDevis As New Collection
            Dim objfrm As frmDevis

            'on arrête le timer pendant le traitement des doc en cours
            timer.Enabled = False

            'on recherche tous les formulaires pas encore mis à jour
            For Each objfrm In colFormsDevis
                If Not objfrm._Updated Then
                    newColFormsDevis.Add(objfrm)
                End If
            Next
            colFormsDevis = newColFormsDevis
            If colFormsDevis.Count > 0 Then
                ' The timer restarts only while some quotation is still waiting for an update.
                ' Otherwise it stays stopped.
                timer.Enabled = True
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : Une erreur s'est produite dans l'évènement Tick du Timer associé au devis. Le timer a été désactivé. " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Class
