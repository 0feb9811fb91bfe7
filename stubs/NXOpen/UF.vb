' Stand-in for the CAD host's API (stubs/ holds no part of the real one): the UF session's
' status line, listing window flush and release string.
Namespace UF
    Public Class UFSession
        Private Shared ReadOnly theUFSession As New UFSession

        Public Shared Function GetUFSession() As UFSession
            Return theUFSession
        End Function

        Public ReadOnly Property Ui As New UFUi
        Public ReadOnly Property UF As New UFUF
    End Class

    Public Class UFUi
        ''' <summary>The status line is standard error.</summary>
        Public Sub SetStatus(ByVal text As String)
            Console.Error.WriteLine(text)
        End Sub

        Public Sub UpdateListingWindow()
            Console.Out.Flush()
        End Sub
    End Class

    Public Class UFUF
        ''' <summary>The release is NX_RELEASE when it is set, else "NX V12.0".</summary>
        Public Sub GetRelease(ByRef release As String)
            release = Environment.GetEnvironmentVariable("NX_RELEASE")
            If String.IsNullOrEmpty(release) Then release = "NX V12.0"
        End Sub
    End Class
End Namespace
