Imports Xunit
Imports LorriNo
Imports SAPbouiCOM
Imports LocaOne

' The start of LocaOne behind the licence check, as Sub Main goes past it: connection to a new company
' database and client session, installation, menus.
<Collection("CompanyDb")>
Public Class StartTests

    Public Sub New()
        TestSession.Connect()
    End Sub

    Private Shared Function Count(ByVal pSQL As String) As Integer
        Return CInt(SBOTools.GetSelect(pSQL))
    End Function

    ' The rows of every table and the indexes of the company database.
    Private Shared Function Snapshot() As String
        Dim s As New Text.StringBuilder
        For Each t As DataRow In SAPbobsCOM.CompanyDb.Query(SAPbobsCOM.CompanyDb.Connection, "SELECT type, name FROM sqlite_master ORDER BY name").Rows
            s.Append(t(1))
            If CStr(t(0)) = "table" Then s.Append(" ").Append(Count("SELECT COUNT(*) FROM [" & CStr(t(1)) & "]"))
            s.AppendLine()
        Next
        Return s.ToString
    End Function

    <Fact>
    Public Sub CheckInstall_installs_on_a_new_company_then_finds_everything()
        ' The placeholder equipment card goes to the lowest customer code.
        Dim bp As SAPbobsCOM.BusinessPartners = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
        bp.CardCode = "C0001"
        bp.CardName = "Client"
        Assert.Equal(0, bp.Add())

        modLocaOne.CheckInstall()

        Assert.True(SBOTools.UDTExists("IXVINOR_ContratService"))
        Assert.True(SBOTools.UDFExists("OINV", "IXVINOR_ContractID"))
        Assert.True(SBOTools.IndexExists("OINV", "IXVINOR_CtrID"))
        Assert.True(SBOTools.ValidValueExists("@IXVINOR_DataAnnulation", "Type", "260"))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM OUQR WHERE QName='Liste_DemandeRestitutions'"))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM CSHS WHERE FormID='IXVINOR_Chant' AND ItemID='tcode'"))
        Assert.True(Count("SELECT COUNT(*) FROM [@IXVINOR_LocaOne_TypOp]") > 0)
        Assert.Equal("C0001", SBOTools.GetSelect("SELECT T0.Customer FROM OINS T0 INNER JOIN OITM T1 ON T1.ItemCode=T0.ItemCode WHERE T0.InternalSN='NE PAS UTILISER' AND T1.ItemCode='ZTRFLOCA1'"))
        ' The client reloaded its metadata, then the end of the installation was told.
        Assert.Equal("L'installation de Loca-One s'est terminée avec succes.", Host.Messages.Last)

        Dim lAvant As String = Snapshot()
        Host.Messages.Clear()
        modLocaOne.CheckInstall()
        Assert.Equal(lAvant, Snapshot())
        Assert.Empty(Host.Messages)
    End Sub

    <Fact>
    Public Sub InitMenu_adds_the_menus_once_and_CloseMenu_removes_them()
        modLocaOne.InitMenu()
        modLocaOne.InitMenu()
        Assert.True(SBOTools.SBOapp.Menus.Exists("IXVINOR_LocaOne_Chantiers"))
        Assert.True(SBOTools.SBOapp.Menus.Exists("IXVINOR_LocaOne_AssMES"))
        Assert.True(SBOTools.SBOapp.Menus.Exists("IXVINOR_LocaOne_Params"))
        modLocaOne.CloseMenu()
        Assert.False(SBOTools.SBOapp.Menus.Exists("IXVINOR_LocaOne_Definition"))
        Assert.False(SBOTools.SBOapp.Menus.Exists("IXVINOR_LocaOne_Params"))
        ' Without a licence no menu was built: the way out finds none to remove.
        modLocaOne.CloseMenu()
    End Sub
End Class
