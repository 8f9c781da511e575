Imports GallaTor.Objets.References

Namespace Elevage.Objets.Arsoe

    ''' <summary>Une édition faite pour le cheptel, comme un livre des bovins.</summary>
    Public Class EditionArsoe
        ''' <summary>« LivreBovin » pour un livre des bovins.</summary>
        Public Property TypeEdition As String
        Public Property Annee As Annee
        Public Property AvecRecapFiscal As Boolean
        Public Property DateEdition As Date
        Public Property NombrePages As Integer
    End Class

    ''' <summary>
    ''' Les éditions faites pour un cheptel.
    ''' </summary>
    Public NotInheritable Class EditionsArsoe : Inherits List(Of EditionArsoe)

        Public Const TypeLivreBovin As String = "LivreBovin"

        ''' <summary>
        ''' La dernière édition du livre des bovins de l'année, avec son récapitulatif fiscal si
        ''' <paramref name="avecRecapFiscal"/>, ou Nothing.
        ''' </summary>
        Public Function GetLastEditionLivreBovin(annee As Annee, avecRecapFiscal As Boolean) As EditionArsoe
            ArgumentNullException.ThrowIfNull(annee)
            Return Me.Where(Function(edition) edition.TypeEdition = TypeLivreBovin AndAlso CInt(edition.Annee) = CInt(annee) AndAlso
                                (edition.AvecRecapFiscal OrElse Not avecRecapFiscal)).
                      OrderBy(Function(edition) edition.DateEdition).LastOrDefault()
        End Function

    End Class

    ''' <summary>Un abonnement aux notifications électroniques, du premier au dernier jour.</summary>
    Public Class AboNotifElec
        Public Property CodeService As String
        Public Property DateDebut As DateOnly
        Public Property DateFin As DateOnly?
    End Class

    ''' <summary>
    ''' Les abonnements aux notifications électroniques d'un cheptel.
    ''' </summary>
    Public NotInheritable Class AboNotifElecCollection : Inherits List(Of AboNotifElec)

        Public Const ServiceEstElevageBovinPackEssentiel As String = "ESTELEVAGE_BOVIN_ESSENTIEL"

        Public ReadOnly Property EstAbonneEstElevageBovinPackEssentiel As Boolean
            Get
                Return Me.Any(Function(abo) abo.CodeService = ServiceEstElevageBovinPackEssentiel)
            End Get
        End Property

        ''' <summary>Les abonnements du cheptel en cours le <paramref name="jour"/>.</summary>
        Public Shared Function LoadActif(cheptel As Cheptel, jour As DateOnly) As AboNotifElecCollection
            ArgumentNullException.ThrowIfNull(cheptel)
            Dim abonnes As New AboNotifElecCollection()
            abonnes.AddRange(cheptel.AbonnementsNotifElec.Where(Function(abo) abo.DateDebut <= jour AndAlso (abo.DateFin Is Nothing OrElse abo.DateFin >= jour)))
            Return abonnes
        End Function

    End Class

End Namespace
