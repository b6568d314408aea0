Imports Xunit
Imports LorriNo
Imports SAPbouiCOM
Imports LocaOne

' The menus of LocaOne lead to their screens: the client's menu event reaches MenuEvents, which
' routes the IXVINOR_ menu ids that InitMenu creates.
<Collection("CompanyDb")>
Public Class LocaOneMenuTests

    Public Sub New()
        TestSession.Connect()
        modLocaOne.InitMenu()
    End Sub

    <Fact>
    Public Sub Menu_ContratService_opens_the_clients_service_contract()
        SBOTools.SBOapp.ActivateMenuItem("IXVINOR_LocaOne_ContratService")
        Assert.Equal("60126", SBOTools.SBOapp.Forms.ActiveForm.TypeEx)
    End Sub
End Class
