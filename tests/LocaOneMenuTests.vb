Imports Xunit
Imports LorriNo
Imports SAPbouiCOM
Imports LocaOne

' The menus of LocaOne lead to their screens: the client's menu event reaches MenuEvents, which
' routes the IXVINOR_ menu ids that InitMenu creates.
<Collection("CompanyDb")>
Public Class LocaOneMenuTests

    Public Sub New()
        SAPbobsCOM.CompanyDb.DataDir = IO.Path.Combine(IO.Path.GetTempPath(), "locaone-menu-" & Guid.NewGuid.ToString("N"))
        SAPbobsCOM.CompanyDb.Reset()
        Host.Reset()
        SBOTools.LogInDB = False
        Assert.True(SBOTools.Connect("0030002C0030", False), SBOTools.LastErrorString)
        modLocaOne.SBOapp = SBOTools.SBOapp
        modLocaOne.SBOcomp = SBOTools.SBOcomp
        modLocaOne.SBOforms = SBOTools.SBOforms
        modLocaOne.AppPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c) & "/"
        modLocaOne.InitMenu()
    End Sub

    <Fact>
    Public Sub Menu_ContratService_opens_the_clients_service_contract()
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_ContratService")
        Assert.Equal("60126", SBOTools.SBOapp.Forms.ActiveForm.TypeEx)
    End Sub
End Class
