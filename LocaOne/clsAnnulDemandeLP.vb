''' <summary>
''' Reverts a one-off rental request stored as a service contract through the SAPbobsCOM library,
''' choosing one of three paths from its flags: a newly created contract is cancelled, a modified
''' one gets its saved previous values written back, and a deleted one is set active again with its
''' termination date cleared. DoAnnulation does the contract update first; the attachment removal
''' and undone marking after it run only if no exception escaped. The serialization constructor and
''' GetObjectData carry the flags and saved values across persistence, and ToString labels the
''' operation by the same flags.
''' </summary>
<System.Serializable()> Public Class clsAnnulDemandeLP
    Inherits clsAnnulation
    Implements System.Runtime.Serialization.ISerializable

    Public ContractID As String 'Id du contrat à annuler
    Public Client As String 'Nom du client
    Public isNewContractID As Boolean 'Vrai si c'est un nouveau contrat
    ''' <summary>
    ''' Keys read back are ContractTemplate, StartDate, EndDate, CustomerCode and Remarks; it is
    ''' only deserialized when isNewContractID is False.
    ''' </summary>
    Public AncienneInfos As Hashtable 'Si c'est une modif ou suppression on contient les infos de base
    Public deleted As Boolean 'Passe à vrai si on a supprimer la demande de LP

    Public Sub New()
        MyBase.New()
        Me.TypeOperation = enTypeOperation.DemandeLocP
        Me.deleted = False

    End Sub

    Public Overrides Sub DoAnnulation()


        ' Both COM objects are released in the Finally block whether the update succeeds or
        ' throws.
        Dim oSCont As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim i, j As Integer
        Dim Mode As String

        Try

        If Me.isNewContractID Then 'Si c'est un nouveau contrat on le supprime

            oSCont.GetByKey(CInt(ContractID))

            oSCont.Status = SAPbobsCOM.BoSvcContractStatus.bsc_Canceled
            oSCont.TerminationDate = Now
            oSCont.Remarks = "Demande de location ponctuelle annulée"

            ' Update returns 0 on success; any other code becomes an ExceptionAnnulation carrying
            ' the last error text from the company object.
            If oSCont.Update <> 0 Then
                Throw New ExceptionAnnulation("Annulation de demande de location ponctuelle : Une erreur s'est produite lors de la clôture du CS " & ContractID.ToString & " : " & SBOcomp.GetLastErrorDescription, False)
            End If

        Else
            'Cas sur une modif ou suppression
            oSCont.GetByKey(CInt(ContractID))
            Mode = "modification"

            If Not deleted Then


                ' Takes the customer of the equipment card whose internal serial is 'NE PAS
                ' UTILISER'; when no such card exists the customer code is left as it is for this
                ' first update.
                oRS.DoQuery("select * from OINS where InternalSN='NE PAS UTILISER'")
                If Not oRS.EoF Then
                oSCont.CustomerCode = oRS.Fields.Item("Customer").Value.ToString
                End If

                oSCont.ContractTemplate = AncienneInfos.Item("ContractTemplate")
                oSCont.EndDate = AncienneInfos.Item("EndDate")

                ' Copies the restored header end date onto each contract line.
                For i = 0 To oSCont.Lines.Count - 1
                    oSCont.Lines.SetCurrentLine(i)
                    oSCont.Lines.EndDate = oSCont.EndDate
                Next

                ' After the loop the current line is the last one, so item code and serial are set
                ' on that line only.
                oSCont.Lines.ItemCode = "ZTRFLOCA1"
                oSCont.Lines.InternalSerialNum = "NE PAS UTILISER"


                ' The first save must succeed before the second round of edits; the contract is
                ' reloaded so those edits start from the saved state, and they are only written by
                ' the Update after this If.
                If oSCont.Update() = 0 Then
                    oSCont.GetByKey(CInt(ContractID))
                    oSCont.ContractType = SAPbobsCOM.BoContractTypes.cot_FixedAmount
                    oSCont.StartDate = AncienneInfos.Item("StartDate")
                    oSCont.EndDate = AncienneInfos.Item("EndDate")

                    ' Both user fields take the original end date too, matching the header.
                    oSCont.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = AncienneInfos.Item("EndDate")
                    oSCont.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = AncienneInfos.Item("EndDate")

                    For j = 0 To oSCont.Lines.Count - 1
                        oSCont.Lines.SetCurrentLine(j)
                        oSCont.Lines.EndDate = oSCont.EndDate
                    Next


                    oSCont.CustomerCode = AncienneInfos.Item("CustomerCode")
                    oSCont.Remarks = AncienneInfos.Item("Remarks")

                Else
                    Throw New ExceptionAnnulation("Annulation de la " & Mode & " de la demande de location ponctuelle : Une erreur s'est produite lors de la clôture du CS " & ContractID.ToString & " : " & SBOcomp.GetLastErrorDescription, False)
                End If
            Else
                ' Mode only changes the wording of the error messages.
                Mode = "suppression"

                ' Date.MinValue clears the termination date so the request stands again as a draft.
                oSCont.TerminationDate = Date.MinValue
                oSCont.Status = SAPbobsCOM.BoSvcContractStatus.bsc_Active

            End If

            ' For the modification path this is the second save; for the deletion path it is the
            ' only one.
            If oSCont.Update <> 0 Then
                Throw New ExceptionAnnulation("Annulation de la " & Mode & " de la demande de location ponctuelle : Une erreur s'est produite lors de la clôture du CS " & ContractID.ToString & " : " & SBOcomp.GetLastErrorDescription, False)
            End If

        End If

        Finally
            Runtime.InteropServices.Marshal.ReleaseComObject(oRS)
            Runtime.InteropServices.Marshal.ReleaseComObject(oSCont)
        End Try

        'On supprime le ou les PJ
        RemovePJ()

        ' Reached only when nothing was thrown above, so a failed update leaves the attachments
        ' and the undone state untouched.
        MarkAsUndone()

    End Sub


    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

        Try
            Me.ContractID = info.GetString("ContractID")
            Me.Client = info.GetString("Client")

            ' Any failure in this inner block, not only a missing isNewContractID, makes the
            ' object fall back to the new-contract path; AncienneInfos and deleted are read only
            ' for non-new contracts.
            Try
                Me.isNewContractID = info.GetBoolean("isNewContractID")
                If Not Me.isNewContractID Then
                    Me.AncienneInfos = info.GetValue("AncienneInfos", System.Type.GetType("System.Collections.Hashtable"))
                    Me.deleted = info.GetBoolean("deleted")
                End If
            Catch ex As Exception
                'On suppose que si on ne trouve pas de paramètre c'est que c'est un nouveau contrat issu d'une vieille version
                Me.isNewContractID = True
            End Try

        Catch ex As Exception
            ' A failure reading ContractID or Client is replaced by this generic exception,
            ' dropping the original message.
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub



    ''' <summary>
    ''' Writes every field on every path, including AncienneInfos when it is Nothing; the
    ''' constructor reads the last two only for non-new contracts.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try

            MyBase.GetObjectData(info, context)

            info.AddValue("ContractID", Me.ContractID)
            info.AddValue("Client", Me.Client)
            info.AddValue("isNewContractID", Me.isNewContractID)
            info.AddValue("deleted", Me.deleted)
            info.AddValue("AncienneInfos", Me.AncienneInfos)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try


    End Sub


    ''' <summary>
    ''' New contracts show the client name; modifications and deletions show only the contract
    ''' number.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Me.isNewContractID Then
            Return "Demande de location ponctuelle n°" & Me.ContractID & " (Client " & Me.Client & ")"
        Else
            If Not Me.deleted Then
                Return "Modification de la demande de location ponctuelle n°" & Me.ContractID
            Else
                Return "Suppression de la demande de location ponctuelle n°" & Me.ContractID
            End If
        End If
    End Function

End Class
