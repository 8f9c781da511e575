' Stand-in for Word (GallaTor.Office.Interop), which can't be had: a template is a file that
' must exist, form fields keep their values, and saving writes a text file with the template's
' name, then each field and its value in the order written.
Namespace Office.Interop

    ''' <summary>Un document ouvert sur un modèle, rempli puis enregistré.</summary>
    Public Interface IInteropDocument : Inherits IDisposable
        Sub Ouvrir(modeleFileName As String)
        Sub Enregistrer(fileName As String, nombreExemplaires As Integer)
    End Interface

    ''' <summary>
    ''' Un document Word ouvert sur un modèle.
    ''' </summary>
    Public NotInheritable Class WordDocument
        Implements IInteropDocument

        Private _Modele As String
        Private ReadOnly _Champs As New List(Of KeyValuePair(Of String, String))

        ''' <summary>Ouvre le modèle ; un modèle absent échoue comme dans Word.</summary>
        Public Sub Ouvrir(modeleFileName As String) Implements IInteropDocument.Ouvrir
            If String.IsNullOrEmpty(modeleFileName) OrElse Not File.Exists(modeleFileName) Then
                Throw New FileNotFoundException($"Le modèle « {modeleFileName} » est introuvable.", modeleFileName)
            End If
            _Modele = modeleFileName
            _Champs.Clear()
        End Sub

        ''' <summary>Donne sa valeur au champ de formulaire <paramref name="nom"/>.</summary>
        Public Sub FormFieldSetValue(nom As String, valeur As String)
            Dim index As Integer = _Champs.FindIndex(Function(existant) existant.Key = nom)
            Dim champ As New KeyValuePair(Of String, String)(nom, valeur)
            If index < 0 Then
                _Champs.Add(champ)
            Else
                _Champs(index) = champ
            End If
        End Sub

        ''' <summary>Écrit le document : le nom du modèle, les exemplaires, puis chaque champ.</summary>
        Public Sub Enregistrer(fileName As String, nombreExemplaires As Integer) Implements IInteropDocument.Enregistrer
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName)))
            Dim lignes As New List(Of String) From {Path.GetFileName(_Modele), $"Exemplaires : {nombreExemplaires}"}
            lignes.AddRange(_Champs.Select(Function(champ) $"{champ.Key} : {champ.Value}"))
            File.WriteAllLines(fileName, lignes)
        End Sub

        ''' <summary>Ferme le document.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _Modele = Nothing
            _Champs.Clear()
        End Sub

    End Class

End Namespace
