Imports GallaTor.Domain.Entities
Imports Lordaren.InterServices.Objets

Namespace Core.Entities

    ''' <summary>
    ''' Une adresse postale, dont les lignes sans destinataire ni commune forment AdresseSeuleFormatted.
    ''' </summary>
    Public Class Adresse
        Implements IAdresse

#Region " Propriétés "

        Public Property Destinataire1 As String Implements IAdresse.Destinataire1
        Public Property Destinataire2 As String Implements IAdresse.Destinataire2
        Public Property ComplementAdresse As String Implements IAdresse.ComplementAdresse
        Public Property AdresseVoie As String Implements IAdresse.AdresseVoie
        Public Property DistributionSpeciale As String Implements IAdresse.DistributionSpeciale
        Public Property CodePostalCommune As String Implements IAdresse.CodePostalCommune
        Public Property Pays As String Implements IAdresse.Pays

        Public ReadOnly Property AdresseSeuleFormatted As IEnumerable(Of String) Implements IAdresse.AdresseSeuleFormatted
            Get
                Return {ComplementAdresse, AdresseVoie, DistributionSpeciale}
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Le numéro d'un tiers : son type et son numéro de détenteur.
    ''' </summary>
    Public NotInheritable Class NumeroTiers

        Public Property TypeTiers As TypeTiersEnum
        Public Property NumeroDetenteur As String

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim autre As NumeroTiers = TryCast(obj, NumeroTiers)
            Return autre IsNot Nothing AndAlso autre.TypeTiers = TypeTiers AndAlso autre.NumeroDetenteur = NumeroDetenteur
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCode.Combine(TypeTiers, NumeroDetenteur)
        End Function

    End Class

    ''' <summary>
    ''' Un tiers : son adresse, son adresse de courrier et de facturation, et ses numéros.
    ''' </summary>
    Public Class Tiers : Inherits Adresse

#Region " Propriétés "

        Public Property NumeroTiers As NumeroTiers
        Public Property CodeOctagri As String
        ''' <summary>L'adresse où envoyer le courrier, ou Nothing.</summary>
        Public Property AdresseCourrier As Adresse
        Public Property AdresseFacturation As Adresse

        ''' <summary>Le numéro groupé en « 35 123 456 » quand il a huit chiffres.</summary>
        Public ReadOnly Property FormattedNumeroTiers As String
            Get
                Dim numero As String = NumeroTiers.NumeroDetenteur
                If numero.Length = 8 AndAlso numero.All(AddressOf Char.IsDigit) Then Return numero.Insert(5, " ").Insert(2, " ")
                Return numero
            End Get
        End Property

#End Region

        Public Overrides Function ToString() As String
            Return FormattedNumeroTiers
        End Function

    End Class

End Namespace
