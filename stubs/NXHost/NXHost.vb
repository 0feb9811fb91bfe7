' Stand-in for the CAD host (stubs/ holds no part of it): opens a model file as the work part,
' loads a journal's DLL, runs the Main of its module and asks that module's GetUnloadOption.
Module NXHost
    Function Main(ByVal args As String()) As Integer
        If args.Length < 1 OrElse args.Length > 2 Then
            Console.Error.WriteLine("usage: NXHost <journal.dll> [<model.sim>]")
            Return 2
        End If
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("UGII_TMP_DIR")) Then
            Environment.SetEnvironmentVariable("UGII_TMP_DIR", IO.Path.GetTempPath())
        End If
        If args.Length = 2 Then NXOpen.Session.GetSession().Parts.BaseWork = NXOpen.ModelFile.Open(args(1))

        Dim journal As Reflection.Assembly = Reflection.Assembly.LoadFrom(IO.Path.GetFullPath(args(0)))
        Dim journalModule As Type = journal.GetTypes().First(
            Function(t) t.IsDefined(GetType(CompilerServices.StandardModuleAttribute), False) AndAlso
                        t.GetMethod("Main", Type.EmptyTypes) IsNot Nothing)
        journalModule.GetMethod("Main", Type.EmptyTypes).Invoke(Nothing, Nothing)
        Dim unloadOption As Integer = CInt(journalModule.GetMethod("GetUnloadOption").Invoke(Nothing, {""}))
        Console.WriteLine("GetUnloadOption: " & CType(unloadOption, NXOpen.Session.LibraryUnloadOption).ToString())
        Return 0
    End Function
End Module
