Imports GallaTor.Objets.References
Imports Lordaren.Core.Entities

Namespace Elevage.Objets.Arsoe

    ''' <summary>
    ''' Un cheptel : un tiers avec son site, ses productions, ses bovins et ses boucles commandées.
    ''' </summary>
    Public Class Cheptel : Inherits Tiers

#Region " Propriétés "

        Public Property AdresseSite As AdresseSite
        Public Property InfoCheptel As InfoCheptel
        Public Property Productions As New List(Of Production)
        Public Property EditionsArsoe As New EditionsArsoe
        Public Property AbonnementsNotifElec As New List(Of AboNotifElec)
        Public Property Bovins As New List(Of Bovin)
        Public Property BouclesElectroniques As New List(Of BoucleElectronique)

#End Region

#Region " Méthodes "

        ''' <summary>La production <paramref name="code"/> en cours aujourd'hui, ou Nothing.</summary>
        Public Function GetProductionActive(code As String) As Production
            Return Productions.FirstOrDefault(Function(production) production.Code = code AndAlso production.DateDebut <= Date.Today AndAlso
                                                  (production.DateFin Is Nothing OrElse production.DateFin >= Date.Today))
        End Function

        ''' <summary>Les boucles électroniques commandées dans la période, par date de commande.</summary>
        Public Function GetBouclesCommandees(periode As Periode) As IList(Of BoucleElectronique)
            ArgumentNullException.ThrowIfNull(periode)
            Return BouclesElectroniques.Where(Function(boucle) periode.Contient(boucle.DateCommande)).OrderBy(Function(boucle) boucle.DateCommande).ToList()
        End Function

#End Region

    End Class

    ''' <summary>
    ''' L'adresse du site d'exploitation, avec son type d'exploitation BDNI.
    ''' </summary>
    Public Class AdresseSite : Inherits Adresse
        Public Property TypeExploitationBdni As String
    End Class

    ''' <summary>
    ''' Les adhésions d'un cheptel et la date anniversaire de son livre des bovins.
    ''' </summary>
    Public Class InfoCheptel
        Public Property EstAdherantFiliation As Boolean
        Public Property EstAdherantHcp As Boolean
        Public Property EstAdherantCpl As Boolean
        Public Property EstAdherantCpv As Boolean
        Public Property EstAdherantCplv As Boolean
        Public Property DateAnniversaireLivreBovins As Date
    End Class

    ''' <summary>Une production (« B » : bovine), en cours tant qu'elle n'a pas de date de fin passée.</summary>
    Public Class Production
        Public Property Code As String
        Public Property DateDebut As Date
        Public Property DateFin As Date?
    End Class

    ''' <summary>Un bovin du cheptel, présent de son entrée à sa sortie.</summary>
    Public Class Bovin
        Public Property NumeroNational As String
        Public Property Nom As String
        ''' <summary>« M » ou « F ».</summary>
        Public Property Sexe As String
        Public Property DateNaissance As Date
        Public Property DateEntree As Date?
        Public Property DateSortie As Date?

        ''' <summary>Vrai quand le bovin est entré et pas encore sorti le <paramref name="jour"/>.</summary>
        Public Function EstPresent(jour As Date) As Boolean
            Return (DateEntree Is Nothing OrElse DateEntree <= jour) AndAlso (DateSortie Is Nothing OrElse DateSortie > jour)
        End Function
    End Class

    ''' <summary>Une boucle électronique commandée, de type « N10 » ou « R2 ».</summary>
    Public Class BoucleElectronique
        Public Property NumeroBoucle As String
        Public Property TypeBoucle As String
        Public Property DateCommande As Date
    End Class

    ''' <summary>L'identifiant d'un cheptel pour les statistiques.</summary>
    Public NotInheritable Class IdentifiantCheptel

        Public Sub New(numeroTiers As NumeroTiers)
            ArgumentNullException.ThrowIfNull(numeroTiers)
            Me.NumeroTiers = numeroTiers
        End Sub

        Public ReadOnly Property NumeroTiers As NumeroTiers

    End Class

    ''' <summary>Ce que la liste des taureaux à analyser reprend du cheptel.</summary>
    Public Enum ModeEditionListeTaureauxAdn
        ToutCheptel
    End Enum

End Namespace
