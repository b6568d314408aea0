Imports LorriNo
Imports SAPbouiCOM
Imports LocaOne

' The program as Sub Main leaves it behind the licence check, on a new company database: connected,
' installed, with its menus. The job tests start from here and act as the user through the host.
Public Module TestSession

    ' Connected to a new company database and client session, as a new process.
    Public Sub Connect()
        SAPbobsCOM.CompanyDb.DataDir = IO.Path.Combine(IO.Path.GetTempPath(), "locaone-job-" & Guid.NewGuid.ToString("N"))
        SAPbobsCOM.CompanyDb.Reset()
        Host.Reset()
        SBOTools.LogInDB = False
        ' What the program keeps for the life of its process starts empty, as in a new process.
        SBOTools.colBackupLinkServiceContract.Clear()
        SBOTools.colBackupLinkCustomerEquipmentCard.Clear()
        frmDevis.colFormsDevis.Clear()
        If Not SBOTools.Connect("0030002C0030", False) Then Throw New Exception(SBOTools.LastErrorString)
        modLocaOne.SBOapp = SBOTools.SBOapp
        modLocaOne.SBOcomp = SBOTools.SBOcomp
        modLocaOne.SBOforms = SBOTools.SBOforms
        modLocaOne.AppPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c) & "/"
    End Sub

    Public Sub Open()
        Connect()
        ' The installation gives its placeholder equipment card to the first customer: a company has one.
        Dim bp As SAPbobsCOM.BusinessPartners = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
        bp.CardCode = "C0001"
        bp.CardName = "Client"
        If bp.Add() <> 0 Then Throw New Exception(SBOTools.SBOcomp.GetLastErrorDescription())
        modLocaOne.CheckInstall()
        modLocaOne.InitMenu()
    End Sub

    ' Outils › Annuler une opération: the newest operation listed is selected, the cancellation
    ' confirmed with a comment, and its end message acknowledged.
    Public Sub Annuler()
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_Annuler")
        Dim oForm As Form = SBOTools.SBOapp.Forms.ActiveForm
        Host.ClickCell(oForm, "gSelection", "Numéro Opération", 0)
        Host.Type(oForm, "tComment", "Erreur de saisie")
        Host.QueueAnswer(1) : Host.QueueAnswer(1)
        oForm.Items.Item("bSuivant").Click()
    End Sub

End Module
