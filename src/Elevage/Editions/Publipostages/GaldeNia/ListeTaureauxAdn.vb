' Publishes one GrpListeTaureauxAdn document group per herd (Cheptel). Herds arrive either one at
' a time through AjouterElement or in bulk through RechercheEditMasse. The constructor wraps a
' single group built with ModeEditionListeTaureauxAdn.ToutCheptel, the value 24 and
' SuiviBehaviour.FacultatifDefautOui. Bulk search loads candidate herds and hands them to
' InternalRechercheMasseResult. CheckElementValidity screens each herd, asking the user about
' recent editions, before deferring to the base check. Reloading from history returns the herd
' linked to the EditHistoElevage record.
Imports Lordaren.Elevage.Editions.Documents.GaldeNia
Imports Lordaren.Elevage.Editions.GroupeDocuments.GaldeNia
Imports Lordaren.Elevage.Objets.Arsoe
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References

Namespace Elevage.Editions.Publipostages.GaldeNia
    Public NotInheritable Class ListeTaureauxAdn : Inherits ElevageBaseMonoGroupPublipostage(Of Cheptel)
        Implements IEditionPonctuelle(Of Cheptel)
        Implements IEditionMasseElevage

        <Obsolete("Cette surcharge de Sub New() ne doit pas �tre utilis�e directement.")>
        Public Sub New()
            Me.New(Nothing, New Annee(1950))
        End Sub

        Public Sub New(services As IServiceProvider, annee As Annee)
            MyBase.New(New GrpListeTaureauxAdn(services, annee, ModeEditionListeTaureauxAdn.ToutCheptel, 24, SuiviBehaviour.FacultatifDefautOui))
        End Sub

        Protected Overrides ReadOnly Property AllowChooseDocuments() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property ShowInList() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function LoadEntity(edit As IEditHisto) As Cheptel
            ArgumentNullException.ThrowIfNull(edit)
            ' The cast throws InvalidCastException when the history entry is not an
            ' EditHistoElevage.
            Return CType(edit, EditHistoElevage).LinkedCheptel
        End Function

        Public Sub RechercheEditMasse(maxRecords As Integer, dept As Departement, estAdherantHcp As Boolean, estAdherantCpl As Boolean, estAdherantCpv As Boolean, estAdherantCplv As Boolean) Implements IEditionMasseElevage.RechercheEditMasse
            ' Cursor and status are restored only after InternalRechercheMasseResult returns, so
            ' the wait indicator covers both the load and the handling of its results.
            Me.ParentCursorSetHourglass()
            Me.ParentStatusSetInfo(GallaTor.UI.Core.FormIcons.Loupe, "Recherche des cheptels restant � �diter en masse ...")
            ' The cutoff is six months before now, the same window CheckElementValidity uses when
            ' it warns. The adherence flags are passed in Cpl, Cpv, Hcp, Cplv order, which differs
            ' from this method's own parameter order.
            Dim cols As CheptelCollection = CheptelCollection.LoadForEcbListeTaureauxSaillie(maxRecords, MyBase.CodeModele,
                                                                                             Date.Now.AddMonths(-6), dept,
                                                                                             estAdherantCpl, estAdherantCpv, estAdherantHcp, estAdherantCplv, True, Nothing, Nothing,
                                                                                             Nothing, 1, 9999, Nothing)
            MyBase.InternalRechercheMasseResult(cols)
            Me.ParentCursorSetDefaut()
            Me.ParentResetAllStatusInfo()
        End Sub

        Public Sub AjouterElement(entity As Cheptel) Implements IEditionPonctuelle(Of Cheptel).AjouterElement
            MyBase.InternalAjouterElement(entity)
        End Sub

        Protected Overrides Function CheckElementValidity(entity As Cheptel) As Boolean
            ArgumentNullException.ThrowIfNull(entity)
            ' A herd is rejected without any message when it has no active production "B", when
            ' its BDNI exploitation type is not "10", or when it is not a filiation member.
            If entity.GetProductionActive("B") Is Nothing Or entity.AdresseSite.TypeExploitationBdni <> "10" Then Return False
            If Not entity.InfoCheptel.EstAdherantFiliation Then Return False

            ' Only the first history entry with this model code edited within six months triggers
            ' a prompt. Answering No rejects the herd, and Yes leaves the loop so no second prompt
            ' appears. For example, an entry edited two months ago prompts, while one edited seven
            ' months ago is skipped and scanning continues.
            Dim cols As EditHistoElevageCollection = EditHistoElevageCollection.Load(entity)
            If cols IsNot Nothing Then
                For Each edit As EditHistoElevage In cols
                    If edit.CodeModele = MyBase.CodeModele Then
                        Dim dateEdition As Date = edit.DernierSuivi.DateHeureEdition
                        If dateEdition > Date.Now.AddMonths(-6) Then
                            If GallaTor.UI.Core.UserMessage.MessageQuestion(GallaTor.UI.Core.MessageQuestionType.ConfirmationOuiNon, "Avertissement !", "Le cheptel " & entity.FormattedNumeroTiers & " a d�j� eu une �dition de ce document il y a moins de 6 mois. " &
                                                                   "Cette �dition a �t� r�alis�e par la derni�re fois : " & dateEdition.ToShortDateString & "." & Environment.NewLine &
                                                                   "Voulez-vous �diter quand m�me ce document ?") = GallaTor.UI.Core.UserMessageResponse.Non Then
                                Return False
                            End If
                            Exit For
                        End If
                    End If
                Next
            End If
            ' Passing the local checks still leaves the final decision to the base validation.
            Return MyBase.CheckElementValidity(entity)
        End Function

        Public Sub SupprimerElement(entity As Cheptel) Implements IEditionPonctuelle(Of Cheptel).SupprimerElement
            MyBase.InternalSupprimerElement(entity)
        End Sub
    End Class
End Namespace
