' Fills a SEPA direct-debit mandate template from a third party's identity and address.
' OnDocumentBeginWriteData delegates to Write_PrelSepa, which writes the fields only for breeders
' and cancels the write for every other type of third party.
Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Facturation.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Domain.Entities
Imports System.IO
Imports Lordaren.Core.Editions
Imports Lordaren.Core.Entities
Imports Lordaren.InterServices.Objets
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop


Namespace Facturation.Editions.Documents.GaldeNia
    Friend Class Doc_MandatPrelevementSepaGaldeNia_Tiers : Inherits LordarenWordDocument(Of Tiers)

        Public Sub New(ByVal services As IServiceProvider, ByVal nombreExemplaires As Integer)
            MyBase.New(services, nombreExemplaires)
        End Sub

        Public Overrides ReadOnly Property Description As String
            Get
                Return "Mandat de prélèvement SEPA (Organisme Exemple)"
            End Get
        End Property

        Protected Overrides Sub OnLoadingDocuments(ByVal e As LoadingDocumentsInteropEventArgs)
            If (e Is Nothing) Then Throw New System.ArgumentNullException(NameOf(e))
            MyBase.OnLoadingDocuments(e)
            e.ModeleFileName = System.IO.Path.Combine(Me.ModeleDirectory.FullName, "Facturation", "CAIAE - Mandat de prélèvement SEPA.doc")
        End Sub

        Protected Overrides Sub OnDocumentBeginWriteData(ByVal e As DocumentWriteDataEventArgs(Of Tiers, WordDocument))
            MyBase.OnDocumentBeginWriteData(e)

            ' Handled is set even when Write_PrelSepa has cancelled the write.
            Write_PrelSepa(e)
            e.Handled = True

        End Sub

        Private Shared Sub Write_PrelSepa(ByVal e As DocumentWriteDataEventArgs(Of Tiers, WordDocument))
            Dim Tiers As Tiers = e.DataEntity
            Dim NumCheptel As String = Tiers.FormattedNumeroTiers
            ' Only breeder third parties get a mandate; any other type is cancelled with no field
            ' written.
            If (Tiers.NumeroTiers.TypeTiers = TypeTiersEnum.Eleveur) Then
                With e.Document
                    .FormFieldSetValue("Cheptel", NumCheptel)
                    ' The holder number is printed with an "FR " prefix.
                    .FormFieldSetValue("NumDetenteur", "FR " & Tiers.NumeroTiers.NumeroDetenteur)
                    .FormFieldSetValue("NumOctave", Tiers.CodeOctagri)
                    ' Address lines are copied field by field from the third party, not through
                    ' the formatted mailing address that the letters use.
                    .FormFieldSetValue("Destinataire1", Tiers.Destinataire1)
                    .FormFieldSetValue("Destinataire2", Tiers.Destinataire2)
                    .FormFieldSetValue("ComplementAdresse", Tiers.ComplementAdresse)
                    .FormFieldSetValue("AdresseVoie", Tiers.AdresseVoie)
                    .FormFieldSetValue("DistributionSpeciale", Tiers.DistributionSpeciale)
                    .FormFieldSetValue("CodePostalCommune", Tiers.CodePostalCommune)
                    .FormFieldSetValue("Pays", Tiers.Pays)

                End With
            Else
                e.Cancel = True
            End If

        End Sub


        ''' <summary>
        ''' The reset only defers to the base class and marks the event handled.
        ''' </summary>
        Protected Overrides Sub OnDocumentResetWrittenData(ByVal e As DocumentWriteDataEventArgs(Of Tiers, WordDocument))
            MyBase.OnDocumentResetWrittenData(e)
            e.Handled = True
        End Sub

    End Class
End Namespace
