Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.Publipostages

    ''' <summary>
    ''' Base des publipostages d'élevage : une création imprimée est inscrite dans l'historique
    ''' du cheptel.
    ''' </summary>
    Public MustInherit Class ElevageBaseMonoGroupPublipostage(Of T)
        Inherits BaseMonoGroupPublipostage(Of T)

        Protected Sub New(groupe As BaseGroupeDocuments(Of T))
            MyBase.New(groupe)
        End Sub

        ''' <summary>Inscrit l'édition du modèle, pour l'année du groupe, dans l'historique du cheptel.</summary>
        Protected Overrides Sub EnregistrerSuivi(entity As T)
            EditHistoElevage.Enregistrer(DirectCast(CObj(entity), Cheptel), Groupe.CodeModele, Groupe.Annee, Date.Now)
        End Sub

    End Class

    ''' <summary>
    ''' Un publipostage d'élevage dont les éléments se cherchent en masse.
    ''' </summary>
    Public Interface IEditionMasseElevage
        Sub RechercheEditMasse(maxRecords As Integer, dept As Departement, estAdherantHcp As Boolean, estAdherantCpl As Boolean, estAdherantCpv As Boolean, estAdherantCplv As Boolean)
    End Interface

End Namespace
