' Creates one SAP Business One document for the contract row that TbContrats currently points to,
' by copying a template quotation through its XML export. First it works out the period end and
' the document date from the contract's frequency and generation-day fields. Next it picks the
' target type: a draft, an order, a delivery, or an invoice, with an exchange-rate date check for
' invoices. It then strips read-only and key fields from the exported XML, loads the XML into a
' new object of that type, and sets dates, series and contract user fields before adding it.
' Module flags and series collections record which kinds of document were created.
Imports SAPbobsCOM
Imports System.Reflection
Imports System.Xml

Partial Module frmGenereDocs
#Region "Variables globales du module"
#End Region

#Region "Méthodes du module"
    ''' <summary>
    ''' Returns "Ok", the DI API error description, the missing-template message or an exception
    ''' message, so callers must compare the text to "Ok". Only the current row of TbContrats is
    ''' read and the recordset is never moved. DateNext is the period start.
    ''' </summary>
    Function GenereDoc(ByRef TbContrats As SAPbobsCOM.Recordset, ByVal DateNext As Date, Optional ByVal DocPreEnregistre As Boolean = False) As String
        Dim oSOrder As SAPbobsCOM.Documents = Nothing
        Dim oTempSOrder As SAPbobsCOM.Documents = Nothing
        Dim TempRs As SAPbobsCOM.Recordset = Nothing
        Try
            LorriNo.SBOTools.AddLog("GenereDoc(" & TbContrats.Fields.Item("Code").Value.ToString & "," & DateNext.ToString & "," & DocPreEnregistre.ToString & ")", 4)
            Dim DtfinPeriode As Date
            Dim ObjTypeDoc As SAPbobsCOM.BoObjectTypes
            ' oSOrder only holds the template quotation, and oTempSOrder becomes the new document.
            oSOrder = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations), SAPbobsCOM.Documents)
            TempRs = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            Dim SqlQuery As String
            Dim TypeDocument As SAPbobsCOM.BoObjectTypes
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++
            '      Calcul DATE FIN DE PERIODE
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++
            Select Case TbContrats.Fields.Item("U_FrequUnite").Value.ToString
                Case "J"
                    ' Period end is DateNext plus U_FrequQte units. For example, with "S" and 2, 1
                    ' March becomes 15 March before the one-day step back below.
                    DtfinPeriode = DateNext.AddDays(CDbl(TbContrats.Fields.Item("U_FrequQte").Value))
                Case "S"
                    DtfinPeriode = DateNext.AddDays(CDbl(TbContrats.Fields.Item("U_FrequQte").Value) * 7)
                Case "M"
                    DtfinPeriode = DateNext.AddMonths(CType(TbContrats.Fields.Item("U_FrequQte").Value, Integer))

                Case "A"
                    DtfinPeriode = DateNext.AddYears(CInt(TbContrats.Fields.Item("U_FrequQte").Value))
                ' Any unit code other than J, S, M or A is treated as months.
                Case Else
                    'mois
                    DtfinPeriode = DateNext.AddMonths(CInt(TbContrats.Fields.Item("U_FrequQte").Value))
            End Select
            ' Makes the period end inclusive. For example, monthly from 1 January gives 31
            ' January.
            DtfinPeriode = DtfinPeriode.AddDays(-1)

            '+++++++++++++++++++++++++++++++++++++++++++++++++++++
            '   Date FIN DE PERIODE devient la DATE DE GENERATION
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++
            Dim DocDate As Date = DateNext
            ' When U_IXVINOR_TermEchu is not "Y", DocDate moves to the first U_JourGen day on or
            ' after DateNext. Otherwise the document is dated at the period end.
            If TbContrats.Fields.Item("U_IXVINOR_TermEchu").Value.ToString <> "Y" Then
                Dim DocJour As Integer = CInt(TbContrats.Fields.Item("U_JourGen").Value)
                ' For example, DateNext 20 January with U_JourGen 10 gives 20 February, and the
                ' next line subtracts 10 days to give 10 February.
                If DocDate.Day > DocJour Then DocDate = DocDate.AddMonths(1)
                DocDate = DocDate.AddDays(DocJour - DocDate.Day)
                ' Handles a generation day missing from the month. With U_JourGen 31 and 15
                ' February (non-leap year), adding 16 days lands on 3 March, so 3 days are taken
                ' off to give 28 February.
                If DocDate.Day < DocJour Then DocDate = DocDate.AddDays(-(DocDate.Day))
            Else
                DocDate = DtfinPeriode
            End If


            ' Drafts are created as oDrafts, and TypeDocument keeps the real type for
            ' DocObjectCode further down. This path skips the series collections and the rate-date
            ' check.
            If DocPreEnregistre = True Then
                ObjTypeDoc = SAPbobsCOM.BoObjectTypes.oDrafts
                OnAGenereDesDocsPreEnregistres = True
                Select Case TbContrats.Fields.Item("U_TypeDoc").Value.ToString
                    Case "C"
                        TypeDocument = SAPbobsCOM.BoObjectTypes.oOrders
                    Case "L"
                        TypeDocument = SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                    Case Else
                        TypeDocument = SAPbobsCOM.BoObjectTypes.oInvoices

                End Select
            Else
                Select Case TbContrats.Fields.Item("U_TypeDoc").Value.ToString
                    Case "C"
                        ObjTypeDoc = SAPbobsCOM.BoObjectTypes.oOrders
                        OnAGenereDesBC = True
                        ColSouchesBC.AddDistinct(TbContrats.Fields.Item("U_Souche").Value)
                    Case "L"
                        ObjTypeDoc = SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                        OnAGenereDesBL = True
                        ColSouchesBL.AddDistinct(TbContrats.Fields.Item("U_Souche").Value)
                    Case Else
                        ' Reads the Rate=1 rate dates for the currency matching the series'
                        ' EndStr. If any exist, at least one must fall in the month and year of
                        ' DocDate, or the throw below ends the method through the Catch. When the
                        ' query returns no rows, the check is skipped.
                        TempRs.DoQuery("SELECT RateDate FROM ORTT INNER JOIN NNM1 ON ORTT.Currency=NNM1.EndStr WHERE ORTT.Rate=1 AND NNM1.Series=" & CInt(ObsaTix.Objets.xVal(TbContrats.Fields.Item("U_Souche").Value)).ToString)
                        If TempRs.EoF = False Then
                            Dim EtatOk As Boolean = False
                            While TempRs.EoF = False
                                If Month(CType(TempRs.Fields.Item("RateDate").Value, Date)) = Month(DocDate) Then
                                    If Year(CType(TempRs.Fields.Item("RateDate").Value, Date)) = Year(DocDate) Then
                                        EtatOk = True
                                    End If
                                End If
                                TempRs.MoveNext()
                            End While
                            If EtatOk = False Then
                                Throw New Exception("Facture hors période active pour cette souche")
                            End If
                        End If
                        ObjTypeDoc = SAPbobsCOM.BoObjectTypes.oInvoices
                        OnAGenereDesFactures = True
                        ColSouchesFactures.AddDistinct(TbContrats.Fields.Item("U_Souche").Value)

                End Select

            End If
            ' The target object is created with the chosen type, so a draft and a real document
            ' share the rest of the code.
            oTempSOrder = CType(SBOcomp.GetBusinessObject(ObjTypeDoc), SAPbobsCOM.Documents)

            'Fichier XML de la commande copiée
            Dim oXmlDoc As New XmlDocument
            Dim Prop As PropertyInfo
            ' U_NumDevis holds the quotation's DocNum, which is turned into a DocEntry for
            ' GetByKey. The early return still passes through Finally.
            SqlQuery = "SELECT DocEntry FROM OQUT WHERE DocNum=" & CInt(TbContrats.Fields.Item("U_NumDevis").Value).ToString
            TempRs.DoQuery(SqlQuery)
            If TempRs.EoF = True Then
                Return "Devis modèle introuvable !"
            End If
            oSOrder.GetByKey(TempRs.Fields.Item(0).Value)

            ' Export/import mode with string output makes GetAsXML return XML text that ReadXml
            ' can take back in.
            SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
            SBOcomp.XMLAsString = True

            ' The Object node is rewritten next so the XML is read as the target type rather than
            ' as a quotation.
            oXmlDoc.InnerXml = oSOrder.GetAsXML

            'OK, assignation du type du document
            oXmlDoc.SelectSingleNode("//Object").InnerText = CStr(CInt(ObjTypeDoc))

            ' suppresssion des propriétés en lecture seule
            Dim oType As Type
            '=====================================================
            'Copier -> Document
            '=====================================================
            oType = Type.GetType("SAPbobsCOM.Documents,SAPbobsCOM", False, True)
            ' Uses reflection on IDocuments to find each read-only header property and remove its
            ' node from the XML before ReadXml. Because "//" searches the whole document, a match
            ' found outside the header row raises an exception, which is logged at level 1 before
            ' moving on to the next property.
            For Each Prop In oType.GetInterface("IDocuments").GetProperties
                If Prop.CanWrite = False Then
                    Try
                        If Not oXmlDoc.SelectSingleNode("/BOM/BO/Documents/row").SelectSingleNode("//" & Prop.Name) Is Nothing Then
                            oXmlDoc.SelectSingleNode("/BOM/BO/Documents/row").RemoveChild(oXmlDoc.SelectSingleNode("//" & Prop.Name))
                        End If
                    Catch ex As Exception
                        LorriNo.SBOTools.AddLog("LocaOne : Exception lors de la suppression de la propriété " & Prop.Name & " de la branche /BOM/BO/Documents/row du XML du document : " & ex.Message & ex.StackTrace, 1)
                    End Try
                End If

            Next
            '=====================================================
            'Copier -> Document_Lines
            '=====================================================
            oType = Type.GetType("SAPbobsCOM.Document_Lines,SAPbobsCOM", False, True)
            ' Same pass for IDocument_Lines, applied to every line row. The relative path only
            ' matches direct children of each row.
            For Each Prop In oType.GetInterface("IDocument_Lines").GetProperties
                If Prop.CanWrite = False Then
                    Try
                        For Each LineRow As XmlNode In oXmlDoc.SelectNodes("/BOM/BO/Document_Lines/row")
                            If Not LineRow.SelectSingleNode(Prop.Name) Is Nothing Then
                                LineRow.RemoveChild(LineRow.SelectSingleNode(Prop.Name))
                            End If
                        Next
                    Catch ex As Exception
                        LorriNo.SBOTools.AddLog("LocaOne : Exception lors de la suppression de la propriété " & Prop.Name & " de la branche /BOM/BO/Document_Lines/row du XML du document : " & ex.Message & ex.StackTrace, 1)
                    End Try
                End If

            Next

            ' These header nodes are removed whether or not they are writable. "//row" resolves to
            ' the first row, the header. If any node is absent, RemoveChild throws and the whole
            ' method falls into the Catch. Removing DocNum lets the series assign a new number.
            oXmlDoc.SelectSingleNode("//row").RemoveChild(oXmlDoc.SelectSingleNode("//DocumentSubType"))
            oXmlDoc.SelectSingleNode("//row").RemoveChild(oXmlDoc.SelectSingleNode("//DocNum"))
            oXmlDoc.SelectSingleNode("//row").RemoveChild(oXmlDoc.SelectSingleNode("//DocObjectCode"))
            oXmlDoc.SelectSingleNode("//row").RemoveChild(oXmlDoc.SelectSingleNode("//WareHouseUpdateType"))
            oXmlDoc.SelectSingleNode("//row").RemoveChild(oXmlDoc.SelectSingleNode("//NumberOfInstallments"))
            ' With DocDueDate gone, only orders get a due date, which is set from DocDate below.
            oXmlDoc.SelectSingleNode("//row").RemoveChild(oXmlDoc.SelectSingleNode("//DocDueDate"))

            Dim ndlist As XmlNodeList = oXmlDoc.SelectNodes("/BOM/BO/Document_Lines/row")

            ' Removing LineNum and LineStatus from each line lets the new document number its
            ' lines afresh without copying their status.
            For Each node As XmlNode In ndlist
                If Not node.SelectSingleNode("LineNum") Is Nothing Then node.RemoveChild(node.SelectSingleNode("LineNum"))
                If Not node.SelectSingleNode("LineStatus") Is Nothing Then node.RemoveChild(node.SelectSingleNode("LineStatus"))
            Next

            With oTempSOrder
                ' Loads the edited XML into the empty target object. The field values set
                ' afterwards override the loaded ones.
                CType(.Browser, SAPbobsCOM.IDataBrowser).ReadXml(oXmlDoc.OuterXml, 0)
                ' The series is set again further down from the same field, and that later
                ' assignment is the one that sticks.
                If TbContrats.Fields.Item("U_Souche").Value.ToString <> "" Then .Series = CType(TbContrats.Fields.Item("U_Souche").Value, Int32)
                If DocPreEnregistre = True Then .DocObjectCode = TypeDocument
                .DocDate = DocDate
                If ObjTypeDoc = SAPbobsCOM.BoObjectTypes.oOrders Then
                    .DocDueDate = DocDate
                End If
                .TaxDate = DocDate
                ' Stores the contract ID on the document as its link back to the contract.
                .UserFields.Fields.Item("U_IXVINOR_ContractID").Value = TbContrats.Fields.Item("ContractID").Value.ToString
                Dim ThisSouche As Int32
                If TbContrats.Fields.Item("U_Souche").Value.ToString <> "" Then
                    ThisSouche = CType(TbContrats.Fields.Item("U_Souche").Value, Int32)
                Else
                    ThisSouche = 0
                End If

                If ThisSouche = 0 Then
                    ' An empty U_Souche falls back to the default series for the object type being
                    ' created.
                    .Series = LorriNo.SBOTools.GetDefaultSerie(ObjTypeDoc)
                Else
                    .Series = ThisSouche
                End If
                ' Period start and inclusive period end are stored on the document.
                .UserFields.Fields.Item("U_IXVINOR_DebPer").Value = DateNext
                .UserFields.Fields.Item("U_IXVINOR_FinPer").Value = DtfinPeriode
                ' Add returns 0 on success. Any other code returns the DI API's last error text.
                Dim ProcessReturnCode As Integer = .Add
                If ProcessReturnCode = 0 Then
                    'Suivi renouvellement FERM.
                    If TbContrats.Fields.Item("endDate").Value > TbContrats.Fields.Item("U_IXVINOR_FINCTR").Value Then
                        If DtfinPeriode = TbContrats.Fields.Item("endDate").Value Then
                            Dim TempRs1 As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                            TempRs1.DoQuery("UPDATE OCTR SET U_IXVINOR_SUIVIREN='FO' WHERE ContractID=" & TbContrats.Fields.Item("ContractID").Value.ToString)
                            Runtime.InteropServices.Marshal.ReleaseComObject(TempRs1)
                        End If
                    End If
                    Return "Ok"
                Else
                    Return SBOcomp.GetLastErrorDescription
                End If
            End With
        Catch ex As Exception
            ' Exceptions are shown on the status bar and returned as text instead of being
            ' rethrown.
            LorriNo.SBOTools.StatusBarSetText("LocaOne : GenereDoc : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return ex.Message
        Finally
            ' Releases the COM objects on every exit path, including the early return and the
            ' Catch.
            If Not TempRs Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(TempRs)
            If Not oTempSOrder Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oTempSOrder)
            If Not oSOrder Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oSOrder)
        End Try

    End Function

#End Region
End Module
