Imports NXOpen
Imports NXOpen.CAE
Imports System.IO
Imports System.Reflection
Imports Microsoft.VisualBasic
Module EnergyTable
    Public theSession As Session = Session.GetSession()
    Public theLW As ListingWindow = theSession.ListingWindow
    Public theUI As UI = UI.GetUI()
    Public theNXMessageBox As NXMessageBox = theUI.NXMessageBox
    Public MessageBoxTitle As String = "EnergyTable"
    Public theUfSession As NXOpen.UF.UFSession = NXOpen.UF.UFSession.GetUFSession

    Public selectedResultsTypeName As String
    Public SEsolutions() As CAE.SimSolution
    Public mySEResultMenuOptions As resultMenuOptions
    Public KEsolutions() As CAE.SimSolution
    Public myKEResultMenuOptions As resultMenuOptions
    Public elemGroupNames() As String
    Public myElemGroupInfo As New List(Of elemGroupInfo)

    Public outputList_sw As Boolean = True
    Public outputListCols As Integer = 8
    Public outputText_sw As Boolean = False
    Public appendText_sw As Boolean = False
    Public outputTextCols As Integer = 8
    Public outputCsv_sw As Boolean = False
    Public appendCsv_sw As Boolean = False
    ''' <summary>
    ''' Positions in myElemGroupInfo, which match positions in elemGroupNames.
    ''' </summary>
    Public selectedGroups() As Integer
    Public outputTextFilename As String
    Public outputCsvFilename As String

    'debug variables
    Public DEBUG As Boolean = False
    Dim initStartTime As DateTime = Nothing
    Dim incStartTime As DateTime = Nothing
    Dim incEndTime As DateTime = Nothing
    Dim difference As TimeSpan

    Public Sub Main()

        theUfSession.Ui.SetStatus("Starting Energy Table")
        theLW.Open()
        If DEBUG Then theLW.WriteLine("Starting Energy Table")

        'verify part open and is a sim part
        Dim workBasePart As BasePart = theSession.Parts.BaseWork
        ' Or evaluates both sides, but TypeOf on Nothing is just False, so a missing work part
        ' does not throw here.
        If workBasePart Is Nothing Or Not TypeOf workBasePart Is NXOpen.CAE.SimPart Then
            theNXMessageBox.Show(MessageBoxTitle, NXMessageBox.DialogType.Error, "SIM Part must be loaded")
            Exit Sub
        End If

        'find simulation object
        Dim workSimPart As SimPart = workBasePart
        Dim simulation As SimSimulation = workSimPart.Simulation
        If simulation Is Nothing Then
            theNXMessageBox.Show(MessageBoxTitle, NXMessageBox.DialogType.Error, "SimPart does not contain a Simulation")
            Exit Sub
        End If

        'get the strain energy solutions (at least one required)
        theUfSession.Ui.SetStatus("Locating solutions with Strain Energy results")
        If DEBUG Then logStartTime("Locating solutions with Strain Energy results")
        SEsolutions = ResultsTools.getSolutionsWithSpecifiedResultType(simulation, CAE.Result.Quantity.StrainEnergy)
        If DEBUG Then logEndTime("Locating solutions with Strain Energy results")

        'get the kinetic energy solutions (at least one required)
        If DEBUG Then logStartTime("Locating solutions with Kinetic Energy results")
        theUfSession.Ui.SetStatus("Locating solutions with Kinetic Energy results")
        KEsolutions = ResultsTools.getSolutionsWithSpecifiedResultType(simulation, CAE.Result.Quantity.KineticEnergy)
        If DEBUG Then logEndTime("Locating solutions with Kinetic Energy results")

        ' Only Nothing counts as "no solutions". The run continues if either energy kind has
        ' solutions.
        If SEsolutions Is Nothing And KEsolutions Is Nothing Then
            theNXMessageBox.Show(MessageBoxTitle, NXMessageBox.DialogType.Error, _
                "Simulation does not contain any solutions with Strain Energy or Kinetic Energy results")
            Exit Sub
        End If

        'strain energy -- generate the array of menu options we will need for the Select Results
        If SEsolutions IsNot Nothing Then
            theUfSession.Ui.SetStatus("Building Strain Energy Select Results Menu Options")
            If DEBUG Then logStartTime("Building Strain Energy Select Results Menu Options")
            mySEResultMenuOptions = ResultsTools.getResultMenuOptions(SEsolutions, CAE.Result.Quantity.StrainEnergy)
            mySEResultMenuOptions.simFileName = workSimPart.FullPath
            If DEBUG Then logEndTime("Building Strain Energy Select Results Menu Options")
        End If

        'kinetic energy -- generate the array of menu options we will need for the Select Results
        If KEsolutions IsNot Nothing Then
            theUfSession.Ui.SetStatus("Building Kinetic Energy Select Results Menu Options")
            If DEBUG Then logStartTime("Building Kinetic Energy Select Results Menu Options")
            myKEResultMenuOptions = ResultsTools.getResultMenuOptions(KEsolutions, CAE.Result.Quantity.KineticEnergy)
            myKEResultMenuOptions.simFileName = workSimPart.FullPath
            If DEBUG Then logEndTime("Building Kinetic Energy Select Results Menu Options")
        End If

        'get element groups from the fem in the sim file that contain elements or meshes 
        '(there may be simulation groups not in the fem that we don't care about here)
        theUfSession.Ui.SetStatus("Getting element groups")
        If DEBUG Then logStartTime("Getting element groups")
        ' myElemGroupInfo is only appended to here, never cleared.
        getElementGroups(workBasePart, elemGroupNames, myElemGroupInfo)
        If DEBUG Then logEndTime("Getting element groups")
        ' getElementGroups always assigns an array, possibly empty, so Length is defined here.
        If elemGroupNames.Length = 0 Then
            theNXMessageBox.Show(MessageBoxTitle, NXMessageBox.DialogType.Error, _
                "No groups containing elements or meshes exist")
            Exit Sub
        End If

        'define file names for use later if outputting to file(s)
        outputTextFilename = Path.Combine(Path.GetDirectoryName(workSimPart.FullPath),
            Path.GetFileNameWithoutExtension(workSimPart.FullPath) & "_EnergyTable.txt")
        outputCsvFilename = Path.Combine(Path.GetDirectoryName(workSimPart.FullPath),
            Path.GetFileNameWithoutExtension(workSimPart.FullPath) & "_EnergyTable.csv")

        'Show the BlockStyler dialog to get user input 
        theUfSession.Ui.SetStatus("Energy Table - Get User Input")

        ' The dialog file exists only while the dialog runs and is deleted once
        ' EnergyTable_bs.Main returns.
        tempDlxFile = writeDlxResourceToTemp()
        EnergyTable_bs.Main()
        File.Delete(tempDlxFile)

        theUfSession.Ui.SetStatus("Energy Table Finished")
        theLW.WriteLine(vbNewLine & "Energy Table Finished")
        ' initStartTime is set in doIt. If doIt never ran, it is still Nothing, and logEndTime
        ' falls back to the last logStartTime.
        If DEBUG Then logEndTime("Energy Table Finished", initStartTime)
    End Sub
    Public Sub getElementGroups(ByVal part As BasePart, ByRef groupNames() As String, _
                ByRef groupInfoList As List(Of elemGroupInfo))
        Dim theCaePart As CAE.CaePart = part
        Dim caeGroups() As CAE.CaeGroup = TraverseAssyFemGroups.getCaeGroups(theCaePart)
        Dim tempGroupNames As New List(Of String)

        For Each thisGroup As CAE.CaeGroup In caeGroups
            'for each group get the element ids that the group contains
            Dim groupElemIds As New List(Of Integer)
            For Each ent As TaggedObject In thisGroup.GetEntities
                If TypeOf (ent) Is FEElement Then
                    'it is an element by id, just add the id unless a mesh listed before it added it
                    Dim tempElem As FEElement = ent
                    If Not groupElemIds.Contains(tempElem.Label) Then groupElemIds.Add(tempElem.Label)
                ElseIf TypeOf (ent) Is Mesh Then
                    'it is a mesh so find the ids from the mesh
                    Dim tempMesh As CAE.Mesh = ent
                    Dim relMethod As RelatedElemMethod = theCaePart.SmartSelectionMgr.CreateRelatedElemMethod(tempMesh)
                    For Each tempElem As FEElement In relMethod.GetElements()
                        ' Labels already listed are skipped, so an element reached through more
                        ' than one mesh is summed once for the group.
                        If Not groupElemIds.Contains(tempElem.Label) Then
                            groupElemIds.Add(tempElem.Label)
                        End If
                    Next
                End If
            Next
            'if group contains any elements or meshes, then add it to our output arrays
            If groupElemIds.Count > 0 Then
                ' The name list and the info list must stay in step, because selections made by
                ' position in one are used to index the other.
                tempGroupNames.Add(thisGroup.Name)
                Dim tempElemGroupInfo As elemGroupInfo
                tempElemGroupInfo.groupId = thisGroup.Label
                tempElemGroupInfo.groupName = thisGroup.Name
                tempElemGroupInfo.elemIds = groupElemIds
                groupInfoList.Add(tempElemGroupInfo)
            End If
        Next

        groupNames = tempGroupNames.ToArray

    End Sub
    Public Sub doIt(ByVal myResultMenuOptions As resultMenuOptions)
        theLW.Open()
        ' This is the start for the overall elapsed time that Main reports at the end.
        initStartTime = Now
        Dim outputColumns() As outputColumn = Nothing

        'check for NX 8.5 or greater
        'all we really need is to use the new 8.5 result access api, the old one calls code that is deprecated in release 9.0
        'if we are running 8.0 or earlier then we must use the old api
        Dim releaseString As String = Nothing
        Dim releaseArray() As String
        theUfSession.UF.GetRelease(releaseString)
        releaseArray = releaseString.Split("V")
        ' The text after the first "V" is compared with 8.5 under late binding, so it must convert
        ' to a number. For example, "V9.0" gives 9.0, which takes the new access path.
        If releaseArray(1) >= 8.5 Then
            theLW.WriteLine("Running release " & releaseString & " - using new (for NX 8.5) result access api")
            outputColumns = getEnergyTotals(myResultMenuOptions)
        Else
            theLW.WriteLine("Running release " & releaseString & " - using old (pre NX 8.5) result access api")
            outputColumns = getEnergyTotals_OLD(myResultMenuOptions)
        End If

        If DEBUG Then logStartTime("Writing output")
        If outputList_sw Then writeToListWindow(myResultMenuOptions, outputColumns)
        If outputText_sw Then writeToTextFile(outputTextFilename, myResultMenuOptions, outputColumns)
        If outputCsv_sw Then writeToCsvFile(outputCsvFilename, myResultMenuOptions, outputColumns)
        If DEBUG Then logEndTime("Writing output")

        If DEBUG Then logStartTime("Shutting down")

    End Sub
    Public Function getEnergyTotals(ByVal myResultMenuOptions As resultMenuOptions) As outputColumn()
        'Initialize some things based on what the user selected on the menu options
        'the number of columns will be the number of iterations selected in the menu if there are 
        'iterations, otherwise it is the number of loadcases selected in the menu
        Dim numCols As Integer = 0
        ' ReDim takes an upper bound, hence the -1. With iterations, the array is sized for the
        ' selected iterations only, yet a column is filled for each loadcase and iteration pair,
        ' so only one loadcase may be selected then. The writers likewise print a single loadcase
        ' name. Without iterations, selectedIterations must hold exactly one index so each
        ' loadcase fills one column.
        If myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).maxIterationsPerLoadcase = 0 Then
            numCols = myResultMenuOptions.selectedLoadcases.Length - 1
        Else
            numCols = myResultMenuOptions.selectedIterations.Length - 1
        End If
        Dim totals() As outputColumn
        ReDim totals(numCols)
        Dim colIndex As Integer = 0

        'Get the Result data object from the result manager for the selected solution for all columns
        If DEBUG Then logStartTime("Getting Result object")
        Dim myResult As CAE.Result = myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).result
        If DEBUG Then logEndTime("Getting Result object")

        'There may be more elements in the model than there are in the group in which the user is interested.
        'Furthermore, not every element may have strain energy 
        '(e.g. not every element is involved in an NVH frequency calculation)
        'Thus we want to build a way to quickly test which elements have results and then only bother to total
        'their results into the other group;  this will be accomplished using a hashtable, the key of which is
        'the element id.
        If DEBUG Then logStartTime("Build element label hashtable")
        ' With zero elements the array below is empty, and every total stays 0.
        Dim numElemsTotal As Integer = myResult.AskNumElements
        Dim allElemIndices(numElemsTotal - 1) As Integer
        Dim allElemLabelHash As New Hashtable
        For i As Integer = 0 To numElemsTotal - 1
            ' Result element indices run from 1 to AskNumElements, unlike the 0-based array.
            ' AskElementLabel turns each index into the model's element label, so the table maps
            ' index to label.
            allElemIndices(i) = i + 1
            allElemLabelHash.Add(allElemIndices(i), myResult.AskElementLabel(allElemIndices(i)))
        Next
        If DEBUG Then logEndTime("Build element label hashtable")

        'Loop through the selected loadcases from the menu
        For Each loadcaseIndex As Integer In myResultMenuOptions.selectedLoadcases
            'load id will be one more that the loadcaseIndex since that is how the api returns loadcases
            totals(colIndex).loadId = loadcaseIndex + 1
            totals(colIndex).loadName = myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcaseNames(loadcaseIndex)

            theUfSession.Ui.SetStatus("Processing Loadcase " & totals(colIndex).loadId.ToString & ": " & totals(colIndex).loadName)

            'Loop through the selected iterations
            For Each iterationIndex As Integer In myResultMenuOptions.selectedIterations
                'iteration id will be one more that the iterationIndex since that is how the api returns iterations
                totals(colIndex).iterId = iterationIndex + 1
                Dim thisIteration As CAE.Iteration = myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcases(loadcaseIndex).iterations(iterationIndex).iteration
                totals(colIndex).iterTypeName = thisIteration.Type.ToString
                totals(colIndex).iterMeasureName = thisIteration.ValueType.ToString
                totals(colIndex).iterValue = thisIteration.Value

                theUfSession.Ui.SetStatus("Processing Iteration " & totals(colIndex).iterId.ToString & ": " & totals(colIndex).iterTypeName & " " & _
                    totals(colIndex).iterMeasureName & " " & totals(colIndex).iterValue.ToString)

                ' Some iterations have no unit. The writers test for Nothing and then leave the
                ' unit out of the heading.
                Try
                    totals(colIndex).iterValueUnitName = thisIteration.Unit.Abbreviation
                Catch ex As Exception
                    'leave the default for the variable - nothing
                    totals(colIndex).iterValueUnitName = Nothing
                End Try

                'Get a result access for this loadcase/iteration
                If DEBUG Then logStartTime("Create ResultAccess for " & thisIteration.Name)
                ' Only the first result type listed for the iteration is read.
                Dim myResultType As CAE.ResultType = _
                    myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcases(loadcaseIndex).iterations(iterationIndex).resultTypes(0)
                Dim myResultAccess As CAE.ResultAccess = getElementResultAccess( _
                                                    myResult, myResultType, loadcaseIndex, iterationIndex, CAE.Result.Component.X)
                If DEBUG Then logEndTime("Create ResultAccess for " & thisIteration.Name)

                'Create a hashtable containing the id of each element as the key along with the result as the value
                Dim hashResult As New Hashtable

                '           Strain energy is not defined on  dampers nor on "solid" bushings (i.e. lengthSpring,
                '           lengthCoupling, radialSpring... etc)  
                '           Because it is not defined on those elements, AskElementResult gets an error and if there
                '           are any such element groups, the num in hash does not match the group size, and the 
                '           Add to the hash fails
                '           Docs say if no results for element then 0 is returned, but seems we need a try/catch

                Dim isResultDefined() As Boolean
                Try
                    ' The flags are aligned with allElemIndices: isResultDefined(i) is for index
                    ' allElemIndices(i). Only flagged elements are asked for results, since asking for
                    ' an element without a defined result raises an error.
                    isResultDefined = myResultAccess.IsResultDefined(allElemIndices)
                    Dim elemIndicesWithResults As New List(Of Integer)
                    For i As Integer = 0 To numElemsTotal - 1
                        If isResultDefined(i) Then
                            elemIndicesWithResults.Add(allElemIndices(i))
                        End If
                    Next
                    If DEBUG Then theLW.WriteLine(vbTab + "Number of elements in model:     " + numElemsTotal.ToString)
                    If DEBUG Then theLW.WriteLine(vbTab + "Number of elements with results: " + elemIndicesWithResults.Count.ToString)

                    Dim results() As Double = Nothing
                    theUfSession.Ui.SetStatus("Getting element results for all " & elemIndicesWithResults.Count.ToString & " elements in array")

                    If DEBUG Then logStartTime("Getting element results for all " & elemIndicesWithResults.Count.ToString & " elements in array")
                    ' The returned values are in the same order as elemIndicesWithResults, so
                    ' results(i) belongs to elemIndicesWithResults(i).
                    results = myResultAccess.AskElementResult(elemIndicesWithResults.ToArray)
                    For i As Integer = 0 To elemIndicesWithResults.Count - 1
                        ' The key is the label looked up from the index, so labels in hashResult
                        ' match those in the groups. A repeated label makes Hashtable.Add throw,
                        ' which lands in the Catch below with only the totals summed so far.
                        hashResult.Add(allElemLabelHash(elemIndicesWithResults(i)), results(i))
                        totals(colIndex).totalEnergy += results(i)
                    Next
                    If DEBUG Then logEndTime("Getting element results for " & results.Length.ToString & " elements all elements in array")

                Catch ex As Exception
                    theLW.WriteLine(" *** AskElementResult EXCEPTION: " + ex.ToString)
                End Try

                If DEBUG Then logStartTime("Deleting ResultAccess")
                ' This is outside the Try, so the access is released for every iteration even when
                ' reading results failed.
                theSession.ResultManager.DeleteResultAccess(myResultAccess)
                If DEBUG Then logEndTime("Deleting ResultAccess")

                'initialize arrays for group results
                ReDim totals(colIndex).groupEnergy(selectedGroups.Length - 1)
                ReDim totals(colIndex).groupPct(selectedGroups.Length - 1)

                'calculate group totals and percentages
                theUfSession.Ui.SetStatus("Calculating group totals")

                If DEBUG Then logStartTime("Calculating group totals")

                For groupIndex As Integer = 0 To selectedGroups.Length - 1
                    ' selectedGroups holds indices into myElemGroupInfo. elemGroupNames and
                    ' myElemGroupInfo are filled in the same order by getElementGroups, so an
                    ' index picked from the name list addresses the matching group.
                    For Each elemId As Integer In myElemGroupInfo(selectedGroups(groupIndex)).elemIds
                        ' Group lists hold element labels, and hashResult is keyed by label, so
                        ' the lookup lines up with getElementGroups. A label with no stored result
                        ' gives Nothing, which late binding adds as 0, so such elements add
                        ' nothing to the group.
                        totals(colIndex).groupEnergy(groupIndex) += hashResult(elemId)
                    Next

                    ' Worked example: group energy 25 and total 200 give 12.5. These are Double
                    ' divisions, so a zero total gives NaN or Infinity rather than an exception.
                    totals(colIndex).groupPct(groupIndex) = 100 * (totals(colIndex).groupEnergy(groupIndex) / totals(colIndex).totalEnergy)

                    totals(colIndex).totalGroupEnergy += totals(colIndex).groupEnergy(groupIndex)
                Next

                If DEBUG Then logEndTime("Calculating group totals")

                ' Groups can share elements and need not cover the model, so this sum can be above
                ' or below 100. For example, two groups of 60 and 50 out of 100 give 110.
                totals(colIndex).totalGroupPercent = 100 * (totals(colIndex).totalGroupEnergy / totals(colIndex).totalEnergy)
                'This completes a column
                colIndex += 1
            Next
        Next

        getEnergyTotals = totals

    End Function
    Public Function getEnergyTotals_OLD(ByVal myResultMenuOptions As resultMenuOptions) As outputColumn()
        'Initialize some things based on what the user selected on the menu options
        'the number of columns will be the number of iterations selected in the menu
        Dim numCols As Integer = 0
        ' Same sizing rule as getEnergyTotals: one column per selected iteration, or one per
        ' selected loadcase when the solution has no iterations.
        If myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).maxIterationsPerLoadcase = 0 Then
            numCols = myResultMenuOptions.selectedLoadcases.Length - 1
        Else
            numCols = myResultMenuOptions.selectedIterations.Length - 1
        End If
        Dim totals() As outputColumn
        ReDim totals(numCols)
        Dim colIndex As Integer = 0

        'Get the Result data object from the result manager for the selected solution for all columns
        If DEBUG Then logStartTime("Getting Result object")
        Dim myResult As CAE.Result = myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).result
        If DEBUG Then logEndTime("Getting Result object")

        'There may be more elements in the model than there are in the group in which the user is interested.
        'Furthermore, not every element may have strain energy 
        '(e.g. not every element is involved in an NVH frequency calculation)
        'Thus we want to build a way to quickly test which elements have results and then only bother to total
        'their results into the other group;  this will be accomplished using a hashtable, the key of which is
        'the element id.
        If DEBUG Then logStartTime("Build element label hashtable")
        Dim numElemsTotal As Integer = myResult.AskNumElements
        Dim allElemIndices(numElemsTotal - 1) As Integer
        Dim allElemLabelHash As New Hashtable
        For i As Integer = 0 To numElemsTotal - 1
            allElemIndices(i) = i + 1
            allElemLabelHash.Add(allElemIndices(i), myResult.AskElementLabel(allElemIndices(i)))
        Next
        If DEBUG Then logEndTime("Build element label hashtable")

        'Loop through the selected loadcases from the menu
        For Each loadcaseIndex As Integer In myResultMenuOptions.selectedLoadcases
            'load id will be one more that the loadcaseIndex since that is how the api returns loadcases
            totals(colIndex).loadId = loadcaseIndex + 1
            totals(colIndex).loadName = myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcaseNames(loadcaseIndex)

            'Loop through the selected iterations
            For Each iterationIndex As Integer In myResultMenuOptions.selectedIterations
                'iteration id will be one more that the iterationIndex since that is how the api returns iterations
                totals(colIndex).iterId = iterationIndex + 1
                Dim thisIteration As CAE.Iteration = myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcases(loadcaseIndex).iterations(iterationIndex).iteration
                totals(colIndex).iterTypeName = thisIteration.Type.ToString
                totals(colIndex).iterMeasureName = thisIteration.ValueType.ToString
                totals(colIndex).iterValue = thisIteration.Value

                Try
                    totals(colIndex).iterValueUnitName = thisIteration.Unit.Abbreviation
                Catch ex As Exception
                    'leave the default for the variable - nothing
                    totals(colIndex).iterValueUnitName = Nothing
                End Try

                'Get a result access for this loadcase/iteration
                If DEBUG Then logStartTime("Create ResultAccess for " & thisIteration.Name)
                Dim myResultType As CAE.ResultType = _
                    myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcases(loadcaseIndex).iterations(iterationIndex).resultTypes(0)
                Dim myResultAccess As CAE.ResultAccess = getElementResultAccess( _
                                                    myResult, myResultType, loadcaseIndex, iterationIndex, CAE.Result.Component.X)
                If DEBUG Then logEndTime("Create ResultAccess for " & thisIteration.Name)

                'Create a hashtable containing the id of each element as the key along with the result as the value
                Dim hashResult As New Hashtable

                '           Strain energy is not defined on  dampers nor on "solid" bushings (i.e. lengthSpring,
                '           lengthCoupling, radialSpring... etc)  
                '           Because it is not defined on those elements, AskElementResult gets an error and if there
                '           are any such element groups, the num in hash does not match the group size, and the 
                '           Add to the hash fails
                '           Docs say if no results for element then 0 is returned, but seems we need a try/catch

                If DEBUG Then logStartTime("Getting element results for " & numElemsTotal.ToString & " elements individually with try/catch")

                For elemIndex As Integer = 1 To numElemsTotal
                    Dim e As Double = 0.0
                    Try
                        e = myResultAccess.AskElementResult(elemIndex)
                    Catch ex As Exception

                    End Try
                    ' Every index gets an entry, with 0 where AskElementResult threw, so each
                    ' labelled element has a value for the group sums. A repeated label makes Add
                    ' throw here, and nothing in this function catches it.
                    hashResult.Add(allElemLabelHash(elemIndex), e)

                    'This is the overall total that ignores groups
                    totals(colIndex).totalEnergy += e
                Next

                If DEBUG Then logEndTime("Getting element results for " & hashResult.Count.ToString & " elements individually with try/catch")

                If DEBUG Then logStartTime("Deleting ResultAccess")
                theSession.ResultManager.DeleteResultAccess(myResultAccess)
                If DEBUG Then logEndTime("Deleting ResultAccess")

                'initialize arrays for group results
                ReDim totals(colIndex).groupEnergy(selectedGroups.Length - 1)
                ReDim totals(colIndex).groupPct(selectedGroups.Length - 1)

                'calculate group totals and percentages
                If DEBUG Then logStartTime("Calculating group totals")

                For groupIndex As Integer = 0 To selectedGroups.Length - 1
                    For Each elemId As Integer In myElemGroupInfo(selectedGroups(groupIndex)).elemIds
                        totals(colIndex).groupEnergy(groupIndex) += hashResult(elemId)
                    Next

                    totals(colIndex).groupPct(groupIndex) = 100 * (totals(colIndex).groupEnergy(groupIndex) / totals(colIndex).totalEnergy)

                    totals(colIndex).totalGroupEnergy += totals(colIndex).groupEnergy(groupIndex)
                Next
                If DEBUG Then logEndTime("Calculating group totals")

                totals(colIndex).totalGroupPercent = 100 * (totals(colIndex).totalGroupEnergy / totals(colIndex).totalEnergy)
                'This completes a column
                colIndex += 1
            Next
        Next

        getEnergyTotals_OLD = totals
    End Function
    Public Sub writeToListWindow(ByVal myResultMenuOptions As resultMenuOptions, _
                            ByVal outputColumns() As outputColumn)

        Dim iterPresent As Boolean = True
        If (myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).maxIterationsPerLoadcase = 0) Then
            iterPresent = False
        End If

        theLW.Open()

        'report the basic parameters of the output
        theLW.WriteLine(vbNewLine)

        theLW.WriteLine(String.Format("{0,-40}{1,40}", _
            "Percent " & selectedResultsTypeName & " Summary", DateTime.Now.ToString))

        theLW.WriteLine(vbNewLine)

        theLW.WriteLine("Sim file: " & myResultMenuOptions.simFileName)
        theLW.WriteLine("Solution: " & myResultMenuOptions.solutionNames(myResultMenuOptions.selectedSolution))
        If iterPresent Then
            theLW.WriteLine("Loadcase: " & myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution). _
                loadcaseNames(myResultMenuOptions.selectedLoadcase))
        End If
        theLW.WriteLine("Units: " & theSession.Parts.BaseWork.UnitCollection.GetBase("Force").Abbreviation _
            & "-" & theSession.Parts.BaseWork.UnitCollection.GetBase("Length").Abbreviation)
        theLW.WriteLine(vbNewLine & vbNewLine)

        ' The table is printed in blocks of outputListCols columns. For example, 20 columns give
        ' blocks starting at 0, 8 and 16.
        For colStart = 0 To outputColumns.Length - 1 Step outputListCols
            'build the header with all but the group data stuff
            Dim frame As String = String.Format("{0,41}v", "")
            For i = 1 To Math.Min(outputListCols, outputColumns.Length)
                frame += "-----------"
            Next
            frame += "v"
            Dim row1 As String = Nothing
            Dim row2 As String = Nothing
            Dim loadIdString As String = Nothing
            If iterPresent Then
                loadIdString = " ID ---->    "
                ' The heading is taken from column 0, which requires at least one column. All
                ' columns come from one solution, so they share the iteration type and measure.
                If outputColumns(0).iterTypeName.StartsWith("Nonlinear", StringComparison.InvariantCultureIgnoreCase) Then
                    loadIdString = " Iteration" + loadIdString
                End If
                row1 = String.Format("{0,42}", outputColumns(0).iterTypeName & loadIdString)
                If outputColumns(0).iterValueUnitName Is Nothing Then
                    row2 = String.Format("{0,42}", outputColumns(0).iterMeasureName & " ---->    ")
                Else
                    row2 = String.Format("{0,42}", outputColumns(0).iterMeasureName & _
                                         " (" & outputColumns(0).iterValueUnitName & ") ---->    ")
                End If
            Else
                row1 = String.Format("{0,42}", "Load ID ---->    ")
                row2 = String.Format("{0,42}", "Loadcase Name ---->    ")
            End If
            Dim row3 As String = String.Format("{0,8}{1,-34}", "Group# ", "      Group Name")
            ' This is sized from groupPct, which has one entry per selected group. The rows start
            ' as Nothing, and += treats that as an empty string.
            Dim groupRows(outputColumns(0).groupPct.Length - 1) As String
            Dim grpTotPctPrefix As String = "Total Percent " & _
                selectedResultsTypeName & " ---->    "
            Dim row4 As String = String.Format("{0,42}", grpTotPctPrefix)
            Dim grpTotPrefix As String = "Total " & selectedResultsTypeName & " ---->    "
            Dim row5 As String = String.Format("{0,42}", grpTotPrefix)
            For Col = colStart To Math.Min(colStart + outputListCols - 1, outputColumns.Length - 1)
                If iterPresent Then
                    row1 += String.Format(" {0,10:D}", outputColumns(Col).iterId)
                    row2 += String.Format(" {0,10:F2}", outputColumns(Col).iterValue)
                Else
                    row1 += String.Format(" {0,10:D}", outputColumns(Col).loadId)
                    row2 += String.Format(" {0,10}", outputColumns(Col).loadName)
                End If
                For Grp = 0 To selectedGroups.Length - 1
                    groupRows(Grp) += String.Format(" {0,10:F2}", outputColumns(Col).groupPct(Grp))
                Next
                row4 += String.Format(" {0,10:F2}", outputColumns(Col).totalGroupPercent)
                row5 += String.Format(" {0,10:G4}", outputColumns(Col).totalEnergy)
            Next

            'need to write the result from the iteration to the output
            theLW.WriteLine(frame)
            theLW.WriteLine(row1)
            theLW.WriteLine(row2)
            theLW.WriteLine(vbNewLine)
            theLW.WriteLine(row3)
            For Grp = 0 To selectedGroups.Length - 1
                ' The group id is right-aligned in 5 characters and the name is left-aligned in
                ' 33, giving the 42-character label field.
                theLW.WriteLine(String.Format("{0,5}    {1,-33}{2}", _
                myElemGroupInfo(selectedGroups(Grp)).groupId, _
                myElemGroupInfo(selectedGroups(Grp)).groupName, _
                groupRows(Grp)))
            Next
            theLW.WriteLine(vbNewLine)
            theLW.WriteLine(row4)
            theLW.WriteLine(row5)
            theLW.WriteLine(vbNewLine & vbNewLine)
        Next
    End Sub
    Public Sub writeToTextFile(ByVal outputFileName As String, ByVal myResultMenuOptions As resultMenuOptions, _
                            ByVal outputColumns() As outputColumn)
        'similar to list window but format is a bit different

        Dim iterPresent As Boolean = True
        If (myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).maxIterationsPerLoadcase = 0) Then
            iterPresent = False
        End If

        ' The second argument chooses between appending to an existing file and overwriting it.
        Using sw As New StreamWriter(outputFileName, appendText_sw)

            'report the basic parameters of the output
            sw.WriteLine(String.Format("{0,-40}{1,40}", _
                "Percent " & selectedResultsTypeName & " Summary", DateTime.Now.ToString))
            sw.WriteLine()
            sw.WriteLine("Sim file: " & myResultMenuOptions.simFileName)
            sw.WriteLine("Solution: " & myResultMenuOptions.solutionNames(myResultMenuOptions.selectedSolution))
            If iterPresent Then
                sw.WriteLine("Loadcase: " & myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcaseNames(myResultMenuOptions.selectedLoadcase))
            End If
            sw.WriteLine("Units: " & theSession.Parts.BaseWork.UnitCollection.GetBase("Force").Abbreviation _
                & "-" & theSession.Parts.BaseWork.UnitCollection.GetBase("Length").Abbreviation)
            sw.WriteLine(vbNewLine)

            ' Same block layout as the listing, using outputTextCols.
            For colStart = 0 To outputColumns.Length - 1 Step outputTextCols
                'build the header with all but the group data stuff
                Dim frame As String = String.Format("{0,41}v", "")
                For i = 1 To Math.Min(outputTextCols, outputColumns.Length)
                    frame += "-----------"
                Next
                frame += "v"
                Dim row1 As String = Nothing
                Dim row2 As String = Nothing
                Dim loadIdString As String = Nothing
                If iterPresent Then
                    loadIdString = " ID ---->    "
                    If outputColumns(0).iterTypeName.StartsWith("Nonlinear", StringComparison.InvariantCultureIgnoreCase) Then
                        loadIdString = " Iteration" + loadIdString
                    End If
                    row1 = String.Format("{0,42}", outputColumns(0).iterTypeName & loadIdString)
                    If outputColumns(0).iterValueUnitName Is Nothing Then
                        row2 = String.Format("{0,42}", outputColumns(0).iterMeasureName & " ---->    ")
                    Else
                        row2 = String.Format("{0,42}", outputColumns(0).iterMeasureName & _
                                             " (" & outputColumns(0).iterValueUnitName & ") ---->    ")
                    End If
                Else
                    row1 = String.Format("{0,42}", "Load ID ---->    ")
                    row2 = String.Format("{0,42}", "Loadcase Name ---->    ")
                End If
                Dim row3 As String = String.Format("{0,8}{1,-34}", "Group# ", "      Group Name")
                Dim groupRows(outputColumns(0).groupPct.Length - 1) As String
                Dim grpTotPctPrefix As String = "Total Percent " & _
                    selectedResultsTypeName & " ---->    "
                Dim row4 As String = String.Format("{0,42}", grpTotPctPrefix)
                Dim grpTotPrefix As String = "Total " & selectedResultsTypeName & " ---->    "
                Dim row5 As String = String.Format("{0,42}", grpTotPrefix)
                For Col = colStart To Math.Min(colStart + outputTextCols - 1, outputColumns.Length - 1)
                    If iterPresent Then
                        row1 += String.Format(" {0,10:D}", outputColumns(Col).iterId)
                        row2 += String.Format(" {0,10:F2}", outputColumns(Col).iterValue)
                    Else
                        row1 += String.Format(" {0,10:D}", outputColumns(Col).loadId)
                        row2 += String.Format(" {0,10}", outputColumns(Col).loadName)
                    End If
                    For Grp = 0 To selectedGroups.Length - 1
                        groupRows(Grp) += String.Format(" {0,10:F2}", outputColumns(Col).groupPct(Grp))
                    Next
                    row4 += String.Format(" {0,10:F2}", outputColumns(Col).totalGroupPercent)
                    row5 += String.Format(" {0,10:G4}", outputColumns(Col).totalEnergy)
                Next

                'need to write the result from the iteration to the output
                sw.WriteLine(frame)
                sw.WriteLine(row1)
                sw.WriteLine(row2)
                sw.WriteLine()
                sw.WriteLine(row3)
                For Grp = 0 To selectedGroups.Length - 1
                    sw.WriteLine(String.Format("{0,5}    {1,-33}{2}", _
                    myElemGroupInfo(selectedGroups(Grp)).groupId, _
                    myElemGroupInfo(selectedGroups(Grp)).groupName, _
                    groupRows(Grp)))
                Next
                sw.WriteLine()
                sw.WriteLine(row4)
                sw.WriteLine(row5)
                sw.WriteLine(vbNewLine)
            Next
            sw.WriteLine(vbNewLine)
            sw.Close()
        End Using
    End Sub
    Public Sub writeToCsvFile(ByVal outputFileName As String, ByVal myResultMenuOptions As resultMenuOptions, _
                            ByVal outputColumns() As outputColumn)

        'similar to list window and text file but format is a bit different

        Dim iterPresent As Boolean = True
        If (myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).maxIterationsPerLoadcase = 0) Then
            iterPresent = False
        End If

        Using sw As New StreamWriter(outputFileName, appendCsv_sw)

            'report the basic parameters of the output
            sw.WriteLine("Percent " & _
                selectedResultsTypeName & " Summary,,," & DateTime.Now.ToShortDateString & "," & DateTime.Now.ToShortTimeString)
            sw.WriteLine()
            ' Quotes keep commas in the file name inside a single CSV field.
            sw.WriteLine("Sim file:," & Chr(34) & myResultMenuOptions.simFileName & Chr(34))
            sw.WriteLine("Solution:," & Chr(34) & myResultMenuOptions.solutionNames(myResultMenuOptions.selectedSolution) & Chr(34))
            If iterPresent Then
                sw.WriteLine("Loadcase:," & Chr(34) & myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcaseNames(myResultMenuOptions.selectedLoadcase) & Chr(34))
            End If
            sw.WriteLine("Units:," & theSession.Parts.BaseWork.UnitCollection.GetBase("Force").Abbreviation _
                & "-" & theSession.Parts.BaseWork.UnitCollection.GetBase("Length").Abbreviation)
            sw.WriteLine(vbNewLine)

            'need to build up each csv row by row
            Dim loadIdCsvRow As New List(Of String)
            Dim LoadcaseNameCsvRow As New List(Of String)
            Dim groupTitleCsvRow As New List(Of String)
            Dim groupCsvRows(outputColumns(0).groupPct.Length - 1) As List(Of String)
            Dim totalPercentCsvRow As New List(Of String)
            Dim totalEnergyCsvRow As New List(Of String)

            For Grp = 0 To selectedGroups.Length - 1
                groupCsvRows(Grp) = New List(Of String)
            Next

            If iterPresent Then
                'need to deduce type of second "id" item ...
                Dim nominalItem As String = " ID"

                'if iteration type is nonlinear the use the word "Iteration" in header row
                If outputColumns(0).iterTypeName.StartsWith("Nonlinear", StringComparison.InvariantCultureIgnoreCase) Then
                    nominalItem = " Iteration" + nominalItem
                End If

                ' The leading comma leaves column A empty, so labels sit under "Group Name" and
                ' values start in column C. For example, the row reads ",Load ID,1,2,3", in line
                ' with "5,"name",12.5,...".
                loadIdCsvRow.Add("," & outputColumns(0).iterTypeName & nominalItem)

                If outputColumns(0).iterValueUnitName Is Nothing Then
                    LoadcaseNameCsvRow.Add("," & outputColumns(0).iterMeasureName)
                Else
                    LoadcaseNameCsvRow.Add("," & outputColumns(0).iterMeasureName & _
                        " (" & outputColumns(0).iterValueUnitName & ")")
                End If
            Else
                loadIdCsvRow.Add(",Load ID")
                LoadcaseNameCsvRow.Add(",Loadcase Name")
            End If

            groupTitleCsvRow.Add("Group #,Group Name")

            totalPercentCsvRow.Add("," & "Total Percent " & selectedResultsTypeName)
            totalEnergyCsvRow.Add("," & "Total " & selectedResultsTypeName)

            For Col = 0 To outputColumns.Length - 1
                If iterPresent Then
                    ' Numbers are converted to strings implicitly when added to the List(Of
                    ' String).
                    loadIdCsvRow.Add(outputColumns(Col).iterId)
                    LoadcaseNameCsvRow.Add(outputColumns(Col).iterValue)
                Else
                    loadIdCsvRow.Add(outputColumns(Col).loadId)
                    LoadcaseNameCsvRow.Add(outputColumns(Col).loadName)
                End If
                For Grp = 0 To selectedGroups.Length - 1
                    groupCsvRows(Grp).Add(outputColumns(Col).groupPct(Grp).ToString)
                Next
                totalPercentCsvRow.Add(outputColumns(Col).totalGroupPercent)
                totalEnergyCsvRow.Add(outputColumns(Col).totalEnergy)
            Next

            'need to write the result from the iteration to the output
            'load id (or iteration id) row on the csv data file
            sw.WriteLine(Join(loadIdCsvRow.ToArray, ","))
            sw.WriteLine(Join(LoadcaseNameCsvRow.ToArray, ","))
            sw.WriteLine()
            sw.WriteLine(Join(groupTitleCsvRow.ToArray, ","))
            For Grp = 0 To selectedGroups.Length - 1
                ' The group name is quoted so commas inside it do not split the row.
                sw.WriteLine(myElemGroupInfo(selectedGroups(Grp)).groupId.ToString & _
                    ",""" & myElemGroupInfo(selectedGroups(Grp)).groupName & """," & _
                    Join(groupCsvRows(Grp).ToArray, ","))
            Next

            sw.WriteLine()
            sw.WriteLine(Join(totalPercentCsvRow.ToArray, ","))
            sw.WriteLine(Join(totalEnergyCsvRow.ToArray, ","))
            sw.WriteLine(vbNewLine)
            sw.Close()
        End Using
    End Sub
    ''' <summary>
    ''' elemIds holds element labels, the same keys used by the result tables, not result indices.
    ''' </summary>
    Structure elemGroupInfo
        Dim groupId As Integer
        Dim groupName As String
        Dim elemIds As List(Of Integer)
    End Structure
    ''' <summary>
    ''' One instance per table column, for one loadcase and iteration pair. groupEnergy and groupPct
    ''' are indexed like selectedGroups.
    ''' </summary>
    Structure outputColumn
        Dim loadId As Integer
        Dim loadName As String
        Dim iterId As Integer
        Dim iterValue As Double
        Dim iterValueUnitName As String
        Dim iterTypeName As String
        Dim iterMeasureName As String
        Dim groupEnergy() As Double
        Dim groupPct() As Double
        Dim totalGroupEnergy As Double
        Dim totalGroupPercent As Double
        Dim totalEnergy As Double
    End Structure
    ''' <summary>
    ''' The start time is also stored in incStartTime, so logEndTime can be called without one.
    ''' </summary>
    Public Function logStartTime(ByVal actionDescription As String) As DateTime
        logStartTime = Now
        theLW.WriteLine(vbNewLine & vbTab & "*** " + actionDescription + " started at: " + logStartTime.ToLongTimeString)
        ' Flushes the listing window so timing lines appear while the run is still going.
        theUfSession.Ui.UpdateListingWindow()
        'This routine is intended to work as a pair with logEndTime
        'this is used as a catch for logging end time
        incStartTime = logStartTime
    End Function
    ''' <summary>
    ''' Returns the elapsed seconds, measured from the given start time or from the last
    ''' logStartTime.
    ''' </summary>
    Public Function logEndTime(ByVal actionDescription As String, Optional ByVal startTime As DateTime = Nothing) As Double
        'If this is called without a start time than use the saved value from the end of the previous log line
        'this is intended to provide an "increment timer" function and be used in sequence or multiple
        'instances of logStartTime followed by logEndTime without actually calling logStartTime
        'this is used as a catch for the normal flow of logStart...logEnd
        If startTime < Today Then startTime = incStartTime
        incEndTime = Now
        'Don't worry about end time, elapsed time is the more important concept
        difference = incEndTime.Subtract(startTime)
        theLW.WriteLine(vbTab & "*** " + actionDescription + " ended at: " + incEndTime.ToLongTimeString + vbTab + "Elapsed: " + difference.TotalSeconds.ToString + " seconds" + vbNewLine + vbNewLine)
        theUfSession.Ui.UpdateListingWindow()
        Return difference.TotalSeconds
    End Function

    ''' <summary>
    ''' Immediately unloads the library after the run, so module-level state such as myElemGroupInfo
    ''' starts empty on the next run instead of being appended to.
    ''' </summary>
    Public Function GetUnloadOption(ByVal dummy As String) As Integer
        Return Session.LibraryUnloadOption.Immediately
    End Function
End Module
