' Stand-in for the GallaTor framework (GallaTor.Objets.Editions edition engine), which can't be
' had: a document prints one entity from its template through the overridable steps below.
Imports GallaTor.Office.Interop

Namespace Objets.Editions

    ''' <summary>
    ''' Un document imprimé depuis un modèle : OnLoadingDocuments nomme le modèle, qui est ouvert,
    ''' puis OnDocumentBeginWriteData l'écrit et OnDocumentResetWrittenData le remet à zéro.
    ''' </summary>
    Public MustInherit Class BaseDocumentInterop(Of T, TDocument As {IInteropDocument, New})
        Implements IDocumentEdition(Of T), IDisposable

        Private _Document As TDocument

        Protected Sub New(nombreExemplaires As Integer)
            Me.NombreExemplaires = nombreExemplaires
        End Sub

#Region " Propriétés "

        Public MustOverride ReadOnly Property Description As String Implements IDocumentEdition(Of T).Description

        Public ReadOnly Property NombreExemplaires As Integer

        ''' <summary>Le dossier où les documents produits sont enregistrés.</summary>
        Protected MustOverride ReadOnly Property RepertoireSortie As String

#End Region

#Region " Méthodes "

        Protected Overridable Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
        End Sub

        Protected Overridable Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of T, TDocument))
        End Sub

        Protected Overridable Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of T, TDocument))
        End Sub

        ''' <summary>
        ''' Imprime <paramref name="entity"/> : annulé si Cancel, enregistré si Handled, sinon non
        ''' écrit, comme quand le document ne nomme aucun modèle.
        ''' </summary>
        Public Function Imprimer(entity As T, mode As ModeEditionDocument, editHistoView As IEditHistoSuivi) As ResultatImpression Implements IDocumentEdition(Of T).Imprimer
            Dim chargement As New LoadingDocumentsInteropEventArgs()
            OnLoadingDocuments(chargement)
            If String.IsNullOrEmpty(chargement.ModeleFileName) Then Return New ResultatImpression(entity, Description, Nothing, False)
            _Document = New TDocument()
            Try
                _Document.Ouvrir(chargement.ModeleFileName)
                Dim e As New DocumentWriteDataEventArgs(Of T, TDocument)(entity, _Document, mode, editHistoView)
                OnDocumentBeginWriteData(e)
                Dim fichier As String = Nothing
                If Not e.Cancel AndAlso e.Handled Then
                    Dim nom As String = $"{Path.GetFileNameWithoutExtension(chargement.ModeleFileName)} - {entity}.txt"
                    fichier = Path.Combine(RepertoireSortie, String.Join("_", nom.Split(Path.GetInvalidFileNameChars())))
                    _Document.Enregistrer(fichier, NombreExemplaires)
                End If
                OnDocumentResetWrittenData(New DocumentWriteDataEventArgs(Of T, TDocument)(entity, _Document, mode, editHistoView))
                Return New ResultatImpression(entity, Description, fichier, e.Cancel)
            Finally
                FermerDocument()
            End Try
        End Function

        Private Sub FermerDocument()
            If _Document IsNot Nothing Then _Document.Dispose()
            _Document = Nothing
        End Sub

        ''' <summary>Ferme le document resté ouvert ; le document reste utilisable.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            FermerDocument()
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

End Namespace
