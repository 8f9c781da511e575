Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Core.Donnees

Namespace Elevage.Objets.Arsoe

    ''' <summary>Un envoi d'une édition d'élevage.</summary>
    Public Class EditHistoSuiviElevage
        Implements IEditHistoSuivi

        Public Property DateHeureEdition As Date Implements IEditHistoSuivi.DateHeureEdition
        Public Property Rang As Byte Implements IEditHistoSuivi.Rang
    End Class

    ''' <summary>
    ''' Une édition de l'historique d'un cheptel, pour un modèle et une année.
    ''' </summary>
    Public Class EditHistoElevage
        Implements IEditHisto

#Region " Propriétés "

        Public Property NumeroCheptel As String
        Public Property CodeModele As Integer
        Public Property Annee As Annee
        Public Property Suivis As New List(Of EditHistoSuiviElevage)

        ''' <summary>L'envoi le plus récent.</summary>
        Public ReadOnly Property DernierSuivi As IEditHistoSuivi Implements IEditHisto.DernierSuivi
            Get
                Return Suivis.OrderBy(Function(suivi) suivi.DateHeureEdition).LastOrDefault()
            End Get
        End Property

        Public ReadOnly Property LinkedCheptel As Cheptel
            Get
                Return BaseDonnees.Courant.Cheptels.FirstOrDefault(Function(cheptel) cheptel.NumeroTiers.NumeroDetenteur = NumeroCheptel)
            End Get
        End Property

#End Region

        ''' <summary>Inscrit l'édition du modèle dans l'historique du cheptel et réécrit les données.</summary>
        Public Shared Function Enregistrer(cheptel As Cheptel, codeModele As Integer, annee As Annee, dateEdition As Date) As EditHistoElevage
            ArgumentNullException.ThrowIfNull(cheptel)
            Dim edit As New EditHistoElevage With {.NumeroCheptel = cheptel.NumeroTiers.NumeroDetenteur, .CodeModele = codeModele, .Annee = annee}
            edit.Suivis.Add(New EditHistoSuiviElevage With {.DateHeureEdition = dateEdition})
            BaseDonnees.Courant.EditionsElevage.Add(edit)
            BaseDonnees.Courant.Enregistrer()
            Return edit
        End Function

    End Class

    ''' <summary>
    ''' L'historique des éditions d'un cheptel.
    ''' </summary>
    Public NotInheritable Class EditHistoElevageCollection : Inherits List(Of EditHistoElevage)

        ''' <summary>Les éditions du cheptel, ou Nothing s'il n'en a aucune.</summary>
        Public Shared Function Load(cheptel As Cheptel) As EditHistoElevageCollection
            ArgumentNullException.ThrowIfNull(cheptel)
            Dim cols As New EditHistoElevageCollection()
            cols.AddRange(BaseDonnees.Courant.EditionsElevage.Where(Function(edit) edit.NumeroCheptel = cheptel.NumeroTiers.NumeroDetenteur))
            Return If(cols.Count = 0, Nothing, cols)
        End Function

    End Class

End Namespace
