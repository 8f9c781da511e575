Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports Lordaren.Core.Donnees
Imports Lordaren.Core.Editions
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.Documents.Bovins

    ''' <summary>
    ''' Base des listes détaillées des boucles électroniques bovines commandées par un cheptel.
    ''' </summary>
    Public MustInherit Class BaseDetailBoucleElecBovin(Of T)
        Inherits LordarenWordDocument(Of T)

        Protected Sub New(services As IServiceProvider, nombreExemplaires As Integer)
            MyBase.New(services, nombreExemplaires)
        End Sub

        ''' <summary>
        ''' Écrit le cheptel, la période, les totaux et une ligne par boucle commandée dans la
        ''' période ; False, sans rien écrire, quand le cheptel n'en a commandé aucune.
        ''' </summary>
        Protected Function WriteDocument(e As DocumentWriteDataEventArgs(Of T, WordDocument), entity As T, numeroCheptel As String, periode As Periode,
                                         nombreTotalN10 As Integer, nombreTotalR2 As Integer) As Boolean
            ArgumentNullException.ThrowIfNull(e)
            ArgumentNullException.ThrowIfNull(periode)
            Dim cheptel As Cheptel = BaseDonnees.Courant.Cheptels.First(Function(c) c.NumeroTiers.NumeroDetenteur = numeroCheptel)
            Dim boucles As IList(Of BoucleElectronique) = cheptel.GetBouclesCommandees(periode)
            If boucles.Count = 0 Then Return False

            EcrireCheptel(e.Document, cheptel)
            With e.Document
                .FormFieldSetValue("DateDebut", periode.DateDebut.ToShortDateString())
                .FormFieldSetValue("DateFin", periode.DateFin.ToShortDateString())
                .FormFieldSetValue("NombreTotalN10", nombreTotalN10.ToNumberString)
                .FormFieldSetValue("NombreTotalR2", nombreTotalR2.ToNumberString)
                For i As Integer = 0 To boucles.Count - 1
                    .FormFieldSetValue($"Boucle{i + 1}", $"{boucles(i).NumeroBoucle} - {boucles(i).TypeBoucle} - {boucles(i).DateCommande.ToShortDateString()}")
                Next
            End With
            Return True
        End Function

    End Class

End Namespace
