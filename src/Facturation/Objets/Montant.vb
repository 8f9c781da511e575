Namespace Facturation.Objets

    ''' <summary>
    ''' Un montant hors taxe et sa TVA.
    ''' </summary>
    Public Class Montant

        Public Property Ht As Decimal
        Public Property Tva As Decimal

        Public ReadOnly Property Ttc As Decimal
            Get
                Return Ht + Tva
            End Get
        End Property

        ''' <summary>La somme des montants.</summary>
        Public Shared Function Somme(Of T As {Montant, New})(montants As IEnumerable(Of Montant)) As T
            ArgumentNullException.ThrowIfNull(montants)
            Return New T With {.Ht = montants.Sum(Function(montant) montant.Ht), .Tva = montants.Sum(Function(montant) montant.Tva)}
        End Function

    End Class

    ''' <summary>Un montant de C.V.O (équarrissage).</summary>
    Public Class MontantCvo : Inherits Montant
    End Class

End Namespace
