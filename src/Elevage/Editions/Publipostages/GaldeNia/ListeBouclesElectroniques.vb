Imports Lordaren.Elevage.Editions.GroupeDocuments.GaldeNia
Imports Lordaren.Elevage.Objets.Statistiques
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References

Namespace Elevage.Editions.Publipostages.GaldeNia
    ''' <summary>Repr�sente la liste des boucles �lectroniques command�es par l'organisme (div. �lev.).</summary>
    Public NotInheritable Class ListeBouclesElectroniques : Inherits ElevageBaseMonoGroupPublipostage(Of BilanBoucBovinElec)
        Implements IEditionPonctuelle(Of BilanBoucBovinElec)

        ''' <summary>
        ''' Builds with no service provider and the year 1950; the Obsolete attribute steers callers
        ''' to the other overload.
        ''' </summary>
        <Obsolete("Cette surcharge de Sub New() ne doit pas �tre utilis�e directement.")>
        Public Sub New()
            Me.New(Nothing, New Annee(1950))
        End Sub

        Public Sub New(services As IServiceProvider, an As Annee)
            MyBase.New(New GrpListeBouclesElectroniques(services, an))
        End Sub

        ''' <summary>D�termine si les documents du group doivent �tre ouverts automatiquement lors de leur g�n�ration.</summary>
        ''' <value>True pour ouverture automatique, False sinon.</value>
        Protected Overrides ReadOnly Property OpenExternalApplicationOnEachElement() As Boolean
            Get
                ' Each generated document opens in its external application as soon as it is
                ' produced.
                Return True
            End Get
        End Property

        ''' <summary>Init ajout d'�l�ments pour autoriser le choix du document.</summary>
        ''' <value><b>False.</b></value>
        Protected Overrides ReadOnly Property AllowChooseDocuments() As Boolean
            Get
                ' The group has a single document, so the user is never asked to pick one.
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Loading from edit history is refused with NotSupportedException, in line with
        ''' HasReedition returning False on the group.
        ''' </summary>
        Protected Overrides Function LoadEntity(edit As IEditHisto) As BilanBoucBovinElec
            Throw New NotSupportedException("La fonction LoadEntity(edit As IEditHisto) n'est pas support�e par le publipostage <" & NameOf(ListeBouclesElectroniques) & ">.")
        End Function

        ''' <summary>
        ''' Elements are only added one at a time; this class has no mass search.
        ''' </summary>
        Public Sub AjouterElement(entity As BilanBoucBovinElec) Implements IEditionPonctuelle(Of BilanBoucBovinElec).AjouterElement
            MyBase.InternalAjouterElement(entity)
        End Sub

        Public Sub SupprimerElement(entity As BilanBoucBovinElec) Implements IEditionPonctuelle(Of BilanBoucBovinElec).SupprimerElement
            MyBase.InternalSupprimerElement(entity)
        End Sub
    End Class
End Namespace
