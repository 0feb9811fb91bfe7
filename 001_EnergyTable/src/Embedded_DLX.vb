Imports System.IO
Imports NXOpen

Module Embedded_DLX
    ' We define this string out here for the Destroy NX extern function to be able to check it at unload time,
    ' to see if we need to delete the temporary DLX file.
    Public tempDlxFile As String = Nothing

    Function writeDlxResourceToTemp() As String
        Try
            Dim dlxResourceName As String = Nothing
            For Each dlxName As String In Reflection.Assembly.GetExecutingAssembly.GetManifestResourceNames()
                ' The match ignores case, and if several resources end in .dlx, the last one
                ' listed is used.
                If dlxName.ToLower.EndsWith(".dlx") Then
                    dlxResourceName = dlxName
                End If
            Next

            Dim nxtmpdir As String = theSession.GetEnvironmentVariableValue("UGII_TMP_DIR")
            tempDlxFile = Path.Combine(nxtmpdir, dlxResourceName)
            ' FileMode.Create overwrites any file of the same name left by an earlier run.
            Using outFile As Stream = New FileStream(tempDlxFile, FileMode.Create),
                  dlxStream As Stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(dlxResourceName)
                dlxStream.CopyTo(outFile)
            End Using
            Return tempDlxFile
        Catch ex As Exception
            theNXMessageBox.Show("writeDlxResourceToTemp", NXMessageBox.DialogType.Error, ex.ToString)
        End Try
        ' Reached only after the error message is shown.
        Return Nothing
    End Function
End Module
