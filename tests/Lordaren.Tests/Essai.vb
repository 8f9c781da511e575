Imports System.Text.Json
Imports GallaTor.Objets.Editions
Imports Lordaren.Core.Donnees
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Extensions.DependencyInjection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Les données d'un test, écrites dans un fichier à part, et le démarrage qui les lit.
''' </summary>
Public NotInheritable Class Essai

    Private ReadOnly _Sortie As String = Directory.CreateTempSubdirectory("lordaren").FullName

    ''' <summary>Écrit les données et les charge comme le démarrage.</summary>
    Public Sub New(donnees As Dictionary(Of String, Object))
        Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("fr-FR")
        Dim fichier As String = Path.Combine(_Sortie, "donnees.json")
        File.WriteAllText(fichier, JsonSerializer.Serialize(donnees))
        BaseDonnees.Charger(fichier)
        Dim configuration As IConfiguration = New ConfigurationBuilder().AddInMemoryCollection(
            New Dictionary(Of String, String) From {{"Lordaren:Modeles", "Modeles"}, {"Lordaren:Sortie", _Sortie}}).Build()
        Services = New ServiceCollection().AddSingleton(Of System.IO.Abstractions.IFileSystem, System.IO.Abstractions.FileSystem)().
            AddSingleton(configuration).BuildServiceProvider()
    End Sub

    Public ReadOnly Property Services As IServiceProvider

    ''' <summary>Lance la commande avec <paramref name="reponses"/> sur l'entrée standard ; rend les résultats et ce qui est affiché, erreurs comprises.</summary>
    Public Function LancerEnRepondant(reponses As String, ParamArray args As String()) As (Resultats As IList(Of ResultatImpression), Console As String)
        Dim sortie As New StringWriter()
        Dim ancienneSortie As TextWriter = Console.Out
        Dim ancienneErreur As TextWriter = Console.Error
        Console.SetIn(New StringReader(reponses))
        Console.SetOut(sortie)
        Console.SetError(sortie)
        Try
            Return (Program.Executer(Services, args), sortie.ToString())
        Finally
            Console.SetOut(ancienneSortie)
            Console.SetError(ancienneErreur)
        End Try
    End Function

    ''' <summary>Lance la commande, sans réponse sur l'entrée standard.</summary>
    Public Function Lancer(ParamArray args As String()) As IList(Of ResultatImpression)
        Return LancerEnRepondant("", args).Resultats
    End Function

    ''' <summary>Le texte du seul document produit.</summary>
    Public Shared Function Texte(resultats As IList(Of ResultatImpression)) As String
        Return File.ReadAllText(Assert.Single(resultats).Fichier)
    End Function

#Region " Données "

    ''' <summary>Un objet JSON fait des paires nom, valeur.</summary>
    Public Shared Function O(ParamArray paires As Object()) As Dictionary(Of String, Object)
        Dim objet As New Dictionary(Of String, Object)
        For i As Integer = 0 To paires.Length - 1 Step 2
            objet.Add(CStr(paires(i)), paires(i + 1))
        Next
        Return objet
    End Function

    ''' <summary>L'objet, dont les paires données remplacent ou complètent les propriétés.</summary>
    Public Shared Function Avec(objet As Dictionary(Of String, Object), ParamArray paires As Object()) As Dictionary(Of String, Object)
        For Each paire As KeyValuePair(Of String, Object) In O(paires)
            objet(paire.Key) = paire.Value
        Next
        Return objet
    End Function

    Public Shared Function Numero(type As String, numeroDetenteur As String) As Dictionary(Of String, Object)
        Return O("TypeTiers", type, "NumeroDetenteur", numeroDetenteur)
    End Function

    Public Shared Function An(valeur As Integer) As Dictionary(Of String, Object)
        Return O("Valeur", valeur)
    End Function

    ''' <summary>Un cheptel de Rennes, ses adresses et les propriétés données en plus.</summary>
    Public Shared Function UnCheptel(numeroDetenteur As String, ParamArray paires As Object()) As Dictionary(Of String, Object)
        Return Avec(O("NumeroTiers", Numero("Cheptel", numeroDetenteur), "Destinataire1", "GAEC " & numeroDetenteur,
                      "AdresseVoie", "1 rue du Cheptel", "CodePostalCommune", "35000 RENNES",
                      "AdresseFacturation", O("Destinataire1", "FACTURATION " & numeroDetenteur, "AdresseVoie", "2 rue de la Facture", "CodePostalCommune", "35700 RENNES"),
                      "AdresseSite", O("TypeExploitationBdni", "10"), "InfoCheptel", O("EstAdherantFiliation", True),
                      "Productions", {O("Code", "B", "DateDebut", New Date(2000, 1, 1))}), paires)
    End Function

#End Region

End Class
