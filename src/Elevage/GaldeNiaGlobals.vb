' Holds the organisation code shared by the GaldeNia edition groups.
Namespace Elevage
    Public Module GaldeNiaGlobals
        Public ReadOnly ServiceElevageCaia As String = "CAIAE"
    End Module
End Namespace
