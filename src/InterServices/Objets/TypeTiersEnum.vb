Namespace InterServices.Objets

    ''' <summary>
    ''' Le type d'un tiers : un cheptel ou un éleveur.
    ''' </summary>
    Public Enum TypeTiersEnum
        Cheptel
        Eleveur
    End Enum

End Namespace
