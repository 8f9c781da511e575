' Produces the Word letter that returns a cheque for an invoice tied to an order, using a single
' fixed template in the Facturation folder. The base class loads the template through
' OnLoadingDocuments and then calls OnDocumentBeginWriteData. That method skips invoices without
' an order, recomputes the invoice totals and fills the form fields from the invoice, its order
' and its third party.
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
    ''' Document Word éditant les lettres de renvoi de chèque et l'avis de crédit d'une commande passée.
    ''' </summary>
    Friend NotInheritable Class Doc_Lettre_Renvoi_ChequeGaldeNia_Commande : Inherits LordarenWordDocument(Of Facture)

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
            e.ModeleFileName = System.IO.Path.Combine(Me.ModeleDirectory.FullName, "Facturation", "CAIAE_Lettre renvoi cheque - Commande.doc")
        End Sub

        Protected Overrides Sub OnDocumentBeginWriteData(ByVal e As DocumentWriteDataEventArgs(Of Facture, WordDocument))
            If (e Is Nothing) Then Throw New System.ArgumentNullException(NameOf(e))
            MyBase.OnDocumentBeginWriteData(e)

            Dim Facture As Facture = e.DataEntity
            ' Invoices without an order are cancelled and marked handled, so no letter is produced
            ' for them.
            If (Facture.HasCommande = False) Then
                e.Cancel = True
                e.Handled = True
                Return
            End If

            ' On met à jour les totaux de la facture (pour que le montant soit mis à jour).
            Dim DtEdition As Date
            Dim NumCheptel As String = Facture.Tiers.FormattedNumeroTiers
            Dim Detenu As IAdresse = Facture.Tiers.AdresseCourrier
            ' Falls back to the third party itself as the address when it has no mailing address.
            If (Detenu Is Nothing) Then Detenu = Facture.Tiers
            ' Totals are recomputed before Net.Ttc is read below, so the printed amount is the
            ' recomputed one.
            Facture.RecalculTotaux()

            ' Once an anomaly letter has been edited, its initial follow-up date is reused so a
            ' reprint carries the original date; otherwise the letter is dated now.
            If Facture.EditionLettreAnomalie Is Nothing Then
                DtEdition = Date.Now
            Else
                DtEdition = Facture.EditionLettreAnomalie.SuiviInitial.DateHeureEdition
            End If

            With e.Document
                .FormFieldSetValue("NumPiece", Facture.LibelleNumeroOrdreComplet)
                .FormFieldSetValue("NumTiers", NumCheptel)

                '' On renseigne le N° de commande.
                Dim cmd As Commande = Facture.Commande
                ' A dash is printed as a placeholder when the order object is Nothing, even though
                ' HasCommande passed.
                If (cmd Is Nothing) Then
                    .FormFieldSetValue("NumCommande", " - ")
                Else
                    .FormFieldSetValue("NumCommande", cmd.LibelleNumeroCommandeComplet)
                End If

                .FormFieldSetValue("DtSaisie", Facture.DateCreation.ToShortDateString())
                .FormFieldSetValue("LibPrestation", Facture.LibelleTypePrestation)
                .FormFieldSetValue("DtEdition", DtEdition.ToShortDateString())
                ' Informations du tissueur
                .FormFieldSetValue("NomEleveur", Detenu.Destinataire1)
                .FormFieldSetValue("Adresse", Detenu.AdresseSeuleFormatted.ToPrintString())
                .FormFieldSetValue("CPVille", Detenu.CodePostalCommune)
                ' Montant.
                .FormFieldSetValue("Montant", Facture.Net.Ttc.ToCurrencyString(2))
                .FormFieldSetValue("Montant2", Facture.Net.Ttc.ToCurrencyString(2))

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
