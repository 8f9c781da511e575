Imports System.IO.Abstractions
Imports GallaTor.Domain.Entities
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Office.Interop
Imports Lordaren.Core.Entities
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Extensions.DependencyInjection

Namespace Core.Editions

    ''' <summary>
    ''' Un document Word de Lordaren : ses modèles et ses sorties sont dans les dossiers que
    ''' nomment les réglages (Lordaren:Modeles et Lordaren:Sortie).
    ''' </summary>
    Public MustInherit Class LordarenWordDocument(Of T)
        Inherits BaseDocumentInterop(Of T, WordDocument)

        Private ReadOnly _Services As IServiceProvider

        Protected Sub New(services As IServiceProvider, nombreExemplaires As Integer)
            MyBase.New(nombreExemplaires)
            _Services = services
        End Sub

#Region " Propriétés "

        ''' <summary>Le dossier des modèles, relatif au dossier du programme.</summary>
        Protected ReadOnly Property ModeleDirectory As IDirectoryInfo
            Get
                Dim fileSystem As IFileSystem = _Services.GetRequiredService(Of IFileSystem)()
                Dim modeles As String = _Services.GetRequiredService(Of IConfiguration)()("Lordaren:Modeles")
                Return fileSystem.DirectoryInfo.New(fileSystem.Path.Combine(AppContext.BaseDirectory, modeles))
            End Get
        End Property

        ''' <summary>Le dossier des documents produits, relatif au dossier courant.</summary>
        Protected Overrides ReadOnly Property RepertoireSortie As String
            Get
                Dim fileSystem As IFileSystem = _Services.GetRequiredService(Of IFileSystem)()
                Return fileSystem.Path.GetFullPath(_Services.GetRequiredService(Of IConfiguration)()("Lordaren:Sortie"))
            End Get
        End Property

#End Region

#Region " Méthodes "

        ''' <summary>
        ''' Écrit le numéro du tiers (champ Cheptel) et son adresse de courrier, à défaut la sienne.
        ''' </summary>
        Protected Shared Sub EcrireCheptel(document As WordDocument, tiers As Tiers)
            ArgumentNullException.ThrowIfNull(document)
            ArgumentNullException.ThrowIfNull(tiers)
            Dim adresse As IAdresse = If(tiers.AdresseCourrier, tiers)
            With document
                .FormFieldSetValue("Cheptel", tiers.FormattedNumeroTiers)
                .FormFieldSetValue("NomEleveur", adresse.Destinataire1)
                .FormFieldSetValue("Adresse", adresse.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", adresse.CodePostalCommune)
            End With
        End Sub

#End Region

    End Class

End Namespace
