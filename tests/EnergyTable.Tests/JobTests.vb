''' <summary>
''' One test a job of shared/JOBS.md, each run through both parts as a user runs them. The
''' expected numbers are worked out by hand from stubs/samples/plate.sim.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Each test runs once for each part, so both journals must print the same lines for the same
    ''' answers.
    ''' </summary>
    <Theory, InlineData("EnergyTable"), InlineData("EnergyTable12")>
    Public Sub StrainEnergyTableOfLinearSolutionIsListedInBlocksOfColumnsPerPage(ByVal part As String)
        ' Setting columns per page to 1 puts each subcase in a block of its own, and "ok" then
        ' runs the table.
        Dim output As String = New Journal().Run(part, {"integer0 = 1", "ok"})

        ' Before any answer, the solution list offers three solutions and starts on Static.
        Journal.AssertLine(output, "enum01 [Enumeration] Select Solution = Static {Static | Modes | Nonlinear}")
        Journal.AssertLine(output, "Solution: Static")
        Journal.AssertLine(output, "Units: N-mm")
        ' Subcase 1 totals 200 and Subcase 2 totals 50, each in a block of its own.
        Journal.AssertLine(output, "Load ID ----> 1")
        Journal.AssertLine(output, "Loadcase Name ----> Subcase 1")
        Journal.AssertLine(output, "1 Sim side 10.00")
        Journal.AssertLine(output, "2 Plate 50.00")
        Journal.AssertLine(output, "3 Edge 60.00")
        Journal.AssertLine(output, "5 Bracket 40.00")
        ' The percentages add to more than 100 because the groups overlap: 10 + 50 + 60 + 40 =
        ' 160.
        Journal.AssertLine(output, "Total Percent Strain Energy ----> 160.00")
        ' Totals print as raw energy without decimals, while percentages carry two.
        Journal.AssertLine(output, "Total Strain Energy ----> 200")
        Journal.AssertLine(output, "Load ID ----> 2")
        ' Plate's 40.00 in Subcase 2 is 20 of that subcase's total of 50.
        Journal.AssertLine(output, "2 Plate 40.00")
        Journal.AssertLine(output, "Total Strain Energy ----> 50")
    End Sub

    <Theory, InlineData("EnergyTable"), InlineData("EnergyTable12")>
    Public Sub KineticEnergyTableHasAColumnForEachChosenMode(ByVal part As String)
        ' Kinetic Energy is chosen first, so the solution and mode lists are refilled before modes
        ' 1 and 3 are picked.
        Dim output As String = New Journal().Run(part, {"enum0 = Kinetic Energy", "list_box0 = 1,3", "ok"})

        ' Changing the type refills the solutions with those of kinetic energy, and their modes.
        Journal.AssertLine(output, "enum01 [Enumeration] Select Solution = Modes {Modes}")
        Journal.AssertLine(output, "list_box0 [ListBox] = 1:Mode 1*, 2:Mode 2*, 3:Mode 3*")
        Journal.AssertLine(output, "Loadcase: Subcase - Eigenvalue")
        ' Only the picked modes become columns, in list order, so Mode 2 is left out.
        Journal.AssertLine(output, "Mode ID ----> 1 3")
        Journal.AssertLine(output, "Frequency (Hz) ----> 12.50 47.25")
        ' Each row is a group's share of a mode's total. Plate's 40.00 and 80.00 are 4 of 10 and
        ' 40 of 50, and the Mode 1 column sums 0 + 40 + 60 + 60 = 160.
        Journal.AssertLine(output, "1 Sim side 0.00 0.00")
        Journal.AssertLine(output, "2 Plate 40.00 80.00")
        Journal.AssertLine(output, "3 Edge 60.00 50.00")
        Journal.AssertLine(output, "5 Bracket 60.00 20.00")
        Journal.AssertLine(output, "Total Kinetic Energy ----> 10 50")
    End Sub

    <Theory, InlineData("EnergyTable"), InlineData("EnergyTable12")>
    Public Sub TextFileIsWrittenBesideTheSimFileAndAppendedTo(ByVal part As String)
        Dim model As New Journal()
        ' The text file takes the sim file's name plus "_EnergyTable.txt" and is written in the
        ' model's folder.
        Dim textFile As String = Path.Combine(model.Folder, "plate_EnergyTable.txt")

        model.Run(part, {"toggle01 = true", "ok"})
        ' The second run finds the first run's file and asks before writing, even with Append on;
        ' "y" answers yes.
        Dim output As String = model.Run(part, {"toggle01 = true", "toggle02 = true", "ok", "y"})

        Assert.Contains("[Question] EnergyTable: Output text file already exists. OK to Overwrite?", output)
        Dim text As String = File.ReadAllText(textFile)
        ' Two summary headings show that the second run appended to the file rather than replacing
        ' it.
        Assert.Equal(2, Regex.Matches(text, "Percent Strain Energy Summary").Count)
        Journal.AssertLine(text, "Sim file: " & model.SimFile)
        ' With columns per page left unset, both subcases share one row.
        Journal.AssertLine(text, "2 Plate 50.00 40.00")
        Journal.AssertLine(text, "Total Strain Energy ----> 200 50")
    End Sub

    <Theory, InlineData("EnergyTable"), InlineData("EnergyTable12")>
    Public Sub CsvFileIsWrittenUnderTheGivenNameAndAppendedTo(ByVal part As String)
        Dim model As New Journal()
        Dim csvFile As String = Path.Combine(model.Folder, "table.csv")

        model.Run(part, {"toggle03 = true", "string01 = " & csvFile, "ok"})
        ' As with the text file, the CSV prompts once the file exists, and "yes" is accepted as
        ' well as "y".
        Dim output As String = model.Run(part, {"toggle03 = true", "toggle04 = true", "string01 = " & csvFile, "ok", "yes"})

        Assert.Contains("[Question] EnergyTable: Output CSV file already exists. OK to Overwrite?", output)
        Dim lines As String() = File.ReadAllLines(csvFile)
        Assert.Equal(2, lines.Count(Function(line) line.StartsWith("Percent Strain Energy Summary,,,")))
        ' Text cells such as the sim path and group names are quoted. Numbers carry no decimals,
        ' so 10.00 becomes 10.
        Assert.Contains("Sim file:,""" & model.SimFile & """", lines)
        Assert.Contains(",Load ID,1,2", lines)
        Assert.Contains(",Loadcase Name,Subcase 1,Subcase 2", lines)
        Assert.Contains("Group #,Group Name", lines)
        Assert.Contains("1,""Sim side"",10,20", lines)
        Assert.Contains("2,""Plate"",50,40", lines)
        ' Each subcase's percentages sum to 160, from the same overlap as in the listing.
        Assert.Contains(",Total Percent Strain Energy,160,160", lines)
        Assert.Contains(",Total Strain Energy,200,50", lines)
    End Sub

    <Theory, InlineData("EnergyTable"), InlineData("EnergyTable12")>
    Public Sub ReleaseBefore85ReadsEachElementAndCountsOneWithoutResultAsZero(ByVal part As String)
        ' The release comes from NX_RELEASE, which is set for the host process only.
        Dim output As String = New Journal().Run(part, {"ok"}, release:="NX V8.0")

        Assert.Contains("Running release NX V8.0 - using old (pre NX 8.5) result access api", output)
        ' Element 6 has no result in Subcase 2: Bracket is element 5 alone there, 20 of 50.
        Journal.AssertLine(output, "5 Bracket 40.00 40.00")
        ' Sim side reads 10 and 20 here, the same as in the CSV from the newer path.
        Journal.AssertLine(output, "1 Sim side 10.00 20.00")
        Journal.AssertLine(output, "Total Strain Energy ----> 200 50")
    End Sub

    <Theory, InlineData("EnergyTable"), InlineData("EnergyTable12")>
    Public Sub GroupsOfSimFemAndChildFemAreOfferedAndOverlapping(ByVal part As String)
        ' Picking list items 2 and 3 keeps only Plate and Edge as rows.
        Dim output As String = New Journal().Run(part, {"list_box01 = 2,3", "ok"})

        ' Sim side is the sim's, Plate and Edge the FEM's, Bracket the child FEM's; Empty has no elements.
        Journal.AssertLine(output, "list_box01 [ListBox] = 1:Sim side*, 2:Plate*, 3:Edge*, 4:Bracket*")
        ' Plate holds Mesh(1), then its element 4 again, counted once; Edge shares 3 and 4 with it.
        Journal.AssertLine(output, "2 Plate 50.00 40.00")
        Journal.AssertLine(output, "3 Edge 60.00 60.00")
        ' The multiline pattern checks that no line starts with Sim side's label and name.
        Assert.DoesNotMatch("(?m)^\s+1\s+Sim side", output)
        ' 50 + 60 = 110 and 40 + 60 = 100, so overlap can push a column to 100 or above.
        Journal.AssertLine(output, "Total Percent Strain Energy ----> 110.00 100.00")
    End Sub

    <Theory, InlineData("EnergyTable"), InlineData("EnergyTable12")>
    Public Sub HostBuildsTheDialogFromTheDlxInTheTempFolderAndUnloadsImmediately(ByVal part As String)
        Dim model As New Journal()
        ' Cancelling closes the dialog without running the table or writing any output.
        Dim output As String = model.Run(part, {"cancel"})

        Assert.Contains("== Energy Table ==", output)
        ' The folder is also UGII_TMP_DIR, so finding only the sim file shows that the dialog file
        ' written there was removed and nothing else was left.
        Assert.Equal({model.SimFile}, Directory.GetFiles(model.Folder))
        ' The host asks for the unload option last, after the journal has finished.
        Assert.EndsWith("GetUnloadOption: Immediately" & vbLf, output)
    End Sub
End Class
