Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.GroupeDocuments

    ''' <summary>
    ''' Base des groupes de documents imprimés pour un cheptel ; le suivi est celui que le
    ''' publipostage demande.
    ''' </summary>
    Public MustInherit Class GrpBaseCheptel
        Inherits BaseGroupeDocuments(Of Cheptel)

        Protected Sub New(annee As Annee, comportementSuivi As SuiviBehaviour)
            MyBase.New(annee, comportementSuivi)
        End Sub

    End Class

    ''' <summary>
    ''' Base des groupes de documents imprimés pour un bilan de boucles électroniques : ces
    ''' statistiques ne sont pas suivies dans l'historique.
    ''' </summary>
    Public MustInherit Class GrpBaseBilanBoucBovinElec
        Inherits BaseGroupeDocuments(Of Objets.Statistiques.BilanBoucBovinElec)

        Protected Sub New(annee As Annee)
            MyBase.New(annee, SuiviBehaviour.Aucun)
        End Sub

    End Class

End Namespace
