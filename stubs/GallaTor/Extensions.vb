' Stand-in for the GallaTor framework (GallaTor.Extensions), which can't be had:
' only the members that Lordaren calls, written from its callers.
Imports System.Runtime.CompilerServices

Namespace Extensions

    ''' <summary>
    ''' Mises en forme des textes, nombres et montants des éditions.
    ''' </summary>
    Public Module FormatExtensions

        ''' <summary>String.Format dans la culture invariante.</summary>
        <Extension>
        Public Function ToFormatInvariant(format As String, ParamArray args() As Object) As String
            Return String.Format(CultureInfo.InvariantCulture, format, args)
        End Function

        ''' <summary>String.Format dans la culture courante.</summary>
        <Extension>
        Public Function ToFormat(format As String, ParamArray args() As Object) As String
            Return String.Format(CultureInfo.CurrentCulture, format, args)
        End Function

        ''' <summary>Un nombre avec ses séparateurs de milliers et <paramref name="decimales"/> décimales.</summary>
        <Extension>
        Public Function ToNumberString(Of T As IFormattable)(valeur As T, Optional decimales As Integer = 0) As String
            Return valeur.ToString("N" & decimales.ToString(CultureInfo.InvariantCulture), CultureInfo.CurrentCulture)
        End Function

        ''' <summary>Un montant dans la monnaie de la culture courante.</summary>
        <Extension>
        Public Function ToCurrencyString(valeur As Decimal, decimales As Integer) As String
            Return valeur.ToString("C" & decimales.ToString(CultureInfo.InvariantCulture), CultureInfo.CurrentCulture)
        End Function

        ''' <summary>Les lignes non vides, une par ligne imprimée.</summary>
        <Extension>
        Public Function ToPrintString(lignes As IEnumerable(Of String)) As String
            Return String.Join(Environment.NewLine, lignes.Where(Function(ligne) Not String.IsNullOrWhiteSpace(ligne)))
        End Function

    End Module

End Namespace
