' Fills a bovine-contribution cover letter, a Word template made of named form fields, from one
' Cotisation for one of the years 2016 to 2020. The year given to the constructor drives the whole
' path. OnLoadingDocuments picks that year's template under the "Cotisation" model folder.
' OnDocumentBeginWriteData then hands the event to the matching WriteYYYY function, except in
' creation mode, where the write is cancelled. Each writer reads the invoice, the mailing address,
' the previous year's CVO day counts and the active notification subscriptions, then sets the
' fields by name. Optional information blocks are collected in a queue and poured into four fixed
' title/A/B slot groups, with titles numbered from 2.
Imports System.IO
Imports System.IO.Abstractions
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports GallaTor.UI.Core
Imports Lordaren.Core.Editions
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.Statistiques
Imports Lordaren.Facturation.Objets

Namespace Facturation.Editions.Documents.GaldeNia

    ''' <summary>
    ''' Sealed Word document bound to Cotisation entities. One instance serves exactly one
    ''' contribution year, which is fixed at construction and never changes afterwards.
    ''' </summary>
    Friend NotInheritable Class Doc_Lettre_Cotis_Bovine_GaldeNia
        Inherits LordarenWordDocument(Of Cotisation)

        ''' <summary>
        ''' Year chosen at construction. It selects the Description text, the template path and the
        ''' writer function, and it is read-only after the constructor.
        ''' </summary>
        Private ReadOnly _Annee As Annee

        Public Sub New(services As IServiceProvider, nombreExemplaires As Integer, annee As Annee)
            ' The base document receives the service provider and the copy count; this class keeps
            ' nothing else from them.
            MyBase.New(services, nombreExemplaires)

            ' The base constructor has already run when this check fires, so a null year throws
            ' ArgumentNullException only after base setup.
            ArgumentNullException.ThrowIfNull(annee, NameOf(annee))

            Me._Annee = annee
        End Sub

        ''' <summary>
        ''' Only the five years that have both a template and a writer get a real title. Any other
        ''' year returns the literal marker string instead of throwing, so an unsupported instance
        ''' can still be built and listed.
        ''' </summary>
        Public Overrides ReadOnly Property Description As String
            Get
                Select Case Me._Annee
                    Case 2016, 2017, 2018, 2019, 2020
                        ' Notation4Chiffres supplies the four-digit year inserted into the title;
                        ' formatting is culture-invariant.
                        Return "Lettre - Appel Cotisation Bovine - Année {0}".ToFormatInvariant(
                            Me._Annee.Notation4Chiffres)
                    Case Else
                        Return "!! ERROR !!"
                End Select
            End Get
        End Property

        Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
            ArgumentNullException.ThrowIfNull(e)

            ' The base handler runs first. For a supported year, the assignment below then
            ' replaces whatever ModeleFileName the base left.
            MyBase.OnLoadingDocuments(e)

            ' Templates sit in a "Cotisation" subfolder of the model directory, with one subfolder
            ' per year. The 2018 letter, for example, resolves to ModeleDirectory\Cotisation\2018\
            ' plus the year-stamped .doc name, and Path.Combine inserts the separators.
            Dim strModelDirectory = Path.Combine(Me.ModeleDirectory.FullName, "Cotisation")

            ' A year outside 2016–2020 matches no branch, so ModeleFileName keeps the value from
            ' the base call.
            If Me._Annee = 2016 Then
                e.ModeleFileName = Path.Combine(strModelDirectory, "2016", "COTIS_CAIAE_Courrier Bovins 2016.doc")
            ElseIf Me._Annee = 2017 Then
                e.ModeleFileName = Path.Combine(strModelDirectory, "2017", "COTIS_CAIAE_Courrier Bovins 2017.doc")
            ElseIf Me._Annee = 2018 Then
                e.ModeleFileName = Path.Combine(strModelDirectory, "2018", "COTIS_CAIAE_Courrier Bovins 2018.doc")
            ElseIf Me._Annee = 2019 Then
                e.ModeleFileName = Path.Combine(strModelDirectory, "2019", "COTIS_CAIAE_Courrier Bovins 2019.doc")
            ElseIf Me._Annee = 2020 Then
                e.ModeleFileName = Path.Combine(strModelDirectory, "2020", "COTIS_CAIAE_Courrier Bovins 2020.doc")
            End If
        End Sub

        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
            ArgumentNullException.ThrowIfNull(e)

            ' The base handler runs before the year decides which writer, if any, fills the
            ' document.
            MyBase.OnDocumentBeginWriteData(e)

            'Si on est en mode création on annule complètement l'opération
            If e.ModeEdition = ModeEditionDocument.Creation Then
                ' Cancel and Handled are set together, so no year writer is reached for a document
                ' being created.
                e.Cancel = True
                e.Handled = True
            ElseIf Me._Annee = 2016 Then
                ' The writer's Boolean becomes Handled. It is False only when the writer found no
                ' detailed CVO data. For an unsupported year no branch runs and Handled keeps the
                ' base value.
                e.Handled = Doc_Lettre_Cotis_Bovine_GaldeNia.Write2016(e)
            ElseIf Me._Annee = 2017 Then
                e.Handled = Doc_Lettre_Cotis_Bovine_GaldeNia.Write2017(e)
            ElseIf Me._Annee = 2018 Then
                e.Handled = Doc_Lettre_Cotis_Bovine_GaldeNia.Write2018(e)
            ElseIf Me._Annee = 2019 Then
                e.Handled = Doc_Lettre_Cotis_Bovine_GaldeNia.Write2019(e)
            ElseIf Me._Annee = 2020 Then
                e.Handled = Doc_Lettre_Cotis_Bovine_GaldeNia.Write2020(e)
            End If
        End Sub

        ''' <summary>
        ''' Builds every 2016 field in a fixed order: packing note, address block, payment heading,
        ''' movement counts, discount sentence, contact sentence, CVO figures, numbered information
        ''' blocks and closing phrase. The CVO check sits midway, so a False return leaves the
        ''' earlier fields already written. All lookups happen before the first field is set.
        ''' </summary>
        Private Shared Function Write2016(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument)) As Boolean
            ' The Cotisation being printed; its Facture supplies the holder, the due date, the
            ' direct-debit settlement date and the net amount used below.
            Dim cotisation = e.DataEntity
            Dim facture = cotisation.Facture
            ' The contribution type supplies the electronic-rate threshold used to choose the
            ' discount sentence.
            Dim totCot = cotisation.TypeCotisation
            ' Detailed CVO data is loaded for the year before the contribution year, keyed by the
            ' herd identifier. It may be Nothing, but that is tested only at the CVO fields, so
            ' fields before that point are written regardless.
            Dim cvoDetaillee = CalculUbe.Load(New IdentifiantCheptel(cotisation.NumeroTiers), cotisation.Annee - 1)
            Dim adresseDestinataire = cotisation.Tiers.AdresseCourrier
            Dim numeroTiers = facture.Tiers.FormattedNumeroTiers
            ' DirectCast requires the invoice holder to be a Cheptel. Any other Tiers type throws
            ' InvalidCastException here, before a single field is set.
            Dim cheptelTiers = DirectCast(facture.Tiers, Cheptel)
            ' Last livestock-book edition for the previous year. Nothing suppresses both the "LB"
            ' packing tag and the book information block further down.
            Dim editionLivreRecapFiscal = cheptelTiers.EditionsArsoe.GetLastEditionLivreBovin(cotisation.Annee - 1, True)
            Dim strInfoMiseSousPli As String
            Dim intNumPage As Integer
            Dim dtEdition As Date
            Dim hasNotifElec As Boolean
            Dim abonnesNotifElec As AboNotifElecCollection

            'On commence par générer la première partie du paragraphe
            strInfoMiseSousPli = String.Empty
            ' The packing note is a chain of tags joined by " - ", and each append checks for an
            ' empty string first so no separator leads. With an invoice, a 4-page book and no
            ' subscription, the note reads "Env.Ret. - LB <previous year> (pg: 4) - Info.
            ' Internet".
            If facture.EstFacture Then strInfoMiseSousPli = "Env.Ret."

            'S'il y a un livre des bovins édité, on l'ajoute à la fin
            If editionLivreRecapFiscal IsNot Nothing Then
                If Not String.IsNullOrEmpty(strInfoMiseSousPli) Then
                    strInfoMiseSousPli &= " - "
                End If
                ' The book tag carries the previous year and the book edition's page count; the
                ' invariant culture keeps the numbers unlocalised.
                strInfoMiseSousPli &= "LB {0} (pg: {1})".ToFormatInvariant(cotisation.Annee - 1, editionLivreRecapFiscal.NombrePages)
            End If

            ' In Historique mode the stored edition timestamp is reused. A reprint therefore shows
            ' the original date and checks the subscriptions that were active on that day, not
            ' today.
            If e.ModeEdition = ModeEditionDocument.Historique Then
                dtEdition = e.EditHistoView.DateHeureEdition
            Else
                dtEdition = Date.Now
            End If
            ' Subscriptions are loaded as of the edition day; DateOnly.FromDateTime drops the time
            ' part. An empty result makes hasNotifElec False, which adds the "Info. Internet" tag
            ' here and the contact sentence later.
            abonnesNotifElec = AboNotifElecCollection.LoadActif(cheptelTiers, DateOnly.FromDateTime(dtEdition))
            hasNotifElec = (abonnesNotifElec.Count > 0)
            If Not hasNotifElec Then
                If Not String.IsNullOrEmpty(strInfoMiseSousPli) Then
                    strInfoMiseSousPli &= " - "
                End If
                strInfoMiseSousPli &= "Info. Internet"
            End If

            ' The "EstElev." tag needs a livestock-book anniversary of 31 December and the pack
            ' flag on the loaded subscriptions. And evaluates both date tests, then AndAlso reads
            ' the pack flag only when both hold. An anniversary such as 30 June never adds the
            ' tag.
            Dim finAnneeLivreBovins = cheptelTiers.InfoCheptel.DateAnniversaireLivreBovins
            If finAnneeLivreBovins.Day = 31 And
               finAnneeLivreBovins.Month = 12 AndAlso
               abonnesNotifElec.EstAbonneEstElevageBovinPackEssentiel Then
                If Not String.IsNullOrEmpty(strInfoMiseSousPli) Then
                    strInfoMiseSousPli &= " - "
                End If
                strInfoMiseSousPli &= "EstElev."
            End If
            With e.Document
                .FormFieldSetValue("InfoMiseSousPli", strInfoMiseSousPli)

                ' ToShortDateString follows the current culture's short-date pattern, so the
                ' printed date depends on the machine's culture, unlike the invariant-formatted
                ' numbers.
                .FormFieldSetValue("DtEdition", dtEdition.ToShortDateString)
                .FormFieldSetValue("Cheptel", numeroTiers)
                .FormFieldSetValue("NomEleveur", adresseDestinataire.Destinataire1)
                .FormFieldSetValue("Adresse", adresseDestinataire.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", adresseDestinataire.CodePostalCommune)

                Dim strLibelleAppelCotis = String.Empty
                ' TypeFacture "F" gets a pay-by heading with the invoice due date. "P" gets a
                ' direct-debit notice with the billing request's settlement date. Any other code
                ' leaves the heading field empty.
                If cotisation.TypeFacture = "F" Then
                    strLibelleAppelCotis = "L’appel de cotisation bovine 2016, à régler avant le {0}, incluant :". _
                        ToFormatInvariant(facture.DateLimitePaiement.ToShortDateString())
                ElseIf cotisation.TypeFacture = "P" Then
                    strLibelleAppelCotis = _
                        "L'avis de prélèvement de votre cotisation bovine 2016, dont la somme sera prélevée sur votre compte le {0} et composé des éléments suivants :". _
                        ToFormatInvariant(facture.DemandeFacturation.DateReglement.ToShortDateString)
                End If
                .FormFieldSetValue("LibelleAppelCotis", strLibelleAppelCotis)

                ' The campaign minus one is the year whose notifications the discount sentences
                ' quote.
                Dim anneeCotis = cotisation.Campagne - 1

                Dim strInfoRemise = String.Empty

                ' Paper and electronic movement counts are printed as numbers; their rates follow
                ' as preformatted labels from the Cotisation.
                .FormFieldSetValue("NbPapier", cotisation.NombreMouvementPapier.ToNumberString())
                .FormFieldSetValue("NbElectronique", cotisation.NombreMouvementElectronique.ToNumberString())

                ' Ignored foreign purchases are mentioned only when at least one exists; otherwise
                ' the field is set to an empty string.
                If cotisation.NombreMouvementIgnore > 0 Then
                    .FormFieldSetValue("InfoNbIgnore", "+ {0} achats d’animaux étrangers ignorés dans le calcul du taux.". _
                                       ToFormatInvariant(cotisation.NombreMouvementIgnore))
                Else
                    .FormFieldSetValue("InfoNbIgnore", "")
                End If

                .FormFieldSetValue("TxPapier", cotisation.LibelleTauxMouvementPapier)
                .FormFieldSetValue("TxElec", cotisation.LibelleTauxMouvementElectronique)

                ' The discount sentence is chosen from the electronic rate, a fraction compared
                ' with TauxMinRemiseNotifElectronique divided by 100. With a threshold of 80, a
                ' rate of 0.5 falls in the middle band and 0.9 in the last. A zero rate splits on
                ' electronic-notification registration. A negative rate matches no branch and
                ' leaves InfoRemise empty.
                If cotisation.TauxMouvementElectronique = 0 Then
                    If cotisation.AdherantNotificationElectronique Then
                        ' The per-head amount 0.08 is printed with C2, the current culture's
                        ' currency format with two decimals.
                        strInfoRemise = "Avec {0} de notifications saisies par internet en {2}, vous ne bénéficiez pas de la réduction de cotisation de {1:C2} HT par bovin.". _
                                ToFormat(cotisation.LibelleTauxMouvementElectronique, 0.08D, anneeCotis.Notation4Chiffres)
                    Else
                        ' The unregistered variant takes the amount as {0} and the year as {1}, so
                        ' its argument order differs from the other sentences.
                        strInfoRemise = "N'étant pas inscrit à un service de déclaration par voie électronique en {1}, vous ne bénéficiez pas de la remise de {0:C2} HT par bovin.". _
                                ToFormat(0.08D, anneeCotis.Notation4Chiffres)
                    End If

                ElseIf cotisation.TauxMouvementElectronique > 0 And cotisation.TauxMouvementElectronique < (totCot.TauxMinRemiseNotifElectronique / 100) Then
                    ' Between zero and the threshold, AvecRemiseNotifElectronique decides whether
                    ' the discount is granted anyway. The condition above uses And, so both
                    ' comparisons are evaluated.
                    If cotisation.AvecRemiseNotifElectronique Then
                        ' The granted amount is the head count times 0.08: 120 bovines give 9.60,
                        ' printed as currency.
                        strInfoRemise = "Malgré seulement {0} de notifications saisies par internet en {2}, vous bénéficiez exceptionnellement de la réduction de cotisation qui représente {1:C2} HT cette année.". _
                                ToFormat(cotisation.LibelleTauxMouvementElectronique,
                                         cotisation.NombreBovins * 0.08D, anneeCotis.Notation4Chiffres)
                    Else
                        ' Refused in the middle band: the sentence quotes the per-head rate, not a
                        ' total.
                        strInfoRemise = "Avec {0} de notifications saisies par internet en {2}, vous ne bénéficiez pas de la réduction de cotisation de {1:C2} HT par bovin cette année.". _
                                ToFormat(cotisation.LibelleTauxMouvementElectronique, 0.08D, anneeCotis.Notation4Chiffres)
                    End If

                ElseIf cotisation.TauxMouvementElectronique >= (totCot.TauxMinRemiseNotifElectronique / 100) Then
                    ' At or above the threshold the discount always applies, with the same
                    ' head-count total as the exceptional case.
                    strInfoRemise = "Avec {0} de notifications saisies par internet en {2}, vous bénéficiez de la réduction de cotisation qui représente {1:C2} HT cette année.". _
                                    ToFormat(cotisation.LibelleTauxMouvementElectronique,
                                             cotisation.NombreBovins * 0.08D, anneeCotis.Notation4Chiffres)
                End If
                .FormFieldSetValue("InfoRemise", strInfoRemise)

                ' The contact sentence appears only when no subscription was active on the edition
                ' day; otherwise the field is blanked.
                If hasNotifElec Then
                    .FormFieldSetValue("InfoContactNotifElec", "")
                Else
                    .FormFieldSetValue("InfoContactNotifElec", "Si ce service vous intéresse, vous pouvez nous contacter au 01.23.45.67.89 pour plus de renseignements.")
                End If

                ' Missing CVO data raises a blocking message naming the herd number, and False
                ' makes the caller's Handled False. The fields set above remain in the document.
                If cvoDetaillee Is Nothing Then
                    UserMessage.MessageCritical("Erreur chargement C.V.O", "Aucune donnée C.V.O détaillée n'a pu être chargée pour le cheptel {0}.", numeroTiers)
                    Return False
                End If

                ' The day count of the CVO year is both the divisor for the averages and the value
                ' printed in CvoNbJours.
                Dim nbJoursAnnee = cvoDetaillee.Annee.NombreJours

                .FormFieldSetValue("NbJVache", cvoDetaillee.NombreJoursVache.ToNumberString)
                .FormFieldSetValue("NbJGenisse", cvoDetaillee.NombreJoursGenisse.ToNumberString)
                .FormFieldSetValue("NbJMale", cvoDetaillee.NombreJoursMale.ToNumberString)

                ' Each average divides animal-days by the year's days, then ToNumberString(2)
                ' formats it: 730 cow-days over 365 give 2, and 500 over 365 give about 1.37. VB's
                ' / operator yields a floating result even for whole numbers.
                .FormFieldSetValue("MoyVache", (cvoDetaillee.NombreJoursVache / nbJoursAnnee).ToNumberString(2))
                .FormFieldSetValue("MoyGenisse", (cvoDetaillee.NombreJoursGenisse / nbJoursAnnee).ToNumberString(2))
                .FormFieldSetValue("MoyMale", (cvoDetaillee.NombreJoursMale / nbJoursAnnee).ToNumberString(2))

                .FormFieldSetValue("UbeVache", cvoDetaillee.UbeVache.ToNumberString(2))
                .FormFieldSetValue("UbeAutre", cvoDetaillee.UbeAutresBovins.ToNumberString(2))
                ' The total adds the cow and other-bovine UBE values before formatting, so it is
                ' not a sum of two rounded strings.
                .FormFieldSetValue("UbeTotal", (cvoDetaillee.UbeVache + cvoDetaillee.UbeAutresBovins).ToNumberString(2))

                .FormFieldSetValue("CvoNbJours", nbJoursAnnee.ToNumberString)

                ' Block titles are numbered from 2, and intNumPage moves up after each block that
                ' is queued, so the numbers stay consecutive whichever blocks are skipped.
                intNumPage = 2
                ' Each block is exactly three queued strings (numbered title, then two
                ' paragraphs), and queue order is print order.
                Dim informations As New Queue(Of String)
                ' In 2016 the I.P.G dashboard block is always queued first, so its title is always
                ' number 2.
                informations.Enqueue("{0}.\tVotre tableau de bord I.P.G pour l’année 2015.".ToFormatInvariant(intNumPage))
                informations.Enqueue("Ce document reprend les principaux critères qualité I.P.G calculés pour votre cheptel.")
                informations.Enqueue("Nous vous rappelons qu’une identification déficiente peut avoir des conséquences financières importantes dans le cadre de la conditionnalité des aides PAC, en cas de contrôle.")
                intNumPage += 1

                ' The book block is added only when a previous-year book edition exists, and it
                ' takes the next number.
                If editionLivreRecapFiscal IsNot Nothing Then
                    informations.Enqueue("{0}.\tVotre livre des bovins et votre récapitulatif fiscal pour 2015.".ToFormatInvariant(intNumPage))
                    informations.Enqueue("Le livre des bovins et le récapitualitif fiscal vous sont envoyés par défaut pour l'année 2015 (01/01 au 31/12).")
                    informations.Enqueue("Depuis 2011, nous vous proposons de vous envoyer ces documents à un autre moment de l'année, en fonction de vos besoins, en particulier comptables. Si vous êtes intéressé, merci de nous contacter au 01.23.45.67.89.")
                    intNumPage += 1
                End If

                ' proposerPrelevement starts True. The check runs only when the invoice is not
                ' already a direct debit. The flag drops to False at the first active adhesion
                ' with the same organisation code and the same holder number, and Exit For stops
                ' the scan there.
                Dim proposerPrelevement As Boolean = True
                If Not facture.EstPrelevement Then
                    Dim adhesionsPrelAuto = AdhesionPrelAutoCollection.Load(cotisation.Tiers)
                    ' A Nothing or empty adhesion collection skips the loop and leaves the flag
                    ' True.
                    If adhesionsPrelAuto IsNot Nothing AndAlso
                       adhesionsPrelAuto.Count > 0 Then
                        For Each adhesion As AdhesionPrelAuto In adhesionsPrelAuto
                            ' And evaluates all three tests for every adhesion; all three must
                            ' hold to count as a match.
                            If adhesion.EstActif And
                               adhesion.CodeOrganisme = cotisation.CodeOrganisme And
                               adhesion.NumeroDetenteur = cotisation.NumeroTiers.NumeroDetenteur Then
                                proposerPrelevement = False
                                Exit For
                            End If
                        Next adhesion
                    End If

                    ' With no matching adhesion, the offer is shown only when the net amount
                    ' including tax is at least 50. At 49.99 no block is queued and no number is
                    ' used.
                    If proposerPrelevement Then
                        If facture.Net.Ttc >= 50D Then
                            informations.Enqueue("{0}.\tPayer cette cotisation par prélèvement automatique, c'est possible !". _
                                ToFormatInvariant(intNumPage))
                            informations.Enqueue("Pour payer cette cotisation, nous vous proposons depuis 2010 de souscrire au prélèvement automatique et de bénéficier d'une remise de 3 % sur cette somme.")
                            ' The reply deadline is the payment due date minus seven days: a due
                            ' date of 31 March gives 24 March.
                            informations.Enqueue("Si vous êtes intéressé, vous pouvez nous contacter au 01.23.45.67.89 avant le {0}. Vous recevrez ensuite les documents nécessaires à la mise en place de ce prélèvement automatique." _
                                                .ToFormatInvariant(facture.DateLimitePaiement.AddDays(-7).ToShortDateString()))
                            intNumPage += 1
                        End If
                    Else
                        ' A matching adhesion exists for other services, so this block suggests
                        ' adding the contribution to that authorisation, with the same seven-day
                        ' deadline.
                        informations.Enqueue("{0}.\tPayer cette cotisation par prélèvement automatique, c'est encore possible !". _
                            ToFormatInvariant(intNumPage))
                        informations.Enqueue("Vous avez souscrit au prélèvement automatique pour d'autres prestations de la Maison Rurale du Val Fleuri.")
                        informations.Enqueue("Si vous souhaitez inclure la cotisation I.P.G à votre autorisation de prélèvement et bénéficier de la remise de 3 %, vous pouvez nous contacter au 01.23.45.67.89 avant le {0}." _
                                             .ToFormatInvariant(facture.DateLimitePaiement.AddDays(-7).ToShortDateString()))
                        intNumPage += 1
                    End If
                End If

                ' The ear-tag block appears when either re-billing flag is set; Or evaluates both.
                ' It is always last, so the counter is not advanced. With a book and no debit
                ' block, the numbering is 2, 3, 4.
                If cotisation.AvecFactBouclesN10 Or cotisation.AvecFactBouclesR2Elec Then
                    informations.Enqueue("{0}.\tLa liste des boucles électroniques commandées en 2015.".ToFormatInvariant(intNumPage))
                    informations.Enqueue("Comme prévu, l'appel de cotisation 2016 comporte cette année la refacturation du surcoût des boucles éléctroniques que vous avez commandé en 2015.")
                    informations.Enqueue("Vous trouverez ci-joint une liste détaillant l'ensemble des boucles qui vous sont refacturées au titre de 2015.")
                End If

                ' Twelve fields form four groups of three. Each read takes the next queued string,
                ' or an empty one once the queue is exhausted, so unused groups are blanked. Three
                ' strings per block keep each block inside one group, and 2016 queues at most four
                ' blocks.
                Dim strInfoTmp As String
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement1Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement1A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement1B", strInfoTmp)

                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement2Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement2A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement2B", strInfoTmp)

                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement3Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement3A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement3B", strInfoTmp)

                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement4Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement4A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement4B", strInfoTmp)

                ' The closing phrase follows TypeFacture like the heading; any other code leaves
                ' Salutations unset.
                If cotisation.TypeFacture = "F" Then
                    .FormFieldSetValue("Salutations", "Dans l’attente de la réception de votre cotisation et restant")
                ElseIf cotisation.TypeFacture = "P" Then
                    .FormFieldSetValue("Salutations", "Restant")
                End If
            End With

            ' Reaching here means every field was set; the caller uses True as Handled.
            Return True
        End Function

        ''' <summary>
        ''' Fills the 2017 letter with the same steps and field names as 2016. Year texts move
        ''' forward by one, and discount sentences use ToFormat, as in 2016. It returns False only when
        ''' no detailed CVO data exists.
        ''' </summary>
        Private Shared Function Write2017(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument)) As Boolean
            ' Lookups and their order match Write2016; CVO data and the book edition again refer
            ' to the year before the contribution year.
            Dim cotisation = e.DataEntity
            Dim facture = cotisation.Facture
            Dim totCot = cotisation.TypeCotisation
            Dim cvoDetaillee = CalculUbe.Load(New IdentifiantCheptel(cotisation.NumeroTiers), cotisation.Annee - 1)
            Dim adresseDestinataire = cotisation.Tiers.AdresseCourrier
            Dim numeroTiers = facture.Tiers.FormattedNumeroTiers
            ' As in 2016, a holder that is not a Cheptel throws here before any field is written.
            Dim cheptelTiers = DirectCast(facture.Tiers, Cheptel)
            Dim editionLivreRecapFiscal = cheptelTiers.EditionsArsoe.GetLastEditionLivreBovin(cotisation.Annee - 1, True)
            Dim strInfoMiseSousPli As String
            Dim intNumPage As Integer
            Dim dtEdition As Date
            Dim hasNotifElec As Boolean
            Dim abonnesNotifElec As AboNotifElecCollection

            'On commence par générer la première partie du paragraphe
            strInfoMiseSousPli = String.Empty
            If facture.EstFacture Then strInfoMiseSousPli = "Env.Ret."

            'S'il y a un livre des bovins édité, on l'ajoute à la fin
            If editionLivreRecapFiscal IsNot Nothing Then
                If Not String.IsNullOrEmpty(strInfoMiseSousPli) Then
                    strInfoMiseSousPli &= " - "
                End If
                strInfoMiseSousPli &= "LB {0} (pg: {1})".ToFormatInvariant(cotisation.Annee - 1, editionLivreRecapFiscal.NombrePages)
            End If

            ' The historical timestamp is reused so that a reprint reproduces both the printed
            ' date and the subscription state of that day.
            If e.ModeEdition = ModeEditionDocument.Historique Then
                dtEdition = e.EditHistoView.DateHeureEdition
            Else
                dtEdition = Date.Now
            End If
            ' The subscription collection is kept in a variable because the "EstElev." test below
            ' also reads its pack flag.
            abonnesNotifElec = AboNotifElecCollection.LoadActif(cheptelTiers, DateOnly.FromDateTime(dtEdition))
            hasNotifElec = (abonnesNotifElec.Count > 0)
            If Not hasNotifElec Then
                If Not String.IsNullOrEmpty(strInfoMiseSousPli) Then
                    strInfoMiseSousPli &= " - "
                End If
                strInfoMiseSousPli &= "Info. Internet"
            End If

            Dim finAnneeLivreBovins = cheptelTiers.InfoCheptel.DateAnniversaireLivreBovins
            ' The same 31 December anniversary plus pack-flag rule adds "EstElev."; this is the
            ' last year whose writer applies it.
            If finAnneeLivreBovins.Day = 31 And
               finAnneeLivreBovins.Month = 12 AndAlso
               abonnesNotifElec.EstAbonneEstElevageBovinPackEssentiel Then
                If Not String.IsNullOrEmpty(strInfoMiseSousPli) Then
                    strInfoMiseSousPli &= " - "
                End If
                strInfoMiseSousPli &= "EstElev."
            End If

            With e.Document
                .FormFieldSetValue("InfoMiseSousPli", strInfoMiseSousPli)

                .FormFieldSetValue("DtEdition", dtEdition.ToShortDateString)
                .FormFieldSetValue("Cheptel", numeroTiers)
                .FormFieldSetValue("NomEleveur", adresseDestinataire.Destinataire1)
                .FormFieldSetValue("Adresse", adresseDestinataire.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", adresseDestinataire.CodePostalCommune)

                Dim strLibelleAppelCotis = String.Empty
                ' The "F"/"P" headings differ from 2016 only in the year printed; other codes
                ' again leave the field empty.
                If cotisation.TypeFacture = "F" Then
                    strLibelleAppelCotis = "L’appel de cotisation bovine 2017, à régler avant le {0}, incluant :". _
                        ToFormatInvariant(facture.DateLimitePaiement.ToShortDateString())
                ElseIf cotisation.TypeFacture = "P" Then
                    strLibelleAppelCotis = _
                        "L'avis de prélèvement de votre cotisation bovine 2017, dont la somme sera prélevée sur votre compte le {0} et composé des éléments suivants :". _
                        ToFormatInvariant(facture.DemandeFacturation.DateReglement.ToShortDateString)
                End If
                .FormFieldSetValue("LibelleAppelCotis", strLibelleAppelCotis)

                Dim anneeCotis = cotisation.Campagne - 1

                Dim strInfoRemise = String.Empty

                .FormFieldSetValue("NbPapier", cotisation.NombreMouvementPapier.ToNumberString())
                .FormFieldSetValue("NbElectronique", cotisation.NombreMouvementElectronique.ToNumberString())

                If cotisation.NombreMouvementIgnore > 0 Then
                    .FormFieldSetValue("InfoNbIgnore", "+ {0} achats d’animaux étrangers ignorés dans le calcul du taux.". _
                                       ToFormatInvariant(cotisation.NombreMouvementIgnore))
                Else
                    .FormFieldSetValue("InfoNbIgnore", "")
                End If

                .FormFieldSetValue("TxPapier", cotisation.LibelleTauxMouvementPapier)
                .FormFieldSetValue("TxElec", cotisation.LibelleTauxMouvementElectronique)

                ' The discount bands are identical to 2016: zero, between zero and threshold/100,
                ' and at or above the threshold. A negative rate leaves InfoRemise empty.
                If cotisation.TauxMouvementElectronique = 0 Then
                    If cotisation.AdherantNotificationElectronique Then
                        strInfoRemise = "Avec {0} de notifications saisies par internet en {2}, vous ne bénéficiez pas de la réduction de cotisation de {1:C2} HT par bovin.". _
                                ToFormat(cotisation.LibelleTauxMouvementElectronique, 0.08D, anneeCotis.Notation4Chiffres)
                    Else
                        strInfoRemise = "N'étant pas inscrit à un service de déclaration par voie électronique en {1}, vous ne bénéficiez pas de la remise de {0:C2} HT par bovin.". _
                                ToFormat(0.08D, anneeCotis.Notation4Chiffres)
                    End If

                ElseIf cotisation.TauxMouvementElectronique > 0 And cotisation.TauxMouvementElectronique < (totCot.TauxMinRemiseNotifElectronique / 100) Then
                    If cotisation.AvecRemiseNotifElectronique Then
                        ' The exceptional discount total is again the head count times 0.08, for
                        ' example 50 head give 4.00.
                        strInfoRemise = "Malgré seulement {0} de notifications saisies par internet en {2}, vous bénéficiez exceptionnellement de la réduction de cotisation qui représente {1:C2} HT cette année.". _
                                ToFormat(cotisation.LibelleTauxMouvementElectronique,
                                                  cotisation.NombreBovins * 0.08D, anneeCotis.Notation4Chiffres)
                    Else
                        strInfoRemise = "Avec {0} de notifications saisies par internet en {2}, vous ne bénéficiez pas de la réduction de cotisation de {1:C2} HT par bovin cette année.". _
                                ToFormat(cotisation.LibelleTauxMouvementElectronique, 0.08D, anneeCotis.Notation4Chiffres)
                    End If

                ElseIf cotisation.TauxMouvementElectronique >= (totCot.TauxMinRemiseNotifElectronique / 100) Then
                    strInfoRemise = "Avec {0} de notifications saisies par internet en {2}, vous bénéficiez de la réduction de cotisation qui représente {1:C2} HT cette année.". _
                                    ToFormat(cotisation.LibelleTauxMouvementElectronique,
                                                      cotisation.NombreBovins * 0.08D, anneeCotis.Notation4Chiffres)
                End If
                .FormFieldSetValue("InfoRemise", strInfoRemise)

                If hasNotifElec Then
                    .FormFieldSetValue("InfoContactNotifElec", "")
                Else
                    .FormFieldSetValue("InfoContactNotifElec", "Si ce service vous intéresse, vous pouvez nous contacter au 01.23.45.67.89 pour plus de renseignements.")
                End If

                ' The same CVO guard: False is returned with the earlier fields already filled.
                If cvoDetaillee Is Nothing Then
                    UserMessage.MessageCritical("Erreur chargement C.V.O", "Aucune donnée C.V.O détaillée n'a pu être chargée pour le cheptel {0}.", numeroTiers)
                    Return False
                End If

                Dim nbJoursAnnee = cvoDetaillee.Annee.NombreJours

                .FormFieldSetValue("NbJVache", cvoDetaillee.NombreJoursVache.ToNumberString)
                .FormFieldSetValue("NbJGenisse", cvoDetaillee.NombreJoursGenisse.ToNumberString)
                .FormFieldSetValue("NbJMale", cvoDetaillee.NombreJoursMale.ToNumberString)

                ' The averages divide by the CVO year's day count, so a 366-day year gives
                ' slightly lower figures than 365 for the same animal-days.
                .FormFieldSetValue("MoyVache", (cvoDetaillee.NombreJoursVache / nbJoursAnnee).ToNumberString(2))
                .FormFieldSetValue("MoyGenisse", (cvoDetaillee.NombreJoursGenisse / nbJoursAnnee).ToNumberString(2))
                .FormFieldSetValue("MoyMale", (cvoDetaillee.NombreJoursMale / nbJoursAnnee).ToNumberString(2))

                .FormFieldSetValue("UbeVache", cvoDetaillee.UbeVache.ToNumberString(2))
                .FormFieldSetValue("UbeAutre", cvoDetaillee.UbeAutresBovins.ToNumberString(2))
                .FormFieldSetValue("UbeTotal", (cvoDetaillee.UbeVache + cvoDetaillee.UbeAutresBovins).ToNumberString(2))

                .FormFieldSetValue("CvoNbJours", nbJoursAnnee.ToNumberString)

                intNumPage = 2
                Dim informations As New Queue(Of String)
                ' The dashboard block is always first and titled 2, as in 2016.
                informations.Enqueue("{0}.\tVotre tableau de bord I.P.G pour l’année 2016.".ToFormatInvariant(intNumPage))
                informations.Enqueue("Ce document reprend les principaux critères qualité I.P.G calculés pour votre cheptel.")
                informations.Enqueue("Nous vous rappelons qu’une identification déficiente peut avoir des conséquences financières importantes dans le cadre de la conditionnalité des aides PAC, en cas de contrôle.")
                intNumPage += 1

                ' The book block still quotes the older wording; from 2018 the sentence changes.
                If editionLivreRecapFiscal IsNot Nothing Then
                    informations.Enqueue("{0}.\tVotre livre des bovins et votre récapitulatif fiscal pour 2016.".ToFormatInvariant(intNumPage))
                    informations.Enqueue("Le livre des bovins et le récapitualitif fiscal vous sont envoyés par défaut pour l'année 2016 (01/01 au 31/12).")
                    informations.Enqueue("Depuis 2011, nous vous proposons de vous envoyer ces documents à un autre moment de l'année, en fonction de vos besoins, en particulier comptables. Si vous êtes intéressé, merci de nous contacter au 01.23.45.67.89.")
                    intNumPage += 1
                End If

                ' The direct-debit decision matches 2016: first matching active adhesion, 50
                ' threshold, deadline seven days before the due date.
                Dim proposerPrelevement As Boolean = True
                If Not facture.EstPrelevement Then
                    Dim adhesionsPrelAuto = AdhesionPrelAutoCollection.Load(cotisation.Tiers)
                    If adhesionsPrelAuto IsNot Nothing AndAlso
                       adhesionsPrelAuto.Count > 0 Then
                        For Each adhesion As AdhesionPrelAuto In adhesionsPrelAuto
                            If adhesion.EstActif And
                               adhesion.CodeOrganisme = cotisation.CodeOrganisme And
                               adhesion.NumeroDetenteur = cotisation.NumeroTiers.NumeroDetenteur Then
                                proposerPrelevement = False
                                Exit For
                            End If
                        Next adhesion
                    End If

                    If proposerPrelevement Then
                        If facture.Net.Ttc >= 50D Then
                            informations.Enqueue("{0}.\tPayer cette cotisation par prélèvement automatique, c'est possible !". _
                                ToFormatInvariant(intNumPage))
                            informations.Enqueue("Pour payer cette cotisation, nous vous proposons depuis 2010 de souscrire au prélèvement automatique et de bénéficier d'une remise de 3 % sur cette somme.")
                            informations.Enqueue("Si vous êtes intéressé, vous pouvez nous contacter au 01.23.45.67.89 avant le {0}. Vous recevrez ensuite les documents nécessaires à la mise en place de ce prélèvement automatique." _
                                                .ToFormatInvariant(facture.DateLimitePaiement.AddDays(-7).ToShortDateString()))
                            intNumPage += 1
                        End If
                    Else
                        informations.Enqueue("{0}.\tPayer cette cotisation par prélèvement automatique, c'est encore possible !". _
                            ToFormatInvariant(intNumPage))
                        informations.Enqueue("Vous avez souscrit au prélèvement automatique pour d'autres prestations de la Maison Rurale du Val Fleuri.")
                        informations.Enqueue("Si vous souhaitez inclure la cotisation I.P.G à votre autorisation de prélèvement et bénéficier de la remise de 3 %, vous pouvez nous contacter au 01.23.45.67.89 avant le {0}." _
                                             .ToFormatInvariant(facture.DateLimitePaiement.AddDays(-7).ToShortDateString()))
                        intNumPage += 1
                    End If
                End If

                ' The ear-tag block is last and unnumbered-advancing; the queue holds at most
                ' twelve strings, exactly filling the four slot groups.
                If cotisation.AvecFactBouclesN10 Or cotisation.AvecFactBouclesR2Elec Then
                    informations.Enqueue("{0}.\tLa liste des boucles électroniques commandées en 2016.".ToFormatInvariant(intNumPage))
                    informations.Enqueue("Comme prévu, l'appel de cotisation 2017 comporte cette année la refacturation du surcoût des boucles éléctroniques que vous avez commandées en 2016.")
                    informations.Enqueue("Vous trouverez ci-joint une liste détaillant l'ensemble des boucles qui vous sont refacturées au titre de 2016.")
                End If

                ' Slots are filled exactly as in 2016; an exhausted queue blanks the remaining
                ' fields.
                Dim strInfoTmp As String
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement1Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement1A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement1B", strInfoTmp)

                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement2Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement2A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement2B", strInfoTmp)

                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement3Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement3A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement3B", strInfoTmp)

                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement4Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement4A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement4B", strInfoTmp)


                If cotisation.TypeFacture = "F" Then
                    .FormFieldSetValue("Salutations", "Dans l’attente de la réception de votre cotisation et restant")
                ElseIf cotisation.TypeFacture = "P" Then
                    .FormFieldSetValue("Salutations", "Restant")
                End If
            End With

            ' True only after Salutations handling; the CVO guard is the sole False path.
            Return True
        End Function

        ''' <summary>
        ''' Same field sequence as 2017, with two differences: the packing note no longer gets the
        ''' "EstElev." tag, and the book and debit paragraphs drop their historical dates. The CVO
        ''' guard remains the only False return.
        ''' </summary>
        Private Shared Function Write2018(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument)) As Boolean
            Dim cotisation = e.DataEntity
            Dim facture = cotisation.Facture
            Dim totCot = cotisation.TypeCotisation
            ' The CVO lookup still targets the year before the contribution year and may return
            ' Nothing, which is handled only at the CVO fields.
            Dim cvoDetaillee = CalculUbe.Load(New IdentifiantCheptel(cotisation.NumeroTiers), cotisation.Annee - 1)
            Dim adresseDestinataire = cotisation.Tiers.AdresseCourrier
            Dim numeroTiers = facture.Tiers.FormattedNumeroTiers
            ' The Cheptel cast is still required, both for the book lookup and for the
            ' subscription check.
            Dim cheptelTiers = DirectCast(facture.Tiers, Cheptel)
            Dim editionLivreRecapFiscal = cheptelTiers.EditionsArsoe.GetLastEditionLivreBovin(cotisation.Annee - 1, True)
            Dim strInfoMiseSousPli As String
            Dim intNumPage As Integer
            Dim dtEdition As Date
            Dim hasNotifElec As Boolean

            'On commence par générer la première partie du paragraphe
            strInfoMiseSousPli = String.Empty
            If facture.EstFacture Then strInfoMiseSousPli = "Env.Ret."

            'S'il y a un livre des bovins édité, on l'ajoute à la fin
            If editionLivreRecapFiscal IsNot Nothing Then
                If Not String.IsNullOrEmpty(strInfoMiseSousPli) Then
                    strInfoMiseSousPli &= " - "
                End If
                ' The packing note can now carry at most two tags: "Env.Ret." and the book tag.
                strInfoMiseSousPli &= "LB {0} (pg: {1})".ToFormatInvariant(cotisation.Annee - 1, editionLivreRecapFiscal.NombrePages)
            End If

            If e.ModeEdition = ModeEditionDocument.Historique Then
                dtEdition = e.EditHistoView.DateHeureEdition
            Else
                dtEdition = Date.Now
            End If
            ' Only the count matters now, so the collection is not kept; an empty result still
            ' triggers the contact sentence below.
            hasNotifElec = AboNotifElecCollection.LoadActif(cheptelTiers, DateOnly.FromDateTime(dtEdition)).Count > 0

            With e.Document
                .FormFieldSetValue("InfoMiseSousPli", strInfoMiseSousPli)

                .FormFieldSetValue("DtEdition", dtEdition.ToShortDateString)
                .FormFieldSetValue("Cheptel", numeroTiers)
                .FormFieldSetValue("NomEleveur", adresseDestinataire.Destinataire1)
                .FormFieldSetValue("Adresse", adresseDestinataire.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", adresseDestinataire.CodePostalCommune)

                Dim strLibelleAppelCotis = String.Empty
                If cotisation.TypeFacture = "F" Then
                    strLibelleAppelCotis = "L’appel de cotisation bovine 2018, à régler avant le {0}, incluant :". _
                        ToFormatInvariant(facture.DateLimitePaiement.ToShortDateString())
                ElseIf cotisation.TypeFacture = "P" Then
                    strLibelleAppelCotis = _
                        "L'avis de prélèvement de votre cotisation bovine 2018, dont la somme sera prélevée sur votre compte le {0} et composé des éléments suivants :". _
                        ToFormatInvariant(facture.DemandeFacturation.DateReglement.ToShortDateString)
                End If
                .FormFieldSetValue("LibelleAppelCotis", strLibelleAppelCotis)

                Dim anneeCotis = cotisation.Campagne - 1

                Dim strInfoRemise = String.Empty

                .FormFieldSetValue("NbPapier", cotisation.NombreMouvementPapier.ToNumberString())
                .FormFieldSetValue("NbElectronique", cotisation.NombreMouvementElectronique.ToNumberString())

                If cotisation.NombreMouvementIgnore > 0 Then
                    .FormFieldSetValue("InfoNbIgnore", "+ {0} achats d’animaux étrangers ignorés dans le calcul du taux.". _
                                       ToFormatInvariant(cotisation.NombreMouvementIgnore))
                Else
                    .FormFieldSetValue("InfoNbIgnore", "")
                End If

                .FormFieldSetValue("TxPapier", cotisation.LibelleTauxMouvementPapier)
                .FormFieldSetValue("TxElec", cotisation.LibelleTauxMouvementElectronique)

                ' The discount bands are unchanged from 2016 and 2017 and still depend on the
                ' contribution type's threshold.
                If cotisation.TauxMouvementElectronique = 0 Then
                    If cotisation.AdherantNotificationElectronique Then
                        strInfoRemise = "Avec {0} de notifications saisies par internet en {2}, vous ne bénéficiez pas de la réduction de cotisation de {1:C2} HT par bovin.". _
                                ToFormat(cotisation.LibelleTauxMouvementElectronique, 0.08D, anneeCotis.Notation4Chiffres)
                    Else
                        strInfoRemise = "N'étant pas inscrit à un service de déclaration par voie électronique en {1}, vous ne bénéficiez pas de la remise de {0:C2} HT par bovin.". _
                                ToFormat(0.08D, anneeCotis.Notation4Chiffres)
                    End If

                ElseIf cotisation.TauxMouvementElectronique > 0 And cotisation.TauxMouvementElectronique < (totCot.TauxMinRemiseNotifElectronique / 100) Then
                    If cotisation.AvecRemiseNotifElectronique Then
                        strInfoRemise = "Malgré seulement {0} de notifications saisies par internet en {2}, vous bénéficiez exceptionnellement de la réduction de cotisation qui représente {1:C2} HT cette année.". _
                                ToFormat(cotisation.LibelleTauxMouvementElectronique,
                                                  cotisation.NombreBovins * 0.08D, anneeCotis.Notation4Chiffres)
                    Else
                        strInfoRemise = "Avec {0} de notifications saisies par internet en {2}, vous ne bénéficiez pas de la réduction de cotisation de {1:C2} HT par bovin cette année.". _
                                ToFormat(cotisation.LibelleTauxMouvementElectronique, 0.08D, anneeCotis.Notation4Chiffres)
                    End If

                ElseIf cotisation.TauxMouvementElectronique >= (totCot.TauxMinRemiseNotifElectronique / 100) Then
                    strInfoRemise = "Avec {0} de notifications saisies par internet en {2}, vous bénéficiez de la réduction de cotisation qui représente {1:C2} HT cette année.". _
                                    ToFormat(cotisation.LibelleTauxMouvementElectronique,
                                                      cotisation.NombreBovins * 0.08D, anneeCotis.Notation4Chiffres)
                End If
                .FormFieldSetValue("InfoRemise", strInfoRemise)

                If hasNotifElec Then
                    .FormFieldSetValue("InfoContactNotifElec", "")
                Else
                    .FormFieldSetValue("InfoContactNotifElec", "Si ce service vous intéresse, vous pouvez nous contacter au 01.23.45.67.89 pour plus de renseignements.")
                End If

                ' A missing CVO record stops here with a message and False, leaving the earlier
                ' fields filled.
                If cvoDetaillee Is Nothing Then
                    UserMessage.MessageCritical("Erreur chargement C.V.O", "Aucune donnée C.V.O détaillée n'a pu être chargée pour le cheptel {0}.", numeroTiers)
                    Return False
                End If

                Dim nbJoursAnnee = cvoDetaillee.Annee.NombreJours

                .FormFieldSetValue("NbJVache", cvoDetaillee.NombreJoursVache.ToNumberString)
                .FormFieldSetValue("NbJGenisse", cvoDetaillee.NombreJoursGenisse.ToNumberString)
                .FormFieldSetValue("NbJMale", cvoDetaillee.NombreJoursMale.ToNumberString)

                .FormFieldSetValue("MoyVache", (cvoDetaillee.NombreJoursVache / nbJoursAnnee).ToNumberString(2))
                .FormFieldSetValue("MoyGenisse", (cvoDetaillee.NombreJoursGenisse / nbJoursAnnee).ToNumberString(2))
                .FormFieldSetValue("MoyMale", (cvoDetaillee.NombreJoursMale / nbJoursAnnee).ToNumberString(2))

                .FormFieldSetValue("UbeVache", cvoDetaillee.UbeVache.ToNumberString(2))
                .FormFieldSetValue("UbeAutre", cvoDetaillee.UbeAutresBovins.ToNumberString(2))
                .FormFieldSetValue("UbeTotal", (cvoDetaillee.UbeVache + cvoDetaillee.UbeAutresBovins).ToNumberString(2))

                .FormFieldSetValue("CvoNbJours", nbJoursAnnee.ToNumberString)

                intNumPage = 2
                Dim informations As New Queue(Of String)
                ' The dashboard block is still queued first and numbered 2.
                informations.Enqueue("{0}.\tVotre tableau de bord I.P.G pour l’année 2017.".ToFormatInvariant(intNumPage))
                informations.Enqueue("Ce document reprend les principaux critères qualité I.P.G calculés pour votre cheptel.")
                informations.Enqueue("Nous vous rappelons qu’une identification déficiente peut avoir des conséquences financières importantes dans le cadre de la conditionnalité des aides PAC, en cas de contrôle.")
                intNumPage += 1

                If editionLivreRecapFiscal IsNot Nothing Then
                    informations.Enqueue("{0}.\tVotre livre des bovins et votre récapitulatif fiscal pour 2017.".ToFormatInvariant(intNumPage))
                    informations.Enqueue("Le livre des bovins et le récapitualitif fiscal vous sont envoyés par défaut pour l'année 2017 (01/01 au 31/12).")
                    ' The book paragraph drops its starting year but keeps the three-string
                    ' layout, so slot alignment is unaffected.
                    informations.Enqueue("Nous vous proposons également de vous envoyer ces documents à un autre moment de l'année, en fonction de vos besoins, en particulier comptables. Si vous êtes intéressé, merci de nous contacter au 01.23.45.67.89.")
                    intNumPage += 1
                End If

                Dim proposerPrelevement As Boolean = True
                If Not facture.EstPrelevement Then
                    Dim adhesionsPrelAuto = AdhesionPrelAutoCollection.Load(cotisation.Tiers)
                    If adhesionsPrelAuto IsNot Nothing AndAlso
                       adhesionsPrelAuto.Count > 0 Then
                        For Each adhesion As AdhesionPrelAuto In adhesionsPrelAuto
                            If adhesion.EstActif And
                               adhesion.CodeOrganisme = cotisation.CodeOrganisme And
                               adhesion.NumeroDetenteur = cotisation.NumeroTiers.NumeroDetenteur Then
                                proposerPrelevement = False
                                Exit For
                            End If
                        Next adhesion
                    End If

                    If proposerPrelevement Then
                        ' The offer threshold and the seven-day deadline are as before; only the
                        ' sentence text changes.
                        If facture.Net.Ttc >= 50D Then
                            informations.Enqueue("{0}.\tPayer cette cotisation par prélèvement automatique, c'est possible !". _
                                ToFormatInvariant(intNumPage))
                            informations.Enqueue("Pour payer cette cotisation, nous vous proposons de souscrire au prélèvement automatique et de bénéficier d'une remise de 3 % sur cette somme.")
                            informations.Enqueue("Si vous êtes intéressé, vous pouvez nous contacter au 01.23.45.67.89 avant le {0}. Vous recevrez ensuite les documents nécessaires à la mise en place de ce prélèvement automatique." _
                                                .ToFormatInvariant(facture.DateLimitePaiement.AddDays(-7).ToShortDateString()))
                            intNumPage += 1
                        End If
                    Else
                        informations.Enqueue("{0}.\tPayer cette cotisation par prélèvement automatique, c'est encore possible !". _
                            ToFormatInvariant(intNumPage))
                        informations.Enqueue("Vous avez souscrit au prélèvement automatique pour d'autres prestations de la Maison Rurale du Val Fleuri.")
                        informations.Enqueue("Si vous souhaitez inclure la cotisation I.P.G à votre autorisation de prélèvement et bénéficier de la remise de 3 %, vous pouvez nous contacter au 01.23.45.67.89 avant le {0}." _
                                             .ToFormatInvariant(facture.DateLimitePaiement.AddDays(-7).ToShortDateString()))
                        intNumPage += 1
                    End If
                End If

                ' The ear-tag block stays last; at most four blocks can be queued, which fits the
                ' four slot groups.
                If cotisation.AvecFactBouclesN10 Or cotisation.AvecFactBouclesR2Elec Then
                    informations.Enqueue("{0}.\tLa liste des boucles électroniques commandées en 2017.".ToFormatInvariant(intNumPage))
                    informations.Enqueue("Comme prévu, l'appel de cotisation 2018 comporte cette année la refacturation du surcoût des boucles éléctroniques que vous avez commandées en 2017.")
                    informations.Enqueue("Vous trouverez ci-joint une liste détaillant l'ensemble des boucles qui vous sont refacturées au titre de 2017.")
                End If

                ' Slot filling is the same dequeue-or-empty sequence as the other years.
                Dim strInfoTmp As String
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement1Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement1A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement1B", strInfoTmp)

                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement2Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement2A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement2B", strInfoTmp)

                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement3Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement3A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement3B", strInfoTmp)

                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement4Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement4A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement4B", strInfoTmp)

                If cotisation.TypeFacture = "F" Then
                    .FormFieldSetValue("Salutations", "Dans l’attente de la réception de votre cotisation et restant")
                ElseIf cotisation.TypeFacture = "P" Then
                    .FormFieldSetValue("Salutations", "Restant")
                End If
            End With

            ' Success path, as in the other writers.
            Return True
        End Function

        ''' <summary>
        ''' Like 2018, except that it writes no InfoRemise field and loads no contribution type. The
        ''' ignored-purchases sentence and the contact sentence use new wording.
        ''' </summary>
        Private Shared Function Write2019(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument)) As Boolean
            Dim cotisation = e.DataEntity
            Dim facture = cotisation.Facture
            ' CVO data for the previous year; Nothing is detected only after the address, counts
            ' and contact fields are set.
            Dim cvoDetaillee = CalculUbe.Load(New IdentifiantCheptel(cotisation.NumeroTiers), cotisation.Annee - 1)
            Dim adresseDestinataire = cotisation.Tiers.AdresseCourrier
            Dim numeroTiers = facture.Tiers.FormattedNumeroTiers
            ' The cast to Cheptel still throws InvalidCastException for any other holder type.
            Dim cheptelTiers = DirectCast(facture.Tiers, Cheptel)
            Dim editionLivreRecapFiscal = cheptelTiers.EditionsArsoe.GetLastEditionLivreBovin(cotisation.Annee - 1, True)
            Dim intNumPage As Integer
            Dim dtEdition As Date
            Dim hasNotifElec As Boolean

            'On commence par générer la première partie du paragraphe
            Dim strInfoMiseSousPli = String.Empty
            If facture.EstFacture Then strInfoMiseSousPli = "Env.Ret."

            'S'il y a un livre des bovins édité, on l'ajoute à la fin
            If editionLivreRecapFiscal IsNot Nothing Then
                If Not String.IsNullOrEmpty(strInfoMiseSousPli) Then
                    strInfoMiseSousPli &= " - "
                End If
                strInfoMiseSousPli &= "LB {0} (pg: {1})".ToFormatInvariant(cotisation.Annee - 1, editionLivreRecapFiscal.NombrePages)
            End If

            If e.ModeEdition = ModeEditionDocument.Historique Then
                dtEdition = e.EditHistoView.DateHeureEdition
            Else
                dtEdition = Date.Now
            End If
            ' Subscriptions are checked on the edition day, which in Historique mode is the stored
            ' timestamp.
            hasNotifElec = AboNotifElecCollection.LoadActif(cheptelTiers, DateOnly.FromDateTime(dtEdition)).Count > 0

            With e.Document
                .FormFieldSetValue("InfoMiseSousPli", strInfoMiseSousPli)

                .FormFieldSetValue("DtEdition", dtEdition.ToShortDateString)
                .FormFieldSetValue("Cheptel", numeroTiers)
                .FormFieldSetValue("NomEleveur", adresseDestinataire.Destinataire1)
                .FormFieldSetValue("Adresse", adresseDestinataire.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", adresseDestinataire.CodePostalCommune)

                Dim strLibelleAppelCotis = String.Empty
                ' The headings follow TypeFacture as before, with 2019 in the text; other codes
                ' leave the field empty.
                If cotisation.TypeFacture = "F" Then
                    strLibelleAppelCotis = "L’appel de cotisation bovine 2019, à régler avant le {0}, incluant :". _
                        ToFormatInvariant(facture.DateLimitePaiement.ToShortDateString())
                ElseIf cotisation.TypeFacture = "P" Then
                    strLibelleAppelCotis = _
                        "L'avis de prélèvement de votre cotisation bovine 2019, dont la somme sera prélevée sur votre compte le {0} et composé des éléments suivants :". _
                        ToFormatInvariant(facture.DemandeFacturation.DateReglement.ToShortDateString)
                End If
                .FormFieldSetValue("LibelleAppelCotis", strLibelleAppelCotis)

                .FormFieldSetValue("NbPapier", cotisation.NombreMouvementPapier.ToNumberString())
                .FormFieldSetValue("NbElectronique", cotisation.NombreMouvementElectronique.ToNumberString())

                ' Shown only for a positive count of ignored purchases; otherwise the field is
                ' blanked.
                If cotisation.NombreMouvementIgnore > 0 Then
                    .FormFieldSetValue("InfoNbIgnore", "+ {0} achats d’animaux étrangers non pris en compte dans la facturation.".ToFormatInvariant(cotisation.NombreMouvementIgnore))
                Else
                    .FormFieldSetValue("InfoNbIgnore", "")
                End If

                .FormFieldSetValue("TxPapier", cotisation.LibelleTauxMouvementPapier)
                .FormFieldSetValue("TxElec", cotisation.LibelleTauxMouvementElectronique)

                ' With no discount sentence this year, the contact sentence directly follows the
                ' rate labels.
                If hasNotifElec Then
                    .FormFieldSetValue("InfoContactNotifElec", "")
                Else
                    .FormFieldSetValue("InfoContactNotifElec", "Si vous souhaitez déclarer vos mouvements par internet, vous pouvez nous contacter au 01.23.45.67.89 pour plus de renseignements.")
                End If

                ' The same CVO guard and False return as the other writers.
                If cvoDetaillee Is Nothing Then
                    UserMessage.MessageCritical("Erreur chargement C.V.O", "Aucune donnée C.V.O détaillée n'a pu être chargée pour le cheptel {0}.", numeroTiers)
                    Return False
                End If

                Dim nbJoursAnnee = cvoDetaillee.Annee.NombreJours

                .FormFieldSetValue("NbJVache", cvoDetaillee.NombreJoursVache.ToNumberString)
                .FormFieldSetValue("NbJGenisse", cvoDetaillee.NombreJoursGenisse.ToNumberString)
                .FormFieldSetValue("NbJMale", cvoDetaillee.NombreJoursMale.ToNumberString)

                ' The averages are animal-days divided by the year's day count, formatted by
                ' ToNumberString(2).
                .FormFieldSetValue("MoyVache", (cvoDetaillee.NombreJoursVache / nbJoursAnnee).ToNumberString(2))
                .FormFieldSetValue("MoyGenisse", (cvoDetaillee.NombreJoursGenisse / nbJoursAnnee).ToNumberString(2))
                .FormFieldSetValue("MoyMale", (cvoDetaillee.NombreJoursMale / nbJoursAnnee).ToNumberString(2))

                .FormFieldSetValue("UbeVache", cvoDetaillee.UbeVache.ToNumberString(2))
                .FormFieldSetValue("UbeAutre", cvoDetaillee.UbeAutresBovins.ToNumberString(2))
                .FormFieldSetValue("UbeTotal", (cvoDetaillee.UbeVache + cvoDetaillee.UbeAutresBovins).ToNumberString(2))

                .FormFieldSetValue("CvoNbJours", nbJoursAnnee.ToNumberString)

                intNumPage = 2
                Dim informations As New Queue(Of String)
                ' The dashboard block remains first, titled 2.
                informations.Enqueue("{0}.\tVotre tableau de bord I.P.G pour l’année 2018.".ToFormatInvariant(intNumPage))
                informations.Enqueue("Ce document reprend les principaux critères qualité I.P.G calculés pour votre cheptel.")
                informations.Enqueue("Nous vous rappelons qu’une identification déficiente peut avoir des conséquences financières importantes dans le cadre de la conditionnalité des aides PAC, en cas de contrôle.")
                intNumPage += 1

                If editionLivreRecapFiscal IsNot Nothing Then
                    informations.Enqueue("{0}.\tVotre livre des bovins et votre récapitulatif fiscal pour 2018.".ToFormatInvariant(intNumPage))
                    informations.Enqueue("Le livre des bovins et le récapitualitif fiscal vous sont envoyés par défaut pour l'année 2018 (01/01 au 31/12).")
                    informations.Enqueue("Nous vous proposons également de vous envoyer ces documents à un autre moment de l'année, en fonction de vos besoins, en particulier comptables. Si vous êtes intéressé, merci de nous contacter au 01.23.45.67.89.")
                    intNumPage += 1
                End If

                ' The adhesion scan and the 50 threshold are unchanged; a matching active adhesion
                ' switches to the "encore possible" block.
                Dim proposerPrelevement As Boolean = True
                If Not facture.EstPrelevement Then
                    Dim adhesionsPrelAuto = AdhesionPrelAutoCollection.Load(cotisation.Tiers)
                    If adhesionsPrelAuto IsNot Nothing AndAlso
                       adhesionsPrelAuto.Count > 0 Then
                        For Each adhesion As AdhesionPrelAuto In adhesionsPrelAuto
                            If adhesion.EstActif And
                               adhesion.CodeOrganisme = cotisation.CodeOrganisme And
                               adhesion.NumeroDetenteur = cotisation.NumeroTiers.NumeroDetenteur Then
                                proposerPrelevement = False
                                Exit For
                            End If
                        Next adhesion
                    End If

                    If proposerPrelevement Then
                        If facture.Net.Ttc >= 50D Then
                            informations.Enqueue("{0}.\tPayer cette cotisation par prélèvement automatique, c'est possible !". _
                                                 ToFormatInvariant(intNumPage))
                            informations.Enqueue("Pour payer cette cotisation, nous vous proposons de souscrire au prélèvement automatique et de bénéficier d'une remise de 3 % sur cette somme.")
                            informations.Enqueue("Si vous êtes intéressé, vous pouvez nous contacter au 01.23.45.67.89 avant le {0}. Vous recevrez ensuite les documents nécessaires à la mise en place de ce prélèvement automatique." _
                                                 .ToFormatInvariant(facture.DateLimitePaiement.AddDays(-7).ToShortDateString()))
                            intNumPage += 1
                        End If
                    Else
                        informations.Enqueue("{0}.\tPayer cette cotisation par prélèvement automatique, c'est encore possible !". _
                                             ToFormatInvariant(intNumPage))
                        informations.Enqueue("Vous avez souscrit au prélèvement automatique pour d'autres prestations de la Maison Rurale du Val Fleuri.")
                        informations.Enqueue("Si vous souhaitez inclure la cotisation I.P.G à votre autorisation de prélèvement et bénéficier de la remise de 3 %, vous pouvez nous contacter au 01.23.45.67.89 avant le {0}." _
                                             .ToFormatInvariant(facture.DateLimitePaiement.AddDays(-7).ToShortDateString()))
                        intNumPage += 1
                    End If
                End If

                ' The ear-tag block is still queued last and does not advance the counter.
                If cotisation.AvecFactBouclesN10 Or cotisation.AvecFactBouclesR2Elec Then
                    informations.Enqueue("{0}.\tLa liste des boucles électroniques commandées en 2018.".ToFormatInvariant(intNumPage))
                    informations.Enqueue("L'appel de cotisation 2019 comporte également la refacturation du surcoût des boucles éléctroniques que vous avez commandées en 2018.")
                    informations.Enqueue("Vous trouverez ci-joint une liste détaillant l'ensemble des boucles qui vous sont refacturées au titre de 2018.")
                End If

                ' Slots are filled in queue order, with empty strings once the queue runs out.
                Dim strInfoTmp As String
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement1Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement1A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement1B", strInfoTmp)

                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement2Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement2A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement2B", strInfoTmp)

                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement3Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement3A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement3B", strInfoTmp)

                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement4Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement4A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement4B", strInfoTmp)

                If cotisation.TypeFacture = "F" Then
                    .FormFieldSetValue("Salutations", "Dans l’attente de la réception de votre cotisation et restant")
                ElseIf cotisation.TypeFacture = "P" Then
                    .FormFieldSetValue("Salutations", "Restant")
                End If
            End With

            ' True once all fields are set.
            Return True
        End Function

        ''' <summary>
        ''' Same as 2019, but the dashboard block is gone and the debit paragraphs no longer mention
        ''' a discount. At most three blocks are queued, so the fourth slot group is always blank.
        ''' </summary>
        Private Shared Function Write2020(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument)) As Boolean
            Dim cotisation = e.DataEntity
            Dim facture = cotisation.Facture
            ' Previous-year CVO data, checked for Nothing only at the CVO fields.
            Dim cvoDetaillee = CalculUbe.Load(New IdentifiantCheptel(cotisation.NumeroTiers), cotisation.Annee - 1)
            Dim adresseDestinataire = cotisation.Tiers.AdresseCourrier
            Dim numeroTiers = facture.Tiers.FormattedNumeroTiers
            ' The holder must be a Cheptel; the cast throws otherwise.
            Dim cheptelTiers = DirectCast(facture.Tiers, Cheptel)
            Dim editionLivreRecapFiscal = cheptelTiers.EditionsArsoe.GetLastEditionLivreBovin(cotisation.Annee - 1, True)
            Dim intNumPage As Integer
            Dim dtEdition As Date
            Dim hasNotifElec As Boolean

            'On commence par générer la première partie du paragraphe
            Dim strInfoMiseSousPli = String.Empty
            If facture.EstFacture Then strInfoMiseSousPli = "Env.Ret."

            'S'il y a un livre des bovins édité, on l'ajoute à la fin
            If editionLivreRecapFiscal IsNot Nothing Then
                If Not String.IsNullOrEmpty(strInfoMiseSousPli) Then
                    strInfoMiseSousPli &= " - "
                End If
                strInfoMiseSousPli &= "LB {0} (pg: {1})".ToFormatInvariant(cotisation.Annee - 1, editionLivreRecapFiscal.NombrePages)
            End If

            If e.ModeEdition = ModeEditionDocument.Historique Then
                dtEdition = e.EditHistoView.DateHeureEdition
            Else
                dtEdition = Date.Now
            End If
            ' The subscription state on the edition day decides the contact sentence.
            hasNotifElec = AboNotifElecCollection.LoadActif(cheptelTiers, DateOnly.FromDateTime(dtEdition)).Count > 0

            With e.Document
                .FormFieldSetValue("InfoMiseSousPli", strInfoMiseSousPli)

                .FormFieldSetValue("DtEdition", dtEdition.ToShortDateString)
                .FormFieldSetValue("Cheptel", numeroTiers)
                .FormFieldSetValue("NomEleveur", adresseDestinataire.Destinataire1)
                .FormFieldSetValue("Adresse", adresseDestinataire.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", adresseDestinataire.CodePostalCommune)

                Dim strLibelleAppelCotis = String.Empty
                If cotisation.TypeFacture = "F" Then
                    strLibelleAppelCotis = "L’appel de cotisation bovine 2020, à régler avant le {0}, incluant :". _
                        ToFormatInvariant(facture.DateLimitePaiement.ToShortDateString())
                ElseIf cotisation.TypeFacture = "P" Then
                    strLibelleAppelCotis = _
                        "L'avis de prélèvement de votre cotisation bovine 2020, dont la somme sera prélevée sur votre compte le {0} et composé des éléments suivants :". _
                        ToFormatInvariant(facture.DemandeFacturation.DateReglement.ToShortDateString)
                End If
                .FormFieldSetValue("LibelleAppelCotis", strLibelleAppelCotis)

                .FormFieldSetValue("NbPapier", cotisation.NombreMouvementPapier.ToNumberString())
                .FormFieldSetValue("NbElectronique", cotisation.NombreMouvementElectronique.ToNumberString())

                ' The ignored-purchases wording matches 2019.
                If cotisation.NombreMouvementIgnore > 0 Then
                    .FormFieldSetValue("InfoNbIgnore", "+ {0} achats d’animaux étrangers non pris en compte dans la facturation.".ToFormatInvariant(cotisation.NombreMouvementIgnore))
                Else
                    .FormFieldSetValue("InfoNbIgnore", "")
                End If

                .FormFieldSetValue("TxPapier", cotisation.LibelleTauxMouvementPapier)
                .FormFieldSetValue("TxElec", cotisation.LibelleTauxMouvementElectronique)

                If hasNotifElec Then
                    .FormFieldSetValue("InfoContactNotifElec", "")
                Else
                    .FormFieldSetValue("InfoContactNotifElec", "Si vous souhaitez déclarer vos mouvements par internet, vous pouvez nous contacter au 01.23.45.67.89 pour plus de renseignements.")
                End If

                ' Missing CVO data gives a message and False, with the earlier fields already
                ' written.
                If cvoDetaillee Is Nothing Then
                    UserMessage.MessageCritical("Erreur chargement C.V.O", "Aucune donnée C.V.O détaillée n'a pu être chargée pour le cheptel {0}.", numeroTiers)
                    Return False
                End If

                Dim nbJoursAnnee = cvoDetaillee.Annee.NombreJours

                .FormFieldSetValue("NbJVache", cvoDetaillee.NombreJoursVache.ToNumberString)
                .FormFieldSetValue("NbJGenisse", cvoDetaillee.NombreJoursGenisse.ToNumberString)
                .FormFieldSetValue("NbJMale", cvoDetaillee.NombreJoursMale.ToNumberString)

                .FormFieldSetValue("MoyVache", (cvoDetaillee.NombreJoursVache / nbJoursAnnee).ToNumberString(2))
                .FormFieldSetValue("MoyGenisse", (cvoDetaillee.NombreJoursGenisse / nbJoursAnnee).ToNumberString(2))
                .FormFieldSetValue("MoyMale", (cvoDetaillee.NombreJoursMale / nbJoursAnnee).ToNumberString(2))

                .FormFieldSetValue("UbeVache", cvoDetaillee.UbeVache.ToNumberString(2))
                .FormFieldSetValue("UbeAutre", cvoDetaillee.UbeAutresBovins.ToNumberString(2))
                .FormFieldSetValue("UbeTotal", (cvoDetaillee.UbeVache + cvoDetaillee.UbeAutresBovins).ToNumberString(2))

                .FormFieldSetValue("CvoNbJours", nbJoursAnnee.ToNumberString)

                ' Numbering still starts at 2, but with no dashboard block the first optional
                ' block present takes it. With no book, a debit offer and re-billed tags, the
                ' titles are 2 and 3.
                intNumPage = 2
                Dim informations As New Queue(Of String)
                ' The book block, when present, is now the first block and is titled 2.
                If editionLivreRecapFiscal IsNot Nothing Then
                    informations.Enqueue("{0}.\tVotre livre des bovins et votre récapitulatif fiscal pour 2019.".ToFormatInvariant(intNumPage))
                    informations.Enqueue("Le livre des bovins et le récapitualitif fiscal vous sont envoyés par défaut pour l'année 2019 (01/01 au 31/12).")
                    informations.Enqueue("Nous vous proposons également de vous envoyer ces documents à un autre moment de l'année, en fonction de vos besoins, en particulier comptables. Si vous êtes intéressé, merci de nous contacter au 01.23.45.67.89.")
                    intNumPage += 1
                End If

                Dim proposerPrelevement As Boolean = True
                If Not facture.EstPrelevement Then
                    Dim adhesionsPrelAuto = AdhesionPrelAutoCollection.Load(cotisation.Tiers)
                    If adhesionsPrelAuto IsNot Nothing AndAlso
                       adhesionsPrelAuto.Count > 0 Then
                        For Each adhesion As AdhesionPrelAuto In adhesionsPrelAuto
                            If adhesion.EstActif And
                               adhesion.CodeOrganisme = cotisation.CodeOrganisme And
                               adhesion.NumeroDetenteur = cotisation.NumeroTiers.NumeroDetenteur Then
                                proposerPrelevement = False
                                Exit For
                            End If
                        Next adhesion
                    End If

                    ' The offer still needs no matching adhesion and a net amount of at least 50.
                    If proposerPrelevement Then
                        If facture.Net.Ttc >= 50D Then
                            informations.Enqueue("{0}.\tPayer cette cotisation par prélèvement automatique, c'est possible !". _
                                                 ToFormatInvariant(intNumPage))
                            informations.Enqueue("Pour payer cette cotisation, nous vous proposons de souscrire au prélèvement automatique.")
                            informations.Enqueue("Si vous êtes intéressé, vous pouvez nous contacter au 01.23.45.67.89 avant le {0}. Vous recevrez ensuite les documents nécessaires à la mise en place de ce prélèvement automatique." _
                                                 .ToFormatInvariant(facture.DateLimitePaiement.AddDays(-7).ToShortDateString()))
                            intNumPage += 1
                        End If
                    Else
                        ' The matching-adhesion case keeps the seven-day deadline before the due
                        ' date.
                        informations.Enqueue("{0}.\tPayer cette cotisation par prélèvement automatique, c'est encore possible !". _
                                             ToFormatInvariant(intNumPage))
                        informations.Enqueue("Vous avez souscrit au prélèvement automatique pour d'autres prestations de la Maison Rurale du Val Fleuri.")
                        informations.Enqueue("Si vous souhaitez inclure la cotisation I.P.G à votre autorisation de prélèvement, vous pouvez nous contacter au 01.23.45.67.89 avant le {0}." _
                                             .ToFormatInvariant(facture.DateLimitePaiement.AddDays(-7).ToShortDateString()))
                        intNumPage += 1
                    End If
                End If

                ' The ear-tag block is last; with all three blocks present it fills the third slot
                ' group.
                If cotisation.AvecFactBouclesN10 Or cotisation.AvecFactBouclesR2Elec Then
                    informations.Enqueue("{0}.\tLa liste des boucles électroniques commandées en 2019.".ToFormatInvariant(intNumPage))
                    informations.Enqueue("L'appel de cotisation 2020 comporte également la refacturation du surcoût des boucles éléctroniques que vous avez commandées en 2019.")
                    informations.Enqueue("Vous trouverez ci-joint une liste détaillant l'ensemble des boucles qui vous sont refacturées au titre de 2019.")
                End If

                ' Four groups are still filled, so the last one is always empty in this year.
                Dim strInfoTmp As String
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement1Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement1A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement1B", strInfoTmp)

                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement2Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement2A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement2B", strInfoTmp)

                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement3Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement3A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement3B", strInfoTmp)

                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement4Titre", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement4A", strInfoTmp)
                strInfoTmp = String.Empty
                If informations.Count > 0 Then strInfoTmp = informations.Dequeue()
                .FormFieldSetValue("Complement4B", strInfoTmp)

                If cotisation.TypeFacture = "F" Then
                    .FormFieldSetValue("Salutations", "Dans l’attente de la réception de votre cotisation et restant")
                ElseIf cotisation.TypeFacture = "P" Then
                    .FormFieldSetValue("Salutations", "Restant")
                End If
            End With

            ' The success path of the 2020 writer.
            Return True
        End Function

        ''' <summary>
        ''' After the base reset, Handled is always set to True; this class clears no fields itself.
        ''' </summary>
        Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
            MyBase.OnDocumentResetWrittenData(e)

            e.Handled = True
        End Sub
    End Class

End Namespace
