' Produces the Word reminder letter for a sheep/goat cotisation for the years 2016 through 2020.
' The year passed to the constructor drives the whole document: it picks the description, picks
' the template file under the Cotisation folder, and decides whether any data is written. The base
' class calls OnLoadingDocuments to choose the template and then OnDocumentBeginWriteData. That
' method skips preview mode and otherwise hands off to Write, which fills the form fields from the
' cotisation, its invoice and the invoice's call-cotisation history.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Text
Imports GallaTor.Facturation.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Domain.Entities
Imports GallaTor.Extensions
Imports System.IO
Imports Lordaren.Core.Editions
Imports Lordaren.Facturation.Objets ' BaseMontant
Imports GallaTor.Office.Interop

Namespace Facturation.Editions.Documents.GaldeNia
    ''' <summary>
    ''' Document Word éditant les lettres de rappel de cotisation Ovine/Caprine.
    ''' </summary>
    Friend NotInheritable Class Doc_Lettre_Cotis_OvineCaprine_GaldeNia_Rappel : Inherits LordarenWordDocument(Of Cotisation)

        ''' <summary>
        ''' Cotisation year fixed at construction and never Nothing once the constructor returns;
        ''' the members below compare it directly with integer years.
        ''' </summary>
        Private ReadOnly _Annee As Annee

        Public Sub New(ByVal services As IServiceProvider, ByVal nombreExemplaires As Integer, ByVal annee As Annee)
            MyBase.New(services, nombreExemplaires)
            If (annee Is Nothing) Then Throw New System.ArgumentNullException(NameOf(annee))
            Me._Annee = annee
        End Sub

        Public Overrides ReadOnly Property Description As String
            Get
                ' Only the years 2016 to 2020 have a description; any other year returns a fixed
                ' error text instead of throwing.
                Select Case Me._Annee
                    Case 2016, 2017, 2018, 2019, 2020
                        Return "Lettre - Rappel Cotisation Ovine/Caprine - Année {0}".ToFormatInvariant(Me._Annee.Notation4Chiffres)

                    Case Else
                        Return "!! ERROR !!"
                End Select
            End Get
        End Property

        Protected Overrides Sub OnLoadingDocuments(ByVal e As LoadingDocumentsInteropEventArgs)
            If (e Is Nothing) Then Throw New System.ArgumentNullException(NameOf(e))
            MyBase.OnLoadingDocuments(e)
            ' On fixe le répertoire du modèle à utiliser.
            Dim CotisationRep As String = Path.Combine(Me.ModeleDirectory.FullName, "Cotisation")
            ' Each supported year maps to its own subfolder and file, e.g. 2018 gives
            ' ModeleDirectory\Cotisation\2018\...2018 RAPPEL.doc; for any other year
            ' ModeleFileName keeps whatever value the base call left.
            If (Me._Annee = 2016) Then
                e.ModeleFileName = Path.Combine(CotisationRep, "2016", "COTIS_CAIAE_Courrier Ovins-Caprins 2016 RAPPEL.doc")
            ElseIf (Me._Annee = 2017) Then
                e.ModeleFileName = Path.Combine(CotisationRep, "2017", "COTIS_CAIAE_Courrier Ovins-Caprins 2017 RAPPEL.doc")
            ElseIf (Me._Annee = 2018) Then
                e.ModeleFileName = Path.Combine(CotisationRep, "2018", "COTIS_CAIAE_Courrier Ovins-Caprins 2018 RAPPEL.doc")
            ElseIf (Me._Annee = 2019) Then
                e.ModeleFileName = Path.Combine(CotisationRep, "2019", "COTIS_CAIAE_Courrier Ovins-Caprins 2019 RAPPEL.doc")
            ElseIf (Me._Annee = 2020) Then
                e.ModeleFileName = Path.Combine(CotisationRep, "2020", "COTIS_CAIAE_Courrier Ovins-Caprins 2020 RAPPEL.doc")
            End If
        End Sub

        Protected Overrides Sub OnDocumentBeginWriteData(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
            If (e Is Nothing) Then Throw New System.ArgumentNullException(NameOf(e))
            MyBase.OnDocumentBeginWriteData(e)
            ' Preview mode is refused outright: the write is cancelled and marked handled, so no
            ' field is filled.
            If (e.ModeEdition = ModeEditionDocument.Apercu) Then
                e.Cancel = True
                e.Handled = True
                Return
            End If
            ' Years outside 2016–2020 fall through without writing anything and leave Handled
            ' false.
            Select Case Me._Annee
                Case 2016, 2017, 2018, 2019, 2020
                    Write(e)
                    e.Handled = True

            End Select
        End Sub

#Region "Methods (static)"

        ''' <summary>
        ''' Fills the reminder's form fields from the event's cotisation and its invoice; it is
        ''' shared because it needs nothing but the event arguments.
        ''' </summary>
        Private Shared Sub Write(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            ' Informations générales.
            Dim Cotisation As Cotisation = e.DataEntity
            Dim Facture As Facture = Cotisation.Facture
            ' The address comes from the cotisation's third party, while the herd number comes
            ' from the invoice's third party.
            Dim Detenu As IAdresse = Cotisation.Tiers.AdresseCourrier
            Dim NumCheptel As String = Facture.Tiers.FormattedNumeroTiers

            ' On vérifie que l'édition de cette lettre est antérieure ou égale à l'historique d'appel de cotisation.
            If (Facture.EditionAppelCotisation Is Nothing) Then Throw New System.InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(Facture.IdFacture))

            ' Par défaut, l'édition courante est celle d'aujourd'hui 
            ' ...avec l'ajout d'un nouveau rappel à la suite des précédents.
            Dim DtEdition As Date
            ' Rank of the letter being printed: 0 is the initial call, so the first reminder is 1.
            Dim EditionRang As Byte
            ' Consultation replays a stored edition and reuses its date and rank, so a reprint
            ' matches the original; any other mode prints a new reminder one rank after the last
            ' follow-up, e.g. a last rank of 1 gives rank 2 dated now. CByte throws
            ' OverflowException if the last rank is 255.
            If (e.ModeEdition = ModeEditionDocument.Consultation) Then
                DtEdition = e.EditHistoView.DateHeureEdition
                EditionRang = e.EditHistoView.Rang
            Else
                DtEdition = Date.Now
                EditionRang = CByte(Facture.EditionAppelCotisation.DernierSuivi.Rang + 1)
            End If

            ' Ecriture des champs du document.
            With e.Document

                ' Informations générales.
                .FormFieldSetValue("Annee", Facture.Annee.Notation4Chiffres)
                .FormFieldSetValue("Rang", "{0}".ToFormatInvariant(EditionRang))
                ' Ordinal suffix for the French rank: rank 1 reads "1er", and every other rank,
                ' e.g. 2, reads "2ème".
                If EditionRang = 1 Then
                    .FormFieldSetValue("Indice", "er")
                Else
                    .FormFieldSetValue("Indice", "ème")
                End If
                .FormFieldSetValue("Cheptel", NumCheptel)
                ' Informations du tissueur
                .FormFieldSetValue("NomEleveur", Detenu.Destinataire1)
                .FormFieldSetValue("Adresse", Detenu.AdresseSeuleFormatted.ToPrintString())
                .FormFieldSetValue("CPVille", Detenu.CodePostalCommune)

                .FormFieldSetValue("DtEdition", DtEdition.ToShortDateString())
                .FormFieldSetValue("Annee1", Facture.Annee.Notation4Chiffres)
                Dim ListeEnvois As New StringBuilder()

                ' Élaboration de la liste des rappels envoyés.
                ' Sorted by rank so the dates read in order. Rank 0 is the initial call, rank 1
                ' the first reminder, and later ranks are chained with "et le". Ranks 0, 1 and 2
                ' give "d0 suivi d'un rappel le d1 et le d2".
                Dim ListeRappels As EditHistoSuiviFactCollection = EditHistoSuiviFactCollection.NewInstance(Facture.EditionAppelCotisation.Suivis.OrderBy(Function(suiv) suiv.Rang))
                For Each Suivi As IEditHistoSuivi In ListeRappels
                    If (Suivi.Rang = 0) Then
                        ListeEnvois.Append(Suivi.DateHeureEdition.ToShortDateString())
                    ElseIf (Suivi.Rang = 1) Then
                        ListeEnvois.Append(" suivi d'un rappel le " & Suivi.DateHeureEdition.ToShortDateString())
                    Else
                        ListeEnvois.Append(" et le " & Suivi.DateHeureEdition.ToShortDateString())
                    End If
                    ' Stops after the letter just before this one, so a consultation reprint
                    ' leaves out reminders sent later; with EditionRang 2 the list ends at the
                    ' rank 1 date. If no follow-up has that rank, every follow-up is listed.
                    If (Suivi.Rang = EditionRang - 1) Then Exit For
                Next
                .FormFieldSetValue("ListeEnvois", ListeEnvois.ToString())

                ' The deadline is the edition date plus the number of days the cotisation gives
                ' for this rank.
                .FormFieldSetValue("DtLimite1", DtEdition.AddDays(Cotisation.DonneDelaiPaiementRappel(EditionRang)).ToShortDateString())
                ' The amount due is the invoice's remaining balance, shown with two decimals.
                .FormFieldSetValue("SommeAPayer", Facture.RestePayer.ToCurrencyString(2))

            End With
        End Sub

#End Region

        ''' <summary>
        ''' Marks the reset as handled after the base reset, with no extra clearing of its own.
        ''' </summary>
        Protected Overrides Sub OnDocumentResetWrittenData(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
            MyBase.OnDocumentResetWrittenData(e)
            e.Handled = True
        End Sub

    End Class
End Namespace
