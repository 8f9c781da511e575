Imports System.Globalization
Imports System.IO
Imports System.IO.Abstractions
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports Lordaren.Core.Donnees
Imports Lordaren.Core.Entities
Imports Lordaren.Elevage.Editions.Publipostages.GaldeNia
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.Statistiques
Imports Lordaren.Facturation.Editions.Documents.GaldeNia
Imports Lordaren.Facturation.Objets
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Extensions.DependencyInjection

''' <summary>
''' Le démarrage de Lordaren : lit les réglages et les données, puis lance une commande.
''' </summary>
Public Module Program

    ''' <summary>
    ''' These options take no value. Any other argument starting with -- consumes the next argument
    ''' as its value.
    ''' </summary>
    Private ReadOnly Drapeaux As String() = {"--sans-suivi", "--hcp", "--cpl", "--cpv", "--cplv"}

#Region " Démarrage "

    ''' <summary>
    ''' Imprime, pour chaque élément et document, le fichier produit, « annulé » ou « non écrit » ;
    ''' une erreur de l'utilisateur ou un refus donne une ligne sur la sortie d'erreur et le code 1.
    ''' </summary>
    Public Function Main(args As String()) As Integer
        ' The culture is set both as the default for new threads and for the current one. All
        ' current-culture formatting, such as the percentage labels of Cotisation, therefore uses
        ' French conventions.
        Dim culture As CultureInfo = CultureInfo.GetCultureInfo("fr-FR")
        CultureInfo.DefaultThreadCurrentCulture = culture
        CultureInfo.CurrentCulture = culture
        ' appsettings.json must exist next to the executable. Environment variables are added
        ' after it, so they override its keys; Lordaren__Donnees overrides Lordaren:Donnees.
        Dim configuration As IConfiguration = New ConfigurationBuilder().SetBasePath(AppContext.BaseDirectory).
            AddJsonFile("appsettings.json").AddEnvironmentVariables().Build()
        ' Registers the file system and the configuration as singletons; commands pass this
        ' provider to every list and document they build.
        Dim services As IServiceProvider = New ServiceCollection().AddSingleton(Of IFileSystem, FileSystem)().
            AddSingleton(configuration).BuildServiceProvider()
        ' Only loading and executing are inside the Try. A configuration or service-building
        ' failure propagates instead of producing exit code 1.
        Try
            ' Must run before Executer, because every lookup reads BaseDonnees.Courant.
            ' Path.Combine returns the configured path unchanged when it is absolute.
            BaseDonnees.Charger(Path.Combine(AppContext.BaseDirectory, configuration("Lordaren:Donnees")))
            For Each resultat As ResultatImpression In Executer(services, args)
                Console.WriteLine($"{resultat.Element} | {resultat.Document} : {resultat}")
            Next
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>Lance la commande que nomme le premier argument.</summary>
    Public Function Executer(services As IServiceProvider, args As String()) As IList(Of ResultatImpression)
        ' args(0) is the command name, which is why option parsing starts at index 1.
        ArgumentNullException.ThrowIfNull(args)
        Dim positionnels As New List(Of String)
        Dim options As New List(Of KeyValuePair(Of String, String))
        ' Example: taureaux-adn 2024 --masse 35 --hcp 12345 yields the positionals 2024 and 12345,
        ' --masse with value 35, and --hcp with no value.
        For i As Integer = 1 To args.Length - 1
            If Not args(i).StartsWith("--", StringComparison.Ordinal) Then
                positionnels.Add(args(i))
            ElseIf Drapeaux.Contains(args(i)) Then
                options.Add(New KeyValuePair(Of String, String)(args(i), Nothing))
            ElseIf i + 1 < args.Length Then
                options.Add(New KeyValuePair(Of String, String)(args(i), args(i + 1)))
                ' Skips the consumed value, so it is not read again as a positional.
                i += 1
            Else
                ' A value-taking option given last, with nothing after it, is rejected here.
                Throw New ArgumentException($"L'option {args(i)} attend une valeur.")
            End If
        Next
        ' Repeated options are grouped. Callers use Last(), so the last occurrence wins, except
        ' for --sauf, where every occurrence is applied. A missing key yields an empty sequence.
        Dim valeurs As ILookup(Of String, String) = options.ToLookup(Function(o) o.Key, Function(o) o.Value)

        ' Empty args give Nothing here, which falls through to the error listing the commands.
        Select Case args.FirstOrDefault()
            Case "editions"
                Catalogue(services)
                ' The catalogue is printed directly, so Main receives no results to print.
                Return New List(Of ResultatImpression)
            Case "taureaux-adn"
                Return TaureauxAdn(services, positionnels, valeurs)
            Case "boucles"
                Return Boucles(services, positionnels, valeurs)
            Case "document"
                Return Document(services, positionnels, valeurs)
            Case Else
                Throw New ArgumentException("Commande attendue : editions, taureaux-adn, boucles ou document.")
        End Select
    End Function

#End Region

#Region " Commandes "

    Private Sub Catalogue(services As IServiceProvider)
        ' The catalogue always describes lists for the current calendar year.
        Dim annee As New Annee(Date.Today.Year)
        Decrire(New ListeTaureauxAdn(services, annee))
        Decrire(New ListeBouclesElectroniques(services, annee))
    End Sub

    Private Sub Decrire(Of T)(publipostage As BaseMonoGroupPublipostage(Of T))
        ' Lists hidden from the catalogue are skipped without output.
        If Not publipostage.ShowInList Then Return
        Console.WriteLine($"{publipostage.CodeModele} | {publipostage.Titre} | {publipostage.CodeOrganisme} | {publipostage.TypeDocument} | " &
                          $"{publipostage.Annees.First()} à {publipostage.Annees.Last()} | réédition : {If(publipostage.HasReedition, "oui", "non")}")
    End Sub

    Private Function TaureauxAdn(services As IServiceProvider, positionnels As List(Of String), options As ILookup(Of String, String)) As IList(Of ResultatImpression)
        ' The first positional is the year; LireAnnee throws when it is absent.
        Dim liste As New ListeTaureauxAdn(services, LireAnnee(positionnels))
        ' --historique reprints the latest edition of this model for the cheptel and ignores every
        ' other option.
        If options.Contains("--historique") Then
            Dim cheptel As Cheptel = TrouverCheptel(options("--historique").Last())
            Dim edit As EditHistoElevage = DerniereEdition(cheptel, liste.CodeModele)
            If edit Is Nothing Then Throw New ArgumentException($"Le cheptel {cheptel} n'a aucune édition {liste.CodeModele} dans son historique.")
            Return liste.Reimprimer(edit)
        End If
        If options.Contains("--masse") Then
            ' Without --max, Integer.MaxValue is passed. The four flags are passed as booleans by
            ' their mere presence.
            liste.RechercheEditMasse(If(options.Contains("--max"), LireEntier(options("--max").Last()), Integer.MaxValue), New Departement(options("--masse").Last()),
                                     options.Contains("--hcp"), options.Contains("--cpl"), options.Contains("--cpv"), options.Contains("--cplv"))
        End If
        ' Explicit numbers and --sauf removals are applied after any mass search.
        AjouterEtRetirer(liste, positionnels, options, AddressOf TrouverCheptel)
        ' Passes False when --sans-suivi is given, True otherwise.
        Return liste.Imprimer(ModeEditionDocument.Creation, Not options.Contains("--sans-suivi"))
    End Function

    Private Function Boucles(services As IServiceProvider, positionnels As List(Of String), options As ILookup(Of String, String)) As IList(Of ResultatImpression)
        Dim annee As Annee = LireAnnee(positionnels)
        Dim liste As New ListeBouclesElectroniques(services, annee)
        If options.Contains("--historique") Then
            Return liste.Reimprimer(DerniereEdition(TrouverCheptel(options("--historique").Last()), liste.CodeModele))
        End If
        ' The period runs from 1 January to the last day of the year.
        Dim periode As New Periode(New Date(annee, 1, 1), annee.DernierJour)
        ' Caches each cheptel's bilan so that BilanBoucBovinElec.Load runs at most once per
        ' cheptel. A cheptel named both as a positional and in --sauf then passes the same object
        ' to AjouterElement and SupprimerElement.
        Dim bilans As New Dictionary(Of Cheptel, BilanBoucBovinElec)
        Dim bilanDe As Func(Of String, BilanBoucBovinElec) =
            Function(numero)
                Dim cheptel As Cheptel = TrouverCheptel(numero)
                If Not bilans.ContainsKey(cheptel) Then bilans(cheptel) = BilanBoucBovinElec.Load(cheptel, periode)
                Return bilans(cheptel)
            End Function
        AjouterEtRetirer(liste, positionnels, options, bilanDe)
        Return liste.Imprimer(ModeEditionDocument.Creation)
    End Function

    Private Function Document(services As IServiceProvider, positionnels As List(Of String), options As ILookup(Of String, String)) As IList(Of ResultatImpression)
        ' Positional 0 is the document name and positional 1 the id of the tiers, invoice or
        ' cotisation.
        If positionnels.Count < 2 Then Throw New ArgumentException("document attend un nom et un identifiant.")
        Dim id As String = positionnels(1)
        ' Enum.Parse ignores case here and throws ArgumentException for an unknown mode name;
        ' without --mode the mode is Creation.
        Dim mode As ModeEditionDocument = If(options.Contains("--mode"), [Enum].Parse(Of ModeEditionDocument)(options("--mode").Last(), True), ModeEditionDocument.Creation)

        ' These four documents are resolved without a cotisation. The tiers documents get no
        ' history view, and the cheque letters take an invoice id.
        Select Case positionnels(0)
            Case "adhesion-prelevement"
                Return Imprimer(New Doc_AdhesionPrelevementAutoGaldeNia(services, 1), TrouverTiers(id), mode, Nothing)
            Case "mandat-sepa"
                Return Imprimer(New Doc_MandatPrelevementSepaGaldeNia_Tiers(services, 1), TrouverTiers(id), mode, Nothing)
            Case "renvoi-cheque-commande"
                Dim facture As Facture = TrouverFacture(id)
                Return Imprimer(New Doc_Lettre_Renvoi_ChequeGaldeNia_Commande(services, 1), facture, mode, SuiviDeRang(facture, options))
            Case "renvoi-cheque-cotisation"
                Dim facture As Facture = TrouverFacture(id)
                Return Imprimer(New Doc_Lettre_Renvoi_ChequeGaldeNia_Cotisation(services, 1), facture, mode, SuiviDeRang(facture, options))
        End Select

        ' The comparison is on text, so 042 does not find cotisation 42.
        Dim cotisation As Cotisation = BaseDonnees.Courant.Cotisations.FirstOrDefault(Function(cotis) cotis.IdCotisation.ToString(CultureInfo.InvariantCulture) = id)
        If cotisation Is Nothing Then Throw New ArgumentException($"Cotisation inconnue : {id}.")
        ' --annee overrides the cotisation's own year for the letter.
        Dim annee As Annee = If(options.Contains("--annee"), New Annee(LireEntier(options("--annee").Last())), cotisation.Annee)
        Dim vue As IEditHistoSuivi = SuiviDeRang(cotisation.Facture, options)
        ' Historique, Reimpression and Consultation need a specific sending to show, so they
        ' require --rang; Creation does not.
        If vue Is Nothing AndAlso {ModeEditionDocument.Historique, ModeEditionDocument.Reimpression, ModeEditionDocument.Consultation}.Contains(mode) Then
            Throw New ArgumentException($"Le mode {mode} attend --rang.")
        End If
        Select Case positionnels(0)
            Case "cotisation-bovine"
                Return Imprimer(New Doc_Lettre_Cotis_Bovine_GaldeNia(services, 1, annee), cotisation, mode, vue)
            Case "rappel-cotisation-bovine"
                Return Imprimer(New Doc_Lettre_Cotis_Bovine_GaldeNia_Rappel(services, 1, annee), cotisation, mode, vue)
            Case "cotisation-ovine-caprine"
                Return Imprimer(New Doc_Lettre_Cotis_OvineCaprine_GaldeNia(services, 1, annee), cotisation, mode, vue)
            Case "rappel-cotisation-ovine-caprine"
                Return Imprimer(New Doc_Lettre_Cotis_OvineCaprine_GaldeNia_Rappel(services, 1, annee), cotisation, mode, vue)
            ' Only reached after the cotisation lookup, so an unknown document name with a bad id
            ' reports the unknown cotisation first.
            Case Else
                Throw New ArgumentException($"Document inconnu : {positionnels(0)}.")
        End Select
    End Function

#End Region

#Region " Recherches "

    ''' <summary>Ajoute les éléments nommés après l'année, puis retire ceux de --sauf.</summary>
    Private Sub AjouterEtRetirer(Of T)(liste As IEditionPonctuelle(Of T), positionnels As List(Of String), options As ILookup(Of String, String), trouver As Func(Of String, T))
        ' Skip(1) leaves out positional 0, which is the year.
        For Each numero As String In positionnels.Skip(1)
            liste.AjouterElement(trouver(numero))
        Next
        ' With no --sauf, the lookup gives an empty sequence and nothing is removed.
        For Each numero As String In options("--sauf")
            liste.SupprimerElement(trouver(numero))
        Next
    End Sub

    Private Function Imprimer(Of T)(document As BaseDocumentInterop(Of T, WordDocument), entity As T, mode As ModeEditionDocument, vue As IEditHistoSuivi) As IList(Of ResultatImpression)
        ' The Using block closes the document even when Imprimer throws. Each document command
        ' therefore returns a one-item list.
        Using document
            Return New List(Of ResultatImpression) From {document.Imprimer(entity, mode, vue)}
        End Using
    End Function

    ''' <summary>L'envoi de rang --rang dans l'historique d'appel de cotisation de la facture, ou Nothing sans --rang.</summary>
    Private Function SuiviDeRang(facture As Facture, options As ILookup(Of String, String)) As IEditHistoSuivi
        If Not options.Contains("--rang") Then Return Nothing
        Dim rang As Integer = LireEntier(options("--rang").Last())
        ' Only the cotisation call history is searched, not the anomaly letter. An invoice without
        ' that edition gives Nothing and so the error below. Since Rang is a Byte, a rang above
        ' 255 never matches.
        Dim suivi As IEditHistoSuivi = facture.EditionAppelCotisation?.Suivis.FirstOrDefault(Function(s) s.Rang = rang)
        If suivi Is Nothing Then Throw New ArgumentException($"La facture {facture} n'a aucun envoi de rang {rang}.")
        Return suivi
    End Function

    ''' <summary>L'édition la plus récente du modèle dans l'historique du cheptel, ou Nothing.</summary>
    Private Function DerniereEdition(cheptel As Cheptel, codeModele As Integer) As EditHistoElevage
        ' Load can return Nothing, which is handled as no edition.
        Dim cols As EditHistoElevageCollection = EditHistoElevageCollection.Load(cheptel)
        If cols Is Nothing Then Return Nothing
        ' Editions of the model are ordered by the date of their highest-rank sending, and the
        ' latest one is kept.
        Return cols.Where(Function(edit) edit.CodeModele = codeModele).OrderBy(Function(edit) edit.DernierSuivi.DateHeureEdition).LastOrDefault()
    End Function

    Private Function TrouverCheptel(numero As String) As Cheptel
        ' A tiers that exists but is not a Cheptel is reported as an unknown cheptel.
        Dim cheptel As Cheptel = TryCast(TrouverTiers(numero), Cheptel)
        If cheptel Is Nothing Then Throw New ArgumentException($"Cheptel inconnu : {numero}.")
        Return cheptel
    End Function

    Private Function TrouverTiers(numero As String) As Tiers
        ' Spaces are removed from the argument only, so 12 345 678 matches a stored 12345678.
        Dim tiers As Tiers = BaseDonnees.Courant.TousLesTiers.FirstOrDefault(Function(t) t.NumeroTiers.NumeroDetenteur = numero.Replace(" ", "", StringComparison.Ordinal))
        If tiers Is Nothing Then Throw New ArgumentException($"Tiers inconnu : {numero}.")
        Return tiers
    End Function

    Private Function TrouverFacture(id As String) As Facture
        ' Matched on invariant text, as in Document, so leading zeros prevent a match.
        Dim facture As Facture = BaseDonnees.Courant.Factures.FirstOrDefault(Function(fact) fact.IdFacture.ToString(CultureInfo.InvariantCulture) = id)
        If facture Is Nothing Then Throw New ArgumentException($"Facture inconnue : {id}.")
        Return facture
    End Function

    Private Function LireAnnee(positionnels As List(Of String)) As Annee
        If positionnels.Count = 0 Then Throw New ArgumentException("L'année est attendue.")
        Return New Annee(LireEntier(positionnels(0)))
    End Function

    Private Function LireEntier(texte As String) As Integer
        Dim valeur As Integer
        ' NumberStyles.Integer accepts surrounding spaces and a leading sign, so -5 parses.
        ' Anything else, or a value outside Integer, raises the message shown.
        If Not Integer.TryParse(texte, NumberStyles.Integer, CultureInfo.InvariantCulture, valeur) Then Throw New ArgumentException($"Nombre attendu : {texte}.")
        Return valeur
    End Function

#End Region

End Module
