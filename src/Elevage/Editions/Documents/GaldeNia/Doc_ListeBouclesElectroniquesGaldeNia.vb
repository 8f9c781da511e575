' Produces a Word listing of ordered electronic cattle tags from a BilanBoucBovinElec record,
' filled into a fixed template. When documents load, the template path is set; when writing
' begins, the record's period, herd number and two totals go to the inherited WriteDocument
' method.
Imports System.IO

Imports GallaTor.Objets.Editions
Imports GallaTor.Domain
Imports GallaTor.Domain.Entities
Imports GallaTor.Objets
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions.Documents.Bovins
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.Statistiques

Namespace Elevage.Editions.Documents.GaldeNia

    ''' <summary>
    ''' Edition statistique de liste de boucles électroniques commandées (bovins).
    ''' </summary>
    Friend NotInheritable Class Doc_ListeBouclesElectroniquesGaldeNia
        Inherits BaseDetailBoucleElecBovin(Of BilanBoucBovinElec)

#Region "Constructeurs"

        Public Sub New(services As IServiceProvider, nombreExemplaires As Integer)
            MyBase.New(services, nombreExemplaires)
        End Sub

#End Region

#Region "Propriétés"

        Public Overrides ReadOnly Property Description As String
            Get
                Description = "Liste détaillée boucle élec. bovines"
            End Get
        End Property

#End Region

#Region "Méthodes"

        Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            ' The base handler runs first, so the template file name set below replaces any name
            ' the base may have put in e.
            MyBase.OnLoadingDocuments(e)

            ' The template is taken from the Bovins subfolder of ModeleDirectory.
            e.ModeleFileName = Path.Combine(Me.ModeleDirectory.FullName, "Bovins", "LANRANEX - Liste boucles électroniques commandées.doc")
        End Sub

        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of BilanBoucBovinElec, GallaTor.Office.Interop.WordDocument))
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            MyBase.OnDocumentBeginWriteData(e)

            Dim bilan = e.DataEntity
            ' The period is built from the record's own start and end dates.
            Dim periode = New Periode(bilan.DateDebutPeriode, bilan.DateFinPeriode)

            ' e.Handled is set only when WriteDocument returns True; otherwise e keeps whatever
            ' Handled value the base handler left.
            If Me.WriteDocument(e, bilan, bilan.NumeroCheptel, periode, bilan.NombreTotalN10, bilan.NombreTotalR2) Then
                e.Handled = True
            End If
        End Sub

#End Region

    End Class

End Namespace
