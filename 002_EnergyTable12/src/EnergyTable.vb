' Builds a percent-of-energy table that shows how much of a simulation's strain or kinetic energy
' falls in each chosen group of elements, for each selected loadcase or iteration. Main checks
' that a SIM part is open, finds the solutions that carry each energy type, and fills module
' fields with result menu options and group membership before handing control to
' EnergyTable_bs.Main. doIt takes the chosen menu options and picks one of two result-access paths
' by NX release. Each path returns one outputColumn per loadcase/iteration pair, and those columns
' feed the list-window, text and CSV writers. The writers and totals read module fields:
' selectedGroups, myElemGroupInfo, selectedResultsTypeName and the output switches, so these must
' be set before doIt runs.
Imports System
Imports System.Collections.Generic
Imports System.Collections
Imports System.IO
Imports System.Runtime.InteropServices
Imports NXOpen
Imports NXOpen.CAE
Imports NXOpen.Utilities
Imports NXOpen.UF

Module EnergyTable
    ''' <summary>
    ''' Session, listing window, UI and UF session handles that every method below shares; they are
    ''' fetched once, when the module is first used.
    ''' </summary>
    Public theSession As NXOpen.Session = NXOpen.Session.GetSession()
    Public theLW As NXOpen.ListingWindow = theSession.ListingWindow
    Public theUI As NXOpen.UI = NXOpen.UI.GetUI()
    Public theNXMessageBox As NXOpen.NXMessageBox = theUI.NXMessageBox
    Public MessageBoxTitle As String = "EnergyTable"
    Public theUfSession As UFSession = UFSession.GetUFSession()

    ''' <summary>
    ''' Energy name that the three writers place in the table title and in the total rows; it must
    ''' hold a value before doIt for those labels to show it.
    ''' </summary>
    Public selectedResultsTypeName As String
    ''' <summary>
    ''' Solutions that carry strain energy results; stays Nothing when the simulation has none, and
    ''' Main then builds no strain energy menu options.
    ''' </summary>
    Public SEsolutions As SimSolution()
    ''' <summary>
    ''' Menu options for the strain energy solutions, with the sim file path added so the writers
    ''' can print it in the header.
    ''' </summary>
    Public mySEResultMenuOptions As ResultsTools.resultMenuOptions
    ''' <summary>
    ''' Solutions that carry kinetic energy results; Nothing when none exist, which Main uses to
    ''' skip the kinetic energy menu options.
    ''' </summary>
    Public KEsolutions As SimSolution()
    Public myKEResultMenuOptions As ResultsTools.resultMenuOptions
    ''' <summary>
    ''' Every group that holds at least one element, in the same order as elemGroupNames;
    ''' selectedGroups indexes into this list, and the totals read the element labels from it.
    ''' </summary>
    Public myElemGroupInfo As New List(Of elemGroupInfo)
    ''' <summary>
    ''' Display names of the groups in myElemGroupInfo, built in the same order so that an index
    ''' picks the same group in both.
    ''' </summary>
    Public elemGroupNames() As String
    ''' <summary>
    ''' Zero-based indices into myElemGroupInfo; their order sets the order of group rows and of the
    ''' groupEnergy and groupPct entries in every outputColumn.
    ''' </summary>
    Public selectedGroups() As Integer

    ''' <summary>
    ''' Output switches and layout: only the list window is on by default, and 8 loadcase/iteration
    ''' columns are printed per block before the table wraps.
    ''' </summary>
    Public outputList_sw As Boolean = True
    Public outputListCols As Integer = 8
    Public outputText_sw As Boolean = False
    ''' <summary>
    ''' When True the text file is opened for append; when False any existing file is overwritten.
    ''' </summary>
    Public appendText_sw As Boolean = False
    ''' <summary>
    ''' Columns per block in the text file, used like outputListCols.
    ''' </summary>
    Public outputTextCols As Integer = 8
    ''' <summary>
    ''' Output file paths; Main sets both next to the sim file before the dialog runs.
    ''' </summary>
    Public outputTextFilename As String
    Public outputCsv_sw As Boolean = False
    Public appendCsv_sw As Boolean = False
    Public outputCsvFilename As String

    ''' <summary>
    ''' When True, the DEBUG-guarded calls write start and end times with elapsed seconds for each
    ''' step to the listing window.
    ''' </summary>
    Public DEBUG As Boolean = False
    ''' <summary>
    ''' Set at the start of doIt and passed explicitly to the final logEndTime in Main, so the last
    ''' line times the whole run rather than the most recent step.
    ''' </summary>
    Dim initStartTime As New DateTime
    ''' <summary>
    ''' Start time of the most recent logStartTime call; logEndTime falls back to it when it gets no
    ''' usable start time.
    ''' </summary>
    Dim incStartTime As New DateTime
    Dim incEndTime As New DateTime
    Dim difference As TimeSpan

    ''' <summary>
    ''' Checks preconditions, then loads the module fields that the dialog and doIt read, and
    ''' finally runs the dialog; each failed check shows an error box and returns before the dialog
    ''' opens.
    ''' </summary>
    Sub Main()

        theUfSession.Ui.SetStatus("Starting Energy Table")
        theLW.Open()
        IF DEBUG Then theLW.WriteLine("Starting Energy Table")

        Dim workPart As BasePart = theSession.Parts.BaseWork
        ' A Nothing work part also fails the TypeOf test, so either case leads to the same
        ' message.
        If workPart Is Nothing Or TypeOf workPart IsNot CAE.SimPart Then
            theNXMessageBox.Show(MessageBoxTitle, NXMessageBox.DialogType.Error, "SIM Part must be loaded")
            Return
        End If

        Dim theSimPart As CAE.SimPart = workPart
        Dim theSim As CAE.SimSimulation = theSimPart.Simulation
        If theSim Is Nothing Then
            theNXMessageBox.Show(MessageBoxTitle, NXMessageBox.DialogType.Error, "SimPart does not contain a Simulation")
            Return
        End If

        theUfSession.Ui.SetStatus("Locating solutions with Strain Energy results")
        IF DEBUG Then logStartTime("Locating solutions with Strain Energy results")
        ' Each search returns Nothing when no solution has that result quantity; the next check
        ' relies on this.
        SEsolutions = ResultsTools.getSolutionsWithSpecifiedResultType(theSim, Result.Quantity.StrainEnergy)
        IF DEBUG Then
            logEndTime("Locating solutions with Strain Energy results")
            logStartTime("Locating solutions with Kinetic Energy results")
        End IF
        theUfSession.Ui.SetStatus("Locating solutions with Kinetic Energy results")
        KEsolutions = ResultsTools.getSolutionsWithSpecifiedResultType(theSim, Result.Quantity.KineticEnergy)
        IF DEBUG Then logEndTime("Locating solutions with Kinetic Energy results")

        ' The tool runs if either energy type is present; only both missing stops it.
        If SEsolutions Is Nothing And KEsolutions Is Nothing Then
            theNXMessageBox.Show(MessageBoxTitle, NXMessageBox.DialogType.Error, "Simulation does not contain any solutions with Strain Energy or Kinetic Energy results")
            Return
        End If

        ' Menu options are built only for an energy type that has solutions, so the matching
        ' options field stays Nothing otherwise.
        If SEsolutions IsNot Nothing Then
            theUfSession.Ui.SetStatus("Building Strain Energy Select Results Menu Options")
            IF DEBUG Then logStartTime("Building Strain Energy Select Results Menu Options")
            mySEResultMenuOptions = ResultsTools.getResultMenuOptions(SEsolutions, Result.Quantity.StrainEnergy)
            ' The sim path is stored on the options because the writers print it from there and
            ' take no part argument.
            mySEResultMenuOptions.simFileName = theSimPart.FullPath
            IF DEBUG Then logEndTime("Building Strain Energy Select Results Menu Options")
        End If

        If KEsolutions IsNot Nothing Then
            theUfSession.Ui.SetStatus("Building Kinetic Energy Select Results Menu Options")
            IF DEBUG Then logStartTime("Building Kinetic Energy Select Results Menu Options")
            myKEResultMenuOptions = ResultsTools.getResultMenuOptions(KEsolutions, Result.Quantity.KineticEnergy)
            myKEResultMenuOptions.simFileName = theSimPart.FullPath
            IF DEBUG Then logEndTime("Building Kinetic Energy Select Results Menu Options")
        End If

        theUfSession.Ui.SetStatus("Getting element groups")
        IF DEBUG Then logStartTime("Getting element groups")
        ' Fills elemGroupNames and appends to myElemGroupInfo, which starts empty here, so index k
        ' names the same group in both.
        getElementGroups(workPart, elemGroupNames, myElemGroupInfo)
        IF DEBUG Then logEndTime("Getting element groups")
        ' Groups without elements are dropped during collection, so an empty array means no group
        ' can produce a row.
        If elemGroupNames.Length = 0 Then
            theNXMessageBox.Show(MessageBoxTitle, NXMessageBox.DialogType.Error, "No groups containing elements or meshes exist")
            Return
        End If

        ' Output names are derived from the sim file, so a sim file named model.sim gives
        ' model_EnergyTable.txt and model_EnergyTable.csv in the same folder.
        outputTextFilename = Path.Combine(Path.GetDirectoryName(theSimPart.FullPath), Path.GetFileNameWithoutExtension(theSimPart.FullPath) + "_EnergyTable.txt")
        outputCsvFilename = Path.Combine(Path.GetDirectoryName(theSimPart.FullPath), Path.GetFileNameWithoutExtension(theSimPart.FullPath) + "_EnergyTable.csv")


        theUfSession.Ui.SetStatus("Energy Table - Get User Input")
        ' The temporary file path is stored on Embedded_DLX before EnergyTable_bs.Main runs, and
        ' the file is deleted once that call returns; if the call throws, the delete is skipped.
        Embedded_DLX.tempDlxFile = Embedded_DLX.writeDlxResourceToTemp()
        EnergyTable_bs.Main()
        File.Delete(Embedded_DLX.tempDlxFile)

        theUfSession.Ui.SetStatus("Energy Table Finished")
        theLW.WriteLine(vbCrLf + "Energy Table Finished")
        ' If doIt never ran, initStartTime is still the default date, which is before today, so
        ' logEndTime times from the last logStartTime instead.
        IF DEBUG Then logEndTime("Energy Table Finished", initStartTime)

        Return
    End Sub

    ''' <summary>
    ''' Collects, for each CAE group, the labels of its elements, both the elements listed directly
    ''' and those inside the meshes it holds, and returns the group names through groupNames and the
    ''' details through groupInfoList.
    ''' </summary>
    Public Sub getElementGroups(ByVal part As BasePart, ByRef groupNames As String(), ByRef groupInfoList As List(Of elemGroupInfo))

        ' The work part is used as a CaePart so that its smart selection manager can expand meshes
        ' into elements.
        Dim myPart As CAE.CaePart = part

        'Get names of valid SimGroups in prt
        Dim groups As CAE.CaeGroup() = TraverseAssyFemGroups.getCaeGroups(myPart)
        Dim groupNameList As New List(Of String)
        For Each grp As CAE.CaeGroup In groups
            Dim elemIds As New List(Of Integer)
            ' A group may list elements, meshes, or both; any other entity type is ignored.
            Dim groupEntities() As TaggedObject = grp.GetEntities
            For Each tObj As TaggedObject In groupEntities
                If TypeOf tObj Is CAE.FEElement Then
                    Dim elem As CAE.FEElement = tObj
                    ' Element labels are stored rather than objects, because the totals are keyed
                    ' by label; one that a mesh listed before it already added is skipped.
                    If Not elemIds.Contains(elem.Label) Then elemIds.Add(elem.Label)
                ElseIf TypeOf tObj Is CAE.Mesh Then
                    Dim mesh As CAE.Mesh = tObj
                    ' A mesh is expanded into its elements through a related-elements selection;
                    ' labels that are already present are skipped with a linear Contains scan, so
                    ' an element listed both directly and through a mesh counts once.
                    Dim elements() As CAE.FEElement = myPart.SmartSelectionMgr.CreateRelatedElemMethod(mesh).GetElements
                    For Each ele As CAE.FEElement In elements
                        If Not elemIds.Contains(ele.Label) Then elemIds.Add(ele.Label)
                    Next
                End If
            Next
            ' Groups with no elements get neither a name nor an info entry, which keeps the two
            ' outputs aligned.
            If elemIds.Count > 0 Then 'Exclude Groups with no elements
                groupNameList.Add(grp.Name)
                Dim g As New elemGroupInfo
                ' groupId is the group's own label, and the writers print it in the Group# column.
                g.groupId = grp.Label
                g.groupName = grp.Name
                ' elemIds holds element labels, not result indices; the totals look these labels
                ' up in a hashtable keyed by label.
                g.elemIds = elemIds
                groupInfoList.Add(g)
            End If
        Next
        ' groupInfoList is appended to, not cleared, so the names match its entries by index only
        ' when it started empty.
        groupNames = groupNameList.ToArray

    End Sub

    ''' <summary>
    ''' Computes the energy table for the chosen solution, loadcases and iterations, then sends it
    ''' to each output that is switched on.
    ''' </summary>
    Public Sub doIt(ByVal myResultMenuOptions As ResultsTools.resultMenuOptions)

        theLW.Open()
        initStartTime = Now

        Dim outputColumns() As outputColumn = Nothing

        Dim UGVersion As String = Nothing
        ' The release string is split on the letter V, and element 1 is compared with 8.5 after an
        ' implicit conversion to a number; if the release text were "NX V9.0", element 1 is "9.0",
        ' and 9.0 ≥ 8.5 selects the newer API.
        theUfSession.UF.GetRelease(UGVersion)

        If UGVersion.Split("V"c)(1) >= 8.5 Then
            theLW.WriteLine("Running release " + UGVersion + " - using new (for NX 8.5) result access api")
            outputColumns = getEnergyTotals(myResultMenuOptions)
        Else
            theLW.WriteLine("Running release " + UGVersion + " - using old (pre NX 8.5) result access api")
            outputColumns = getEnergyTotals_OLD(myResultMenuOptions)
        End If

        IF DEBUG Then logStartTime("Writing output")
        ' Each writer is independent, so any combination of the list window, text file and CSV
        ' file can be produced from the same columns.
        If outputList_sw Then writeToListWindow(myResultMenuOptions, outputColumns)
        If outputText_sw Then writeToTextFile(outputTextFilename, myResultMenuOptions, outputColumns)
        If outputCsv_sw Then writeToCsvFile(outputCsvFilename, myResultMenuOptions, outputColumns)
        IF DEBUG Then logEndTime("Writing output")

        IF DEBUG Then logStartTime("Shutting down")

        Return
    End Sub

    ''' <summary>
    ''' Uses batch result access: it finds which elements have results, fetches those results in one
    ''' call, sums all of them into totalEnergy, and sums each selected group's share into
    ''' groupEnergy and groupPct for every loadcase/iteration column.
    ''' </summary>
    Public Function getEnergyTotals(ByVal myResultMenuOptions As ResultsTools.resultMenuOptions) As outputColumn()

        Dim numCols As Integer = 0
        ' A solution without iterations gives one column per selected loadcase; otherwise one
        ' column per selected iteration. The array is sized from one list while the loops run over
        ' both, so the other selection must hold a single entry; for example, 4 loadcases with one
        ' iteration gives columns 0 to 3.
        If myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).maxIterationsPerLoadcase = 0 Then
            numCols = myResultMenuOptions.selectedLoadcases.Length - 1
        Else
            numCols = myResultMenuOptions.selectedIterations.Length - 1
        End If
        Dim myOutputColumns(numCols) As outputColumn

        Dim i As Integer = 0 'Counter for myOutputColumns

        'Get result
        IF DEBUG Then logStartTime("Getting Result object")
        Dim myResult As CAE.Result = myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).result
        IF DEBUG Then logEndTime("Getting Result object")

        'Create array of element indices in order to use "AskElementResult(elemIndices)"
        'Create hashtable for execution performance (only use as ref when all results are ready to be output, 
        'otherwise result order could change and the hashtable won't have the correct info)
        IF DEBUG Then logStartTime("Build element label hashtable")
        ' Result element indices run from 1 to numElems; each is mapped to its element label so
        ' that results can be keyed by the labels stored in elemGroupInfo.
        Dim numElems As Integer = myResult.AskNumElements
        Dim elemIndices(numElems - 1) As Integer
        Dim elemLabel_Hash As New Hashtable
        For j As Integer = 0 To numElems - 1
            elemIndices(j) = j + 1
            elemLabel_Hash.Add(elemIndices(j), myResult.AskElementLabel(elemIndices(j)))
        Next
        IF DEBUG Then logEndTime("Build element label hashtable")

        'Loop thru the selected loadcases and iterations to poplulate the output columns array
        For Each lcIndex As Integer In myResultMenuOptions.selectedLoadcases
            ' Ids are stored one-based for display, so loadcase index 0 is shown as Load ID 1.
            myOutputColumns(i).loadId = lcIndex + 1
            myOutputColumns(i).loadName = myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcaseNames(lcIndex)
            theUfSession.Ui.SetStatus("Processing Loadcase " + _
                                      myOutputColumns(i).loadId.ToString + ": " + myOutputColumns(i).loadName)

            ' i advances once per iteration, so every loadcase/iteration pair fills the next
            ' column.
            For Each itIndex As Integer In myResultMenuOptions.selectedIterations

                myOutputColumns(i).iterId = itIndex + 1

                Dim myIteration As CAE.Iteration = _
                    myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcases(lcIndex).iterations(itIndex).iteration
                myOutputColumns(i).iterTypeName = myIteration.Type.ToString
                myOutputColumns(i).iterMeasureName = myIteration.ValueType.ToString
                myOutputColumns(i).iterValue = myIteration.Value

                theUfSession.Ui.SetStatus("Processing Iteration " + _
                                          myOutputColumns(i).iterId.ToString + ": " + myOutputColumns(i).iterTypeName + " " + myOutputColumns(i).iterMeasureName + " " + myOutputColumns(i).iterValue.ToString)

                ' An iteration may have no unit; a Nothing unit name makes the writers drop the
                ' unit in parentheses from the header.
                Try
                    myOutputColumns(i).iterValueUnitName = myIteration.Unit.Abbreviation
                Catch ex As Exception
                    myOutputColumns(i).iterValueUnitName = Nothing
                End Try

                'Create ResultAccess
                IF DEBUG Then logStartTime("Create ResultAccess for " + myIteration.Name)
                ' Only the first result type of the iteration is read, as a scalar element result.
                Dim myResultType As ResultType = myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcases(lcIndex).iterations(itIndex).resultTypes(0)
                Dim myResultAccess As CAE.ResultAccess = ResultsTools.getElementResultAccess(myResult, myResultType, lcIndex, itIndex, Result.Component.Scalar)
                IF DEBUG Then logEndTime("Create ResultAccess for " + myIteration.Name)

                'Create hashtable to hold totals for each element
                Dim elemResult_Hash As New Hashtable

                'Get results
                Try

                    'First, check to see which elements have results
                    'because AskElementResult() will throw exception if called on any element without results
                    Dim resultsDefined() As Boolean = myResultAccess.IsResultDefined(elemIndices)
                    Dim elemIndicesWithResults As New List(Of Integer)
                    For k As Integer = 0 To numElems - 1
                        If resultsDefined(k) Then elemIndicesWithResults.Add(elemIndices(k))
                    Next
                    IF DEBUG Then
                        theLW.WriteLine(vbTab + "Number of elements in model:     " + numElems.ToString)
                        theLW.WriteLine(vbTab + "Number of elements with results: " + elemIndicesWithResults.Count.ToString)
                    End IF

                    'Finally, get the results for the elements with results. 
                    'accounting for unordered elemIndicesWithResults (thru the use of myResultAccess.AskElementResult(singleElementLabel) along with normal ordering of elemIndices)
                    'this allows us to maintain more efficient order of elemIndices and still use the AskElementElementResult(elemIndices)
                    'with **MATCHING** results (singleResult) by elementLabel to create finalResults array to be returned
                    Dim elemResults() As Double = Nothing
                    theUfSession.Ui.SetStatus("Getting element results for all " + elemIndicesWithResults.Count.ToString + " elements in array")
                    IF DEBUG Then logStartTime("Getting element results for all " + elemIndicesWithResults.Count.ToString + " elements in array")
                    ' Results come back in the order of the indices passed in, which the following
                    ' loop relies on.
                    elemResults = myResultAccess.AskElementResult(elemIndicesWithResults.ToArray)
                    For j As Integer = 0 To elemIndicesWithResults.Count - 1
                        ' Results come back in the order of the label array passed in, so position
                        ' j matches elemIndicesWithResults(j). The key is converted from result
                        ' index to element label.
                        elemResult_Hash.Add(elemLabel_Hash(elemIndicesWithResults(j)), elemResults(j))
                        ' totalEnergy covers every element with a result, not only those in the
                        ' selected groups, so it is the denominator for every percentage.
                        myOutputColumns(i).totalEnergy += elemResults(j)
                    Next
                    IF DEBUG Then logEndTime("Getting element results for " + elemResults.Length.ToString + " elements all elements in array")


                Catch ex As Exception
                    theLW.WriteLine(" *** AskElementResult EXCEPTION: " + ex.ToString)
                End Try

                IF DEBUG Then logStartTime("Deleting ResultAccess")
                ' Each ResultAccess is deleted before the next iteration creates its own, so only
                ' one is open at a time.
                theSession.ResultManager.DeleteResultAccess(myResultAccess)
                IF DEBUG Then logEndTime("Deleting ResultAccess")


                'Do group totals
                ReDim myOutputColumns(i).groupEnergy(selectedGroups.Length - 1) 'same as myResultOutput.groupPct.length
                ReDim myOutputColumns(i).groupPct(selectedGroups.Length - 1)

                theUfSession.Ui.SetStatus("Calculating group totals")
                IF DEBUG Then logStartTime("Calculating group totals")
                For j As Integer = 0 To selectedGroups.Length - 1

                    ' A label with no entry in the hashtable returns Nothing, which the late-bound
                    ' addition treats as zero, so elements without results add nothing to the
                    ' group.
                    For Each elemLabel As Integer In myElemGroupInfo(selectedGroups(j)).elemIds
                        myOutputColumns(i).groupEnergy(j) += elemResult_Hash(elemLabel)
                    Next
                    ' For example, a group holding 25 of a total of 200 gives 100 × 25 / 200 =
                    ' 12.5; a total of zero gives a NaN or infinite value rather than an
                    ' exception.
                    myOutputColumns(i).groupPct(j) = 100 * (myOutputColumns(i).groupEnergy(j) / myOutputColumns(i).totalEnergy)
                    ' Overlapping groups count shared elements once per group, so the group sum
                    ' can exceed totalEnergy and totalGroupPercent can go above 100.
                    myOutputColumns(i).totalGroupEnergy += myOutputColumns(i).groupEnergy(j)
                Next
                IF DEBUG Then logEndTime("Calculating group totals")

                myOutputColumns(i).totalGroupPercent = 100 * (myOutputColumns(i).totalGroupEnergy / myOutputColumns(i).totalEnergy)

                i += 1

            Next
        Next

        Return myOutputColumns

    End Function

    ''' <summary>
    ''' Same table as getEnergyTotals, but each element's result is asked for separately, so no
    ''' check of which elements have results is needed first.
    ''' </summary>
    Public Function getEnergyTotals_OLD(ByVal myResultMenuOptions As ResultsTools.resultMenuOptions) As outputColumn()

        Dim numCols As Integer = 0
        If myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).maxIterationsPerLoadcase = 0 Then
            numCols = myResultMenuOptions.selectedLoadcases.Length - 1
        Else
            numCols = myResultMenuOptions.selectedIterations.Length - 1
        End If
        Dim myOutputColumns(numCols) As outputColumn

        Dim i As Integer = 0 'Counter for myOutputColumns

        'Get result
        IF DEBUG Then logStartTime("Getting Result object")
        Dim myResult As CAE.Result = myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).result
        IF DEBUG Then logEndTime("Getting Result object")

        'Create array of element indices in order to use "AskElementResult(elemIndex)"
        'Create hashtable for execution performance (only use as ref when all results are ready to be output, 
        'otherwise result order could change and the hashtable won't have the correct info)
        IF DEBUG Then logStartTime("Build element label hashtable")
        Dim numElems As Integer = myResult.AskNumElements
        Dim elemIndices(numElems - 1) As Integer
        Dim elemLabel_Hash As New Hashtable
        For j As Integer = 0 To numElems - 1
            elemIndices(j) = j + 1
            elemLabel_Hash.Add(elemIndices(j), myResult.AskElementLabel(elemIndices(j)))
        Next
        IF DEBUG Then logEndTime("Build element label hashtable")

        'Loop thru the selected loadcases and iterations to poplulate the output columns array
        For Each lcIndex As Integer In myResultMenuOptions.selectedLoadcases
            myOutputColumns(i).loadId = lcIndex + 1
            myOutputColumns(i).loadName = myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcaseNames(lcIndex)
            For Each itIndex As Integer In myResultMenuOptions.selectedIterations

                myOutputColumns(i).iterId = itIndex + 1

                Dim myIteration As CAE.Iteration = _
                    myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcases(lcIndex).iterations(itIndex).iteration
                myOutputColumns(i).iterTypeName = myIteration.Type.ToString
                myOutputColumns(i).iterMeasureName = myIteration.ValueType.ToString
                myOutputColumns(i).iterValue = myIteration.Value
                Try
                    myOutputColumns(i).iterValueUnitName = myIteration.Unit.Abbreviation
                Catch ex As Exception
                    myOutputColumns(i).iterValueUnitName = Nothing
                End Try

                'Create ResultAccess
                IF DEBUG Then logStartTime("Create ResultAccess for " + myIteration.Name)
                Dim myResultType As ResultType = myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcases(lcIndex).iterations(itIndex).resultTypes(0)
                Dim myResultAccess As CAE.ResultAccess = ResultsTools.getElementResultAccess(myResult, myResultType, lcIndex, itIndex, Result.Component.Scalar)
                IF DEBUG Then logEndTime("Create ResultAccess for " + myIteration.Name)

                'Create hashtable to hold totals for each element
                Dim elemResult_Hash As New Hashtable

                IF DEBUG Then logStartTime("Getting element results for " + numElems.ToString + " elements individually with try/catch")
                ' Every index from 1 to numElems is visited; a call that throws leaves the value
                ' at 0.0, so each element gets a hashtable entry and adds zero to the totals.
                For elemIndex As Integer = 1 To numElems
                    Dim singleElemResult As Double = 0.0
                    Try
                        singleElemResult = myResultAccess.AskElementResult(elemIndex)
                    Catch ex As Exception
                    End Try
                    ' The key is converted from result index to element label, matching the labels
                    ' the group totals look up.
                    elemResult_Hash.Add(elemLabel_Hash(elemIndex), singleElemResult)
                    myOutputColumns(i).totalEnergy += singleElemResult
                Next
                IF DEBUG Then logEndTime("Getting element results for " + elemResult_Hash.Count.ToString + " elements individually with try/catch")

                IF DEBUG Then logStartTime("Deleting ResultAccess")
                theSession.ResultManager.DeleteResultAccess(myResultAccess)
                IF DEBUG Then logEndTime("Deleting ResultAccess")


                'Do group totals
                ReDim myOutputColumns(i).groupEnergy(selectedGroups.Length - 1) 'same as myResultOutput.groupPct.length
                ReDim myOutputColumns(i).groupPct(selectedGroups.Length - 1)

                IF DEBUG Then logStartTime("Calculating group totals")
                ' Group sums and percentages are computed exactly as in getEnergyTotals, with the
                ' same zero-total and overlap behaviour.
                For j As Integer = 0 To selectedGroups.Length - 1

                    For Each elemLabel As Integer In myElemGroupInfo(selectedGroups(j)).elemIds
                        myOutputColumns(i).groupEnergy(j) += elemResult_Hash(elemLabel)
                    Next
                    myOutputColumns(i).groupPct(j) = 100 * (myOutputColumns(i).groupEnergy(j) / myOutputColumns(i).totalEnergy)
                    myOutputColumns(i).totalGroupEnergy += myOutputColumns(i).groupEnergy(j)
                Next
                IF DEBUG Then logEndTime("Calculating group totals")

                myOutputColumns(i).totalGroupPercent = 100 * (myOutputColumns(i).totalGroupEnergy / myOutputColumns(i).totalEnergy)

                i += 1

            Next
        Next

        Return myOutputColumns

    End Function

    ''' <summary>
    ''' Prints the columns as fixed-width text blocks in the listing window, outputListCols columns
    ''' per block, with one row per selected group and two total rows.
    ''' </summary>
    Public Sub writeToListWindow(ByVal myResultMenuOptions As ResultsTools.resultMenuOptions, ByVal outputColumns As outputColumn())

        Dim useIterations As Boolean = True
        ' Solutions without iterations are labelled by loadcase id and name; otherwise by
        ' iteration id and value under a single loadcase line.
        If myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).maxIterationsPerLoadcase = 0 Then useIterations = False

        theLW.Open()

        theLW.WriteLine(vbCrLf)

        theLW.WriteLine(String.Format("{0,-40}{1,40}", "Percent " + selectedResultsTypeName + " Summary", DateTime.Now.ToString))

        theLW.WriteLine(vbCrLf)

        theLW.WriteLine("Sim file: " & myResultMenuOptions.simFileName)
        theLW.WriteLine("Solution: " & myResultMenuOptions.solutionNames(myResultMenuOptions.selectedSolution))
        ' Only the single selectedLoadcase is printed, so the iteration layout describes one
        ' loadcase.
        If useIterations Then theLW.WriteLine("Loadcase: " & myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcaseNames(myResultMenuOptions.selectedLoadcase))
        ' Units are printed as the part's base force and length abbreviations joined by a dash,
        ' since energy is force times length.
        theLW.WriteLine("Units: " & theSession.Parts.BaseWork.UnitCollection.GetBase("Force").Abbreviation + "-" + theSession.Parts.BaseWork.UnitCollection.GetBase("Length").Abbreviation)

        theLW.WriteLine(vbCrLf + vbCrLf)

        ' Each pass prints one block, starting at column i; for example, 10 columns with 8 per
        ' block prints columns 0–7, then 8–9.
        For i As Integer = 0 To outputColumns.Length - 1 Step outputListCols

            'Build results table header
            Dim tableHeader_1 As String = String.Format("{0,41}v", "")
            ' The label area is 41 spaces plus "v", and each column adds 11 dashes, matching the
            ' 11 characters of every " {0,10}" cell; the count is the block width capped at the
            ' column count, so it is the same for every block.
            For j As Integer = 1 To Math.Min(outputListCols, outputColumns.Length)
                tableHeader_1 += "-----------"
            Next
            tableHeader_1 += "v"

            Dim tableHeader_2 As String = Nothing
            Dim tableHeader_3 As String = Nothing
            If useIterations Then
                Dim tableHeader_2_iterID As String = " ID ---->    "
                ' Header labels come from column 0, so all columns are assumed to share one
                ' iteration type, measure and unit.
                If outputColumns(0).iterTypeName.StartsWith("Nonlinear", StringComparison.InvariantCultureIgnoreCase) Then tableHeader_2_iterID = " Iteration" + tableHeader_2_iterID
                tableHeader_2 = String.Format("{0,42}", outputColumns(0).iterTypeName + tableHeader_2_iterID)
                If outputColumns(0).iterValueUnitName Is Nothing Then
                    tableHeader_3 = String.Format("{0,42}", outputColumns(0).iterMeasureName + " ---->    ")
                Else
                    tableHeader_3 = String.Format("{0,42}", outputColumns(0).iterMeasureName + " (" + outputColumns(0).iterValueUnitName + ") ---->    ")
                End If
            Else
                tableHeader_2 = String.Format("{0,42}", "Load ID ---->    ")
                tableHeader_3 = String.Format("{0,42}", "Loadcase Name ---->    ")
            End If
            ' The group row layout of 5 + 4 + 33 characters adds up to the same 42-character label
            ' width as the other rows, keeping the cells aligned.
            Dim tableHeader_4 As String = String.Format("{0,8}{1,-34}", "Group# ", "      Group Name")
            ' Row strings start as Nothing, and VB string concatenation treats that as empty, so
            ' the first cell appends cleanly.
            Dim groupRows(outputColumns(0).groupPct.Length - 1) As String
            Dim totalPercentRow As String = String.Format("{0,42}", "Total Percent " + selectedResultsTypeName + " ---->    ")
            Dim totalEnergyRow As String = String.Format("{0,42}", "Total " + selectedResultsTypeName + " ---->    ")

            For j As Integer = i To Math.Min(i + outputListCols - 1, outputColumns.Length - 1)

                If useIterations Then
                    tableHeader_2 += String.Format(" {0,10:D}", outputColumns(j).iterId)
                    ' Iteration values are shown with two decimals, so 0.125 prints as 0.13 in a
                    ' 10-wide cell.
                    tableHeader_3 += String.Format(" {0,10:F2}", outputColumns(j).iterValue)
                Else
                    tableHeader_2 += String.Format(" {0,10:D}", outputColumns(j).loadId)
                    ' Loadcase names are right-aligned in 10 characters, and a longer name widens
                    ' its cell and shifts later cells.
                    tableHeader_3 += String.Format(" {0,10}", outputColumns(j).loadName)
                End If

                For k As Integer = 0 To selectedGroups.Length - 1
                    groupRows(k) += String.Format(" {0,10:F2}", outputColumns(j).groupPct(k))
                Next

                totalPercentRow += String.Format(" {0,10:F2}", outputColumns(j).totalGroupPercent)
                ' G4 keeps four significant digits, so 12345.6 prints as 1.235E+04 while 12.5
                ' stays 12.5.
                totalEnergyRow += String.Format(" {0,10:G4}", outputColumns(j).totalEnergy)

            Next

            theLW.WriteLine(tableHeader_1)
            theLW.WriteLine(tableHeader_2)
            theLW.WriteLine(tableHeader_3)

            theLW.WriteLine(vbCrLf)

            theLW.WriteLine(tableHeader_4)

            For j As Integer = 0 To selectedGroups.Length - 1
                ' Group id and name come from myElemGroupInfo through selectedGroups, so row j
                ' lines up with groupPct(j) in every column.
                theLW.WriteLine(String.Format("{0,5}    {1,-33}{2}", myElemGroupInfo(selectedGroups(j)).groupId, myElemGroupInfo(selectedGroups(j)).groupName, groupRows(j)))
            Next

            theLW.WriteLine(vbCrLf)
            theLW.WriteLine(totalPercentRow)
            theLW.WriteLine(totalEnergyRow)

            theLW.WriteLine(vbCrLf + vbCrLf)

        Next

    End Sub

    ''' <summary>
    ''' Writes the same block layout as writeToListWindow to a file, using outputTextCols for the
    ''' block width and appendText_sw to choose append or overwrite.
    ''' </summary>
    Public Sub writeToTextFile(ByVal outputFileName As String, ByVal myResultMenuOptions As ResultsTools.resultMenuOptions, ByVal outputColumns As outputColumn())

        Dim useIterations As Boolean = True
        If myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).maxIterationsPerLoadcase = 0 Then useIterations = False

        ' The second argument selects append mode: True adds to an existing file, and False
        ' creates or overwrites it.
        Using sw As New StreamWriter(outputFileName, appendText_sw)

            sw.WriteLine(String.Format("{0,-40}{1,40}", "Percent " + selectedResultsTypeName + " Summary", DateTime.Now.ToString))
            sw.WriteLine()
            sw.WriteLine("Sim file: " & myResultMenuOptions.simFileName)
            sw.WriteLine("Solution: " & myResultMenuOptions.solutionNames(myResultMenuOptions.selectedSolution))
            If useIterations Then sw.WriteLine("Loadcase: " & myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcaseNames(myResultMenuOptions.selectedLoadcase))
            sw.WriteLine("Units: " & theSession.Parts.BaseWork.UnitCollection.GetBase("Force").Abbreviation + "-" + theSession.Parts.BaseWork.UnitCollection.GetBase("Length").Abbreviation)
            sw.WriteLine(vbCrLf)

            ' Blocks, headers and rows are built exactly as in the list-window output, so layout
            ' changes should be made in both places.
            For i As Integer = 0 To outputColumns.Length - 1 Step outputTextCols

                'Build results table header
                Dim tableHeader_1 As String = String.Format("{0,41}v", "")
                For j As Integer = 1 To Math.Min(outputTextCols, outputColumns.Length)
                    tableHeader_1 += "-----------"
                Next
                tableHeader_1 += "v"

                Dim tableHeader_2 As String = Nothing
                Dim tableHeader_3 As String = Nothing
                If useIterations Then
                    Dim tableHeader_2_iterID As String = " ID ---->    "
                    If outputColumns(0).iterTypeName.StartsWith("Nonlinear", StringComparison.InvariantCultureIgnoreCase) Then tableHeader_2_iterID = " Iteration" + tableHeader_2_iterID
                    tableHeader_2 = String.Format("{0,42}", outputColumns(0).iterTypeName + tableHeader_2_iterID)
                    If outputColumns(0).iterValueUnitName Is Nothing Then
                        tableHeader_3 = String.Format("{0,42}", outputColumns(0).iterMeasureName + " ---->    ")
                    Else
                        tableHeader_3 = String.Format("{0,42}", outputColumns(0).iterMeasureName + " (" + outputColumns(0).iterValueUnitName + ") ---->    ")
                    End If
                Else
                    tableHeader_2 = String.Format("{0,42}", "Load ID ---->    ")
                    tableHeader_3 = String.Format("{0,42}", "Loadcase Name ---->    ")
                End If
                Dim tableHeader_4 As String = String.Format("{0,8}{1,-34}", "Group# ", "      Group Name")
                Dim groupRows(outputColumns(0).groupPct.Length - 1) As String
                Dim totalPercentRow As String = String.Format("{0,42}", "Total Percent " + selectedResultsTypeName + " ---->    ")
                Dim totalEnergyRow As String = String.Format("{0,42}", "Total " + selectedResultsTypeName + " ---->    ")

                For j As Integer = i To Math.Min(i + outputTextCols - 1, outputColumns.Length - 1)

                    If useIterations Then
                        tableHeader_2 += String.Format(" {0,10:D}", outputColumns(j).iterId)
                        tableHeader_3 += String.Format(" {0,10:F2}", outputColumns(j).iterValue)
                    Else
                        tableHeader_2 += String.Format(" {0,10:D}", outputColumns(j).loadId)
                        tableHeader_3 += String.Format(" {0,10}", outputColumns(j).loadName)
                    End If

                    For k As Integer = 0 To selectedGroups.Length - 1
                        groupRows(k) += String.Format(" {0,10:F2}", outputColumns(j).groupPct(k))
                    Next

                    totalPercentRow += String.Format(" {0,10:F2}", outputColumns(j).totalGroupPercent)
                    totalEnergyRow += String.Format(" {0,10:G4}", outputColumns(j).totalEnergy)

                Next

                sw.WriteLine(tableHeader_1)
                sw.WriteLine(tableHeader_2)
                sw.WriteLine(tableHeader_3)
                sw.WriteLine()
                sw.WriteLine(tableHeader_4)

                For j As Integer = 0 To selectedGroups.Length - 1
                    sw.WriteLine(String.Format("{0,5}    {1,-33}{2}", myElemGroupInfo(selectedGroups(j)).groupId, myElemGroupInfo(selectedGroups(j)).groupName, groupRows(j)))
                Next

                sw.WriteLine()
                sw.WriteLine(totalPercentRow)
                sw.WriteLine(totalEnergyRow)

                sw.WriteLine(vbCrLf)

            Next

            sw.WriteLine(vbCrLf)

            sw.Close()
        End Using


    End Sub

    ''' <summary>
    ''' Writes one unpaginated CSV table: two header rows label the columns, then one row per
    ''' selected group, then total percent and total energy rows, with every loadcase/iteration
    ''' column side by side.
    ''' </summary>
    Public Sub writeToCsvFile(ByVal outputFileName As String, ByVal myResultMenuOptions As ResultsTools.resultMenuOptions, ByVal outputColumns As outputColumn())

        Dim useIterations As Boolean = True
        If myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).maxIterationsPerLoadcase = 0 Then useIterations = False


        Using sw As New StreamWriter(outputFileName, appendCsv_sw)

            ' The title, date and time go in cells A, D and E of the first row.
            sw.WriteLine("Percent " + selectedResultsTypeName + " Summary,,," + DateTime.Now.ToShortDateString + "," + DateTime.Now.ToShortTimeString)
            sw.WriteLine()
            ' The sim path and solution name are wrapped in double quotes so that commas in them
            ' stay in one cell.
            sw.WriteLine("Sim file:," + Chr(34) + myResultMenuOptions.simFileName + Chr(34))
            sw.WriteLine("Solution:," + Chr(34) + myResultMenuOptions.solutionNames(myResultMenuOptions.selectedSolution) + Chr(34))
            If useIterations Then sw.WriteLine("Loadcase:," + Chr(34) + myResultMenuOptions.solutions(myResultMenuOptions.selectedSolution).loadcaseNames(myResultMenuOptions.selectedLoadcase) + Chr(34))
            sw.WriteLine("Units:," + theSession.Parts.BaseWork.UnitCollection.GetBase("Force").Abbreviation + "-" + theSession.Parts.BaseWork.UnitCollection.GetBase("Length").Abbreviation)
            sw.WriteLine(vbCrLf)

            Dim tableHeader_1_iterID As New List(Of String)
            Dim tableHeader_1_iterValue As New List(Of String)
            Dim tableHeader_2 As New List(Of String)
            ' One list of cells per selected group; each is created below before any column is
            ' added.
            Dim groupCsvRows(outputColumns(0).groupPct.Length - 1) As List(Of String)
            Dim totalPercentCsvRow As New List(Of String)
            Dim totalEnergyCsvRow As New List(Of String)

            For j As Integer = 0 To selectedGroups.Length - 1
                groupCsvRows(j) = New List(Of String)
            Next

            ' Each header row starts with a leading comma, leaving cell A empty and putting the
            ' label in cell B, in line with the group rows' id and name cells.
            If useIterations Then
                Dim tableHeader_1_iterID_ie As String = " ID"
                If outputColumns(0).iterTypeName.StartsWith("Nonlinear", StringComparison.InvariantCultureIgnoreCase) Then tableHeader_1_iterID_ie = " Iteration" + tableHeader_1_iterID_ie
                ' As in the text layouts, the header wording comes from column 0 and gains "
                ' Iteration" for nonlinear iteration types.
                tableHeader_1_iterID.Add("," + outputColumns(0).iterTypeName + tableHeader_1_iterID_ie)
                If outputColumns(0).iterValueUnitName Is Nothing Then
                    tableHeader_1_iterValue.Add("," + outputColumns(0).iterMeasureName)
                Else
                    tableHeader_1_iterValue.Add("," + outputColumns(0).iterMeasureName + " (" + outputColumns(0).iterValueUnitName + ")")
                End If
            Else
                tableHeader_1_iterID.Add(",Load ID")
                tableHeader_1_iterValue.Add(",Loadcase Name")
            End If
            tableHeader_2.Add("Group #,Group Name")
            totalPercentCsvRow.Add(",Total Percent " + selectedResultsTypeName)
            totalEnergyCsvRow.Add(",Total " + selectedResultsTypeName)

            ' Every column is added to every row, so each row ends up with one cell per
            ' loadcase/iteration pair after its two label cells.
            For j As Integer = 0 To outputColumns.Length - 1

                If useIterations Then
                    ' Numbers are converted to text implicitly when added to the string lists,
                    ' using the default number format with no rounding.
                    tableHeader_1_iterID.Add(outputColumns(j).iterId)
                    tableHeader_1_iterValue.Add(outputColumns(j).iterValue)
                Else
                    tableHeader_1_iterID.Add(outputColumns(j).loadId)
                    tableHeader_1_iterValue.Add(outputColumns(j).loadName)
                End If

                For k As Integer = 0 To selectedGroups.Length - 1
                    groupCsvRows(k).Add(outputColumns(j).groupPct(k).ToString)
                Next
                totalPercentCsvRow.Add(outputColumns(j).totalGroupPercent)
                totalEnergyCsvRow.Add(outputColumns(j).totalEnergy)

            Next

            ' Joining with commas builds each line; for example, the list ",Load ID", "1", "2"
            ' becomes ",Load ID,1,2".
            sw.WriteLine(Join(tableHeader_1_iterID.ToArray, ","))
            sw.WriteLine(Join(tableHeader_1_iterValue.ToArray, ","))
            sw.WriteLine()
            sw.WriteLine(Join(tableHeader_2.ToArray, ","))
            For j As Integer = 0 To selectedGroups.Length - 1
                ' The group name is quoted, but the percentages are written with their full
                ' default string form.
                sw.WriteLine(myElemGroupInfo(selectedGroups(j)).groupId.ToString + ",""" + myElemGroupInfo(selectedGroups(j)).groupName + """," + Join(groupCsvRows(j).ToArray, ","))
            Next
            sw.WriteLine()
            sw.WriteLine(Join(totalPercentCsvRow.ToArray, ","))
            sw.WriteLine(Join(totalEnergyCsvRow.ToArray, ","))

            sw.WriteLine(vbCrLf)

            sw.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Writes the start time of a timed step and records it in incStartTime for the next logEndTime
    ''' that is given no start time.
    ''' </summary>
    Public Function logStartTime(ByVal actionDescription As String) As DateTime
        Dim startTime As DateTime = Now
        theLW.WriteLine(vbCrLf + vbTab + "*** " + actionDescription + " started at: " + startTime.ToLongTimeString)
        theUfSession.Ui.UpdateListingWindow()
        ' Each call overwrites incStartTime, so nested timings pair an end with the latest start;
        ' for example, starting A and then B, and ending A, measures from B.
        incStartTime = startTime
        Return startTime
    End Function

    ''' <summary>
    ''' Reports elapsed seconds since startTime. The default literal is midnight of the earliest
    ''' date, which is before today, so the recorded incStartTime is used instead; an explicit start
    ''' time from before today's midnight is also replaced.
    ''' </summary>
    Public Function logEndTime(ByVal actionDescription As String, Optional ByVal startTime As DateTime = #12:00:00 AM#) As Double
        'If startTime was not passed in, use value from "incStartTime" from last call to logStartTime
        If startTime < Today Then startTime = incStartTime

        Dim endTime As DateTime = Now
        ' The difference is also kept in the module field difference, and TotalSeconds is returned
        ' to the caller.
        difference = endTime.Subtract(startTime)
        theLW.WriteLine(vbTab + "*** " + actionDescription + " ended at: " + endTime.ToLongTimeString + vbTab + "Elapsed: " + difference.TotalSeconds.ToString + " seconds" + vbCrLf + vbCrLf)
        theUfSession.Ui.UpdateListingWindow()
        Return difference.TotalSeconds
    End Function

    ''' <summary>
    ''' Tells NX to unload this library as soon as it finishes running; the argument is not used.
    ''' </summary>
    Public Function GetUnloadOption(ByVal dummy As String) As Integer
        GetUnloadOption = NXOpen.Session.LibraryUnloadOption.Immediately
    End Function

    ''' <summary>
    ''' One group's identity and membership: groupId is the group label, and elemIds are unique
    ''' element labels gathered from its elements and meshes.
    ''' </summary>
    Public Structure elemGroupInfo
        Public groupId As Integer
        Public groupName As String
        Public elemIds As List(Of Integer)
    End Structure

    ''' <summary>
    ''' One output column: the loadcase/iteration it describes plus its energy totals, with
    ''' groupEnergy and groupPct indexed in selectedGroups order.
    ''' </summary>
    Public Structure outputColumn
        Public loadId As Integer
        Public loadName As String
        Public iterId As Integer
        ''' <summary>
        ''' iterValue and its unit, type and measure names are read from the iteration, and only
        ''' column 0's names are used for the headers.
        ''' </summary>
        Public iterValue As Double
        Public iterValueUnitName As String
        Public iterTypeName As String
        Public iterMeasureName As String
        Public groupEnergy As Double()
        Public groupPct As Double()
        ''' <summary>
        ''' totalGroupEnergy sums the selected groups' energy, and totalGroupPercent divides it by
        ''' totalEnergy, which covers every element with a result.
        ''' </summary>
        Public totalGroupEnergy As Double
        Public totalGroupPercent As Double
        Public totalEnergy As Double
    End Structure

End Module
