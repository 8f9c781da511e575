' Stand-in for the GallaTor framework (GallaTor.Objets.Editions edition engine), which can't be
' had: a group of documents printed together, with its year and its follow-up behaviour.
Imports GallaTor.Objets.References

Namespace Objets.Editions

    ''' <summary>
    ''' Un groupe de documents, décrit dans la liste des éditions par ses propriétés.
    ''' </summary>
    Public MustInherit Class BaseGroupeDocuments(Of T)

        Private ReadOnly _Documents As New List(Of IDocumentEdition(Of T))

        Protected Sub New(annee As Annee, suiviBehaviour As SuiviBehaviour)
            Me.Annee = annee
            Me.SuiviBehaviour = suiviBehaviour
        End Sub

#Region " Propriétés "

        Public ReadOnly Property Annee As Annee
        Public ReadOnly Property SuiviBehaviour As SuiviBehaviour

        Public ReadOnly Property Documents As IReadOnlyList(Of IDocumentEdition(Of T))
            Get
                Return _Documents
            End Get
        End Property

        Public MustOverride ReadOnly Property CodeModele As Integer
        Public MustOverride ReadOnly Property Titre As String
        Public MustOverride ReadOnly Property TypeDocument As TypeDocEdit
        Public MustOverride ReadOnly Property Annees As AnneeCollection
        Public MustOverride ReadOnly Property HasReedition As Boolean
        Public MustOverride ReadOnly Property ShowInList As Boolean
        Public MustOverride ReadOnly Property CodeOrganisme As String

#End Region

        Protected Sub AddDocument(document As IDocumentEdition(Of T))
            ArgumentNullException.ThrowIfNull(document)
            _Documents.Add(document)
        End Sub

    End Class

End Namespace
