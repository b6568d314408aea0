' Holds the state needed to undo a service start: a target site value, the keys of newly created
' service contracts and the original start and end dates. RestaureDevisModele writes the site
' value back onto a quotation, and SupprimeCScréés removes each listed contract through
' SupprimeCS. All these fields are written and read with the same keys through ISerializable, so a
' pending cancellation can be stored and rebuilt later.
#Region "Imports"

Imports System.Runtime.Serialization
Imports LorriNo


#End Region
<Serializable()> Public MustInherit Class clsAnnulMiseEnService_generic
    Inherits clsAnnulation
    Implements ISerializable

#Region "Variables"
    Public Chantier As String
    ''' <summary>
    ''' Each item is read back as an Integer contract key in SupprimeCScréés, so an item that cannot
    ''' convert stops the loop with a cast error.
    ''' </summary>
    Public ColNewCS As New Collection
    '
    ' Demande d'annulation par DevisModèle ou par CS
    '
    Public DevisModele As String
    ''' <summary>
    ''' Stays False unless set, and its negation is passed to SupprimeCS for every contract removed.
    ''' </summary>
    Public Demande As Boolean = False
    '
    ' Paramètres initiaux des CS à re-créer en cas d'annu par DevisModèle (Demande=false)
    '
    Public AncienneDateFin As Date
    Public AncienneDateDebut As Date
#End Region


#Region "Methodes Privées"

    '
    '   METHODE DE RESTAURATION DE DEVIS MODELE POUR MISE EN SERVICE LLD
    '
    Public Sub RestaureDevisModele(Optional ByVal pAnnStr As String = "Annulation Mise en service LLD")
        Dim curDoc As SAPbobsCOM.Documents

        SBOTools.AddLog(pAnnStr & " : Restauration du devis modèle", 4)

        curDoc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
        ' CInt throws if DevisModele is Nothing or not numeric, so it must hold the quotation's
        ' document key.
        curDoc.GetByKey(CInt(DevisModele))

        curDoc.UserFields.Fields.Item("U_IXVINOR_Chantier").Value = Chantier

        ' Update returns 0 on success, and any other value is raised as an ExceptionAnnulation
        ' carrying the company's last error text.
        If curDoc.Update <> 0 Then
            Throw New ExceptionAnnulation("Erreur lors de la modification du devis modèle : " & SBOcomp.GetLastErrorDescription, False)
        End If

    End Sub

    ' 
    '   SUPPRIME LES CS CREES (saufs ceux existant au départ si annu sur devis modèle)
    ' 
    Public Sub SupprimeCScréés(ByVal pAnnStr As String)
        Dim logMsg As Object = pAnnStr & " : Suppression des CS créés par l'assistant "
        SBOTools.AddLog(CStr(logMsg), 4)
        Dim CSsc As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        Dim n As Integer

        ' Contracts are removed in the order they were added, each with the same reason text, flag
        ' and original dates.
        For Each n In ColNewCS
            SBOTools.AddLog(CStr(logMsg + " : Suppression du CS " + n.ToString), 5)
            SupprimeCS(n, pAnnStr, "Mise en service annulée", Not Demande, AncienneDateDebut, AncienneDateFin)
        Next

    End Sub

#End Region

#Region "Methodes Publiques"
    Public Overrides Sub DoAnnulation()

    End Sub
    Public Overrides Function ToString() As String
        Return Nothing
    End Function
#End Region

#Region "Serialisation"
    ''' <summary>
    ''' The key names here must match those read by the deserializing constructor.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            MyBase.GetObjectData(info, context)

            info.AddValue("Chantier", Chantier)
            info.AddValue("ColNewCS", ColNewCS)

            info.AddValue("DevisModele", DevisModele)
            info.AddValue("Demande", Demande)

            info.AddValue("AncienneDateFin", AncienneDateFin)
            info.AddValue("AncienneDateDebut", AncienneDateDebut)

        Catch ex As Exception
            ' Any failure is replaced by a generic exception, so the original error text is lost.
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' The base class state is restored before this class's own fields.
        MyBase.New(info, context)
        Try
            Chantier = info.GetString("Chantier")
            ColNewCS = CType(info.GetValue("ColNewCS", ColNewCS.GetType), Collection)

            DevisModele = info.GetString("DevisModele")
            Demande = info.GetBoolean("Demande")


            AncienneDateFin = info.GetDateTime("AncienneDateFin")
            AncienneDateDebut = info.GetDateTime("AncienneDateDebut")
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub


    ''' <summary>
    ''' Leaves an empty collection, Demande False, Nothing for the strings and default dates.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

End Class
