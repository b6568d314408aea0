Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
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
        ' The program writes its placeholders to c:\ (a Windows drive): here the folder c: of the current directory.
        Directory.CreateDirectory(Path.Combine(SAPbobsCOM.CompanyDb.DataDir, "c:"))
        Environment.CurrentDirectory = SAPbobsCOM.CompanyDb.DataDir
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

    ' A service call of the customer on the contract, as the user opens one.
    Public Sub ServiceCall(ByVal pCustomer As String, ByVal pContractID As Integer)
        Dim oCall As SAPbobsCOM.ServiceCalls = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceCalls)
        oCall.CustomerCode = pCustomer : oCall.ContractID = pContractID
        If oCall.Add() <> 0 Then Throw New Exception(SBOTools.SBOcomp.GetLastErrorDescription())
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

    ' The company database holds the program's merge functions (LocaOne.sql, one batch per GO).
    Public Sub MergeFunctions()
        For Each batch As String In Text.RegularExpressions.Regex.Split(File.ReadAllText(modLocaOne.AppPath & "LocaOne.sql"), "^GO\s*$", Text.RegularExpressions.RegexOptions.Multiline)
            If batch.Trim <> "" Then SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, batch)
        Next
    End Sub

    ' The folders of the Word templates and of the documents made (Params), with one template whose
    ' text holds the marks that the merge fills.
    Public Function TemplateFolders(ByVal pTemplate As String, ByVal pText As String) As String
        Dim dir As String = Path.Combine(SAPbobsCOM.CompanyDb.DataDir, "word")
        Directory.CreateDirectory(Path.Combine(dir, "modeles"))
        Directory.CreateDirectory(Path.Combine(dir, "docs"))
        SAPbobsCOM.CompanyDb.Execute(SAPbobsCOM.CompanyDb.Connection, "UPDATE [@IXVINOR_LOCAONE_PARAMS] SET U_DossCont='" & Path.Combine(dir, "modeles") & "', U_DossAven='" & Path.Combine(dir, "modeles") & "', U_DossAve2='" & Path.Combine(dir, "docs") & "' WHERE Code='1'")
        If pTemplate <> "" Then
            Using wd = WordprocessingDocument.Create(Path.Combine(dir, "modeles", pTemplate), DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
                wd.AddMainDocumentPart().Document = New W.Document(New W.Body(New W.Paragraph(New W.Run(New W.Text(pText)))))
            End Using
        End If
        Return dir
    End Function

End Module
