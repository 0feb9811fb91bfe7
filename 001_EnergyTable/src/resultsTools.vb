''' <summary>
''' Builds a nested menu model of simulation results and finds the solutions that hold a requested
''' result quantity. getSolutionsWithSpecifiedResultType filters a simulation's solutions by
''' scanning every loadcase and iteration of each solution's result with the index-based Result API.
''' getResultMenuOptions turns the chosen solutions into a tree of structures (solution, loadcase,
''' iteration, matching result types), giving each level a names array parallel to its objects for
''' display. Both create results through getSolutionResults, which returns Nothing when creation
''' fails. getElementResultAccess opens access to one loadcase, iteration, result type and
''' component.
''' </summary>
Module ResultsTools
    ''' <summary>
    ''' Root of the menu tree. solutions and solutionNames share indexes; getResultMenuOptions does
    ''' not set the selected fields, which are left for the caller.
    ''' </summary>
    Public Structure resultMenuOptions
        Dim simFileName As String
        Dim selectedSolution As Integer
        Dim selectedLoadcase As Integer
        Dim selectedLoadcases As Integer()
        Dim selectedIterations As Integer()
        Dim selectedResultType As Integer
        Dim solutions As solutionMenuOptions()
        Dim solutionNames As String()
    End Structure
    ''' <summary>
    ''' maxIterationsPerLoadcase holds the largest iteration upper index (count minus one) over the
    ''' solution's loadcases, not a count.
    ''' </summary>
    Public Structure solutionMenuOptions
        Dim solution As NXOpen.CAE.SimSolution
        Dim result As NXOpen.CAE.Result
        Dim loadcases As loadcaseMenuOptions()
        Dim loadcaseNames As String()
        Dim maxIterationsPerLoadcase As Integer
    End Structure
    ''' <summary>
    ''' Loadcase level; iterations and iterationNames share indexes.
    ''' </summary>
    Public Structure loadcaseMenuOptions
        Dim loadcase As NXOpen.CAE.Loadcase
        Dim iterations As iterationMenuOptions()
        Dim iterationNames As String()
    End Structure
    ''' <summary>
    ''' Iteration level; resultTypes and resultTypeNames hold only the types whose quantity matched,
    ''' at the same indexes.
    ''' </summary>
    Public Structure iterationMenuOptions
        Dim iteration As NXOpen.CAE.Iteration
        Dim resultTypes As NXOpen.CAE.ResultType() 'really should be basResultType
        Dim resultTypeNames As String()
    End Structure

    'Constructs a resultsMenuOptions with the solutions for the reauested result quantity
    Function getResultMenuOptions(ByVal solutions() As NXOpen.CAE.SimSolution, ByVal resQuantity As NXOpen.CAE.Result.Quantity) As resultMenuOptions
        ' An upper bound, not a count. An empty input gives -1, the ReDims make empty arrays, and
        ' the loop does not run.
        Dim nSolutions As Integer = solutions.Length - 1
        Dim solutionsMenuOptions As New resultMenuOptions
        ReDim solutionsMenuOptions.solutions(nSolutions)
        ReDim solutionsMenuOptions.solutionNames(nSolutions)

        For iSolution As Integer = 0 To nSolutions
            solutionsMenuOptions.solutions(iSolution).solution = solutions(iSolution)
            solutionsMenuOptions.solutionNames(iSolution) = solutionsMenuOptions.solutions(iSolution).solution.Name
            ' The result is created per solution and kept in the structure, so later steps can
            ' read data from it without creating it again.
            solutionsMenuOptions.solutions(iSolution).result = getSolutionResults(solutions(iSolution))
            Dim loadcases As NXOpen.CAE.BaseLoadcase() = solutionsMenuOptions.solutions(iSolution).result.GetLoadcases
            Dim nLoadcases As Integer = loadcases.Length - 1
            ReDim solutionsMenuOptions.solutions(iSolution).loadcases(nLoadcases)
            ReDim solutionsMenuOptions.solutions(iSolution).loadcaseNames(nLoadcases)

            For iLoadcase As Integer = 0 To nLoadcases
                solutionsMenuOptions.solutions(iSolution).loadcases(iLoadcase).loadcase = loadcases(iLoadcase)
                solutionsMenuOptions.solutions(iSolution).loadcaseNames(iLoadcase) = solutionsMenuOptions.solutions(iSolution).loadcases(iLoadcase).loadcase.Name
                Dim iterations As NXOpen.CAE.BaseIteration() = loadcases(iLoadcase).getiterations
                Dim nIterations As Integer = iterations.Length - 1
                ReDim solutionsMenuOptions.solutions(iSolution).loadcases(iLoadcase).iterations(nIterations)
                ReDim solutionsMenuOptions.solutions(iSolution).loadcases(iLoadcase).iterationNames(nIterations)
                ' Starts at the structure default of 0. For example, loadcases with 3 and 5
                ' iterations have upper indexes 2 and 4, so the field ends at 4.
                If nIterations > solutionsMenuOptions.solutions(iSolution).maxIterationsPerLoadcase Then
                    solutionsMenuOptions.solutions(iSolution).maxIterationsPerLoadcase = nIterations 'Not used currently but might want to be aware of this so it can be passed around.
                End If
                For iIterations As Integer = 0 To nIterations
                    solutionsMenuOptions.solutions(iSolution).loadcases(iLoadcase).iterations(iIterations).iteration = iterations(iIterations)
                    solutionsMenuOptions.solutions(iSolution).loadcases(iLoadcase).iterationNames(iIterations) = _
                        solutionsMenuOptions.solutions(iSolution).loadcases(iLoadcase).iterations(iIterations).iteration.Name
                    Dim resultTypes As NXOpen.CAE.BaseResultType() = iterations(iIterations).GetResultTypes
                    Dim nResultTypes As Integer = resultTypes.Length - 1
                    ' Sized for all result types first, then filled from index 0 with matches
                    ' only, and trimmed afterwards.
                    ReDim solutionsMenuOptions.solutions(iSolution).loadcases(iLoadcase).iterations(iIterations).resultTypes(nResultTypes)
                    ReDim solutionsMenuOptions.solutions(iSolution).loadcases(iLoadcase).iterations(iIterations).resultTypeNames(nResultTypes)
                    Dim counter As Integer = 0
                    For Each resultType As NXOpen.CAE.BaseResultType In resultTypes
                        If resultType.Quantity = resQuantity Then
                            solutionsMenuOptions.solutions(iSolution).loadcases(iLoadcase).iterations(iIterations).resultTypes(counter) = resultType
                            solutionsMenuOptions.solutions(iSolution).loadcases(iLoadcase).iterations(iIterations).resultTypeNames(counter) = _
                            solutionsMenuOptions.solutions(iSolution).loadcases(iLoadcase).iterations(iIterations).resultTypes(counter).Name
                            counter += 1
                        End If
                    Next
                    ' Trims both arrays to the matches only. For example, 5 types with 2 of the
                    ' requested quantity leave arrays of 2, and none leaves them empty.
                    If counter <> 0 Then
                        ReDim Preserve solutionsMenuOptions.solutions(iSolution).loadcases(iLoadcase).iterations(iIterations).resultTypes(counter - 1)
                        ReDim Preserve solutionsMenuOptions.solutions(iSolution).loadcases(iLoadcase).iterations(iIterations).resultTypeNames(counter - 1)  'redimension the array to the correct size
                    Else
                        ' An upper bound of -1 gives zero-length arrays rather than Nothing, so
                        ' callers can read Length without a null test.
                        ReDim solutionsMenuOptions.solutions(iSolution).loadcases(iLoadcase).iterations(iIterations).resultTypes(-1)
                        ReDim solutionsMenuOptions.solutions(iSolution).loadcases(iLoadcase).iterations(iIterations).resultTypeNames(-1)
                    End If
                Next
            Next
        Next
        Return solutionsMenuOptions
    End Function
    'Gets all the solutions that contain a result type of a given quantity in simulation "sim"
    Function getSolutionsWithSpecifiedResultType(ByVal sim As NXOpen.CAE.SimSimulation, ByVal resQuantity As NXOpen.CAE.Result.Quantity) As NXOpen.CAE.SimSolution()
        Dim solutions As NXOpen.CAE.SimSolution() = sim.Solutions.ToArray
        Dim availableSolutions As New List(Of NXOpen.CAE.SimSolution)
        ' Shows an error and returns Nothing when the collection yields no array.
        If solutions Is Nothing Then
            theNXMessageBox.Show(MessageBoxTitle, NXOpen.NXMessageBox.DialogType.Error, "No Solutions exist")
            Return Nothing
        End If
        Dim result As NXOpen.CAE.Result
        For Each solution As NXOpen.CAE.SimSolution In solutions
            ' A solution whose result cannot be created is skipped instead of stopping the scan.
            result = getSolutionResults(solution)
            If result IsNot Nothing Then
                ' Walks by index: loadcases from 0 to AskNumLoadcases-1, and iterations per
                ' loadcase from 0 to AskNumIterations-1.
                For iLoadcase As Integer = 0 To result.AskNumLoadcases - 1
                    For iIterations As Integer = 0 To result.AskNumIterations(iLoadcase) - 1
                        Dim resultTypes As NXOpen.CAE.Result.Type() = Nothing
                        Dim variableNames As String() = Nothing
                        result.AskResultTypes(iLoadcase, iIterations, resultTypes, variableNames)
                        For Each resultType As NXOpen.CAE.Result.Type In resultTypes
                            If resultType.Quantity = resQuantity Then
                                ' A solution is added once even when many iterations match, and
                                ' the order follows the simulation's solution order.
                                If availableSolutions.Contains(solution) = False Then
                                    availableSolutions.Add(solution)
                                End If
                            End If
                        Next
                    Next
                Next
            End If
        Next
        ' No match gives Nothing rather than an empty array, so callers must test for Nothing
        ' before use.
        If availableSolutions.Count = 0 Then
            Return Nothing
        Else
            Return availableSolutions.ToArray
        End If
    End Function
    Function getSolutionResults(ByVal solution As NXOpen.CAE.SimSolution) As NXOpen.CAE.Result
        Dim resultManager As NXOpen.CAE.ResultManager = theSession.ResultManager
        If resultManager Is Nothing Then
            theNXMessageBox.Show(MessageBoxTitle, NXOpen.NXMessageBox.DialogType.Error, "No valid ResultManager")
            Return Nothing
        End If
        Dim solutionResult As NXOpen.CAE.SolutionResult = Nothing
        Try
            ' A failure is swallowed, and the caller sees Nothing.
            solutionResult = resultManager.CreateSolutionResult(solution)
        Catch ex As Exception
        End Try
        If solutionResult Is Nothing Then
            Return Nothing
        End If
        Return solutionResult
    End Function

    ''' <summary>
    ''' Builds parameters that select the loadcase and iteration indexes, the result type and the
    ''' component, then creates the access from them. Returns Nothing after showing the error if any
    ''' step throws.
    ''' </summary>
    Function getElementResultAccess(ByVal result As NXOpen.CAE.Result, ByVal resultType As NXOpen.CAE.ResultType, ByVal iLoadcase As Integer, ByVal iIteration As Integer, ByVal component As NXOpen.CAE.Result.Component) As NXOpen.CAE.ResultAccess
        Dim typeName = "getElementResultAccess"
        Dim resultAccess As NXOpen.CAE.ResultAccess = Nothing
        Dim resParams As NXOpen.CAE.ResultParameters = Nothing
        Try
            resParams = theSession.ResultManager.CreateResultParameters()
            resParams.SetLoadcaseIteration(iLoadcase, iIteration)
            resParams.SetGenericResultType(resultType)
            resParams.SetResultComponent(component)
            resultAccess = theSession.ResultManager.CreateResultAccess(result, resParams)
            ' The parameters are only needed to create the access, so they are deleted on success
            ' as well.
            theSession.ResultManager.DeleteResultParameters(resParams)
        Catch ex As Exception
            ' The message box is titled with the function name and shows the full exception text.
            theNXMessageBox.Show(typeName, NXOpen.NXMessageBox.DialogType.Error, ex.ToString)
            ' The parameters are deleted here too when a setter or the access creation failed.
            If resParams IsNot Nothing Then theSession.ResultManager.DeleteResultParameters(resParams)
            Return Nothing
        End Try
        Return resultAccess
    End Function

End Module
