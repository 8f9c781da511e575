' Builds the yearly Word letter calling a livestock holder's ovine/caprine contribution, for the
' years 2016 to 2020 only. The year is fixed at construction. When documents load, the year picks
' the matching .doc template under a Cotisation folder of the template directory. When writing
' begins, the event goes to that year's Write method, which fills the template's form fields from
' the Cotisation, its invoice, holder and mailing address. In simulation-result mode the write is
' cancelled before any field is set. For any other year no template is chosen here, no field is
' written and Description returns an error marker.
Imports System.IO
Imports GallaTor
Imports GallaTor.Extensions
Imports Lordaren.Core.Editions
Imports Lordaren.Facturation.Objets
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports GallaTor.Domain.Entities

Namespace Facturation.Editions.Documents.GaldeNia

    ''' <summary>
    ''' Sealed Word document whose data entity is a Cotisation. The base class raises the load,
    ''' write and reset events overridden below, and the number of copies is passed straight to it.
    ''' </summary>
    Friend NotInheritable Class Doc_Lettre_Cotis_OvineCaprine_GaldeNia
        Inherits LordarenWordDocument(Of Cotisation)

        ''' <summary>
        ''' Year the letter is for, set once in the constructor and never null afterwards. It
        ''' selects the description, the template and the Write method, and it is compared directly
        ''' with integers such as 2016, so those comparisons depend on the Annee type comparing with
        ''' numbers.
        ''' </summary>
        Private ReadOnly _Annee As Annee

        Public Overrides ReadOnly Property Description As String
            Get
                ' Only the five supported years give a real title, with the year in its four-digit
                ' notation. Any other year returns the literal error marker instead of throwing.
                Select Case _Annee
                    Case 2016, 2017, 2018, 2019, 2020 : Return "Lettre - Appel Cotisation Ovine/Caprine - Année {0}".ToFormatInvariant(_Annee.Notation4Chiffres)
                    Case Else : Return "!! ERROR !!"
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Visual Basic requires the base constructor to run first, so it receives the services and
        ''' copy count before the year is checked. A null year then throws ArgumentNullException and
        ''' no instance is returned.
        ''' </summary>
        Public Sub New(services As IServiceProvider, nombreExemplaires As Integer, annee As Annee)
            MyBase.New(services, nombreExemplaires)
            ArgumentNullException.ThrowIfNull(annee, NameOf(annee))
            _Annee = annee
        End Sub

        Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
            ArgumentNullException.ThrowIfNull(e)

            ' The base class prepares the load arguments first, and only then is the template path
            ' replaced for the supported years.
            MyBase.OnLoadingDocuments(e)

            ' All year templates share this Cotisation subfolder of the base class's template
            ' directory.
            Dim templatesDir As String = Path.Combine(ModeleDirectory.FullName, "Cotisation")

            ' Example: for 2018 the path becomes the template directory, then Cotisation, then
            ' 2018, then "COTIS_CAIAE_Courrier Ovins-Caprins 2018.doc", joined with the platform's
            ' separator. For a year outside 2016–2020 no branch matches and ModeleFileName keeps
            ' whatever the base call left in it.
            If _Annee = 2016 Then
                e.ModeleFileName = Path.Combine(templatesDir, "2016", "COTIS_CAIAE_Courrier Ovins-Caprins 2016.doc")
            ElseIf _Annee = 2017 Then
                e.ModeleFileName = Path.Combine(templatesDir, "2017", "COTIS_CAIAE_Courrier Ovins-Caprins 2017.doc")
            ElseIf _Annee = 2018 Then
                e.ModeleFileName = Path.Combine(templatesDir, "2018", "COTIS_CAIAE_Courrier Ovins-Caprins 2018.doc")
            ElseIf _Annee = 2019 Then
                e.ModeleFileName = Path.Combine(templatesDir, "2019", "COTIS_CAIAE_Courrier Ovins-Caprins 2019.doc")
            ElseIf _Annee = 2020 Then
                e.ModeleFileName = Path.Combine(templatesDir, "2020", "COTIS_CAIAE_Courrier Ovins-Caprins 2020.doc")
            End If

        End Sub

        ''' <summary>
        ''' Entry point for filling one letter. It runs the base handling, stops early in
        ''' simulation-result mode, and otherwise hands the event to the Write method of the fixed
        ''' year.
        ''' </summary>
        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            ArgumentNullException.ThrowIfNull(e)

            ' The base handler runs before the checks below, so Cancel and Handled set here take
            ' precedence over anything it put on the event.
            MyBase.OnDocumentBeginWriteData(e)

            ' In simulation-result mode both Cancel and Handled are set and the method returns
            ' before any form field is touched, so the letter gets no data.
            If e.ModeEdition = ModeEditionDocument.ResultatSimulation Then
                e.Cancel = True
                e.Handled = True
                Return
            End If

            ' Each branch writes the fields and then marks the event Handled. With a year outside
            ' the five, neither happens and Handled stays as the base left it.
            If _Annee = 2016 Then
                Write2016(e)
                e.Handled = True
            ElseIf _Annee = 2017 Then
                Write2017(e)
                e.Handled = True
            ElseIf _Annee = 2018 Then
                Write2018(e)
                e.Handled = True
            ElseIf _Annee = 2019 Then
                Write2019(e)
                e.Handled = True
            ElseIf _Annee = 2020 Then
                Write2020(e)
                e.Handled = True
            End If

        End Sub

        ''' <summary>
        ''' Fills every form field of the 2016 template from the event's Cotisation. It is Shared
        ''' and reads nothing from the instance, so the year appears only in its hard-coded texts.
        ''' Each of these is dereferenced without a check and must be non-null: the Cotisation, its
        ''' invoice, the invoice's holder, the Cotisation's holder and that holder's mailing
        ''' address.
        ''' </summary>
        Private Shared Sub Write2016(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            Dim cotis = e.DataEntity
            Dim facture = cotis.Facture
            Dim tiers = cotis.Tiers
            Dim adresse = tiers.AdresseCourrier
            ' The herd number comes from the invoice's holder, while the name and address below
            ' come from the Cotisation's holder.
            Dim cheptel = facture.Tiers.FormattedNumeroTiers

            With e.Document

                ' The envelope-information field is always blanked in this letter.
                .FormFieldSetValue("InfoMiseSousPli", String.Empty)
                ' Reprinting from history reuses the stored edit date, so the copy carries the
                ' original date; any other mode stamps today's date. Both use the current
                ' culture's short date format, and EditHistoView is read only in Historique mode.
                If e.ModeEdition = ModeEditionDocument.Historique Then
                    .FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString())
                Else
                    .FormFieldSetValue("DtEdition", Date.Now.ToShortDateString())
                End If
                .FormFieldSetValue("Cheptel", cheptel)
                .FormFieldSetValue("NomEleveur", adresse.Destinataire1)
                .FormFieldSetValue("Adresse", adresse.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", adresse.CodePostalCommune)

                ' The wording depends on the billing type. F cites the invoice's payment deadline;
                ' P cites the debit date from the invoice's billing request. Any other type keeps
                ' the empty string, so the field is set to empty.
                Dim libelleAppelCotis As String = String.Empty
                Select Case cotis.TypeFacture
                    Case "F" : libelleAppelCotis = "l’appel de cotisation ovine/caprine pour l’année 2016 à régler avant le {0}".ToFormatInvariant(facture.DateLimitePaiement.ToShortDateString())
                    Case "P" : libelleAppelCotis = "l'avis de prélèvement de votre cotisation ovine/caprine 2016, dont la somme sera prélevée sur votre compte le {0}".ToFormatInvariant(facture.DemandeFacturation.DateReglement.ToShortDateString())
                End Select
                .FormFieldSetValue("LibelleAppelCotis", libelleAppelCotis)
                ' The document count uses ToNumberString with no argument. The herd counts below
                ' use zero decimals and the UBE values use two.
                .FormFieldSetValue("NbDocCirc", cotis.NombreDocumentCirculationOC.ToNumberString)

                Dim infoDernierRec As String
                ' With no census year, the text states the flat fee. Otherwise, take a census year
                ' of 2018 whose DernierJour is 31/12/2018: datePivot becomes 01/01/2019, and the
                ' sentence names the 2019 census, adults present on that pivot date (in short date
                ' format) and animals fattened in 2018.
                If cotis.AnneeRecensementOC Is Nothing Then
                    infoDernierRec = "A ce jour, aucun recensement ne nous a été transmis pour votre cheptel. Votre C.V.O Equarissage est par conséquent basée sur un forfait de 5,00 € HT."
                Else
                    Dim datePivot As Date = cotis.AnneeRecensementOC.DernierJour.AddDays(1)
                    infoDernierRec = "A ce jour, le dernier recensement que vous nous avez transmis correspond à celui de {0} (Adultes présents au {1} + animaux engraissés en {2}). Le calcul du nombre d'UBE à partir de ce recensement est détaillé ci-dessous.".ToFormatInvariant((cotis.AnneeRecensementOC + 1).Notation4Chiffres, datePivot.ToShortDateString(), cotis.AnneeRecensementOC.Notation4Chiffres)
                End If

                .FormFieldSetValue("InfoDernierRec", infoDernierRec)
                ' The sheep block comes first, then the goat block. Each has breeders by milk and
                ' meat, animals fattened the previous year and total breeders with zero decimals,
                ' then UBE for breeders, fattening and the total with two decimals.
                .FormFieldSetValue("REOVLA", cotis.OvinsLaitReproducteurs.ToNumberString(0))
                .FormFieldSetValue("REOVVI", cotis.OvinsViandeReproducteurs.ToNumberString(0))
                .FormFieldSetValue("ENGOVI", cotis.OvinsEngraissesAnneePassee.ToNumberString(0))
                .FormFieldSetValue("REOV", cotis.TotalOvinsReproducteurs.ToNumberString(0))
                .FormFieldSetValue("UbeRepOv", cotis.UbeOvinsReproducteurs.ToNumberString(2))
                .FormFieldSetValue("UbeEngOv", cotis.UbeOvinsEngraissement.ToNumberString(2))
                .FormFieldSetValue("UbeOvi", cotis.UbeTotalOvins.ToNumberString(2))
                .FormFieldSetValue("RECALA", cotis.CaprinsLaitReproducteurs.ToNumberString(0))
                .FormFieldSetValue("RECAVI", cotis.CaprinsViandeReproducteurs.ToNumberString(0))
                .FormFieldSetValue("ENGCAP", cotis.CaprinsEngraissesAnneePassee.ToNumberString(0))
                .FormFieldSetValue("RECA", cotis.TotalCaprinsReproducteurs.ToNumberString(0))
                .FormFieldSetValue("UbeRepCa", cotis.UbeCaprinsReproducteurs.ToNumberString(2))
                .FormFieldSetValue("UbeEngCa", cotis.UbeCaprinsEngraissement.ToNumberString(2))
                .FormFieldSetValue("UbeCap", cotis.UbeTotalCaprins.ToNumberString(2))

            End With

        End Sub

        ''' <summary>
        ''' Same field layout and sources as the 2016 writer; only the year in the billing sentences
        ''' differs. A change to one year's fields has to be repeated in each writer whose template
        ''' carries that field.
        ''' </summary>
        Private Shared Sub Write2017(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            Dim cotis = e.DataEntity
            Dim facture = cotis.Facture
            Dim tiers = cotis.Tiers
            Dim adresse = tiers.AdresseCourrier
            Dim cheptel = facture.Tiers.FormattedNumeroTiers

            With e.Document

                .FormFieldSetValue("InfoMiseSousPli", String.Empty)
                If e.ModeEdition = ModeEditionDocument.Historique Then
                    .FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString())
                Else
                    .FormFieldSetValue("DtEdition", Date.Now.ToShortDateString())
                End If
                .FormFieldSetValue("Cheptel", cheptel)
                .FormFieldSetValue("NomEleveur", adresse.Destinataire1)
                .FormFieldSetValue("Adresse", adresse.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", adresse.CodePostalCommune)

                Dim libelleAppelCotis As String = String.Empty
                Select Case cotis.TypeFacture
                    ' The year 2017 is literal text in both billing sentences and is not taken
                    ' from the fixed year.
                    Case "F" : libelleAppelCotis = "l’appel de cotisation ovine/caprine pour l’année 2017 à régler avant le {0}".ToFormatInvariant(facture.DateLimitePaiement.ToShortDateString())
                    Case "P" : libelleAppelCotis = "l'avis de prélèvement de votre cotisation ovine/caprine 2017, dont la somme sera prélevée sur votre compte le {0}".ToFormatInvariant(facture.DemandeFacturation.DateReglement.ToShortDateString())
                End Select
                .FormFieldSetValue("LibelleAppelCotis", libelleAppelCotis)
                .FormFieldSetValue("NbDocCirc", cotis.NombreDocumentCirculationOC.ToNumberString)

                Dim infoDernierRec As String
                ' Same census logic as 2016. A null census year gives the flat-fee sentence;
                ' otherwise the following year is named, and the pivot date is the day after the
                ' census year's last day.
                If cotis.AnneeRecensementOC Is Nothing Then
                    infoDernierRec = "A ce jour, aucun recensement ne nous a été transmis pour votre cheptel. Votre C.V.O Equarissage est par conséquent basée sur un forfait de 5,00 € HT."
                Else
                    Dim datePivot As Date = cotis.AnneeRecensementOC.DernierJour.AddDays(1)
                    infoDernierRec = "A ce jour, le dernier recensement que vous nous avez transmis correspond à celui de {0} (Adultes présents au {1} + animaux engraissés en {2}). Le calcul du nombre d'UBE à partir de ce recensement est détaillé ci-dessous.".ToFormatInvariant((cotis.AnneeRecensementOC + 1).Notation4Chiffres, datePivot.ToShortDateString(), cotis.AnneeRecensementOC.Notation4Chiffres)
                End If

                .FormFieldSetValue("InfoDernierRec", infoDernierRec)
                .FormFieldSetValue("REOVLA", cotis.OvinsLaitReproducteurs.ToNumberString(0))
                .FormFieldSetValue("REOVVI", cotis.OvinsViandeReproducteurs.ToNumberString(0))
                .FormFieldSetValue("ENGOVI", cotis.OvinsEngraissesAnneePassee.ToNumberString(0))
                .FormFieldSetValue("REOV", cotis.TotalOvinsReproducteurs.ToNumberString(0))
                .FormFieldSetValue("UbeRepOv", cotis.UbeOvinsReproducteurs.ToNumberString(2))
                .FormFieldSetValue("UbeEngOv", cotis.UbeOvinsEngraissement.ToNumberString(2))
                .FormFieldSetValue("UbeOvi", cotis.UbeTotalOvins.ToNumberString(2))
                .FormFieldSetValue("RECALA", cotis.CaprinsLaitReproducteurs.ToNumberString(0))
                .FormFieldSetValue("RECAVI", cotis.CaprinsViandeReproducteurs.ToNumberString(0))
                .FormFieldSetValue("ENGCAP", cotis.CaprinsEngraissesAnneePassee.ToNumberString(0))
                .FormFieldSetValue("RECA", cotis.TotalCaprinsReproducteurs.ToNumberString(0))
                .FormFieldSetValue("UbeRepCa", cotis.UbeCaprinsReproducteurs.ToNumberString(2))
                .FormFieldSetValue("UbeEngCa", cotis.UbeCaprinsEngraissement.ToNumberString(2))
                .FormFieldSetValue("UbeCap", cotis.UbeTotalCaprins.ToNumberString(2))

            End With

        End Sub

        ''' <summary>
        ''' Identical to the 2017 writer apart from the year in the billing sentences. The no-census
        ''' sentence still uses the C.V.O wording for the flat fee.
        ''' </summary>
        Private Shared Sub Write2018(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            Dim cotis = e.DataEntity
            Dim facture = cotis.Facture
            Dim tiers = cotis.Tiers
            Dim adresse = tiers.AdresseCourrier
            Dim cheptel = facture.Tiers.FormattedNumeroTiers

            With e.Document

                .FormFieldSetValue("InfoMiseSousPli", String.Empty)
                If e.ModeEdition = ModeEditionDocument.Historique Then
                    .FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString())
                Else
                    .FormFieldSetValue("DtEdition", Date.Now.ToShortDateString())
                End If
                .FormFieldSetValue("Cheptel", cheptel)
                .FormFieldSetValue("NomEleveur", adresse.Destinataire1)
                .FormFieldSetValue("Adresse", adresse.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", adresse.CodePostalCommune)

                Dim libelleAppelCotis As String = String.Empty
                Select Case cotis.TypeFacture
                    Case "F" : libelleAppelCotis = "l’appel de cotisation ovine/caprine pour l’année 2018 à régler avant le {0}".ToFormatInvariant(facture.DateLimitePaiement.ToShortDateString())
                    Case "P" : libelleAppelCotis = "l'avis de prélèvement de votre cotisation ovine/caprine 2018, dont la somme sera prélevée sur votre compte le {0}".ToFormatInvariant(facture.DemandeFacturation.DateReglement.ToShortDateString())
                End Select
                .FormFieldSetValue("LibelleAppelCotis", libelleAppelCotis)
                .FormFieldSetValue("NbDocCirc", cotis.NombreDocumentCirculationOC.ToNumberString)

                Dim infoDernierRec As String
                ' The census year's value drives three parts of the sentence: the year after it,
                ' the pivot date and the fattening year itself.
                If cotis.AnneeRecensementOC Is Nothing Then
                    infoDernierRec = "A ce jour, aucun recensement ne nous a été transmis pour votre cheptel. Votre C.V.O Equarissage est par conséquent basée sur un forfait de 5,00 € HT."
                Else
                    Dim datePivot As Date = cotis.AnneeRecensementOC.DernierJour.AddDays(1)
                    infoDernierRec = "A ce jour, le dernier recensement que vous nous avez transmis correspond à celui de {0} (Adultes présents au {1} + animaux engraissés en {2}). Le calcul du nombre d'UBE à partir de ce recensement est détaillé ci-dessous.".ToFormatInvariant((cotis.AnneeRecensementOC + 1).Notation4Chiffres, datePivot.ToShortDateString(), cotis.AnneeRecensementOC.Notation4Chiffres)
                End If

                .FormFieldSetValue("InfoDernierRec", infoDernierRec)
                .FormFieldSetValue("REOVLA", cotis.OvinsLaitReproducteurs.ToNumberString(0))
                .FormFieldSetValue("REOVVI", cotis.OvinsViandeReproducteurs.ToNumberString(0))
                .FormFieldSetValue("ENGOVI", cotis.OvinsEngraissesAnneePassee.ToNumberString(0))
                .FormFieldSetValue("REOV", cotis.TotalOvinsReproducteurs.ToNumberString(0))
                .FormFieldSetValue("UbeRepOv", cotis.UbeOvinsReproducteurs.ToNumberString(2))
                .FormFieldSetValue("UbeEngOv", cotis.UbeOvinsEngraissement.ToNumberString(2))
                .FormFieldSetValue("UbeOvi", cotis.UbeTotalOvins.ToNumberString(2))
                .FormFieldSetValue("RECALA", cotis.CaprinsLaitReproducteurs.ToNumberString(0))
                .FormFieldSetValue("RECAVI", cotis.CaprinsViandeReproducteurs.ToNumberString(0))
                .FormFieldSetValue("ENGCAP", cotis.CaprinsEngraissesAnneePassee.ToNumberString(0))
                .FormFieldSetValue("RECA", cotis.TotalCaprinsReproducteurs.ToNumberString(0))
                .FormFieldSetValue("UbeRepCa", cotis.UbeCaprinsReproducteurs.ToNumberString(2))
                .FormFieldSetValue("UbeEngCa", cotis.UbeCaprinsEngraissement.ToNumberString(2))
                .FormFieldSetValue("UbeCap", cotis.UbeTotalCaprins.ToNumberString(2))

            End With

        End Sub

        ''' <summary>
        ''' Same fields and sources as the earlier years, but the no-census sentence names C.I.E
        ''' instead of C.V.O for the flat fee. The rest of the text and all numeric fields match.
        ''' </summary>
        Private Shared Sub Write2019(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            Dim cotis = e.DataEntity
            Dim facture = cotis.Facture
            Dim tiers = cotis.Tiers
            Dim adresse = tiers.AdresseCourrier
            Dim cheptel = facture.Tiers.FormattedNumeroTiers

            With e.Document

                .FormFieldSetValue("InfoMiseSousPli", String.Empty)
                If e.ModeEdition = ModeEditionDocument.Historique Then
                    .FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString())
                Else
                    .FormFieldSetValue("DtEdition", Date.Now.ToShortDateString())
                End If
                .FormFieldSetValue("Cheptel", cheptel)
                .FormFieldSetValue("NomEleveur", adresse.Destinataire1)
                .FormFieldSetValue("Adresse", adresse.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", adresse.CodePostalCommune)

                Dim libelleAppelCotis As String = String.Empty
                Select Case cotis.TypeFacture
                    Case "F" : libelleAppelCotis = "l’appel de cotisation ovine/caprine pour l’année 2019 à régler avant le {0}".ToFormatInvariant(facture.DateLimitePaiement.ToShortDateString())
                    Case "P" : libelleAppelCotis = "l'avis de prélèvement de votre cotisation ovine/caprine 2019, dont la somme sera prélevée sur votre compte le {0}".ToFormatInvariant(facture.DemandeFacturation.DateReglement.ToShortDateString())
                End Select
                .FormFieldSetValue("LibelleAppelCotis", libelleAppelCotis)
                .FormFieldSetValue("NbDocCirc", cotis.NombreDocumentCirculationOC.ToNumberString)

                Dim infoDernierRec As String
                If cotis.AnneeRecensementOC Is Nothing Then
                    ' This flat-fee wording is shared with the 2020 writer and differs from the
                    ' 2016–2018 writers.
                    infoDernierRec = "A ce jour, aucun recensement ne nous a été transmis pour votre cheptel. Votre C.I.E Equarissage est par conséquent basée sur un forfait de 5,00 € HT."
                Else
                    Dim datePivot As Date = cotis.AnneeRecensementOC.DernierJour.AddDays(1)
                    infoDernierRec = "A ce jour, le dernier recensement que vous nous avez transmis correspond à celui de {0} (Adultes présents au {1} + animaux engraissés en {2}). Le calcul du nombre d'UBE à partir de ce recensement est détaillé ci-dessous.".ToFormatInvariant((cotis.AnneeRecensementOC + 1).Notation4Chiffres, datePivot.ToShortDateString(), cotis.AnneeRecensementOC.Notation4Chiffres)
                End If

                .FormFieldSetValue("InfoDernierRec", infoDernierRec)
                .FormFieldSetValue("REOVLA", cotis.OvinsLaitReproducteurs.ToNumberString(0))
                .FormFieldSetValue("REOVVI", cotis.OvinsViandeReproducteurs.ToNumberString(0))
                .FormFieldSetValue("ENGOVI", cotis.OvinsEngraissesAnneePassee.ToNumberString(0))
                .FormFieldSetValue("REOV", cotis.TotalOvinsReproducteurs.ToNumberString(0))
                .FormFieldSetValue("UbeRepOv", cotis.UbeOvinsReproducteurs.ToNumberString(2))
                .FormFieldSetValue("UbeEngOv", cotis.UbeOvinsEngraissement.ToNumberString(2))
                .FormFieldSetValue("UbeOvi", cotis.UbeTotalOvins.ToNumberString(2))
                .FormFieldSetValue("RECALA", cotis.CaprinsLaitReproducteurs.ToNumberString(0))
                .FormFieldSetValue("RECAVI", cotis.CaprinsViandeReproducteurs.ToNumberString(0))
                .FormFieldSetValue("ENGCAP", cotis.CaprinsEngraissesAnneePassee.ToNumberString(0))
                .FormFieldSetValue("RECA", cotis.TotalCaprinsReproducteurs.ToNumberString(0))
                .FormFieldSetValue("UbeRepCa", cotis.UbeCaprinsReproducteurs.ToNumberString(2))
                .FormFieldSetValue("UbeEngCa", cotis.UbeCaprinsEngraissement.ToNumberString(2))
                .FormFieldSetValue("UbeCap", cotis.UbeTotalCaprins.ToNumberString(2))

            End With

        End Sub

        ''' <summary>
        ''' Same as the 2019 writer, including the C.I.E flat-fee wording, with 2020 in the billing
        ''' sentences.
        ''' </summary>
        Private Shared Sub Write2020(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            Dim cotis = e.DataEntity
            Dim facture = cotis.Facture
            Dim tiers = cotis.Tiers
            Dim adresse = tiers.AdresseCourrier
            Dim cheptel = facture.Tiers.FormattedNumeroTiers

            With e.Document

                .FormFieldSetValue("InfoMiseSousPli", String.Empty)
                If e.ModeEdition = ModeEditionDocument.Historique Then
                    .FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString())
                Else
                    .FormFieldSetValue("DtEdition", Date.Now.ToShortDateString())
                End If
                .FormFieldSetValue("Cheptel", cheptel)
                .FormFieldSetValue("NomEleveur", adresse.Destinataire1)
                .FormFieldSetValue("Adresse", adresse.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", adresse.CodePostalCommune)

                Dim libelleAppelCotis As String = String.Empty
                Select Case cotis.TypeFacture
                    ' The P branch reads DemandeFacturation from the invoice, so a debit-type
                    ' Cotisation needs that billing request present. The F branch needs only
                    ' DateLimitePaiement.
                    Case "F" : libelleAppelCotis = "l’appel de cotisation ovine/caprine pour l’année 2020 à régler avant le {0}".ToFormatInvariant(facture.DateLimitePaiement.ToShortDateString())
                    Case "P" : libelleAppelCotis = "l'avis de prélèvement de votre cotisation ovine/caprine 2020, dont la somme sera prélevée sur votre compte le {0}".ToFormatInvariant(facture.DemandeFacturation.DateReglement.ToShortDateString())
                End Select
                .FormFieldSetValue("LibelleAppelCotis", libelleAppelCotis)
                .FormFieldSetValue("NbDocCirc", cotis.NombreDocumentCirculationOC.ToNumberString)

                Dim infoDernierRec As String
                If cotis.AnneeRecensementOC Is Nothing Then
                    infoDernierRec = "A ce jour, aucun recensement ne nous a été transmis pour votre cheptel. Votre C.I.E Equarissage est par conséquent basée sur un forfait de 5,00 € HT."
                Else
                    Dim datePivot As Date = cotis.AnneeRecensementOC.DernierJour.AddDays(1)
                    infoDernierRec = "A ce jour, le dernier recensement que vous nous avez transmis correspond à celui de {0} (Adultes présents au {1} + animaux engraissés en {2}). Le calcul du nombre d'UBE à partir de ce recensement est détaillé ci-dessous.".ToFormatInvariant((cotis.AnneeRecensementOC + 1).Notation4Chiffres, datePivot.ToShortDateString(), cotis.AnneeRecensementOC.Notation4Chiffres)
                End If

                ' These field names are the ones looked up in the 2020 template chosen in
                ' OnLoadingDocuments.
                .FormFieldSetValue("InfoDernierRec", infoDernierRec)
                .FormFieldSetValue("REOVLA", cotis.OvinsLaitReproducteurs.ToNumberString(0))
                .FormFieldSetValue("REOVVI", cotis.OvinsViandeReproducteurs.ToNumberString(0))
                .FormFieldSetValue("ENGOVI", cotis.OvinsEngraissesAnneePassee.ToNumberString(0))
                .FormFieldSetValue("REOV", cotis.TotalOvinsReproducteurs.ToNumberString(0))
                .FormFieldSetValue("UbeRepOv", cotis.UbeOvinsReproducteurs.ToNumberString(2))
                .FormFieldSetValue("UbeEngOv", cotis.UbeOvinsEngraissement.ToNumberString(2))
                .FormFieldSetValue("UbeOvi", cotis.UbeTotalOvins.ToNumberString(2))
                .FormFieldSetValue("RECALA", cotis.CaprinsLaitReproducteurs.ToNumberString(0))
                .FormFieldSetValue("RECAVI", cotis.CaprinsViandeReproducteurs.ToNumberString(0))
                .FormFieldSetValue("ENGCAP", cotis.CaprinsEngraissesAnneePassee.ToNumberString(0))
                .FormFieldSetValue("RECA", cotis.TotalCaprinsReproducteurs.ToNumberString(0))
                .FormFieldSetValue("UbeRepCa", cotis.UbeCaprinsReproducteurs.ToNumberString(2))
                .FormFieldSetValue("UbeEngCa", cotis.UbeCaprinsEngraissement.ToNumberString(2))
                .FormFieldSetValue("UbeCap", cotis.UbeTotalCaprins.ToNumberString(2))

            End With

        End Sub

        ''' <summary>
        ''' Reset delegates entirely to the base and then marks the event Handled, so every year
        ''' gets the same reset. Unlike the other overrides, it runs no null check on the event
        ''' first.
        ''' </summary>
        Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
            MyBase.OnDocumentResetWrittenData(e)
            e.Handled = True
        End Sub

    End Class

End Namespace
