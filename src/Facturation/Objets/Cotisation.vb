Imports GallaTor.Objets.References
Imports Lordaren.Core.Donnees
Imports Lordaren.Core.Entities

Namespace Facturation.Objets

    ''' <summary>
    ''' Une cotisation d'un tiers pour une année : bovine (mouvements, C.V.O) ou ovine/caprine
    ''' (recensement et effectifs).
    ''' </summary>
    Public Class Cotisation

        ''' <summary>UBE d'un ovin ou d'un caprin reproducteur.</summary>
        Public Const CoefficientUbeReproducteurOC As Decimal = 0.15D
        ''' <summary>UBE d'un ovin ou d'un caprin engraissé.</summary>
        Public Const CoefficientUbeEngraissementOC As Decimal = 0.05D

#Region " Propriétés "

        ''' <summary>
        ''' Program.Document matches this key by its invariant-culture text against the command-line
        ''' id. Facture.ComplementCotisation and CotisationTransfertAtm also find a cotisation
        ''' through this key.
        ''' </summary>
        Public Property IdCotisation As Integer
        ''' <summary>
        ''' Facture looks this up in BaseDonnees.Courant.Factures on every read and yields Nothing
        ''' when no invoice has this id.
        ''' </summary>
        Public Property IdFacture As Integer
        Public Property NumeroTiers As NumeroTiers
        Public Property CodeOrganisme As String
        ''' <summary>
        ''' TypeCotisation resolves this by exact match on TypeCotisation.Code; an unknown code
        ''' gives Nothing.
        ''' </summary>
        Public Property CodeTypeCotisation As String
        Public Property Annee As Annee
        Public Property Campagne As Annee
        ''' <summary>« F » : appel à régler ; « P » : avis de prélèvement.</summary>
        Public Property TypeFacture As String
        ''' <summary>
        ''' The paper and electronic counts together are the denominator of both rates.
        ''' NombreMouvementIgnore is not part of that total, so ignored movements lower neither
        ''' rate.
        ''' </summary>
        Public Property NombreMouvementPapier As Integer
        Public Property NombreMouvementElectronique As Integer
        Public Property NombreMouvementIgnore As Integer
        Public Property AdherantNotificationElectronique As Boolean
        Public Property AvecRemiseNotifElectronique As Boolean
        Public Property NombreBovins As Integer
        Public Property AvecFactBouclesN10 As Boolean
        Public Property AvecFactBouclesR2Elec As Boolean
        ''' <summary>
        ''' Starts as an empty list, so CvoTotal returns zero HT and zero TVA. Setting it to Nothing
        ''' would make Montant.Somme throw ArgumentNullException.
        ''' </summary>
        Public Property LignesCvo As New List(Of MontantCvo)
        ''' <summary>La cotisation où la C.V.O retirée a été transférée.</summary>
        Public Property IdCotisationTransfertAtm As Integer?
        Public Property NombreDocumentCirculationOC As Integer
        Public Property AnneeRecensementOC As Annee
        ''' <summary>
        ''' Dairy and meat reproducers are added together and weighted 0.15 UBE each. Animals
        ''' fattened last year are weighted 0.05 each.
        ''' </summary>
        Public Property OvinsLaitReproducteurs As Integer
        Public Property OvinsViandeReproducteurs As Integer
        Public Property OvinsEngraissesAnneePassee As Integer
        Public Property CaprinsLaitReproducteurs As Integer
        Public Property CaprinsViandeReproducteurs As Integer
        Public Property CaprinsEngraissesAnneePassee As Integer

        ''' <summary>
        ''' Queried from the current database on every read, not cached, so it reflects later
        ''' changes to IdFacture.
        ''' </summary>
        Public ReadOnly Property Facture As Facture
            Get
                Return BaseDonnees.Courant.Factures.FirstOrDefault(Function(fact) fact.IdFacture = IdFacture)
            End Get
        End Property

        Public ReadOnly Property Tiers As Tiers
            Get
                Return BaseDonnees.Courant.TrouverTiers(NumeroTiers)
            End Get
        End Property

        Public ReadOnly Property TypeCotisation As TypeCotisation
            Get
                Return BaseDonnees.Courant.TypesCotisation.FirstOrDefault(Function(type) type.Code = CodeTypeCotisation)
            End Get
        End Property

        ''' <summary>La part des mouvements notifiés sur papier, de 0 à 1.</summary>
        Public ReadOnly Property TauxMouvementPapier As Decimal
            Get
                ' Taux divides by paper plus electronic movements. With no movements at all, the
                ' rate is 0 rather than a division error.
                Return Taux(NombreMouvementPapier)
            End Get
        End Property

        ''' <summary>La part des mouvements notifiés par voie électronique, de 0 à 1.</summary>
        Public ReadOnly Property TauxMouvementElectronique As Decimal
            Get
                Return Taux(NombreMouvementElectronique)
            End Get
        End Property

        Public ReadOnly Property LibelleTauxMouvementPapier As String
            Get
                ' P0 rounds to a whole percentage in the current culture; under the fr-FR culture
                ' that Main sets, 1 paper movement out of 3 shows as 33 %.
                Return TauxMouvementPapier.ToString("P0", Globalization.CultureInfo.CurrentCulture)
            End Get
        End Property

        Public ReadOnly Property LibelleTauxMouvementElectronique As String
            Get
                Return TauxMouvementElectronique.ToString("P0", Globalization.CultureInfo.CurrentCulture)
            End Get
        End Property

        Public ReadOnly Property CotisationTransfertAtm As Cotisation
            Get
                ' The HasValue test inside the predicate makes a missing id return Nothing.
                ' Otherwise the result is the first cotisation whose id matches.
                Return BaseDonnees.Courant.Cotisations.FirstOrDefault(Function(cotis) IdCotisationTransfertAtm.HasValue AndAlso cotis.IdCotisation = IdCotisationTransfertAtm.Value)
            End Get
        End Property

        Public ReadOnly Property HasCvoRetiree As Boolean
            Get
                ' True only when the referenced cotisation exists in the database, not merely when
                ' IdCotisationTransfertAtm has a value.
                Return CotisationTransfertAtm IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property CvoTotal As MontantCvo
            Get
                ' Builds a new MontantCvo on each read, so changing the returned object does not
                ' alter LignesCvo.
                Return Montant.Somme(Of MontantCvo)(LignesCvo)
            End Get
        End Property

        Public ReadOnly Property TotalOvinsReproducteurs As Integer
            Get
                Return OvinsLaitReproducteurs + OvinsViandeReproducteurs
            End Get
        End Property

        Public ReadOnly Property UbeOvinsReproducteurs As Decimal
            Get
                ' Example: 40 dairy plus 60 meat ewes gives 100 × 0.15 = 15 UBE. With 200 fattened
                ' lambs at 0.05 (10 UBE), UbeTotalOvins is 25.
                Return TotalOvinsReproducteurs * CoefficientUbeReproducteurOC
            End Get
        End Property

        Public ReadOnly Property UbeOvinsEngraissement As Decimal
            Get
                Return OvinsEngraissesAnneePassee * CoefficientUbeEngraissementOC
            End Get
        End Property

        Public ReadOnly Property UbeTotalOvins As Decimal
            Get
                Return UbeOvinsReproducteurs + UbeOvinsEngraissement
            End Get
        End Property

        Public ReadOnly Property TotalCaprinsReproducteurs As Integer
            Get
                Return CaprinsLaitReproducteurs + CaprinsViandeReproducteurs
            End Get
        End Property

        Public ReadOnly Property UbeCaprinsReproducteurs As Decimal
            Get
                ' Goats use the same two coefficients as sheep, so equal head counts give equal
                ' UBE.
                Return TotalCaprinsReproducteurs * CoefficientUbeReproducteurOC
            End Get
        End Property

        Public ReadOnly Property UbeCaprinsEngraissement As Decimal
            Get
                Return CaprinsEngraissesAnneePassee * CoefficientUbeEngraissementOC
            End Get
        End Property

        Public ReadOnly Property UbeTotalCaprins As Decimal
            Get
                Return UbeCaprinsReproducteurs + UbeCaprinsEngraissement
            End Get
        End Property

#End Region

#Region " Méthodes "

        ''' <summary>
        ''' Le délai de paiement, en jours, laissé par le rappel de rang <paramref name="rang"/> :
        ''' 15 jours pour le premier rappel, 8 pour les suivants.
        ''' </summary>
        Public Shared Function DonneDelaiPaiementRappel(rang As Byte) As Integer
            ' Rang is a Byte, so it cannot be negative. Ranks 0 and 1 both give 15 days; rank 2
            ' and above give 8, so rang 3 gives 8.
            Return If(rang <= 1, 15, 8)
        End Function

        Private Function Taux(nombre As Integer) As Decimal
            ' Both rates share this total, so together they add up to 1 whenever there is at least
            ' one movement.
            Dim totalMouvements As Integer = NombreMouvementPapier + NombreMouvementElectronique
            ' Converting to Decimal first keeps the division in Decimal: 3 paper movements out of
            ' 4 gives 0.75. A zero total returns 0 instead of dividing by zero.
            Return If(totalMouvements = 0, 0D, CDec(nombre) / totalMouvements)
        End Function

        Public Overrides Function ToString() As String
            ' BaseDocumentInterop.Imprimer puts this text into the output file name, e.g. "modele
            ' - Cotisation 42.txt".
            Return $"Cotisation {IdCotisation}"
        End Function

#End Region

    End Class

    ''' <summary>Un type de cotisation et son taux minimal de notifications électroniques, en %.</summary>
    Public Class TypeCotisation
        Public Property Code As String
        ''' <summary>
        ''' Expressed in percent, whereas TauxMouvementElectronique is a 0 to 1 fraction, so 80 here
        ''' corresponds to 0.8 there.
        ''' </summary>
        Public Property TauxMinRemiseNotifElectronique As Decimal
    End Class

    ''' <summary>L'adhésion d'un tiers au prélèvement automatique, pour un organisme et un détenteur.</summary>
    Public Class AdhesionPrelAuto
        Public Property NumeroTiers As NumeroTiers
        Public Property CodeOrganisme As String
        Public Property NumeroDetenteur As String
        ''' <summary>
        ''' AdhesionPrelAutoCollection.Load does not filter on this flag, so inactive adhesions are
        ''' returned too.
        ''' </summary>
        Public Property EstActif As Boolean
    End Class

    ''' <summary>
    ''' Les adhésions au prélèvement automatique d'un tiers.
    ''' </summary>
    Public NotInheritable Class AdhesionPrelAutoCollection : Inherits List(Of AdhesionPrelAuto)

        ''' <summary>
        ''' Throws ArgumentNullException for a null tiers. Returns a new collection on each call,
        ''' empty when the tiers has no adhesion.
        ''' </summary>
        Public Shared Function Load(tiers As Tiers) As AdhesionPrelAutoCollection
            ArgumentNullException.ThrowIfNull(tiers)
            Dim cols As New AdhesionPrelAutoCollection()
            ' Matching relies on NumeroTiers.Equals and keeps adhesions for every organisme and
            ' detenteur of the tiers.
            cols.AddRange(BaseDonnees.Courant.AdhesionsPrelAuto.Where(Function(adhesion) adhesion.NumeroTiers.Equals(tiers.NumeroTiers)))
            Return cols
        End Function

    End Class

End Namespace
