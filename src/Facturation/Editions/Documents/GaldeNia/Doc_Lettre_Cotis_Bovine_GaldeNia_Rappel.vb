' Builds the Word reminder letter for a bovine contribution, and supports only the years 2016 to
' 2020. The year given to the constructor drives every step: it picks the label, the template
' loaded in OnLoadingDocuments, and whether OnDocumentBeginWriteData fills the form fields.
' Write2016 does the filling for every supported year. It reads the contribution, its invoice and
' the invoice's edition history to work out the reminder rank, the list of earlier mailings and
' the payment deadline. Preview requests are cancelled, so the letter is produced only by a real
' edition or a reprint.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.IO
Imports GallaTor.Extensions

Namespace Facturation.Editions.Documents.GaldeNia

    ''' <summary>
    ''' Lettre de rappel de cotisation bovine.
    ''' </summary>
    Friend NotInheritable Class Doc_Lettre_Cotis_Bovine_GaldeNia_Rappel
        Inherits Core.Editions.LordarenWordDocument(Of Objets.Cotisation)

        ''' <summary>
        ''' Edition year set at construction; the constructor rejects null, so the year comparisons
        ''' below need no null guard.
        ''' </summary>
        Private ReadOnly _Annee As GallaTor.Objets.References.Annee

        ''' <summary>
        ''' The copy count goes unchanged to the base class.
        ''' </summary>
        Public Sub New(services As IServiceProvider, nombreExemplaires As Integer, annee As GallaTor.Objets.References.Annee)
            MyBase.New(services, nombreExemplaires)

            If annee Is Nothing Then Throw New ArgumentNullException(NameOf(annee))
            _Annee = annee
        End Sub

        Public Overrides ReadOnly Property Description As String
            Get
                ' An unsupported year does not throw here; it yields an error label instead.
                Select Case _Annee
                    Case 2016, _
                         2017, _
                         2018, _
                         2019, _
                         2020
                        Return $"Lettre - Rappel Cotisation Bovine - Année {_Annee.Notation4Chiffres}"

                    Case Else
                        Return "!! ERROR !!"

                End Select
            End Get
        End Property

        Protected Overrides Sub OnLoadingDocuments(e As GallaTor.Objets.Editions.LoadingDocumentsInteropEventArgs)
            If e Is Nothing Then Throw New ArgumentNullException(NameOf(e))

            MyBase.OnLoadingDocuments(e)

            ' Each supported year has its own subfolder under the template directory's Cotisation
            ' folder, holding that year's reminder template.
            Dim folder As String = Path.Combine(ModeleDirectory.FullName, "Cotisation")
            ' For any other year, the template name set by the base call is left as it is.
            If _Annee = 2016 Then
                e.ModeleFileName = Path.Combine(folder, "2016", "COTIS_LANRANEX_Courrier Bovins 2016 RAPPEL.doc")
                Return
            ElseIf _Annee = 2017 Then
                e.ModeleFileName = Path.Combine(folder, "2017", "COTIS_LANRANEX_Courrier Bovins 2017 RAPPEL.doc")
                Return
            ElseIf _Annee = 2018 Then
                e.ModeleFileName = Path.Combine(folder, "2018", "COTIS_LANRANEX_Courrier Bovins 2018 RAPPEL.doc")
                Return
            ElseIf _Annee = 2019 Then
                e.ModeleFileName = Path.Combine(folder, "2019", "COTIS_LANRANEX_Courrier Bovins 2019 RAPPEL.doc")
                Return
            ElseIf _Annee = 2020 Then
                e.ModeleFileName = Path.Combine(folder, "2020", "COTIS_LANRANEX_Courrier Bovins 2020 RAPPEL.doc")
                Return

            End If
        End Sub

        Protected Overrides Sub OnDocumentBeginWriteData(e As GallaTor.Objets.Editions.DocumentWriteDataEventArgs(Of Objets.Cotisation, GallaTor.Office.Interop.WordDocument))
            If e Is Nothing Then Throw New ArgumentNullException(NameOf(e))

            MyBase.OnDocumentBeginWriteData(e)

            '-----------------------------------------------------
            'Verification du mode d'édition.
            '-----------------------------------------------------
            If e.ModeEdition = GallaTor.Objets.Editions.ModeEditionDocument.Apercu Then
                ' Setting both flags stops the edition and keeps the base class from writing data,
                ' so a reminder is never shown in preview.
                e.Cancel = True
                e.Handled = True
                Return
            End If

            Select Case _Annee
                Case 2016, _
                     2017, _
                     2018, _
                     2019, _
                     2020
                    ' Years 2016 to 2020 share one field layout, so the same writer fills all of
                    ' them.
                    Write2016(e)
                    e.Handled = True

                Case Else
                    ' Unsupported years return without setting Handled, which leaves the data
                    ' writing to the base class.
                    Return

            End Select
        End Sub

        Private Shared Sub Write2016(e As GallaTor.Objets.Editions.DocumentWriteDataEventArgs(Of Objets.Cotisation, GallaTor.Office.Interop.WordDocument))
            Dim adrCourrier As GallaTor.Domain.Entities.IAdresse
            Dim numTiers As String
            Dim cotisation As Objets.Cotisation
            Dim facture As Objets.Facture
            Dim rang As Byte

            'Préparation des données à envoyer.
            cotisation = e.DataEntity
            facture = cotisation.Facture
            adrCourrier = cotisation.Tiers.AdresseCourrier
            numTiers = facture.Tiers.FormattedNumeroTiers

            'Vérification de l'historique d'édition.
            If facture.EditionAppelCotisation Is Nothing Then
                ' The call's edition history is required because both the rank and the list of
                ' earlier mailings come from its follow-ups.
                Throw New InvalidOperationException($"Aucun historique d'édition n'a été trouvé pour la facture ID={facture.IdFacture}.")
            End If

            Dim dateEdit As Date

            ' A reprint reuses the date and rank stored for that edition, so the copy matches what
            ' was sent. A new edition takes the current time and the rank after the last
            ' follow-up; for example, a last rank of 1 gives rank 2. CByte throws
            ' OverflowException above 255.
            If e.ModeEdition = GallaTor.Objets.Editions.ModeEditionDocument.Reimpression Then
                dateEdit = e.EditHistoView.DateHeureEdition
                rang = CByte(e.EditHistoView.Rang)

            Else
                dateEdit = Date.Now
                rang = CByte(facture.EditionAppelCotisation.DernierSuivi.Rang + 1)

            End If

            With e.Document
                .FormFieldSetValue("Annee", facture.Annee.Notation4Chiffres)
                .FormFieldSetValue("Rang", $"{rang}")
                ' Rank 1 prints as "1er" and any other rank as "Nème".
                If rang = 1 Then
                    .FormFieldSetValue("Indice", "er")
                Else
                    .FormFieldSetValue("Indice", "ème")
                End If

                .FormFieldSetValue("Cheptel", numTiers)
                .FormFieldSetValue("NomEleveur", adrCourrier.Destinataire1)
                .FormFieldSetValue("Adresse", adrCourrier.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", adrCourrier.CodePostalCommune)

                .FormFieldSetValue("DtEdition", dateEdit.ToShortDateString)
                .FormFieldSetValue("Annee1", facture.Annee.Notation4Chiffres)

                ' Follow-ups are sorted by rank so the sentence reads in sending order. Rank 0
                ' gives the first date, rank 1 adds " suivi d'un rappel le " with its date, and
                ' higher ranks add " et le ". For rank 2 the loop stops after the follow-up of
                ' rank 1, so a reprint leaves out later follow-ups.
                Dim liste As EditHistoSuiviFactCollection = EditHistoSuiviFactCollection.NewInstance(facture.EditionAppelCotisation.Suivis.OrderBy(Function(suiv As EditHistoSuiviFact) suiv.Rang))
                Dim s As New System.Text.StringBuilder
                For Each suivi As GallaTor.Objets.Editions.IEditHistoSuivi In liste

                    If suivi.Rang = 0 Then
                        s.Append(suivi.DateHeureEdition.ToShortDateString)

                    ElseIf suivi.Rang = 1 Then
                        s.Append(" suivi d'un rappel le " & suivi.DateHeureEdition.ToShortDateString)
                    Else
                        s.Append(" et le " & suivi.DateHeureEdition.ToShortDateString)
                    End If

                    If suivi.Rang = rang - 1 Then
                        Exit For
                    End If
                Next

                .FormFieldSetValue("ListeEnvois", s.ToString)
                ' The deadline is the edition date plus the delay returned for this rank.
                ' DtLimite2 below receives the same value.
                .FormFieldSetValue("DtLimite1", dateEdit.AddDays(Objets.Cotisation.DonneDelaiPaiementRappel(rang)).ToShortDateString)
                .FormFieldSetValue("SommeAPayer", facture.RestePayer.ToCurrencyString(2))

                .FormFieldSetValue("DtLimite2", dateEdit.AddDays(Objets.Cotisation.DonneDelaiPaiementRappel(rang)).ToShortDateString)
            End With
        End Sub

        Protected Overrides Sub OnDocumentResetWrittenData(e As GallaTor.Objets.Editions.DocumentWriteDataEventArgs(Of Objets.Cotisation, GallaTor.Office.Interop.WordDocument))
            MyBase.OnDocumentResetWrittenData(e)

            ' Handled is set after the base reset runs, matching the writing path above.
            e.Handled = True
        End Sub

    End Class

End Namespace
