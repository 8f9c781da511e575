Imports System.IO
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports Lordaren.Core.Editions
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.Documents.GaldeNia

    ''' <summary>
    ''' Liste des taureaux d'un cheptel à analyser en ADN : les mâles présents ayant au moins
    ''' limiteAgeMois mois à la date d'édition.
    ''' </summary>
    Friend NotInheritable Class Doc_ListeTaureauxAdn
        Inherits LordarenWordDocument(Of Cheptel)

        ''' <summary>
        ''' Written in the Annee field as four digits; it plays no part in the age test, which uses
        ''' the edition date.
        ''' </summary>
        Private ReadOnly _Annee As Annee
        ''' <summary>
        ''' The minimum age in months that a male must have reached on the edition date to be
        ''' listed.
        ''' </summary>
        Private ReadOnly _LimiteAgeMois As Integer

#Region "Constructeurs"

        ''' <summary>
        ''' Seul le mode ToutCheptel existe : tout le cheptel est repris.
        ''' </summary>
        Public Sub New(services As IServiceProvider, nombreExemplaires As Integer, annee As Annee, mode As ModeEditionListeTaureauxAdn, limiteAgeMois As Integer)
            MyBase.New(services, nombreExemplaires)
            ArgumentNullException.ThrowIfNull(annee)
            _Annee = annee
            _LimiteAgeMois = limiteAgeMois
        End Sub

#End Region

#Region "Propriétés"

        Public Overrides ReadOnly Property Description As String
            Get
                Return "Liste des taureaux à analyser en ADN"
            End Get
        End Property

#End Region

#Region "Méthodes"

        Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
            ArgumentNullException.ThrowIfNull(e)
            MyBase.OnLoadingDocuments(e)
            ' Set after the base call, so this template, under the Bovins subfolder of the models
            ' folder, is the one opened.
            e.ModeleFileName = Path.Combine(Me.ModeleDirectory.FullName, "Bovins", "CAIAE - Liste taureaux à analyser ADN.doc")
        End Sub

        ''' <summary>
        ''' Une réimpression reprend la date de l'édition de l'historique, sur laquelle l'âge est
        ''' aussi calculé.
        ''' </summary>
        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Cheptel, WordDocument))
            ArgumentNullException.ThrowIfNull(e)
            MyBase.OnDocumentBeginWriteData(e)

            Dim cheptel As Cheptel = e.DataEntity
            ' A first print uses the current date and time. A reprint in Historique mode uses the
            ' stored edition moment, so the presence and age tests run on that moment rather than
            ' on today.
            Dim dateEdition As Date = If(e.ModeEdition = ModeEditionDocument.Historique, e.EditHistoView.DateHeureEdition, Date.Now)
            ' Example with a 24-month limit: a male born 10/05/2022 has a threshold of 10/05/2024
            ' and is listed from that day on. AddMonths clamps month ends, so a male born 31/12
            ' reaches a 2-month limit on 28 or 29/02. Only a Sexe of exactly "M" counts, and the
            ' oldest bulls come first.
            Dim taureaux As List(Of Bovin) = cheptel.Bovins.Where(Function(bovin) bovin.Sexe = "M" AndAlso bovin.EstPresent(dateEdition) AndAlso
                                                                       bovin.DateNaissance.AddMonths(_LimiteAgeMois) <= dateEdition).
                                                            OrderBy(Function(bovin) bovin.DateNaissance).ToList()
            EcrireCheptel(e.Document, cheptel)
            With e.Document
                .FormFieldSetValue("Annee", _Annee.Notation4Chiffres)
                .FormFieldSetValue("DtEdition", dateEdition.ToShortDateString())
                For i As Integer = 0 To taureaux.Count - 1
                    ' Fields are numbered from 1, so the first and oldest bull fills Taureau1.
                    .FormFieldSetValue($"Taureau{i + 1}", $"{taureaux(i).NumeroNational} - {taureaux(i).Nom} - {taureaux(i).DateNaissance.ToShortDateString()}")
                Next
            End With
            e.Handled = True
        End Sub

#End Region

    End Class

End Namespace
