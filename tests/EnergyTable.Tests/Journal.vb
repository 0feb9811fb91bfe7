''' <summary>
''' Runs a journal as a user starts it: the host stand-in on the journal's DLL and a model file,
''' with the dialog's answers on standard input, in a folder of the test's own.
''' </summary>
Public Class Journal
    Private Shared ReadOnly BuildFolder As String = Path.TrimEndingDirectorySeparator(AppContext.BaseDirectory)
    Private Shared ReadOnly Configuration As String = Path.GetFileName(Path.GetDirectoryName(BuildFolder))
    Private Shared ReadOnly Root As String = FindRoot(BuildFolder)

    ''' <summary>The folder of the run: the model, the files written beside it and UGII_TMP_DIR.</summary>
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("EnergyTable.Tests").FullName
    Public ReadOnly SimFile As String = Path.Combine(Folder, "plate.sim")

    ''' <summary>A sample model of stubs/samples, or the model given as XML.</summary>
    Public Sub New(Optional ByVal sample As String = "plate.sim", Optional ByVal modelXml As String = Nothing)
        If modelXml Is Nothing Then
            File.Copy(Path.Combine(Root, "stubs", "samples", sample), SimFile)
        Else
            File.WriteAllText(SimFile, modelXml)
        End If
    End Sub

    ''' <summary>Runs the journal (EnergyTable or EnergyTable12) and returns what it printed.</summary>
    Public Function Run(ByVal journal As String, ByVal answers As String(), Optional ByVal release As String = Nothing,
                        Optional ByVal openModel As Boolean = True) As String
        Dim project As String = If(journal = "EnergyTable", "001_EnergyTable", "002_EnergyTable12")
        Dim start As New ProcessStartInfo("dotnet") With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = Folder}
        start.ArgumentList.Add(Path.Combine(Root, "stubs", "NXHost", "bin", Configuration, "net10.0", "NXHost.dll"))
        start.ArgumentList.Add(Path.Combine(Root, project, "src", "bin", Configuration, "net10.0", journal & ".dll"))
        If openModel Then start.ArgumentList.Add(SimFile)
        start.Environment("UGII_TMP_DIR") = Folder
        If release IsNot Nothing Then start.Environment("NX_RELEASE") = release
        Using host As Process = Process.Start(start)
            Dim status As Task(Of String) = host.StandardError.ReadToEndAsync()
            If answers.Length > 0 Then host.StandardInput.Write(String.Join(vbLf, answers) & vbLf)
            host.StandardInput.Close()
            Dim output As String = host.StandardOutput.ReadToEnd()
            Assert.True(host.WaitForExit(60000), "The host did not finish")
            Assert.True(host.ExitCode = 0, output & status.Result)
            Return output
        End Using
    End Function

    ''' <summary>Asserts a line of these words and numbers, however they are spaced.</summary>
    Public Shared Sub AssertLine(ByVal text As String, ByVal words As String)
        Dim pattern As String = "(?m)^\s*" & String.Join("\s+", words.Split(" "c).Select(AddressOf Regex.Escape)) & "\s*$"
        Assert.True(Regex.IsMatch(text, pattern), "No line """ & words & """ in:" & vbLf & text)
    End Sub

    Private Shared Function FindRoot(ByVal folder As String) As String
        Do Until File.Exists(Path.Combine(folder, "EnergyTable.slnx"))
            folder = Path.GetDirectoryName(folder)
        Loop
        Return folder
    End Function
End Class
