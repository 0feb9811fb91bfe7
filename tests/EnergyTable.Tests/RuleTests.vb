''' <summary>
''' The dialog's rules that the jobs rest on, and the checks that stop a run, in both parts.
''' </summary>
Public Class RuleTests
    <Theory, InlineData("EnergyTable"), InlineData("EnergyTable12")>
    Public Sub IterationsOfTheChosenLoadcaseAreListedAndHeadedIterationId(ByVal part As String)
        ' The loadcase is changed after the solution, so its increment list is refilled before
        ' increments 1 and 3 are picked.
        Dim output As String = New Journal().Run(part, {"enum01 = Nonlinear", "enum02 = Unload Step", "list_box0 = 1,3", "ok"})

        ' Choosing Nonlinear fills the loadcase list, which starts on Load Step.
        Journal.AssertLine(output, "enum02 [Enumeration] Select Load Case = Load Step {Load Step | Unload Step}")
        ' Load Step's two increments are listed first; after Unload Step is chosen, the list shows
        ' three.
        Journal.AssertLine(output, "list_box0 [ListBox] = 1:Increment 1*, 2:Increment 2*")
        Journal.AssertLine(output, "list_box0 [ListBox] = 1:Increment 1*, 2:Increment 2*, 3:Increment 3*")
        Journal.AssertLine(output, "Loadcase: Unload Step")
        ' The heading names the iteration kind, and the columns follow the picked increments 1 and
        ' 3.
        Journal.AssertLine(output, "Nonlinear Static Iteration ID ----> 1 3")
        ' These iterations have no unit.
        Journal.AssertLine(output, "Increment ----> 1.50 2.50")
        ' Each increment totals 4, so 100.00 and 50.00 stand for 4 and 2 of it. Plate takes all of
        ' increment 1 and none of increment 3.
        Journal.AssertLine(output, "2 Plate 100.00 0.00")
        Journal.AssertLine(output, "3 Edge 50.00 100.00")
        Journal.AssertLine(output, "5 Bracket 0.00 100.00")
        Journal.AssertLine(output, "Total Strain Energy ----> 4 4")
    End Sub

    <Theory, InlineData("EnergyTable"), InlineData("EnergyTable12")>
    Public Sub TogglesEnableTheirFieldsAndColumnsPerPageKeepsItsBounds(ByVal part As String)
        ' No "ok" ends these answers, so the dialog closes when input runs out and the table never
        ' runs.
        Dim output As String = New Journal().Run(part, {"string0 = other.txt", "integer0 = 9", "toggle01 = true", "toggle0 = false"})
        ' The dialog prints under this heading each time it is shown, but refused answers do not
        ' show it again. The first piece is the text before any dialog, the second is the first
        ' display, the third follows toggle01 and the fourth follows toggle0.
        Dim shown As String() = output.Split("== Energy Table ==")

        ' string0 cannot take a value while its toggle leaves it disabled.
        Assert.Contains("Refused: string0 is hidden or disabled", output)
        ' Nine lies outside integer0's range of 1 to 8.
        Assert.Contains("Refused: 9 is out of the range of integer0", output)
        Journal.AssertLine(shown(2), "toggle02 [Toggle] Append = false")
        ' integer01's upper bound is the largest Integer, unlike integer0's bound of 8.
        Journal.AssertLine(shown(2), "integer01 [Integer] Columns per Page = 8 (1..2147483647)")
        ' Turning toggle01 on enables toggle02 but leaves toggle04 disabled.
        Journal.AssertLine(shown(2), "toggle04 [Toggle] Append = false (disabled)")
        Journal.AssertLine(shown(2), "integer0 [Integer] Columns per Page = 8 (1..8)")
        ' Turning toggle0 off disables integer0.
        Journal.AssertLine(shown(3), "integer0 [Integer] Columns per Page = 8 (1..8) (disabled)")
        ' The release line never prints, which confirms the table never ran.
        Assert.DoesNotContain("Running release", output)
    End Sub

    <Theory, InlineData("EnergyTable"), InlineData("EnergyTable12")>
    Public Sub KineticEnergyAloneFixesTheType(ByVal part As String)
        ' The model holds only kinetic energy results, so the type cannot be switched to strain
        ' energy.
        Dim output As String = New Journal(modelXml:=
            "<sim force=""N"" length=""m""><fem><group label=""1"" name=""All"" elements=""1 2""/></fem>
             <solution name=""Modes""><loadcase name=""Eigen"">
               <iteration name=""Mode 1"" type=""Mode"" valuetype=""Frequency"" value=""5"" unit=""Hz"">
                 <result quantity=""KineticEnergy"" name=""KE"" values=""1:3 2:1""/></iteration>
               <iteration name=""Mode 2"" type=""Mode"" valuetype=""Frequency"" value=""9"" unit=""Hz"">
                 <result quantity=""KineticEnergy"" name=""KE"" values=""1:1 2:1""/></iteration>
             </loadcase></solution></sim>").Run(part, {"enum0 = Strain Energy", "ok"})

        ' enum0 stays on Kinetic Energy and is disabled, so the answer that sets it is refused.
        Journal.AssertLine(output, "enum0 [Enumeration] = Kinetic Energy {Strain Energy | Kinetic Energy} (disabled)")
        Assert.Contains("Refused: enum0 is hidden or disabled", output)
        Assert.Contains("Percent Kinetic Energy Summary", output)
        ' Group All holds both elements, so it takes 100 percent of each mode: 3 + 1 = 4 in Mode 1
        ' and 1 + 1 = 2 in Mode 2.
        Journal.AssertLine(output, "1 All 100.00 100.00")
        Journal.AssertLine(output, "Total Kinetic Energy ----> 4 2")
    End Sub

    <Theory, InlineData("EnergyTable"), InlineData("EnergyTable12")>
    Public Sub RunStopsWithoutASimPart(ByVal part As String)
        ' Without the model path no part is open. No answers are given, since the run must stop
        ' before the dialog.
        Dim output As String = New Journal().Run(part, {}, openModel:=False)

        ' The error box prints and answers OK at once, then the journal ends without showing the
        ' dialog.
        Assert.Contains("[Error] EnergyTable: SIM Part must be loaded", output)
        Assert.DoesNotContain("== Energy Table ==", output)
    End Sub

    <Theory, InlineData("EnergyTable"), InlineData("EnergyTable12")>
    Public Sub RunStopsWithoutEnergyResults(ByVal part As String)
        ' This sample holds no strain or kinetic energy results.
        Dim output As String = New Journal("displacements.sim").Run(part, {})

        Assert.Contains("[Error] EnergyTable: Simulation does not contain any solutions with Strain Energy or Kinetic Energy results", output)
        Assert.DoesNotContain("== Energy Table ==", output)
    End Sub

    <Theory, InlineData("EnergyTable"), InlineData("EnergyTable12")>
    Public Sub RunStopsWithoutGroupsOfElements(ByVal part As String)
        ' Group 1 holds only a mesh with no elements and group 2 holds nothing, so neither group
        ' counts.
        Dim output As String = New Journal(modelXml:=
            "<sim force=""N"" length=""mm""><fem><mesh name=""Mesh(1)"" elements=""""/>
               <group label=""1"" name=""Only mesh"" meshes=""Mesh(1)""/><group label=""2"" name=""Nothing""/></fem>
             <solution name=""Static""><loadcase name=""Subcase 1"">
               <iteration name=""Step 1"" type=""Static"" valuetype=""Time"" value=""0"">
                 <result quantity=""StrainEnergy"" name=""SE"" values=""1:1""/></iteration>
             </loadcase></solution></sim>").Run(part, {})

        Assert.Contains("[Error] EnergyTable: No groups containing elements or meshes exist", output)
        Assert.DoesNotContain("== Energy Table ==", output)
    End Sub

    <Theory, InlineData("EnergyTable"), InlineData("EnergyTable12")>
    Public Sub RunStopsWithoutOutput(ByVal part As String)
        ' With the listing off and no file toggled on, there is nothing to write.
        Dim output As String = New Journal().Run(part, {"toggle0 = false", "ok"})

        Assert.Contains("[Error] EnergyTable: No output selected", output)
        ' The check comes before the release line, so no run begins.
        Assert.DoesNotContain("Running release", output)
    End Sub

    <Theory, InlineData("EnergyTable"), InlineData("EnergyTable12")>
    Public Sub DeclinedOverwriteWritesNothing(ByVal part As String)
        ' A file from an earlier run already sits where the text table would be written.
        Dim model As New Journal()
        Dim textFile As String = Path.Combine(model.Folder, "plate_EnergyTable.txt")
        File.WriteAllText(textFile, "earlier table")

        ' Answering "no" makes the question box return 2, which declines the overwrite.
        Dim output As String = model.Run(part, {"toggle01 = true", "ok", "no"})

        Assert.Contains("[Question] EnergyTable: Output text file already exists. OK to Overwrite?", output)
        ' The file keeps its earlier content untouched.
        Assert.Equal("earlier table", File.ReadAllText(textFile))
        ' The release line is absent, so declining stops the run before any table is produced.
        Assert.DoesNotContain("Running release", output)
    End Sub
End Class
