' Fills a Word SEPA direct-debit membership form for a Tiers. OnLoadingDocuments runs the base
' loading step, then points the template to a fixed .doc file under the Facturation folder of the
' model directory. When data is written, OnDocumentBeginWriteData runs the base step, calls Write
' to fill the form fields from the billing address, and sets Handled. Only cheptel-type tiers are
' written, and any other type cancels the document. Resetting written data also sets Handled after
' the base call, without clearing any field here.
Imports GallaTor.Office.Interop
Imports GallaTor.Objets.Editions
Imports Lordaren.Core.Editions
Imports GallaTor.Extensions
Imports GallaTor.Office.Bibliotheque
Imports Lordaren.Core.Entities
Imports Lordaren.InterServices.Objets

Namespace Facturation.Editions.Documents.GaldeNia
    Friend NotInheritable Class Doc_AdhesionPrelevementAutoGaldeNia : Inherits LordarenWordDocument(Of Tiers)

        Public Sub New(services As IServiceProvider, nombreExemplaires As Integer)
            MyBase.New(services, nombreExemplaires)
        End Sub

        Public Overrides ReadOnly Property Description As String
            Get
                Return "Formulaire d'adh�sion au pr�l�vement automatique SEPA (Service Elevage)"
            End Get
        End Property

        Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
            ArgumentNullException.ThrowIfNull(e)
            MyBase.OnLoadingDocuments(e)

            ' The template name is assigned after the base call, so it replaces any name the base
            ' set.
            e.ModeleFileName = IO.Path.Combine(MyBase.ModeleDirectory.FullName, "Facturation", "CAIAE - Adh�sion pr�l�vement automatique SEPA.doc")
        End Sub


        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Tiers, WordDocument))
            MyBase.OnDocumentBeginWriteData(e)

            Write(e)
            e.Handled = True
        End Sub

        Private Shared Sub Write(e As DocumentWriteDataEventArgs(Of Tiers, WordDocument))
            Dim tiers As Tiers = e.DataEntity
            Dim app As GallaTor.Domain.Entities.IAdresse = tiers.AdresseFacturation
            Dim cheptel As String = tiers.FormattedNumeroTiers

            If tiers.NumeroTiers.TypeTiers = TypeTiersEnum.Cheptel Then
                With e.Document
                    .FormFieldSetValue("Cheptel", cheptel)
                    .FormFieldSetValue("NomEleveur", app.Destinataire1)
                    ' The street lines are flattened with ToPrintString into one field, while the
                    ' postcode and town go into the separate CPVille field.
                    .FormFieldSetValue("Adresse", app.AdresseSeuleFormatted.ToPrintString)
                    .FormFieldSetValue("CPVille", app.CodePostalCommune)
                    .FormFieldSetValue("Cheptel2", cheptel)
                End With
            Else
                e.Cancel = True
            End If
        End Sub

        Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Tiers, WordDocument))
            MyBase.OnDocumentResetWrittenData(e)
            e.Handled = True
        End Sub
    End Class
End Namespace
