' Stand-in for the GallaTor framework (GallaTor.Objets.Editions), which can't be had:
' the enums, interfaces and event arguments that Lordaren's editions use.
Imports System.ComponentModel

Namespace Objets.Editions

    ''' <summary>Ce pour quoi un document est imprimé.</summary>
    Public Enum ModeEditionDocument
        Creation
        Apercu
        Historique
        Reimpression
        Consultation
        ResultatSimulation
    End Enum

    ''' <summary>Si l'édition est enregistrée dans l'historique après une création.</summary>
    Public Enum SuiviBehaviour
        Aucun
        FacultatifDefautOui
    End Enum

    Public Enum TypeDocEdit
        ListeDocuments
    End Enum

    ''' <summary>Un envoi d'une édition : sa date et son rang (0 pour le premier).</summary>
    Public Interface IEditHistoSuivi
        ReadOnly Property DateHeureEdition As Date
        ReadOnly Property Rang As Byte
    End Interface

    ''' <summary>Une édition de l'historique, avec ses envois.</summary>
    Public Interface IEditHisto
        ReadOnly Property DernierSuivi As IEditHistoSuivi
    End Interface

    ''' <summary>Un publipostage dont les éléments s'ajoutent un à un.</summary>
    Public Interface IEditionPonctuelle(Of T)
        Sub AjouterElement(entity As T)
        Sub SupprimerElement(entity As T)
    End Interface

    ''' <summary>Un document qui s'imprime pour une entité.</summary>
    Public Interface IDocumentEdition(Of T)
        ReadOnly Property Description As String
        Function Imprimer(entity As T, mode As ModeEditionDocument, editHistoView As IEditHistoSuivi) As ResultatImpression
    End Interface

    ''' <summary>Le nom du modèle à ouvrir, que le document fixe.</summary>
    Public NotInheritable Class LoadingDocumentsInteropEventArgs : Inherits EventArgs
        Public Property ModeleFileName As String
    End Class

    ''' <summary>
    ''' L'écriture d'une entité dans un document : Cancel pour ne rien produire, Handled quand le
    ''' document est écrit.
    ''' </summary>
    Public NotInheritable Class DocumentWriteDataEventArgs(Of T, TDocument) : Inherits CancelEventArgs

        Public Sub New(dataEntity As T, document As TDocument, modeEdition As ModeEditionDocument, editHistoView As IEditHistoSuivi)
            Me.DataEntity = dataEntity
            Me.Document = document
            Me.ModeEdition = modeEdition
            Me.EditHistoView = editHistoView
        End Sub

        Public ReadOnly Property DataEntity As T
        Public ReadOnly Property Document As TDocument
        Public ReadOnly Property ModeEdition As ModeEditionDocument
        ''' <summary>L'envoi de l'historique réimprimé, s'il y en a un.</summary>
        Public ReadOnly Property EditHistoView As IEditHistoSuivi
        Public Property Handled As Boolean

    End Class

    ''' <summary>Ce qu'a donné l'impression d'un document pour un élément.</summary>
    Public NotInheritable Class ResultatImpression

        Public Sub New(element As Object, document As String, fichier As String, annule As Boolean)
            Me.Element = element
            Me.Document = document
            Me.Fichier = fichier
            Me.Annule = annule
        End Sub

        Public ReadOnly Property Element As Object
        Public ReadOnly Property Document As String
        ''' <summary>Le fichier produit, ou Nothing.</summary>
        Public ReadOnly Property Fichier As String
        Public ReadOnly Property Annule As Boolean

        ''' <summary>Le fichier produit, « annulé » ou « non écrit ».</summary>
        Public Overrides Function ToString() As String
            If Fichier IsNot Nothing Then Return Fichier
            Return If(Annule, "annulé", "non écrit")
        End Function

    End Class

End Namespace
