' Stand-in for the GallaTor framework (GallaTor.Objets.Editions edition engine), which can't be
' had: a mailing of one group of documents over a list of elements, on the console.
Imports GallaTor.Objets.References
Imports GallaTor.UI.Core

Namespace Objets.Editions

    ''' <summary>
    ''' Un publipostage : chaque élément de la liste est imprimé dans chaque document du groupe.
    ''' </summary>
    Public MustInherit Class BaseMonoGroupPublipostage(Of T)

        Private ReadOnly _Elements As New List(Of T)

        Protected Sub New(groupe As BaseGroupeDocuments(Of T))
            ArgumentNullException.ThrowIfNull(groupe)
            Me.Groupe = groupe
        End Sub

#Region " Propriétés "

        Public ReadOnly Property Groupe As BaseGroupeDocuments(Of T)

        Public ReadOnly Property Elements As IReadOnlyList(Of T)
            Get
                Return _Elements
            End Get
        End Property

        Public ReadOnly Property CodeModele As Integer
            Get
                Return Groupe.CodeModele
            End Get
        End Property

        Public ReadOnly Property Titre As String
            Get
                Return Groupe.Titre
            End Get
        End Property

        Public ReadOnly Property CodeOrganisme As String
            Get
                Return Groupe.CodeOrganisme
            End Get
        End Property

        Public ReadOnly Property Annees As AnneeCollection
            Get
                Return Groupe.Annees
            End Get
        End Property

        Public ReadOnly Property HasReedition As Boolean
            Get
                Return Groupe.HasReedition
            End Get
        End Property

        Public ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return Groupe.TypeDocument
            End Get
        End Property

        Public Overridable ReadOnly Property ShowInList As Boolean
            Get
                Return Groupe.ShowInList
            End Get
        End Property

        ''' <summary>Si l'utilisateur choisit les documents à imprimer.</summary>
        Protected Overridable ReadOnly Property AllowChooseDocuments As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>Si chaque document produit est ouvert.</summary>
        Protected Overridable ReadOnly Property OpenExternalApplicationOnEachElement As Boolean
            Get
                Return False
            End Get
        End Property

#End Region

#Region " Éléments "

        ''' <summary>L'entité d'une édition de l'historique, pour la réimprimer.</summary>
        Protected MustOverride Function LoadEntity(edit As IEditHisto) As T

        ''' <summary>Un élément n'est ajouté qu'une fois.</summary>
        Protected Overridable Function CheckElementValidity(entity As T) As Boolean
            Return Not _Elements.Contains(entity)
        End Function

        Protected Sub InternalAjouterElement(entity As T)
            If CheckElementValidity(entity) Then _Elements.Add(entity)
        End Sub

        Protected Sub InternalSupprimerElement(entity As T)
            _Elements.Remove(entity)
        End Sub

        ''' <summary>Chaque élément trouvé est ajouté comme par InternalAjouterElement.</summary>
        Protected Sub InternalRechercheMasseResult(entities As IEnumerable(Of T))
            ArgumentNullException.ThrowIfNull(entities)
            For Each entity As T In entities
                InternalAjouterElement(entity)
            Next
        End Sub

#End Region

#Region " Impression "

        ''' <summary>
        ''' Imprime chaque élément dans chaque document ; après une création, l'édition est
        ''' enregistrée selon le SuiviBehaviour du groupe, si <paramref name="avecSuivi"/>.
        ''' </summary>
        Public Function Imprimer(mode As ModeEditionDocument, Optional avecSuivi As Boolean = True) As IList(Of ResultatImpression)
            Dim documents As IEnumerable(Of IDocumentEdition(Of T)) = Groupe.Documents
            If AllowChooseDocuments AndAlso Groupe.Documents.Count > 1 Then
                documents = documents.Where(Function(document) UserMessage.MessageQuestion(MessageQuestionType.ConfirmationOuiNon, "Documents", $"Imprimer « {document.Description} » ?") = UserMessageResponse.Oui).ToList()
            End If
            Dim resultats As New List(Of ResultatImpression)
            For Each element As T In _Elements
                Dim resultatsElement As IList(Of ResultatImpression) = ImprimerElement(element, documents, mode, Nothing)
                resultats.AddRange(resultatsElement)
                If mode = ModeEditionDocument.Creation AndAlso avecSuivi AndAlso Groupe.SuiviBehaviour <> SuiviBehaviour.Aucun AndAlso
                   resultatsElement.Any(Function(resultat) resultat.Fichier IsNot Nothing) Then
                    EnregistrerSuivi(element)
                End If
            Next
            Return resultats
        End Function

        ''' <summary>Réimprime l'entité d'une édition de l'historique, avec son dernier envoi.</summary>
        Public Function Reimprimer(edit As IEditHisto) As IList(Of ResultatImpression)
            Dim entity As T = LoadEntity(edit)
            Return ImprimerElement(entity, Groupe.Documents, ModeEditionDocument.Historique, edit.DernierSuivi)
        End Function

        Private Function ImprimerElement(element As T, documents As IEnumerable(Of IDocumentEdition(Of T)), mode As ModeEditionDocument, vue As IEditHistoSuivi) As IList(Of ResultatImpression)
            Dim resultats As New List(Of ResultatImpression)
            For Each document As IDocumentEdition(Of T) In documents
                Dim resultat As ResultatImpression = document.Imprimer(element, mode, vue)
                If resultat.Fichier IsNot Nothing AndAlso OpenExternalApplicationOnEachElement Then
                    Console.WriteLine($"Ouverture de {resultat.Fichier}")
                End If
                resultats.Add(resultat)
            Next
            Return resultats
        End Function

        ''' <summary>Enregistre l'édition de <paramref name="entity"/> dans l'historique.</summary>
        Protected MustOverride Sub EnregistrerSuivi(entity As T)

#End Region

#Region " Fenêtre parente "

        Protected Sub ParentCursorSetHourglass()
            Console.WriteLine("Patientez…")
        End Sub

        Protected Sub ParentCursorSetDefaut()
            Console.WriteLine("Prêt.")
        End Sub

        Protected Sub ParentStatusSetInfo(icone As FormIcons, texte As String)
            Console.WriteLine($"[{icone}] {texte}")
        End Sub

        Protected Sub ParentResetAllStatusInfo()
            Console.WriteLine("[Statut effacé]")
        End Sub

#End Region

    End Class

End Namespace
