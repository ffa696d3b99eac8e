Option Strict On
Imports System.Text

Namespace UI

    ''' <summary>
    ''' Carries a callback's outcome to the client as a JSON string. Every property starts with a
    ''' default, so a result with nothing set reports no error, no popup and empty text.
    ''' </summary>
    Public Class CallbackResult

        Public Property IsInError As Boolean = False

        Public Property ShowPopup As Boolean = False

        Public Property Message As String = ""

        Public Property Content As String = ""

        Public Property Command As String = ""

        Public Property ArgsList As String = ""

        ''' <summary>
        ''' Strings are JSON-escaped. Booleans are written as quoted "true" or "false".
        ''' </summary>
        Public Function ToJSON() As String
            Dim json As New StringBuilder
            ' All fields sit under one "result" key, so the client reads them as result.isinerror,
            ' result.message and so on.
            json.Append("{""result"": {")
            ' Boolean.ToString gives "True" or "False", so ToLower is what turns it into "true" or
            ' "false".
            json.AppendFormat("""isinerror"": ""{0}"", ", IsInError.ToString.ToLower)
            json.AppendFormat("""showpopup"": ""{0}"", ", ShowPopup.ToString.ToLower)
            ' The format string supplies the quotes, and the encoder escapes what goes inside
            ' them. For example, He said "hi" is written as He said \"hi\".
            json.AppendFormat("""message"": ""{0}"", ", System.Web.HttpUtility.JavaScriptStringEncode(Message))
            json.AppendFormat("""content"": ""{0}"", ", System.Web.HttpUtility.JavaScriptStringEncode(Content))
            json.AppendFormat("""command"": ""{0}"", ", System.Web.HttpUtility.JavaScriptStringEncode(Command))
            ' This last pair has no trailing comma, so the object stays valid JSON.
            json.AppendFormat("""argslist"": ""{0}""", System.Web.HttpUtility.JavaScriptStringEncode(ArgsList))
            ' Closes both the result object and the outer object.
            json.Append("}}")
            Return json.ToString
        End Function

    End Class

End Namespace
