Imports Lordaren.Core.Donnees
Imports Lordaren.Facturation.Objets
Imports Lordaren.Tests.Essai

''' <summary>
''' Les huit documents de facturation, imprimés par la commande document.
''' </summary>
Public Class FacturationTests

    ''' <summary>
    ''' Read once, when the class is first used. Documents dated at run time are checked against
    ''' dates built from this value, so the command's own date must fall on the same day.
    ''' </summary>
    Private Shared ReadOnly Aujourdhui As Date = Date.Today

    ''' <summary>
    ''' An amount as a JSON object with "Ht" and "Tva" keys. Invoice lines, totals, net amounts,
    ''' discounts and CVO lines all use this shape.
    ''' </summary>
    Private Shared Function M(ht As Decimal, tva As Decimal) As Dictionary(Of String, Object)
        Return O("Ht", ht, "Tva", tva)
    End Function

    ''' <summary>
    ''' An invoice with these defaults: year 2020, order number equal to the id, the holder's
    ''' cheptel as third party, created 10/02/2020, payment due 30/04/2016, type "F", and one line
    ''' of 100 HT plus 20 VAT. Any pairs given override or add keys through Avec.
    ''' </summary>
    Private Shared Function Facture(id As Integer, tiers As String, ParamArray paires As Object()) As Dictionary(Of String, Object)
        Return Avec(O("IdFacture", id, "Annee", An(2020), "NumeroOrdre", id, "NumeroTiers", Numero("Cheptel", tiers),
                      "DateCreation", New Date(2020, 2, 10), "DateLimitePaiement", New Date(2016, 4, 30), "TypeFacture", "F",
                      "LibelleTypePrestation", "Prestation", "Lignes", {M(100, 20)}, "Total", M(100, 20), "Net", M(100, 20)), paires)
    End Function

    ''' <summary>
    ''' A contribution linked to invoice facture, with these defaults: holder 35000001, organisation
    ''' CAIAE, type BOV, year and campaign 2016, invoice type "F". Pairs given override them, for
    ''' example the type OC for the ovine ones.
    ''' </summary>
    Private Shared Function Cotisation(id As Integer, facture As Integer, ParamArray paires As Object()) As Dictionary(Of String, Object)
        Return Avec(O("IdCotisation", id, "IdFacture", facture, "NumeroTiers", Numero("Cheptel", "35000001"), "CodeOrganisme", "CAIAE",
                      "CodeTypeCotisation", "BOV", "Annee", An(2016), "Campagne", An(2016), "TypeFacture", "F"), paires)
    End Function

    ''' <summary>
    ''' 35000001 a une adresse de courrier, un livre des bovins 2015 et un abonnement ; 35000002
    ''' n'a rien de cela. La facture 5 porte la cotisation bovine 20 et l'ovine 30, avec un appel
    ''' (01/03/2016) et un rappel (15/05/2016).
    ''' </summary>
    Private Shared Function Donnees() As Essai
        ' The edition history shared by invoice 5: rank 0 on 01/03/2016 and rank 1 on 15/05/2016.
        ' Reminders are placed after the highest rank, and consultation or reprint picks one rank
        ' from it.
        Dim appel As Object = O("Suivis", {O("DateHeureEdition", New Date(2016, 3, 1), "Rang", 0), O("DateHeureEdition", New Date(2016, 5, 15), "Rang", 1)})
        ' Each call builds a new Essai, and that Essai writes and reloads the data into
        ' BaseDonnees.Courant. A test that changes the loaded objects must keep the returned Essai
        ' and run its commands on it, without calling Donnees() again.
        Return New Essai(O(
            "Cheptels", {
                UnCheptel("35000001", "AdresseCourrier", O("Destinataire1", "COURRIER 1", "AdresseVoie", "3 rue du Courrier", "CodePostalCommune", "35160 MONTFORT"),
                          "InfoCheptel", O("DateAnniversaireLivreBovins", New Date(2000, 12, 31)),
                          "EditionsArsoe", {O("TypeEdition", "LivreBovin", "Annee", An(2015), "AvecRecapFiscal", True, "DateEdition", New Date(2016, 1, 15), "NombrePages", 12)},
                          "AbonnementsNotifElec", {O("CodeService", "ESTELEVAGE_BOVIN_ESSENTIEL", "DateDebut", New DateOnly(2010, 1, 1))}),
                UnCheptel("35000002")},
            "Tiers", {O("NumeroTiers", Numero("Eleveur", "3500000009"), "CodeOctagri", "OCT-9", "Destinataire1", "Mme LEROY", "Destinataire2", "Exploitante",
                        "AdresseVoie", "5 rue de la Mairie", "DistributionSpeciale", "CS 10001", "CodePostalCommune", "35000 RENNES", "Pays", "FRANCE")},
            "TypesCotisation", {O("Code", "BOV", "TauxMinRemiseNotifElectronique", 50)},
            "Commandes", {O("IdCommande", 1, "Annee", An(2020), "NumeroCommande", 42)},
            "Factures", {
                Facture(1, "35000001", "IdCommande", 1, "Lignes", {M(80, 16), M(20, 4)}, "Remise", M(10, 2), "Total", M(0, 0), "Net", M(0, 0),
                        "EditionLettreAnomalie", O("Suivis", {O("DateHeureEdition", New Date(2020, 3, 2), "Rang", 0)})),
                Facture(2, "35000002"),
                Facture(3, "35000002", "IdComplementCotisation", 10, "Total", M(0, 0), "Net", M(0, 0)),
                Facture(4, "35000001", "IdComplementCotisation", 11),
                Facture(5, "35000001", "Annee", An(2016), "Lignes", {M(300, 60)}, "Total", M(300, 60), "Net", M(300, 60), "MontantRegle", 60, "EditionAppelCotisation", appel),
                Facture(6, "35000001", "TypeFacture", "P", "DemandeFacturation", O("DateReglement", New Date(2016, 5, 10)))},
            "Cotisations", {
                Cotisation(10, 3, "LignesCvo", {M(15, 5)}),
                Cotisation(11, 4, "LignesCvo", {M(8, 2)}, "IdCotisationTransfertAtm", 12),
                Cotisation(12, 4, "LignesCvo", {M(12.5D, 2.5D)}),
                Cotisation(20, 5, "NombreMouvementPapier", 40, "NombreMouvementElectronique", 60, "NombreMouvementIgnore", 2, "NombreBovins", 85, "AvecFactBouclesN10", True),
                Cotisation(21, 6),
                Cotisation(30, 5, "CodeTypeCotisation", "OC", "NombreDocumentCirculationOC", 3, "AnneeRecensementOC", An(2018), "OvinsLaitReproducteurs", 120,
                           "OvinsViandeReproducteurs", 30, "OvinsEngraissesAnneePassee", 80, "CaprinsLaitReproducteurs", 10, "CaprinsEngraissesAnneePassee", 5),
                Cotisation(31, 6, "CodeTypeCotisation", "OC", "TypeFacture", "P")},
            "CalculsUbe", {O("NumeroCheptel", "35000001", "Annee", An(2015), "NombreJoursVache", 18250, "NombreJoursGenisse", 7300, "NombreJoursMale", 1825)}))
    End Function

    ''' <summary>
    ''' Looks up a contribution among the loaded data by id. Single throws if the id is absent or
    ''' repeated. Tests use it to change a contribution before running a command.
    ''' </summary>
    Private Shared Function Cotis(id As Integer) As Cotisation
        Return BaseDonnees.Courant.Cotisations.Single(Function(c) c.IdCotisation = id)
    End Function

#Region " Un test par document "

    <Fact>
    Public Sub AdhesionPrelevement_remplit_le_formulaire_depuis_l_adresse_de_facturation()
        ' The name and address come from the billing address, not from the cheptel's own. The
        ' cheptel number is printed in groups of three digits.
        Dim texte As String = Essai.Texte(Donnees().Lancer("document", "adhesion-prelevement", "35000001"))

        Assert.Contains("Cheptel : 35 000 001", texte)
        Assert.Contains("NomEleveur : FACTURATION 35000001", texte)
        Assert.Contains("Adresse : 2 rue de la Facture", texte)
        Assert.Contains("CPVille : 35700 RENNES", texte)
        Assert.Contains("Cheptel2 : 35 000 001", texte)
    End Sub

    <Fact>
    Public Sub MandatSepa_remplit_le_mandat_d_un_eleveur()
        ' This document takes a 10-digit breeder number from the Tiers list, shown with an FR
        ' prefix, and not a cheptel number.
        Dim texte As String = Essai.Texte(Donnees().Lancer("document", "mandat-sepa", "3500000009"))

        Assert.Contains("NumDetenteur : FR 3500000009", texte)
        Assert.Contains("NumOctave : OCT-9", texte)
        Assert.Contains("Destinataire2 : Exploitante", texte)
        Assert.Contains("DistributionSpeciale : CS 10001", texte)
    End Sub

    <Fact>
    Public Sub RenvoiChequeCommande_donne_le_net_recalcule_et_la_date_de_la_lettre_d_anomalie()
        Dim texte As String = Essai.Texte(Donnees().Lancer("document", "renvoi-cheque-commande", "1"))

        Assert.Contains("NumPiece : 2020-000001", texte)
        Assert.Contains("NumCommande : 2020-00042", texte)
        Assert.Contains("DtEdition : 02/03/2020", texte)
        Assert.Contains("NomEleveur : COURRIER 1", texte)
        Assert.Contains("Montant : 108,00 €", texte)
        Assert.Contains("Montant2 : 108,00 €", texte)
    End Sub

    <Fact>
    Public Sub RenvoiChequeCotisation_deduit_la_cvo_et_prend_l_adresse_du_tiers_a_defaut()
        ' Holder 35000002 has no courier address, so the name falls back to the cheptel's
        ' Destinataire1. There is no anomaly letter, so the date is today. Contribution 10 carries
        ' CVO 15+5, which gives MontantCIE 20, and 120 less 20 gives Montant3 100.
        Dim texte As String = Essai.Texte(Donnees().Lancer("document", "renvoi-cheque-cotisation", "3"))

        Assert.Contains($"DtEdition : {Aujourdhui.ToShortDateString()}", texte)
        Assert.Contains("NomEleveur : GAEC 35000002", texte)
        Assert.Contains("Montant : 120,00 €", texte)
        Assert.Contains("Montant3 : 100,00 €", texte)
        Assert.Contains("MontantCIE : 20,00 €", texte)
        Assert.Contains("Exercice1 : 2020", texte)
    End Sub

    <Fact>
    Public Sub CotisationBovine_2016_remplit_l_enveloppe_la_remise_la_cvo_et_les_complements()
        ' Invoice 5 comes through contribution 20. The electronic rate is 60 out of 40+60
        ' movements, so 60 %. The 2 ignored movements appear as purchases. MoyVache is 18250 cow
        ' days over 365, which gives 50. The 2015 livestock book with its 12 pages, and the
        ' ESTELEVAGE subscription, fill the enveloping line. Complements are numbered from 2.
        Dim texte As String = Essai.Texte(Donnees().Lancer("document", "cotisation-bovine", "20", "--mode", "Apercu"))

        Assert.Contains("InfoMiseSousPli : Env.Ret. - LB 2015 (pg: 12) - EstElev.", texte)
        Assert.Contains("TxElec : 60 %", texte)
        Assert.Contains("InfoNbIgnore : + 2 achats", texte)
        Assert.Contains("MoyVache : 50,00", texte)
        Assert.Contains("UbeTotal : 65,00", texte)
        Assert.Contains("Complement1Titre : 2.\tVotre tableau de bord I.P.G", texte)
        Assert.Contains("Complement2Titre : 3.\tVotre livre des bovins", texte)
        Assert.Contains("Complement3Titre : 4.\tPayer cette cotisation par prélèvement automatique, c'est possible !", texte)
        Assert.Contains("Complement3B : Si vous êtes intéressé, vous pouvez nous contacter au 01.23.45.67.89 avant le 23/04/2016.", texte)
        Assert.Contains("Complement4Titre : 5.\tLa liste des boucles", texte)
        Assert.Contains("Salutations : Dans l’attente", texte)
    End Sub

    <Fact>
    Public Sub RappelCotisationBovine_prend_le_rang_suivant_et_liste_les_envois()
        ' The highest rank in the history is 1, so the reminder takes rank 2 with the suffix
        ' "ème". It lists both earlier sends. In the default mode both deadlines are today plus 8
        ' days, and the amount due is the invoice net, 300,00 €.
        Dim texte As String = Essai.Texte(Donnees().Lancer("document", "rappel-cotisation-bovine", "20"))

        Assert.Contains("Rang : 2", texte)
        Assert.Contains("Indice : ème", texte)
        Assert.Contains("ListeEnvois : 01/03/2016 suivi d'un rappel le 15/05/2016", texte)
        Assert.Contains($"DtLimite1 : {Aujourdhui.AddDays(8).ToShortDateString()}", texte)
        Assert.Contains($"DtLimite2 : {Aujourdhui.AddDays(8).ToShortDateString()}", texte)
        Assert.Contains("SommeAPayer : 300,00 €", texte)
    End Sub

    <Fact>
    Public Sub CotisationOvineCaprine_dit_le_recensement_et_les_effectifs()
        ' The deadline 30/04/2016 is the invoice's DateLimitePaiement. The census year 2018 leads
        ' to the sentence about the 2019 census. REOV 150 is 120 dairy plus 30 meat breeding
        ' sheep.
        Dim texte As String = Essai.Texte(Donnees().Lancer("document", "cotisation-ovine-caprine", "30"))

        Assert.Contains("LibelleAppelCotis : l’appel de cotisation ovine/caprine pour l’année 2016 à régler avant le 30/04/2016", texte)
        Assert.Contains("celui de 2019 (Adultes présents au 01/01/2019 + animaux engraissés en 2018)", texte)
        Assert.Contains("REOV : 150", texte)
        Assert.Contains("UbeOvi : 26,50", texte)
        Assert.Contains("UbeCap : 1,75", texte)
    End Sub

    <Fact>
    Public Sub RappelCotisationOvineCaprine_en_consultation_reprend_l_envoi_et_son_rang()
        ' Consultation at rank 1 reprints the 15/05/2016 send with the suffix "er". Only the
        ' earlier send is listed, and the line ends right after it. The deadline 30/05/2016 is 15
        ' days after that send.
        Dim texte As String = Essai.Texte(Donnees().Lancer("document", "rappel-cotisation-ovine-caprine", "30", "--mode", "Consultation", "--rang", "1"))

        Assert.Contains("Rang : 1", texte)
        Assert.Contains("Indice : er", texte)
        Assert.Contains("DtEdition : 15/05/2016", texte)
        Assert.Contains("ListeEnvois : 01/03/2016" & Environment.NewLine, texte)
        Assert.Contains("DtLimite1 : 30/05/2016", texte)
    End Sub

#End Region

#Region " Règles "

    ''' <summary>
    ''' Each row runs a document outside its case: a wrong mode, or an id of the wrong kind.
    ''' Examples are a breeder for the cheptel form, a cheptel for the SEPA mandate, and invoice 2,
    ''' which has neither an order nor a complement. The single result must read "annulé".
    ''' </summary>
    <Theory>
    <InlineData("adhesion-prelevement", "3500000009", "Creation")>
    <InlineData("mandat-sepa", "35000001", "Creation")>
    <InlineData("renvoi-cheque-commande", "2", "Creation")>
    <InlineData("renvoi-cheque-cotisation", "2", "Creation")>
    <InlineData("cotisation-bovine", "20", "Creation")>
    <InlineData("rappel-cotisation-bovine", "20", "Apercu")>
    <InlineData("cotisation-ovine-caprine", "30", "ResultatSimulation")>
    <InlineData("rappel-cotisation-ovine-caprine", "30", "Apercu")>
    Public Sub Chaque_document_annule_hors_de_son_cas(document As String, id As String, mode As String)
        Assert.Equal("annulé", Assert.Single(Donnees().Lancer("document", document, id, "--mode", mode)).ToString())
    End Sub

    <Theory>
    <InlineData("rappel-cotisation-bovine")>
    <InlineData("rappel-cotisation-ovine-caprine")>
    Public Sub Un_rappel_sans_historique_d_appel_est_refuse(document As String)
        ' Contribution 21 sits on invoice 6, which has no call history, so both reminders throw.
        ' The message names the invoice id, 6, and not the contribution id.
        Dim erreur As InvalidOperationException = Assert.Throws(Of InvalidOperationException)(Function() Donnees().Lancer("document", document, "21"))
        Assert.Equal("Aucun historique d'édition n'a été trouvé pour la facture ID=6.", erreur.Message)
    End Sub

    <Fact>
    Public Sub Le_rappel_reimprime_reprend_sa_date_et_son_rang()
        ' A reprint at rank 1 gives the same date, suffix, list and deadline as a consultation at
        ' that rank.
        Dim texte As String = Essai.Texte(Donnees().Lancer("document", "rappel-cotisation-bovine", "20", "--mode", "Reimpression", "--rang", "1"))

        Assert.Contains("DtEdition : 15/05/2016", texte)
        Assert.Contains("Indice : er", texte)
        Assert.Contains("ListeEnvois : 01/03/2016" & Environment.NewLine, texte)
        Assert.Contains("DtLimite1 : 30/05/2016", texte)
    End Sub

    <Fact>
    Public Sub La_cvo_retiree_vient_de_la_cotisation_de_transfert()
        ' Contribution 11 has CVO 8+2, but it points to transfer contribution 12. That one carries
        ' 12.5+2.5, and the deduction taken is 15,00 € from it.
        Dim texte As String = Essai.Texte(Donnees().Lancer("document", "renvoi-cheque-cotisation", "4"))

        Assert.Contains("Montant3 : 120,00 €", texte)
        Assert.Contains("MontantCIE : 15,00 €", texte)
    End Sub

    <Theory>
    <InlineData(100, 0, False, False, "N'étant pas inscrit à un service de déclaration par voie électronique en 2015, vous ne bénéficiez pas de la remise de 0,08 € HT par bovin.")>
    <InlineData(100, 0, True, False, "Avec 0 % de notifications saisies par internet en 2015, vous ne bénéficiez pas de la réduction de cotisation de 0,08 € HT par bovin.")>
    <InlineData(70, 30, False, True, "Malgré seulement 30 % de notifications saisies par internet en 2015, vous bénéficiez exceptionnellement de la réduction de cotisation qui représente 6,80 € HT cette année.")>
    <InlineData(70, 30, False, False, "Avec 30 % de notifications saisies par internet en 2015, vous ne bénéficiez pas de la réduction de cotisation de 0,08 € HT par bovin cette année.")>
    <InlineData(50, 50, False, False, "Avec 50 % de notifications saisies par internet en 2015, vous bénéficiez de la réduction de cotisation qui représente 6,80 € HT cette année.")>
    Public Sub La_phrase_de_remise_suit_le_seuil_de_notifications_electroniques(papier As Integer, electronique As Integer, adherant As Boolean, avecRemise As Boolean, phrase As String)
        ' Donnees() must not be called again after this line, since that would reload the data and
        ' drop these changes. The threshold that decides the sentence is the BOV type's
        ' TauxMinRemiseNotifElectronique of 50. The 6,80 € is 85 bovines times 0,08 €.
        Dim essai As Essai = Donnees()
        With Cotis(20)
            .NombreMouvementPapier = papier
            .NombreMouvementElectronique = electronique
            .AdherantNotificationElectronique = adherant
            .AvecRemiseNotifElectronique = avecRemise
        End With

        ' All three years run on the same loaded data, so each one sees the changed contribution.
        ' The sentence must be the same for 2016, 2017 and 2018.
        For Each annee As String In {"2016", "2017", "2018"}
            Assert.Contains("InfoRemise : " & phrase, Essai.Texte(essai.Lancer("document", "cotisation-bovine", "20", "--mode", "Apercu", "--annee", annee)))
        Next
    End Sub

    <Fact>
    Public Sub Les_complements_se_numerotent_dans_l_ordre_de_la_file()
        Dim essai As Essai = Donnees()
        ' Clearing the first cheptel's editions removes the livestock book from the enveloping
        ' line and from the complements. The active direct-debit membership then changes the
        ' wording to "encore possible".
        BaseDonnees.Courant.Cheptels(0).EditionsArsoe.Clear()
        BaseDonnees.Courant.AdhesionsPrelAuto.Add(New AdhesionPrelAuto With {.NumeroTiers = Cotis(20).NumeroTiers, .CodeOrganisme = "CAIAE", .NumeroDetenteur = "35000001", .EstActif = True})

        Dim texte As String = Essai.Texte(essai.Lancer("document", "cotisation-bovine", "20", "--mode", "Apercu"))
        Assert.Contains("InfoMiseSousPli : Env.Ret. - EstElev.", texte)
        Assert.Contains("Complement2Titre : 3.\tPayer cette cotisation par prélèvement automatique, c'est encore possible !", texte)
        Assert.Contains("Complement3Titre : 4.\tLa liste des boucles", texte)
        ' Complements left unused are still printed, with an empty title followed by a line break.
        Assert.Contains("Complement4Titre : " & Environment.NewLine, texte)

        ' The membership is removed and the net is changed before the 2020 run. In that year the
        ' only complement is the tag list, which names 2019.
        BaseDonnees.Courant.AdhesionsPrelAuto.Clear()
        Cotis(20).Facture.Net = New Montant With {.Ht = 40, .Tva = 9.99D}
        texte = Essai.Texte(essai.Lancer("document", "cotisation-bovine", "20", "--mode", "Apercu", "--annee", "2020"))
        Assert.Contains("Complement1Titre : 2.\tLa liste des boucles électroniques commandées en 2019.", texte)
        Assert.Contains("Complement2Titre : " & Environment.NewLine, texte)
    End Sub

    <Fact>
    Public Sub La_lettre_bovine_sans_cvo_ou_hors_des_annees_n_est_pas_ecrite()
        Dim essai As Essai = Donnees()
        ' 2021 lies outside the years the bovine letter handles. The result reads "non écrit", and
        ' its document reads "!! ERROR !!".
        Dim horsAnnees As Object = Assert.Single(essai.Lancer("document", "cotisation-bovine", "20", "--mode", "Apercu", "--annee", "2021"))
        Assert.Equal("!! ERROR !! : non écrit", $"{horsAnnees.Document} : {horsAnnees}")

        ' Without UBE calculations there is no detailed CVO data. The historical run is not
        ' written, and its message goes to the console text that LancerEnRepondant captures, with
        ' standard output and errors together.
        BaseDonnees.Courant.CalculsUbe.Clear()
        Dim lancement = essai.LancerEnRepondant("", "document", "cotisation-bovine", "20", "--mode", "Historique", "--rang", "0")
        Assert.Equal("non écrit", Assert.Single(lancement.Resultats).ToString())
        Assert.Contains("Aucune donnée C.V.O détaillée n'a pu être chargée pour le cheptel 35 000 001.", lancement.Console)
    End Sub

    <Theory>
    <InlineData("31", "2018", "Votre C.V.O Equarissage est par conséquent basée sur un forfait")>
    <InlineData("31", "2019", "Votre C.I.E Equarissage est par conséquent basée sur un forfait")>
    <InlineData("31", "2020", "l'avis de prélèvement de votre cotisation ovine/caprine 2020, dont la somme sera prélevée sur votre compte le 10/05/2016")>
    Public Sub La_lettre_ovine_suit_le_type_de_facture_le_recensement_et_l_annee(id As String, annee As String, phrase As String)
        ' Contribution 31 is type P on invoice 6, and it has no census year. The 2018 and 2019
        ' rows differ only in the CVO or CIE wording. The 2020 row uses the debit date 10/05/2016
        ' from the invoice's billing request.
        Assert.Contains(phrase, Essai.Texte(Donnees().Lancer("document", "cotisation-ovine-caprine", id, "--annee", annee)))
    End Sub

    <Fact>
    Public Sub La_lettre_ovine_en_historique_reprend_la_date_de_l_envoi()
        ' The historical run at rank 0 takes the date of the first send in the history,
        ' 01/03/2016.
        Assert.Contains("DtEdition : 01/03/2016", Essai.Texte(Donnees().Lancer("document", "cotisation-ovine-caprine", "30", "--mode", "Historique", "--rang", "0")))
    End Sub

#End Region

End Class
