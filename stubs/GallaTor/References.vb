' Stand-in for the GallaTor framework (GallaTor.Objets.References), which can't be had:
' only the members that Lordaren calls, written from its callers.
Namespace Objets.References

    ''' <summary>
    ''' Une année civile : se compare, s'additionne et se convertit en Integer.
    ''' </summary>
    Public NotInheritable Class Annee

        Public Sub New(valeur As Integer)
            Me.Valeur = valeur
        End Sub

#Region " Propriétés "

        Public ReadOnly Property Valeur As Integer

        ''' <summary>L'année sur quatre chiffres, par exemple « 2016 ».</summary>
        Public ReadOnly Property Notation4Chiffres As String
            Get
                Return Valeur.ToString("0000", CultureInfo.InvariantCulture)
            End Get
        End Property

        ''' <summary>Le 31 décembre de l'année.</summary>
        Public ReadOnly Property DernierJour As Date
            Get
                Return New Date(Valeur, 12, 31)
            End Get
        End Property

        ''' <summary>365, ou 366 pour une année bissextile.</summary>
        Public ReadOnly Property NombreJours As Integer
            Get
                Return If(Date.IsLeapYear(Valeur), 366, 365)
            End Get
        End Property

#End Region

#Region " Méthodes "

        ''' <summary>Les années de <paramref name="premiere"/> à l'année en cours.</summary>
        Public Shared Function GetAnnees(premiere As Integer) As AnneeCollection
            Dim annees As New AnneeCollection()
            For valeur As Integer = premiere To Date.Today.Year
                annees.Add(New Annee(valeur))
            Next
            Return annees
        End Function

        Public Overrides Function ToString() As String
            Return Notation4Chiffres
        End Function

        Public Shared Widening Operator CType(annee As Annee) As Integer
            Return annee.Valeur
        End Operator

        Public Shared Operator =(annee As Annee, valeur As Integer) As Boolean
            Return annee.Valeur = valeur
        End Operator

        Public Shared Operator <>(annee As Annee, valeur As Integer) As Boolean
            Return annee.Valeur <> valeur
        End Operator

        Public Shared Operator +(annee As Annee, nombre As Integer) As Annee
            Return New Annee(annee.Valeur + nombre)
        End Operator

        Public Shared Operator -(annee As Annee, nombre As Integer) As Annee
            Return New Annee(annee.Valeur - nombre)
        End Operator

#End Region

    End Class

    ''' <summary>Une liste d'années.</summary>
    Public NotInheritable Class AnneeCollection : Inherits List(Of Annee)
    End Class

    ''' <summary>Une période du premier au dernier jour, inclus.</summary>
    Public NotInheritable Class Periode

        Public Sub New(dateDebut As Date, dateFin As Date)
            Me.DateDebut = dateDebut
            Me.DateFin = dateFin
        End Sub

        Public ReadOnly Property DateDebut As Date
        Public ReadOnly Property DateFin As Date

        ''' <summary>Vrai quand le jour de <paramref name="jour"/> tombe dans la période.</summary>
        Public Function Contient(jour As Date) As Boolean
            Return jour.Date >= DateDebut.Date AndAlso jour.Date <= DateFin.Date
        End Function

    End Class

    ''' <summary>Un département, par son code (« 35 »).</summary>
    Public NotInheritable Class Departement

        Public Sub New(code As String)
            ArgumentNullException.ThrowIfNull(code)
            Me.Code = code
        End Sub

        Public ReadOnly Property Code As String

    End Class

End Namespace
