' Stand-in for the GallaTor framework (GallaTor.Domain.Entities), which can't be had:
' only the members that Lordaren calls, written from its callers.
Namespace Domain.Entities

    ''' <summary>Une adresse postale.</summary>
    Public Interface IAdresse
        ReadOnly Property Destinataire1 As String
        ReadOnly Property Destinataire2 As String
        ReadOnly Property ComplementAdresse As String
        ReadOnly Property AdresseVoie As String
        ReadOnly Property DistributionSpeciale As String
        ReadOnly Property CodePostalCommune As String
        ReadOnly Property Pays As String
        ''' <summary>Les lignes de l'adresse, sans destinataire ni commune.</summary>
        ReadOnly Property AdresseSeuleFormatted As IEnumerable(Of String)
    End Interface

End Namespace
