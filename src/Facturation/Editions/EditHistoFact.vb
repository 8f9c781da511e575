Imports GallaTor.Objets.Editions

Namespace Facturation.Editions

    ''' <summary>Un envoi d'une édition de facture : sa date et son rang (0 pour l'appel).</summary>
    Public Class EditHistoSuiviFact
        Implements IEditHistoSuivi

        Public Property DateHeureEdition As Date Implements IEditHistoSuivi.DateHeureEdition
        Public Property Rang As Byte Implements IEditHistoSuivi.Rang
    End Class

    ''' <summary>
    ''' Les envois d'une édition de facture.
    ''' </summary>
    Public NotInheritable Class EditHistoSuiviFactCollection : Inherits List(Of EditHistoSuiviFact)

        Public Shared Function NewInstance(suivis As IEnumerable(Of EditHistoSuiviFact)) As EditHistoSuiviFactCollection
            Dim cols As New EditHistoSuiviFactCollection()
            cols.AddRange(suivis)
            Return cols
        End Function

    End Class

    ''' <summary>
    ''' Une édition d'une facture (appel de cotisation, lettre d'anomalie) et ses envois.
    ''' </summary>
    Public Class EditHistoFact
        Implements IEditHisto

        Public Property Suivis As New EditHistoSuiviFactCollection

        ''' <summary>L'envoi du rang le plus haut.</summary>
        Public ReadOnly Property DernierSuivi As IEditHistoSuivi Implements IEditHisto.DernierSuivi
            Get
                Return Suivis.OrderBy(Function(suivi) suivi.Rang).LastOrDefault()
            End Get
        End Property

        ''' <summary>Le premier envoi.</summary>
        Public ReadOnly Property SuiviInitial As IEditHistoSuivi
            Get
                Return Suivis.OrderBy(Function(suivi) suivi.Rang).FirstOrDefault()
            End Get
        End Property

    End Class

End Namespace
