Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.Json.Serialization.Metadata
Imports Lordaren.Core.Entities
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.Statistiques
Imports Lordaren.Facturation.Objets

Namespace Core.Donnees

    ''' <summary>
    ''' Les données de Lordaren, lues depuis le fichier JSON ; une édition enregistrée y est réécrite.
    ''' </summary>
    Public NotInheritable Class BaseDonnees

        ''' <summary>
        ''' Built once and used for both reading and writing, so the file is read by the same rules
        ''' it is written with.
        ''' </summary>
        Private Shared ReadOnly _Options As JsonSerializerOptions = CreerOptions()
        ''' <summary>
        ''' Set only by Charger; as a private field it is left out of the JSON, so the path never
        ''' goes into the file.
        ''' </summary>
        Private _Chemin As String

#Region " Propriétés "

        ''' <summary>Les données chargées au démarrage.</summary>
        Public Shared Property Courant As BaseDonnees

        Public Property Cheptels As New List(Of Cheptel)
        Public Property Tiers As New List(Of Tiers)
        Public Property TypesCotisation As New List(Of TypeCotisation)
        Public Property Factures As New List(Of Facture)
        Public Property Commandes As New List(Of Commande)
        Public Property Cotisations As New List(Of Cotisation)
        Public Property AdhesionsPrelAuto As New List(Of AdhesionPrelAuto)
        Public Property CalculsUbe As New List(Of CalculUbe)
        Public Property EditionsElevage As New List(Of EditHistoElevage)

        ''' <summary>Les cheptels, puis les autres tiers.</summary>
        Public ReadOnly Property TousLesTiers As IEnumerable(Of Tiers)
            Get
                ' Cheptel inherits Tiers, so the cast holds; cheptels come first, so a search
                ' finds a cheptel before any other tiers with an equal number.
                Return Cheptels.Cast(Of Tiers)().Concat(Tiers)
            End Get
        End Property

#End Region

#Region " Méthodes "

        ''' <summary>Lit le fichier <paramref name="chemin"/>, qui devient les données courantes.</summary>
        Public Shared Function Charger(chemin As String) As BaseDonnees
            ArgumentNullException.ThrowIfNull(chemin)
            Dim donnees As BaseDonnees = JsonSerializer.Deserialize(Of BaseDonnees)(File.ReadAllText(chemin), _Options)
            ' Kept so that Enregistrer writes back to the file just read; only an instance from
            ' Charger has it.
            donnees._Chemin = chemin
            ' Code that reads BaseDonnees.Courant, such as the edition history and the cheptel
            ' selection, sees these data only after this call.
            Courant = donnees
            Return donnees
        End Function

        ''' <summary>Réécrit le fichier d'où les données ont été lues.</summary>
        Public Sub Enregistrer()
            File.WriteAllText(_Chemin, JsonSerializer.Serialize(Me, _Options))
        End Sub

        Public Function TrouverTiers(numero As NumeroTiers) As Tiers
            ' Equality covers both type and holder number, so an equal holder number under another
            ' type does not match; Nothing when no tiers matches.
            Return TousLesTiers.FirstOrDefault(Function(tiers) tiers.NumeroTiers.Equals(numero))
        End Function

        Private Shared Function CreerOptions() As JsonSerializerOptions
            Dim resolver As New DefaultJsonTypeInfoResolver()
            resolver.Modifiers.Add(AddressOf IgnorerProprietesCalculees)
            Dim options As New JsonSerializerOptions With {.WriteIndented = True, .TypeInfoResolver = resolver}
            options.Converters.Add(New JsonStringEnumConverter())
            Return options
        End Function

        ''' <summary>Les propriétés calculées ne s'écrivent pas ; une année s'écrit par sa valeur.</summary>
        Private Shared Sub IgnorerProprietesCalculees(info As JsonTypeInfo)
            ' A property stays only if it has a setter or a constructor parameter, so get-only
            ' ones such as TousLesTiers are not written. The matches are copied to a list first so
            ' that removing them does not change the sequence being walked.
            For Each propriete As JsonPropertyInfo In info.Properties.Where(Function(p) p.Set Is Nothing AndAlso p.AssociatedParameter Is Nothing).ToList()
                info.Properties.Remove(propriete)
            Next
        End Sub

#End Region

    End Class

End Namespace
