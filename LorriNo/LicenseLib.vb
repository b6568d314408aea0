Imports System.Xml

''' <summary>
''' Licence de l'add-on : contrôle au démarrage, saisie de la clé dans un formulaire SBO, stockage dans la base de la société
''' </summary>
''' <remarks>
''' Une clé s'écrit "aaaammjj.signature" : date de fin, puis signature RSA-SHA256 (base 64) par l'éditeur du texte
''' "société|aaaammjj". Seule la clé publique de vérification est ici ; la clé privée qui signe les licences n'y est pas.
''' </remarks>
Public Class LicenseLib

    ''' <summary>Lieu de stockage de la licence</summary>
    Public Enum en_StorageType
        ''' <summary>Table utilisateur @IXVINOR_LICENCE de la base de la société</summary>
        BaseSociete = 0
    End Enum

    ''' <summary>Réponse du contrôle de licence</summary>
    Public Enum enLicenseStatut
        enLicenseOK = 0
        enLicenseAbsente = 1
        enLicenseInvalide = 2
        enLicenseExpiree = 3
    End Enum

    ''' <summary>Type (et UID) du formulaire de licence</summary>
    Private Const FormTypeLicence As String = "MG2S_Licence"
    Private Const TableLicence As String = "IXVINOR_LICENCE"
    Private Const PublicKeyXml As String = "<RSAKeyValue><Modulus>77KoR82jgwbF1l7EbRQrvGv9q2r4Ge7HfW2BtwNCGhfUE1RSrSxFXmoXo6OTwUxGgAPCvf1We62mpF2gEG1p8koSiVm3gMrq5tAhlZ0Pwpq/mCFsGWHT0kJ613cka+66MjUIC5akYvQ6ZyO+QIBK9z4CPBetPa4zOHy1S3yilF2M9FmGBFa4P8qyXWsmdiyWbeY0WWOmIJ7SJJlEaFn61hB87SmPckDeZ4MHLNo3q3n+iXvMlqnsGywAJZ2pv/ieWkYVZRhIXxXA9s5cnqDVYa0YhcB4yKURB2KotZdIpBLYZ9F5MJiW6gQWJes5kQQe39qiDYuOgKai0GQJxTzw1Q==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

    Private Shared Function CompanyName() As String
        Return CStr(SBOTools.GetSelect("SELECT CompnyName FROM OADM"))
    End Function

    ''' <summary>
    ''' Contrôle la licence enregistrée
    ''' </summary>
    Public Shared Function CheckLicense(ByVal pStorage As en_StorageType) As enLicenseStatut
        If Not SBOTools.UDTExists(TableLicence) Then Return enLicenseStatut.enLicenseAbsente
        Dim lKey As String = CStr(SBOTools.GetSelect("SELECT U_Cle FROM [@" & TableLicence & "] WHERE Code='1'"))
        If lKey.Trim = "" Then Return enLicenseStatut.enLicenseAbsente
        Return Verify(lKey)
    End Function

    ''' <summary>Vérifie la signature et la date de fin d'une clé</summary>
    Private Shared Function Verify(ByVal pKey As String) As enLicenseStatut
        Dim lParts() As String = pKey.Trim.Split("."c)
        Dim lEnd As Date
        If lParts.Length <> 2 OrElse Not Date.TryParseExact(lParts(0), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, lEnd) Then Return enLicenseStatut.enLicenseInvalide
        Dim lSignature() As Byte
        Try
            lSignature = Convert.FromBase64String(lParts(1))
        Catch ex As FormatException
            Return enLicenseStatut.enLicenseInvalide
        End Try
        Using lRsa As New Security.Cryptography.RSACryptoServiceProvider
            lRsa.FromXmlString(PublicKeyXml)
            If Not lRsa.VerifyData(Text.Encoding.UTF8.GetBytes(CompanyName() & "|" & lParts(0)), "SHA256", lSignature) Then Return enLicenseStatut.enLicenseInvalide
        End Using
        If lEnd < Today Then Return enLicenseStatut.enLicenseExpiree
        Return enLicenseStatut.enLicenseOK
    End Function

    ''' <summary>Texte d'un état de licence pour l'utilisateur</summary>
    Private Shared Function StatusText(ByVal pStatus As enLicenseStatut) As String
        Select Case pStatus
            Case enLicenseStatut.enLicenseOK
                Return "La licence est valide. Redémarrez l'add-on pour l'utiliser."
            Case enLicenseStatut.enLicenseAbsente
                Return "Aucune licence n'est installée pour la société '" & CompanyName() & "'."
            Case enLicenseStatut.enLicenseExpiree
                Return "La licence de la société '" & CompanyName() & "' a expiré."
            Case Else
                Return "La clé de licence n'est pas valide pour la société '" & CompanyName() & "'."
        End Select
    End Function

    ''' <summary>
    ''' Ouvre le formulaire de saisie de la licence, qui affiche l'état de la licence enregistrée
    ''' </summary>
    Public Shared Sub ShowFrmLicense()
        If SBOTools.FormExists(FormTypeLicence) Then
            SBOTools.SBOapp.Forms.Item(FormTypeLicence).Select()
            Exit Sub
        End If
        Dim lXml As New XmlDocument
        lXml.LoadXml("<Application><forms><action type=""add""><form width=""420"" height=""160""><datasources><userdatasources><action type=""add""><datasource uid=""Cle"" type=""9"" size=""254""/></action></userdatasources></datasources><items><action type=""add"">" &
                     "<item uid=""lStatut"" type=""8"" left=""10"" top=""10"" width=""390""><specific/></item>" &
                     "<item uid=""lCle"" type=""8"" left=""10"" top=""40"" width=""100""><specific caption=""Clé de licence""/></item>" &
                     "<item uid=""tCle"" type=""16"" left=""110"" top=""40"" width=""290""><specific><databind databound=""1"" table="""" alias=""Cle""/></specific></item>" &
                     "<item uid=""1"" type=""4"" left=""10"" top=""90""><specific caption=""Valider""/></item>" &
                     "<item uid=""2"" type=""4"" left=""90"" top=""90""><specific caption=""Annuler""/></item>" &
                     "</action></items></form></action></forms></Application>")
        Dim lForm As XmlElement = lXml.SelectSingleNode("//form")
        lForm.SetAttribute("uid", FormTypeLicence)
        lForm.SetAttribute("FormType", FormTypeLicence)
        lForm.SetAttribute("title", "Licence " & System.Windows.Forms.Application.ProductName)
        CType(lXml.SelectSingleNode("//item[@uid='lStatut']/specific"), XmlElement).SetAttribute("caption", StatusText(CheckLicense(en_StorageType.BaseSociete)))
        SBOTools.SBOapp.LoadBatchActions(lXml.InnerXml)
    End Sub

    ''' <summary>
    ''' Evénements du formulaire de licence : le bouton Valider vérifie la clé saisie et ne l'enregistre que valide
    ''' </summary>
    Public Shared Sub FrmLicense_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubble As Boolean)
        If Not (pEvent.BeforeAction AndAlso pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "1") Then Exit Sub
        Dim lForm As SAPbouiCOM.Form = SBOTools.SBOapp.Forms.Item(pFormUID)
        Dim lStatus As enLicenseStatut = Verify(lForm.DataSources.UserDataSources.Item("Cle").ValueEx)
        If lStatus = enLicenseStatut.enLicenseOK Then
            Dim lTable As SAPbobsCOM.UserTable = SBOTools.SBOcomp.UserTables.Item(TableLicence)
            Dim lExists As Boolean = lTable.GetByKey("1")
            lTable.Code = "1"
            lTable.Name = "1"
            lTable.UserFields.Fields.Item("U_Cle").Value = lForm.DataSources.UserDataSources.Item("Cle").ValueEx.Trim
            If If(lExists, lTable.Update(), lTable.Add()) <> 0 Then lStatus = enLicenseStatut.enLicenseInvalide
        End If
        CType(lForm.Items.Item("lStatut").Specific, SAPbouiCOM.StaticText).Caption = StatusText(lStatus)
        SBOTools.SBOapp.MessageBox(StatusText(lStatus))
        ' The form stays open until a valid key is saved.
        pBubble = (lStatus = enLicenseStatut.enLicenseOK)
    End Sub

    ''' <summary>
    ''' Crée la table de stockage de la licence ; pReboot passe à True si des métadonnées ont été ajoutées
    ''' </summary>
    Public Shared Sub CheckInstall(ByRef pReboot As Boolean)
        Dim lComp As SAPbobsCOM.Company = SBOTools.SBOcomp
        If Not SBOTools.UDTExists(TableLicence) Then
            Dim lUDT As SAPbobsCOM.UserTablesMD = lComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            lUDT.TableName = TableLicence
            lUDT.TableDescription = "Licence"
            lUDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If lUDT.Add() <> 0 Then Throw New Exception("Impossible de créer la table " & TableLicence & " : " & lComp.GetLastErrorDescription)
            pReboot = True
        End If
        If Not SBOTools.UDFExists(TableLicence, "Cle") Then
            Dim lUDF As SAPbobsCOM.UserFieldsMD = lComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            lUDF.TableName = TableLicence
            lUDF.Name = "Cle"
            lUDF.Description = "Clé de licence"
            lUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            lUDF.EditSize = 254
            If lUDF.Add() <> 0 Then Throw New Exception("Impossible de créer le champ 'Cle' de la table " & TableLicence & " : " & lComp.GetLastErrorDescription)
            pReboot = True
        End If
    End Sub

End Class
