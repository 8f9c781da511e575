Imports GallaTor.Objets.References
Imports Lordaren.Core.Donnees
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Tests.Essai

''' <summary>
''' La liste des taureaux à analyser en ADN, celle des boucles électroniques et le catalogue.
''' </summary>
Public Class ElevageTests

    ''' <summary>
    ''' Read once when the class loads, so every herd, edition and expected date in these tests is
    ''' built from the same day.
    ''' </summary>
    Private Shared ReadOnly Aujourdhui As Date = Date.Today
    ''' <summary>
    ''' Formatted in invariant culture so it matches the end of the catalogue's year range, which
    ''' runs from 2016 to the current year.
    ''' </summary>
    Private Shared ReadOnly AnneeCourante As String = Aujourdhui.Year.ToString(Globalization.CultureInfo.InvariantCulture)

    ''' <summary>
    ''' The name is "NOM" followed by the number, which is why the ADN test expects "FR01 -
    ''' NOMFR01"; extra pairs such as DateSortie come through paires.
    ''' </summary>
    Private Shared Function Bovin(numero As String, sexe As String, naissance As Date, ParamArray paires As Object()) As Dictionary(Of String, Object)
        Return Avec(O("NumeroNational", numero, "Nom", "NOM" & numero, "Sexe", sexe, "DateNaissance", naissance), paires)
    End Function

    ''' <summary>
    ''' One send of model 50201 with rang 0, the first send, dated dateEdition and filed under that
    ''' date's year.
    ''' </summary>
    Private Shared Function Edition(numero As String, dateEdition As Date) As Dictionary(Of String, Object)
        Return O("NumeroCheptel", numero, "CodeModele", 50201, "Annee", An(dateEdition.Year), "Suivis", {O("DateHeureEdition", dateEdition, "Rang", 0)})
    End Function

    ''' <summary>
    ''' 35000001 est valide, avec des taureaux de tous âges ; 35000002 a été édité il y a deux mois.
    ''' </summary>
    Private Shared Function Donnees(ParamArray autres As Dictionary(Of String, Object)()) As Essai
        ' In 35000001 only FR01 meets the ADN rule: FR02 is one month short of 24, FR03 is female,
        ' FR04 left yesterday and FR05 arrives tomorrow. Its loops bracket 2020: B2019 is ordered
        ' the day before and B2021 the day after, so only B2020A (N10) and B2020B (R2) fall
        ' inside.
        Dim cheptels As New List(Of Dictionary(Of String, Object)) From {
            UnCheptel("35000001", "Bovins", {
                Bovin("FR01", "M", Aujourdhui.AddMonths(-24)),
                Bovin("FR02", "M", Aujourdhui.AddMonths(-23)),
                Bovin("FR03", "F", Aujourdhui.AddMonths(-60)),
                Bovin("FR04", "M", Aujourdhui.AddMonths(-60), "DateSortie", Aujourdhui.AddDays(-1)),
                Bovin("FR05", "M", Aujourdhui.AddMonths(-60), "DateEntree", Aujourdhui.AddDays(1))},
                "BouclesElectroniques", {
                O("NumeroBoucle", "B2019", "TypeBoucle", "N10", "DateCommande", New Date(2019, 12, 31)),
                O("NumeroBoucle", "B2020A", "TypeBoucle", "N10", "DateCommande", New Date(2020, 1, 1)),
                O("NumeroBoucle", "B2020B", "TypeBoucle", "R2", "DateCommande", New Date(2020, 6, 15)),
                O("NumeroBoucle", "B2021", "TypeBoucle", "R2", "DateCommande", New Date(2021, 1, 1))}),
            UnCheptel("35000002")}
        cheptels.AddRange(autres)
        ' The only stored edition is 35000002's, two months old, which is inside the six-month
        ' window that makes the program ask before printing.
        Return New Essai(O("Cheptels", cheptels, "EditionsElevage", {Edition("35000002", Aujourdhui.AddMonths(-2))}))
    End Function

    ''' <summary>
    ''' Single throws unless exactly one herd carries the number; the tests expect Nothing when the
    ''' herd has no edition.
    ''' </summary>
    Private Shared Function Historique(numero As String) As EditHistoElevageCollection
        Return EditHistoElevageCollection.Load(BaseDonnees.Courant.Cheptels.Single(Function(c) c.NumeroTiers.NumeroDetenteur = numero))
    End Function

#Region " Les trois jobs "

    <Fact>
    Public Sub Catalogue_offre_la_liste_des_taureaux_et_cache_celle_des_boucles()
        ' An empty answer is queued, so any question asked would read Non.
        Dim sortie As String = Donnees().LancerEnRepondant("", "editions").Console

        Assert.Contains($"50201 | C.P.B - Liste des taureaux � analyser en ADN | CAIAE | ListeDocuments | 2016 à {AnneeCourante} | réédition : non", sortie)
        ' 50901, the model code of the other edition in the mass-search test, must not appear
        ' anywhere in the catalogue.
        Assert.DoesNotContain("50901", sortie)
    End Sub

    <Fact>
    Public Sub TaureauxAdn_imprime_les_males_presents_de_24_mois_et_inscrit_l_edition()
        Dim texte As String = Essai.Texte(Donnees().Lancer("taureaux-adn", "2020", "35000001"))

        ' The herd number is printed in groups, 35 000 001, while the data and arguments use
        ' 35000001.
        Assert.Contains("Cheptel : 35 000 001", texte)
        Assert.Contains("NomEleveur : GAEC 35000001", texte)
        Assert.Contains("Adresse : 1 rue du Cheptel", texte)
        Assert.Contains("Annee : 2020", texte)
        Assert.Contains("Taureau1 : FR01 - NOMFR01", texte)
        ' No Taureau2 shows that the four other animals of 35000001 were left out.
        Assert.DoesNotContain("Taureau2", texte)
        ' A creation with follow-up leaves exactly one history entry, for model 50201, dated
        ' today.
        Dim edit As EditHistoElevage = Assert.Single(Historique("35000001"))
        Assert.Equal(50201, edit.CodeModele)
        Assert.Equal(Aujourdhui, edit.DernierSuivi.DateHeureEdition.Date)
    End Sub

    <Fact>
    Public Sub Boucles_liste_les_boucles_commandees_dans_l_annee()
        Dim texte As String = Essai.Texte(Donnees().Lancer("boucles", "2020", "35000001"))

        Assert.Contains("DateDebut : 01/01/2020", texte)
        Assert.Contains("DateFin : 31/12/2020", texte)
        ' Each type counts once, because the other N10 and R2 loops were ordered outside 2020.
        Assert.Contains("NombreTotalN10 : 1", texte)
        Assert.Contains("NombreTotalR2 : 1", texte)
        Assert.Contains("Boucle1 : B2020A - N10 - 01/01/2020", texte)
        Assert.Contains("Boucle2 : B2020B - R2 - 15/06/2020", texte)
        ' B2019 and B2021, one day either side of the year, must not appear as a third loop.
        Assert.DoesNotContain("Boucle3", texte)
    End Sub

#End Region

#Region " Règles "

    <Theory>
    <InlineData("Productions", "O")>
    <InlineData("AdresseSite", "20")>
    <InlineData("InfoCheptel", "")>
    Public Sub Un_cheptel_sans_l_une_des_trois_conditions_est_ecarte_sans_message(propriete As String, valeur As String)
        ' Each case breaks one condition on an otherwise default herd; the InfoCheptel case,
        ' reached through Case Else, removes filiation membership.
        Dim cheptel As Dictionary(Of String, Object) = Essai.UnCheptel("35000009")
        Select Case propriete
            Case "Productions" : cheptel(propriete) = {O("Code", valeur, "DateDebut", New Date(2000, 1, 1))}
            Case "AdresseSite" : cheptel(propriete) = O("TypeExploitationBdni", valeur)
            Case Else : cheptel(propriete) = O("EstAdherantFiliation", False)
        End Select

        ' "o" is queued so that any question would be answered yes; an empty console then proves
        ' the herd was dropped without asking.
        Dim lancement = Donnees(cheptel).LancerEnRepondant("o", "taureaux-adn", "2020", "35000009")

        Assert.Empty(lancement.Resultats)
        Assert.Equal("", lancement.Console)
    End Sub

    <Theory>
    <InlineData("n", 0)>
    <InlineData("o", 1)>
    Public Sub Une_edition_de_moins_de_six_mois_fait_poser_la_question(reponse As String, imprimes As Integer)
        ' 35000002's edition is two months old: "n" cancels the printing and "o" gives one result.
        Dim lancement = Donnees().LancerEnRepondant(reponse, "taureaux-adn", "2020", "35000002")

        Assert.Contains("il y a moins de 6 mois", lancement.Console)
        ' The message ends with the last edition's date in the current culture's short format and
        ' a full stop.
        Assert.Contains($" : {Aujourdhui.AddMonths(-2).ToShortDateString()}.", lancement.Console)
        Assert.Equal(imprimes, lancement.Resultats.Count)
    End Sub

    <Fact>
    Public Sub Sauf_retire_un_cheptel_ajoute()
        ' --sauf on the herd just added removes it, leaving no result.
        Assert.Empty(Donnees().Lancer("taureaux-adn", "2020", "35000001", "--sauf", "35000001"))
    End Sub

    <Fact>
    Public Sub La_recherche_en_masse_filtre_departement_adhesion_et_editions_depuis_la_date_limite()
        Dim bovins As Object = {Bovin("FR09", "F", Aujourdhui.AddYears(-3))}
        ' Each herd differs by one trait: 35000004 has CPL and filiation, 35000010 CPL alone,
        ' 22000005 another department, 35000007 no bovins.
        Dim essai As Essai = Donnees(UnCheptel("35000003", "InfoCheptel", O("EstAdherantHcp", True), "Bovins", bovins),
                                     UnCheptel("35000004", "InfoCheptel", O("EstAdherantCpl", True, "EstAdherantFiliation", True), "Bovins", bovins),
                                     UnCheptel("35000010", "InfoCheptel", O("EstAdherantCpl", True), "Bovins", bovins),
                                     UnCheptel("22000005", "InfoCheptel", O("EstAdherantHcp", True), "Bovins", bovins),
                                     UnCheptel("35000006", "InfoCheptel", O("EstAdherantHcp", True), "Bovins", bovins),
                                     UnCheptel("35000007", "InfoCheptel", O("EstAdherantHcp", True)),
                                     UnCheptel("35000008", "InfoCheptel", O("EstAdherantHcp", True), "Bovins", bovins))
        ' 35000008 was edited five months ago, after the six-month limit, so it is dropped;
        ' 35000006, at seven months, is kept.
        BaseDonnees.Courant.EditionsElevage.Add(New EditHistoElevage With {.NumeroCheptel = "35000008", .CodeModele = 50201,
            .Suivis = New List(Of EditHistoSuiviElevage) From {New EditHistoSuiviElevage With {.DateHeureEdition = Aujourdhui.AddMonths(-5)}}})
        BaseDonnees.Courant.EditionsElevage.Add(New EditHistoElevage With {.NumeroCheptel = "35000006", .CodeModele = 50201,
            .Suivis = New List(Of EditHistoSuiviElevage) From {New EditHistoSuiviElevage With {.DateHeureEdition = Aujourdhui.AddMonths(-7)}}})
        ' This edition is of model 50901, not 50201, so it does not exclude 35000003.
        BaseDonnees.Courant.EditionsElevage.Add(New EditHistoElevage With {.NumeroCheptel = "35000003", .CodeModele = 50901,
            .Suivis = New List(Of EditHistoSuiviElevage) From {New EditHistoSuiviElevage With {.DateHeureEdition = Aujourdhui}}})

        Dim trouves As CheptelCollection = CheptelCollection.LoadForEcbListeTaureauxSaillie(10, 50201, Aujourdhui.AddMonths(-6), New Departement("35"),
                                                                                           False, False, True, False, True, Nothing, Nothing, Nothing, 1, 9999, Nothing)
        Assert.Equal({"35000003", "35000006"}, trouves.Select(Function(c) c.NumeroTiers.NumeroDetenteur))
        ' The same query with 1 as first argument returns a single herd, where 10 gave two.
        Assert.Single(CheptelCollection.LoadForEcbListeTaureauxSaillie(1, 50201, Aujourdhui.AddMonths(-6), New Departement("35"),
                                                                      False, False, True, False, True, Nothing, Nothing, Nothing, 1, 9999, Nothing))

        ' The --cpl search keeps only 35000004; 35000010, a CPL member without filiation, is left
        ' out as in the filiation case of the rule test.
        Dim lancement = essai.LancerEnRepondant("", "taureaux-adn", "2020", "--masse", "35", "--cpl")
        Assert.Contains("[Loupe] Recherche des cheptels restant", lancement.Console)
        Assert.Equal({"35 000 004"}, lancement.Resultats.Select(Function(r) r.Element.ToString()))
    End Sub

    <Fact>
    Public Sub Sans_suivi_n_inscrit_rien()
        Dim essai As Essai = Donnees()
        Assert.Single(essai.Lancer("taureaux-adn", "2020", "35000001", "--sans-suivi"))
        Assert.Null(Historique("35000001"))
    End Sub

    <Fact>
    Public Sub La_reimpression_reprend_la_date_de_l_historique_ou_est_refusee()
        Dim essai As Essai = Donnees()

        ' The reprint takes DtEdition from 35000002's last send, two months ago, not from today.
        Dim texte As String = Essai.Texte(essai.Lancer("taureaux-adn", "2020", "--historique", "35000002"))
        Assert.Contains($"DtEdition : {Aujourdhui.AddMonths(-2).ToShortDateString()}", texte)
        ' 35000001 has no history, so reprinting it must fail with ArgumentException.
        Assert.Null(Historique("35000001"))
        Assert.Throws(Of ArgumentException)(Function() essai.Lancer("taureaux-adn", "2020", "--historique", "35000001"))
        ' The loops edition refuses any reprint, even for a herd that has history.
        Assert.Throws(Of NotSupportedException)(Function() essai.Lancer("boucles", "2020", "--historique", "35000002"))
    End Sub

#End Region

End Class
