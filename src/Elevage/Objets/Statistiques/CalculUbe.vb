Imports GallaTor.Objets.References
Imports Lordaren.Core.Donnees
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Objets.Statistiques

    ''' <summary>
    ''' Le calcul des UBE d'un cheptel pour une année, depuis ses journées de présence.
    ''' </summary>
    Public Class CalculUbe

        ''' <summary>UBE d'une vache présente toute l'année.</summary>
        Public Const CoefficientUbeVache As Decimal = 1D
        ''' <summary>UBE d'une génisse ou d'un mâle présent toute l'année.</summary>
        Public Const CoefficientUbeAutreBovin As Decimal = 0.6D

#Region " Propriétés "

        Public Property NumeroCheptel As String
        Public Property Annee As Annee
        Public Property NombreJoursVache As Integer
        Public Property NombreJoursGenisse As Integer
        Public Property NombreJoursMale As Integer

        Public ReadOnly Property UbeVache As Decimal
            Get
                Return NombreJoursVache * CoefficientUbeVache / Annee.NombreJours
            End Get
        End Property

        Public ReadOnly Property UbeAutresBovins As Decimal
            Get
                Return (NombreJoursGenisse + NombreJoursMale) * CoefficientUbeAutreBovin / Annee.NombreJours
            End Get
        End Property

#End Region

        ''' <summary>Le calcul du cheptel pour l'année, ou Nothing.</summary>
        Public Shared Function Load(identifiant As IdentifiantCheptel, annee As Annee) As CalculUbe
            ArgumentNullException.ThrowIfNull(identifiant)
            ArgumentNullException.ThrowIfNull(annee)
            Return BaseDonnees.Courant.CalculsUbe.FirstOrDefault(Function(calcul) calcul.NumeroCheptel = identifiant.NumeroTiers.NumeroDetenteur AndAlso CInt(calcul.Annee) = CInt(annee))
        End Function

    End Class

End Namespace
