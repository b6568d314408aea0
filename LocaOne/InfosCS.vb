''' <summary>
''' Serializable record holding a customer code, four dates, a status and three text fields, written
''' and read through ISerializable, so the entry names used in GetObjectData and in the
''' deserialization constructor form the stored format. GetObjectData writes all nine values. The
''' constructor reads them back and tolerates older streams that lack the text fields or the FinCtr
''' and FinInit dates.
''' </summary>
<Serializable()> Public Class InfosCS : Implements System.Runtime.Serialization.ISerializable
    Public CustomerCode As String
    Public EndDate, TerminationDate, FinCtr, FinInit As Date
    Public Status As Integer
    Public Remarks, Histo, Description As String

#Region "Constructeur"
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Returns Nothing instead of failing when the named entry is absent, so streams written before
    ''' a text field existed still load.
    ''' </summary>
    Private Function TryGetString(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal pChamp As String) As String
        Try
            Return info.GetString(pChamp)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' CustomerCode, EndDate, TerminationDate and Status have no fallback, so a stream missing
        ' any of them makes the constructor throw.
        Me.CustomerCode = info.GetString("CustomerCode")
        Me.EndDate = info.GetDateTime("EndDate")
        Me.TerminationDate = info.GetDateTime("TerminationDate")
        Me.Status = info.GetInt32("Status")
        Me.Remarks = TryGetString(info, "Remarks")
        Me.Histo = TryGetString(info, "Histo")
        Me.Description = TryGetString(info, "Description")
        ' Both dates share one Try. If FinInit is missing, FinCtr is overwritten too, and both end
        ' up equal to the stored EndDate.
        Try
            Me.FinCtr = info.GetDateTime("FinCtr")
            Me.FinInit = info.GetDateTime("FinInit")
        Catch ex As Exception
            Me.FinCtr = info.GetDateTime("EndDate")
            Me.FinInit = info.GetDateTime("EndDate")
        End Try
    End Sub

#End Region

#Region " Serialization/Deserialization "
    Public Overridable Overloads Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            info.AddValue("CustomerCode", Me.CustomerCode)
            info.AddValue("EndDate", Me.EndDate)
            info.AddValue("TerminationDate", Me.TerminationDate)
            info.AddValue("FinCtr", Me.FinCtr)
            info.AddValue("FinInit", Me.FinInit)
            info.AddValue("Status", Me.Status)
            info.AddValue("Remarks", Me.Remarks)
            info.AddValue("Histo", Me.Histo)
            info.AddValue("Description", Me.Description)
        Catch ex As Exception

        End Try
    End Sub

#End Region
End Class
