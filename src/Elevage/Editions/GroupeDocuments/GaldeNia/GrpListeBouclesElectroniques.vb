' Builds a print group holding one electronic-tag list document and fixes the group's metadata.
' The constructor passes the year to the base group, creates the document and registers it through
' AddDocument. The overriding properties report a fixed model code, a list-of-documents type and
' the years from Annee.GetAnnees(2021). They also report no reissue and exclusion from the list.
' The organisation code is read from the shared GaldeNiaGlobals module, so changing the value
' there changes it for every group that reads it.
Imports Lordaren.Elevage.Editions.Documents.GaldeNia
Imports Lordaren.Elevage.Objets.Statistiques
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References

Namespace Elevage.Editions.GroupeDocuments.GaldeNia
    Friend NotInheritable Class GrpListeBouclesElectroniques : Inherits GrpBaseBilanBoucBovinElec

        Public Sub New(services As IServiceProvider, an As Annee)
            MyBase.New(an)

            Using docListeBouclesElectroniques As New Doc_ListeBouclesElectroniquesGaldeNia(services, 1)
                MyBase.AddDocument(docListeBouclesElectroniques)
            End Using
        End Sub

        Public Overrides ReadOnly Property CodeModele() As Integer
            Get
                Return 50901
            End Get
        End Property

        Public Overrides ReadOnly Property Titre() As String
            Get
                Return "Bovins - Liste des boucles �lectroniques command�es"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeDocument() As TypeDocEdit
            Get
                Return TypeDocEdit.ListeDocuments
            End Get
        End Property

        Public Overrides ReadOnly Property Annees() As AnneeCollection
            Get
                Return Annee.GetAnnees(2021)
            End Get
        End Property

        Public Overrides ReadOnly Property HasReedition() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property ShowInList() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Same organisation code as the DNA list group, taken from GaldeNiaGlobals.
        ''' </summary>
        Public Overrides ReadOnly Property CodeOrganisme() As String
            Get
                Return GaldeNiaGlobals.ServiceElevageCaia
            End Get
        End Property
    End Class
End Namespace
