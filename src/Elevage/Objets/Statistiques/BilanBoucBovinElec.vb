Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Objets.Statistiques

    ''' <summary>
    ''' Le bilan des boucles électroniques bovines qu'un cheptel a commandées dans une période.
    ''' </summary>
    Public NotInheritable Class BilanBoucBovinElec

        ''' <summary>
        ''' Only the cheptel is kept, so each total is recounted from its current boucles every time
        ''' it is read.
        ''' </summary>
        Private ReadOnly _Cheptel As Cheptel

        Private Sub New(cheptel As Cheptel, periode As Periode)
            _Cheptel = cheptel
            ' The period is stored as its two dates; NombreBoucles rebuilds a Periode from them.
            DateDebutPeriode = periode.DateDebut
            DateFinPeriode = periode.DateFin
        End Sub

#Region " Propriétés "

        Public ReadOnly Property DateDebutPeriode As Date
        Public ReadOnly Property DateFinPeriode As Date

        Public ReadOnly Property NumeroCheptel As String
            Get
                Return _Cheptel.NumeroTiers.NumeroDetenteur
            End Get
        End Property

        Public ReadOnly Property NombreTotalN10 As Integer
            Get
                Return NombreBoucles("N10")
            End Get
        End Property

        Public ReadOnly Property NombreTotalR2 As Integer
            Get
                Return NombreBoucles("R2")
            End Get
        End Property

#End Region

#Region " Méthodes "

        ''' <summary>Le bilan du cheptel pour la période.</summary>
        Public Shared Function Load(cheptel As Cheptel, periode As Periode) As BilanBoucBovinElec
            ArgumentNullException.ThrowIfNull(cheptel)
            ArgumentNullException.ThrowIfNull(periode)
            Return New BilanBoucBovinElec(cheptel, periode)
        End Function

        Private Function NombreBoucles(typeBoucle As String) As Integer
            ' Counts the boucles whose type equals the given text exactly, among those that
            ' GetBouclesCommandees keeps for the period. Example: N10, N10, R2 and one other type
            ' in the period give 2 for N10 and 1 for R2; the fourth boucle counts in neither
            ' total.
            Return _Cheptel.GetBouclesCommandees(New Periode(DateDebutPeriode, DateFinPeriode)).Where(Function(boucle) boucle.TypeBoucle = typeBoucle).Count()
        End Function

        Public Overrides Function ToString() As String
            Return _Cheptel.FormattedNumeroTiers
        End Function

#End Region

    End Class

End Namespace
