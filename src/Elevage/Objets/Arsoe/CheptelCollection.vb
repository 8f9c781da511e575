Imports GallaTor.Objets.References
Imports Lordaren.Core.Donnees

Namespace Elevage.Objets.Arsoe

    ''' <summary>
    ''' Une liste de cheptels choisis dans les données.
    ''' </summary>
    Public NotInheritable Class CheptelCollection : Inherits List(Of Cheptel)

        ''' <summary>
        ''' Les cheptels du département à qui la liste des taureaux à analyser peut être envoyée,
        ''' au plus <paramref name="maxRecords"/> : adhérents de l'un des services demandés (tous
        ''' si aucun ne l'est), sans édition du modèle après <paramref name="dateDerniereEdition"/>,
        ''' avec une production bovine en cours si demandé, et de <paramref name="effectifMin"/> à
        ''' <paramref name="effectifMax"/> bovins présents le <paramref name="dateEffectif"/>
        ''' (aujourd'hui si Nothing). Les filtres à Nothing ne s'appliquent pas.
        ''' </summary>
        Public Shared Function LoadForEcbListeTaureauxSaillie(maxRecords As Integer, codeModele As Integer, dateDerniereEdition As Date, dept As Departement,
                                                              estAdherantCpl As Boolean, estAdherantCpv As Boolean, estAdherantHcp As Boolean, estAdherantCplv As Boolean,
                                                              avecProductionBovine As Boolean, estAdherantFiliation As Boolean?, typeExploitationBdni As String,
                                                              codePostalCommune As String, effectifMin As Integer, effectifMax As Integer, dateEffectif As Date?) As CheptelCollection
            ArgumentNullException.ThrowIfNull(dept)
            Dim jour As Date = If(dateEffectif, Date.Today)
            Dim adhesionDemandee As Boolean = estAdherantCpl Or estAdherantCpv Or estAdherantHcp Or estAdherantCplv
            Dim dejaEdites As New HashSet(Of String)(BaseDonnees.Courant.EditionsElevage.
                Where(Function(edit) edit.CodeModele = codeModele AndAlso edit.DernierSuivi IsNot Nothing AndAlso edit.DernierSuivi.DateHeureEdition > dateDerniereEdition).
                Select(Function(edit) edit.NumeroCheptel))

            Dim cols As New CheptelCollection()
            cols.AddRange(BaseDonnees.Courant.Cheptels.Where(
                Function(cheptel)
                    Dim info As InfoCheptel = cheptel.InfoCheptel
                    Dim effectif As Integer = cheptel.Bovins.Where(Function(bovin) bovin.EstPresent(jour)).Count()
                    Return cheptel.NumeroTiers.NumeroDetenteur.StartsWith(dept.Code, StringComparison.Ordinal) AndAlso
                           Not dejaEdites.Contains(cheptel.NumeroTiers.NumeroDetenteur) AndAlso
                           (Not adhesionDemandee OrElse (estAdherantCpl And info.EstAdherantCpl) OrElse (estAdherantCpv And info.EstAdherantCpv) OrElse
                                                        (estAdherantHcp And info.EstAdherantHcp) OrElse (estAdherantCplv And info.EstAdherantCplv)) AndAlso
                           (Not avecProductionBovine OrElse cheptel.GetProductionActive("B") IsNot Nothing) AndAlso
                           (estAdherantFiliation Is Nothing OrElse info.EstAdherantFiliation = estAdherantFiliation.Value) AndAlso
                           (typeExploitationBdni Is Nothing OrElse cheptel.AdresseSite.TypeExploitationBdni = typeExploitationBdni) AndAlso
                           (codePostalCommune Is Nothing OrElse (cheptel.CodePostalCommune IsNot Nothing AndAlso cheptel.CodePostalCommune.StartsWith(codePostalCommune, StringComparison.Ordinal))) AndAlso
                           effectif >= effectifMin AndAlso effectif <= effectifMax
                End Function).Take(maxRecords))
            Return cols
        End Function

    End Class

End Namespace
