Imports Lordaren.Elevage.Editions.Documents.GaldeNia
Imports Lordaren.Elevage.Editions.Publipostages.GaldeNia
Imports Lordaren.Elevage.Objets.Arsoe
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References

Namespace Elevage.Editions.GroupeDocuments.GaldeNia
    ''' <summary>
    ''' Group for the list of bulls to DNA-test; mode and age limit are passed straight to its
    ''' single document.
    ''' </summary>
    Friend NotInheritable Class GrpListeTaureauxAdn
        Inherits GrpBaseCheptel

#Region " Constructeurs "

        ''' <summary>
        ''' Builds the base with the year and follow-up behaviour first, since Visual Basic requires
        ''' MyBase.New as the first statement, then creates and registers the group's only document
        ''' from the same year, mode and month limit.
        ''' </summary>
        Public Sub New(services As IServiceProvider, annee As Annee, mode As ModeEditionListeTaureauxAdn, limiteAgeMois As Integer, comportementSuivi As SuiviBehaviour)
            ' The follow-up behaviour goes to the base; ListeTaureauxAdn passes
            ' FacultatifDefautOui.
            MyBase.New(annee, comportementSuivi)
            ' The document receives the service provider and the year given here, so the group and
            ' its document always share one year.
            Using docListeTaureauxAdn As New Doc_ListeTaureauxAdn(services, 1, annee, mode, limiteAgeMois)
                MyBase.AddDocument(docListeTaureauxAdn)
            End Using
        End Sub

#End Region

#Region " Propri�t�s "

        ''' <summary>
        ''' None of the properties below reads the constructor's arguments, so their values are the
        ''' same for every instance.
        ''' </summary>
        Public Overrides ReadOnly Property CodeModele() As Integer
            Get
                Return 50201
            End Get
        End Property

        Public Overrides ReadOnly Property Titre() As String
            Get
                Return "C.P.B - Liste des taureaux � analyser en ADN"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeDocument() As TypeDocEdit
            Get
                Return TypeDocEdit.ListeDocuments
            End Get
        End Property

        Public Overrides ReadOnly Property Annees() As AnneeCollection
            Get
                ' Evaluated on each read by calling Annee.GetAnnees with 2016, independent of the
                ' year given to the constructor.
                Return Annee.GetAnnees(2016)
            End Get
        End Property

        Public Overrides ReadOnly Property HasReedition() As Boolean
            Get
                ' Reissuing is not offered for this group.
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property ShowInList() As Boolean
            Get
                ' Shown in the document list, unlike the ear-tag group.
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CodeOrganisme() As String
            Get
                ' The organisation code is read from a shared GaldeNiaGlobals value rather than
                ' stored per instance.
                Return GaldeNiaGlobals.ServiceElevageCaia
            End Get
        End Property

#End Region

    End Class
End Namespace
