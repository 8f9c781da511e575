' Stand-in for the GallaTor framework (GallaTor.UI.Core message boxes), which can't be had:
' the questions are asked on the console and answered on standard input.
Namespace UI.Core

    Public Enum MessageQuestionType
        ConfirmationOuiNon
    End Enum

    Public Enum UserMessageResponse
        Oui
        Non
    End Enum

    Public Enum FormIcons
        Loupe
    End Enum

    ''' <summary>
    ''' Les boîtes de message, sur la console.
    ''' </summary>
    Public NotInheritable Class UserMessage

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Pose la question et lit la réponse sur l'entrée standard : « o » ou « oui » donne Oui,
        ''' toute autre réponse, ou aucune, donne Non.
        ''' </summary>
        Public Shared Function MessageQuestion(type As MessageQuestionType, titre As String, message As String) As UserMessageResponse
            Console.WriteLine($"{titre} {message} (o/n)")
            Dim reponse As String = Console.In.ReadLine()
            If reponse IsNot Nothing AndAlso {"o", "oui"}.Contains(reponse.Trim().ToLowerInvariant()) Then
                Return UserMessageResponse.Oui
            End If
            Return UserMessageResponse.Non
        End Function

        ''' <summary>Affiche une erreur critique sur la sortie d'erreur.</summary>
        Public Shared Sub MessageCritical(titre As String, message As String, ParamArray args() As Object)
            Console.Error.WriteLine($"{titre} : {String.Format(CultureInfo.CurrentCulture, message, args)}")
        End Sub

    End Class

End Namespace
