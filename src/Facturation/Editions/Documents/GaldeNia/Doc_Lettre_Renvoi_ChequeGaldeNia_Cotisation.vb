' Produces the Word letter that returns a cheque for an invoice carrying a complementary
' cotisation, using a fixed template in the Facturation folder. OnDocumentBeginWriteData skips
' invoices without that cotisation. It then picks where the CVO amount comes from, recomputes the
' invoice totals and fills the fields with the invoice amount, the CVO share and the remainder.
Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Facturation.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Domain.Entities
Imports GallaTor.Extensions
Imports System.IO
Imports Lordaren.Core.Editions
Imports Lordaren.Facturation.Objets ' BaseMontant
Imports GallaTor.Office.Interop


Namespace Facturation.Editions.Documents.GaldeNia

    ''' <summary>
    ''' Document Word éditant les lettres de renvoi de chèque et l'avis de crédit d'un tiers.
    ''' </summary>
    Friend NotInheritable Class Doc_Lettre_Renvoi_ChequeGaldeNia_Cotisation : Inherits LordarenWordDocument(Of Facture)

        Public Sub New(ByVal services As IServiceProvider, ByVal nombreExemplaires As Integer)
            MyBase.New(services, nombreExemplaires)
        End Sub

        Public Overrides ReadOnly Property Description As String
            Get
                Return "Renvoi chèque - Organisme Exemple"
            End Get
        End Property

        Protected Overrides Sub OnLoadingDocuments(ByVal e As LoadingDocumentsInteropEventArgs)
            If (e Is Nothing) Then Throw New System.ArgumentNullException(NameOf(e))
            MyBase.OnLoadingDocuments(e)
            e.ModeleFileName = System.IO.Path.Combine(Me.ModeleDirectory.FullName, "Facturation", "CAIAE_Lettre renvoi cheque - Cotisation.doc")
        End Sub

        Protected Overrides Sub OnDocumentBeginWriteData(ByVal e As DocumentWriteDataEventArgs(Of Facture, WordDocument))
            If (e Is Nothing) Then Throw New System.ArgumentNullException(NameOf(e))
            MyBase.OnDocumentBeginWriteData(e)
            Dim Facture As Facture = e.DataEntity
            ' Without a complementary cotisation the write is cancelled and marked handled, so no
            ' letter is produced.
            If (Facture.HasComplementCotisation = False) Then
                e.Cancel = True
                e.Handled = True
                Return
            End If
            Dim Cotisation As Cotisation = Facture.ComplementCotisation
            Dim FactureMontant As Montant = Facture.Total
            Dim CvoMontant As MontantCvo
            ' When the CVO has been withdrawn, its total is read from the transfer cotisation;
            ' otherwise it is read from the cotisation itself.
            If Cotisation.HasCvoRetiree Then
                CvoMontant = Cotisation.CotisationTransfertAtm.CvoTotal
            Else
                CvoMontant = Cotisation.CvoTotal
            End If
            Dim NumCheptel As String = Facture.Tiers.FormattedNumeroTiers
            Dim Adresse As IAdresse = Facture.Tiers.AdresseCourrier
            ' Falls back to the third party itself as the address when it has no mailing address.
            If Adresse Is Nothing Then Adresse = Facture.Tiers

            ' On met à jour les totaux de la facture (pour que le montant soit mis à jour).
            Dim DtEdition As Date
            Facture.RecalculTotaux()
            ' Once an anomaly letter has been edited, its initial follow-up date is reused so a
            ' reprint keeps the original date; otherwise the letter is dated now.
            If Facture.EditionLettreAnomalie Is Nothing Then
                DtEdition = Date.Now
            Else
                DtEdition = Facture.EditionLettreAnomalie.SuiviInitial.DateHeureEdition
            End If

            With e.Document
                .FormFieldSetValue("NumPiece", Facture.LibelleNumeroOrdreComplet)
                .FormFieldSetValue("NumTiers", NumCheptel)
                .FormFieldSetValue("DtSaisie", Facture.DateCreation.ToShortDateString())
                .FormFieldSetValue("LibPrestation", Facture.LibelleTypePrestation)
                .FormFieldSetValue("DtEdition", DtEdition.ToShortDateString())
                ' Informations du tissueur
                .FormFieldSetValue("NomEleveur", Adresse.Destinataire1)
                .FormFieldSetValue("Adresse", Adresse.AdresseSeuleFormatted.ToPrintString())
                .FormFieldSetValue("CPVille", Adresse.CodePostalCommune)
                ' Montant.
                .FormFieldSetValue("Montant", FactureMontant.Ttc.ToCurrencyString(2))
                .FormFieldSetValue("Montant2", FactureMontant.Ttc.ToCurrencyString(2))
                ' Montant3 is the invoice total minus the CVO share, unless the CVO was withdrawn,
                ' in which case the full total is printed; e.g. a total of 120.00 with a CVO of
                ' 20.00 gives 100.00, or 120.00 if withdrawn.
                If Cotisation.HasCvoRetiree Then
                    .FormFieldSetValue("Montant3", FactureMontant.Ttc.ToCurrencyString(2))
                Else
                    .FormFieldSetValue("Montant3", (FactureMontant.Ttc - CvoMontant.Ttc).ToCurrencyString(2))
                End If
                ' The CVO share is printed whichever of the two sources it was taken from.
                .FormFieldSetValue("MontantCIE", CvoMontant.Ttc.ToCurrencyString(2))
                ' Both year fields receive the invoice year in four digits.
                .FormFieldSetValue("Exercice", Facture.Annee.Notation4Chiffres)
                .FormFieldSetValue("Exercice1", Facture.Annee.Notation4Chiffres)

            End With

            e.Handled = True
            Return
        End Sub

        ''' <summary>
        ''' The reset only defers to the base class and marks the event handled.
        ''' </summary>
        Protected Overrides Sub OnDocumentResetWrittenData(ByVal e As DocumentWriteDataEventArgs(Of Facture, WordDocument))
            MyBase.OnDocumentResetWrittenData(e)
            e.Handled = True
        End Sub

    End Class
End Namespace
