''' <summary>
''' Serializable snapshot of an equipment card's data: customer code, address parts, agency values,
''' status text, and option, tariff and replacement fields, all stored under fixed entry names
''' through ISerializable. GetObjectData writes every field. The deserialization constructor
''' requires the address and status entries, and fills groups that a stream may lack with defaults
''' so that shorter streams still load. clsAnnulDegelLD copies the address, agency, HistoChantiers
''' and Marche values back onto a customer equipment card when it undoes an operation.
''' </summary>
<Serializable()> _
Public Class InfosFE : Implements System.Runtime.Serialization.ISerializable
    Public CustomerCode As String
    Public InstallLocation As String
    Public Street As String
    Public Block As String
    Public County As String
    Public ZipCode As String
    Public City As String
    Public CountryCode As String
    Public StateCode As String
    Public AgenceInt As String
    Public Agence As String
    Public StatusOfSerialNumber As String
    Public U_STATUT_FIN As String
    Public HistoChantiers As String
    Public Marche As String
    Public Cabine As String
    Public Ecoflex As String
    Public AutresOptions As String
    Public DetailAutresOptions As String
    Public TarifsSpecial As String
    Public DetailTarifsSpecial As String
    Public ReplaceSN As Integer
    Public ReplacedBySN As Integer
    Public DEAL As String
    Public RemplacerPar As String
    Public MotifPrl As String
#Region "Constructeur(s)"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        ' The entries from CustomerCode through U_STATUT_FIN have no fallback, so a stream missing
        ' any of them makes the constructor throw.
        Me.CustomerCode = info.GetString("CustomerCode")

        Me.InstallLocation = info.GetString("InstallLocation")
        Me.Street = info.GetString("Street")
        Me.Block = info.GetString("Block")
        Me.County = info.GetString("County")
        Me.ZipCode = info.GetString("ZipCode")
        Me.City = info.GetString("City")
        Me.CountryCode = info.GetString("CountryCode")
        Me.StateCode = info.GetString("StateCode")
        Me.AgenceInt = info.GetString("AgenceInt")
        Me.Agence = info.GetString("Agence")
        Me.StatusOfSerialNumber = info.GetString("StatusOfSerialNumber")
        Me.U_STATUT_FIN = info.GetString("U_STATUT_FIN")
        ' A missing HistoChantiers becomes an empty string, while the later groups use the
        ' ###NO-DATA### marker.
        Try
            Me.HistoChantiers = info.GetString("HistoChantiers")
        Catch ex As Exception
            Me.HistoChantiers = ""
        End Try
        Try
            Me.Marche = info.GetString("Marche")
        Catch ex As Exception
            Me.Marche = "###NO-DATA###"
        End Try
        ' The six option and tariff entries share one Try, so reading is all or nothing. For
        ' example, a stream with Cabine and Ecoflex but no AutresOptions leaves all six fields set
        ' to ###NO-DATA###, including the two already read.
        Try
            Me.Cabine = info.GetString("Cabine")
            Me.Ecoflex = info.GetString("Ecoflex")
            Me.AutresOptions = info.GetString("AutresOptions")
            Me.DetailAutresOptions = info.GetString("DetailAutresOptions")
            Me.TarifsSpecial = info.GetString("TarifsSpecial")
            Me.DetailTarifsSpecial = info.GetString("DetailTarifsSpecial")
        Catch ex As Exception
            Me.Cabine = "###NO-DATA###"
            Me.Ecoflex = "###NO-DATA###"
            Me.AutresOptions = "###NO-DATA###"
            Me.DetailAutresOptions = "###NO-DATA###"
            Me.TarifsSpecial = "###NO-DATA###"
            Me.DetailTarifsSpecial = "###NO-DATA###"
        End Try

        ' The replacement group follows the same all-or-nothing rule. The two integer fields take
        ' -1 as their missing value and the three text fields take the marker.
        Try
            Me.ReplaceSN = info.GetInt32("ReplaceSN")
            Me.ReplacedBySN = info.GetInt32("ReplacedBySN")
            Me.DEAL = info.GetString("DEAL")
            Me.RemplacerPar = info.GetString("RemplacerPar")
            Me.MotifPrl = info.GetString("MotifPrl")
        Catch ex As Exception
            Me.ReplaceSN = -1
            Me.ReplacedBySN = -1
            Me.DEAL = "###NO-DATA###"
            Me.RemplacerPar = "###NO-DATA###"
            Me.MotifPrl = "###NO-DATA###"
        End Try

    End Sub
#End Region
#Region " Serialization/Deserialization "
    ''' <summary>
    ''' Writes every field under the exact name the constructor reads, so a value written here comes
    ''' back unchanged. A new field needs a matching entry in both places, plus a fallback in the
    ''' constructor if older streams must still load.
    ''' </summary>
    Public Overridable Overloads Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            info.AddValue("CustomerCode", Me.CustomerCode)

            info.AddValue("InstallLocation", Me.InstallLocation)
            info.AddValue("Street", Me.Street)
            info.AddValue("Block", Me.Block)
            info.AddValue("County", Me.County)
            info.AddValue("ZipCode", Me.ZipCode)
            info.AddValue("City", Me.City)
            info.AddValue("CountryCode", Me.CountryCode)
            info.AddValue("StateCode", Me.StateCode)
            info.AddValue("AgenceInt", Me.AgenceInt)
            info.AddValue("Agence", Me.Agence)
            info.AddValue("StatusOfSerialNumber", Me.StatusOfSerialNumber)
            info.AddValue("U_STATUT_FIN", Me.U_STATUT_FIN)
            info.AddValue("HistoChantiers", Me.HistoChantiers)
            info.AddValue("Marche", Me.Marche)
            info.AddValue("Cabine", Me.Cabine)
            info.AddValue("Ecoflex", Me.Ecoflex)
            info.AddValue("AutresOptions", Me.AutresOptions)
            info.AddValue("DetailAutresOptions", Me.DetailAutresOptions)
            info.AddValue("TarifsSpecial", Me.TarifsSpecial)
            info.AddValue("DetailTarifsSpecial", Me.DetailTarifsSpecial)


            info.AddValue("ReplaceSN", Me.ReplaceSN)
            info.AddValue("ReplacedBySN", Me.ReplacedBySN)
            info.AddValue("DEAL", Me.DEAL)
            info.AddValue("RemplacerPar", Me.RemplacerPar)
            info.AddValue("MotifPrl", Me.MotifPrl)

        Catch ex As Exception

        End Try
    End Sub
#End Region
End Class
