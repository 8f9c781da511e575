Imports GallaTor.Objets.References
Imports Lordaren.Core.Donnees
Imports Lordaren.Core.Entities
Imports Lordaren.Facturation.Editions

Namespace Facturation.Objets

    ''' <summary>
    ''' Une facture : ses lignes, ses totaux, son règlement et ses éditions.
    ''' </summary>
    Public Class Facture

#Region " Propriétés "

        ''' <summary>
        ''' Cotisation.IdFacture points here, and Program.TrouverFacture matches the
        ''' invariant-culture text of this id against the argument.
        ''' </summary>
        Public Property IdFacture As Integer
        Public Property Annee As Annee
        ''' <summary>
        ''' Printed on six digits in LibelleNumeroOrdreComplet.
        ''' </summary>
        Public Property NumeroOrdre As Integer
        Public Property NumeroTiers As NumeroTiers
        Public Property DateCreation As Date
        Public Property DateLimitePaiement As Date
        ''' <summary>« F » : à régler par le tiers ; « P » : prélevée.</summary>
        Public Property TypeFacture As String
        Public Property LibelleTypePrestation As String
        ''' <summary>
        ''' When this is empty, Commande is Nothing and HasCommande is False.
        ''' </summary>
        Public Property IdCommande As Integer?
        Public Property IdComplementCotisation As Integer?
        Public Property DemandeFacturation As DemandeFacturation
        ''' <summary>
        ''' Starts empty, so RecalculTotaux on a new invoice gives zero totals.
        ''' </summary>
        Public Property Lignes As New List(Of Montant)
        ''' <summary>
        ''' May stay Nothing; RecalculTotaux then deducts zero HT and zero TVA.
        ''' </summary>
        Public Property Remise As Montant
        ''' <summary>
        ''' Total and Net are created up front because RecalculTotaux writes into their fields
        ''' instead of replacing them.
        ''' </summary>
        Public Property Total As New Montant
        Public Property Net As New Montant
        ''' <summary>
        ''' RestePayer subtracts this from Net.Ttc.
        ''' </summary>
        Public Property MontantRegle As Decimal
        Public Property EditionAppelCotisation As EditHistoFact
        Public Property EditionLettreAnomalie As EditHistoFact

        Public ReadOnly Property Tiers As Tiers
            Get
                Return BaseDonnees.Courant.TrouverTiers(NumeroTiers)
            End Get
        End Property

        Public ReadOnly Property Commande As Commande
            Get
                ' The HasValue test inside the predicate makes a missing IdCommande return Nothing
                ' without matching any command.
                Return BaseDonnees.Courant.Commandes.FirstOrDefault(Function(cmd) IdCommande.HasValue AndAlso cmd.IdCommande = IdCommande.Value)
            End Get
        End Property

        Public ReadOnly Property HasCommande As Boolean
            Get
                Return Commande IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property ComplementCotisation As Cotisation
            Get
                Return BaseDonnees.Courant.Cotisations.FirstOrDefault(Function(cotis) IdComplementCotisation.HasValue AndAlso cotis.IdCotisation = IdComplementCotisation.Value)
            End Get
        End Property

        Public ReadOnly Property HasComplementCotisation As Boolean
            Get
                Return ComplementCotisation IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property EstFacture As Boolean
            Get
                ' The comparison is exact, so any other value, Nothing included, makes both
                ' EstFacture and EstPrelevement False.
                Return TypeFacture = "F"
            End Get
        End Property

        Public ReadOnly Property EstPrelevement As Boolean
            Get
                Return TypeFacture = "P"
            End Get
        End Property

        ''' <summary>L'année et le numéro d'ordre, par exemple « 2020-000123 ».</summary>
        Public ReadOnly Property LibelleNumeroOrdreComplet As String
            Get
                ' The 000000 format pads to six digits, so 123 becomes 000123. A longer number
                ' keeps all of its digits.
                Return $"{Annee.Notation4Chiffres}-{NumeroOrdre:000000}"
            End Get
        End Property

        Public ReadOnly Property RestePayer As Decimal
            Get
                ' Reflects Net only as last set by RecalculTotaux. Net 100 HT + 20 TVA with 50
                ' paid leaves 70; overpayment gives a negative value.
                Return Net.Ttc - MontantRegle
            End Get
        End Property

#End Region

#Region " Méthodes "

        ''' <summary>
        ''' Recalcule le total depuis les lignes, puis le net, remise déduite, dans les montants déjà
        ''' portés par la facture : qui les a lus avant l'appel voit les nouveaux.
        ''' </summary>
        Public Sub RecalculTotaux()
            ' Montant.Somme returns a new object. Its fields are copied into the existing Total so
            ' that references taken before the call see the new values.
            Dim somme As Montant = Montant.Somme(Of Montant)(Lignes)
            Total.Ht = somme.Ht
            Total.Tva = somme.Tva
            ' Example: lines of 100/20 and 50/10 give a Total of 150/30. A remise of 15/3 then
            ' gives a Net of 135/27, i.e. 162 TTC.
            Net.Ht = Total.Ht - If(Remise?.Ht, 0D)
            Net.Tva = Total.Tva - If(Remise?.Tva, 0D)
        End Sub

        Public Overrides Function ToString() As String
            ' Also used in Program.SuiviDeRang's error message and in output file names.
            Return LibelleNumeroOrdreComplet
        End Function

#End Region

    End Class

    ''' <summary>Une commande, facturée par une facture.</summary>
    Public Class Commande

        Public Property IdCommande As Integer
        Public Property Annee As Annee
        Public Property NumeroCommande As Integer

        ''' <summary>L'année et le numéro de commande, par exemple « 2020-00042 ».</summary>
        Public ReadOnly Property LibelleNumeroCommandeComplet As String
            Get
                ' The 00000 format pads to five digits, so 42 becomes 00042.
                Return $"{Annee.Notation4Chiffres}-{NumeroCommande:00000}"
            End Get
        End Property

    End Class

    ''' <summary>La demande de facturation d'un prélèvement.</summary>
    Public Class DemandeFacturation
        Public Property DateReglement As Date
    End Class

End Namespace
