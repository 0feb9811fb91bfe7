Imports NXOpen
Imports System.IO
Imports System.Reflection

Module Embedded_DLX
    Public tempDlxFile As String = Nothing
    Public Function writeDlxResourceToTemp() As String
        Try
            Dim dlxResourceName As String = Nothing
            Dim tempDlxFile As String

            'Find name of dlx resource appended with namespace
            For Each possibleResource As String In _
            System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceNames()
                ' Case-insensitive match; with several .dlx resources the last one wins, and with
                ' none the name stays Nothing, so Path.Combine throws into the Catch.
                If possibleResource.ToLower().EndsWith(".dlx") Then
                    dlxResourceName = possibleResource
                End If
            Next

            'Copy file to temp folder
            'Path.GetTempPath is supposed to be the entire path to temp folder, but it usually isn't. 
            'MSDN says to use GetEnvironmentVariable for THIS purpose instead
            tempDlxFile = Path.Combine(EnergyTable.theSession.GetEnvironmentVariableValue("UGII_TMP_DIR"), dlxResourceName)

            'Get the file from this assembly's resources and write it to a file in the temp directory
            Using dlxStream As Stream = New FileStream(tempDlxFile, FileMode.Create),
                  resourceStream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(dlxResourceName)
                ' FileMode.Create overwrites any copy left by an earlier run.
                resourceStream.CopyTo(dlxStream)
            End Using

            Return tempDlxFile

        Catch ex As Exception
            EnergyTable.theNXMessageBox.Show("writeDlxResourceToTemp", NXMessageBox.DialogType.Error, ex.ToString)
        End Try
        ' Reached only after a failure; callers must check for Nothing.
        Return Nothing
    End Function

End Module
