' Stand-in for the CAD host's API (stubs/ holds no part of the real one): the solutions of an
' opened model with their loadcases, iterations and result types, and the result manager that
' reads their element values.
Namespace CAE
    Public Class SimSolution
        Public ReadOnly Property Name As String
        Friend ReadOnly Loadcases As Loadcase()

        Friend Sub New(ByVal name As String, ByVal loadcases As Loadcase())
            Me.Name = name
            Me.Loadcases = loadcases
        End Sub
    End Class

    Public MustInherit Class BaseLoadcase
        Public ReadOnly Property Name As String
        Friend ReadOnly Iterations As Iteration()

        Protected Sub New(ByVal name As String, ByVal iterations As Iteration())
            Me.Name = name
            Me.Iterations = iterations
        End Sub

        Public Function GetIterations() As BaseIteration()
            Return Iterations.ToArray()
        End Function
    End Class

    Public Class Loadcase
        Inherits BaseLoadcase

        Friend Sub New(ByVal name As String, ByVal iterations As Iteration())
            MyBase.New(name, iterations)
        End Sub
    End Class

    Public MustInherit Class BaseIteration
        Public ReadOnly Property Name As String
        Friend ReadOnly ResultTypes As ResultType()

        Protected Sub New(ByVal name As String, ByVal resultTypes As ResultType())
            Me.Name = name
            Me.ResultTypes = resultTypes
        End Sub

        Public Function GetResultTypes() As BaseResultType()
            Return ResultTypes.ToArray()
        End Function
    End Class

    ''' <summary>A step, mode or time of a loadcase; Unit is Nothing where the model gives none.</summary>
    Public Class Iteration
        Inherits BaseIteration

        Public ReadOnly Property Type As String
        Public ReadOnly Property ValueType As String
        Public ReadOnly Property Value As Double
        Public ReadOnly Property Unit As Unit

        Friend Sub New(ByVal name As String, ByVal type As String, ByVal valueType As String, ByVal value As Double,
                       ByVal unit As Unit, ByVal resultTypes As ResultType())
            MyBase.New(name, resultTypes)
            Me.Type = type
            Me.ValueType = valueType
            Me.Value = value
            Me.Unit = unit
        End Sub
    End Class

    Public MustInherit Class BaseResultType
        Public ReadOnly Property Quantity As Result.Quantity
        Public ReadOnly Property Name As String

        Protected Sub New(ByVal quantity As Result.Quantity, ByVal name As String)
            Me.Quantity = quantity
            Me.Name = name
        End Sub
    End Class

    ''' <summary>One result of an iteration: a value for each element label it names.</summary>
    Public Class ResultType
        Inherits BaseResultType

        Friend ReadOnly Values As Dictionary(Of Integer, Double)

        Friend Sub New(ByVal quantity As Result.Quantity, ByVal name As String, ByVal values As Dictionary(Of Integer, Double))
            MyBase.New(quantity, name)
            Me.Values = values
        End Sub
    End Class

    ''' <summary>
    ''' The results of a solution. Its element indices run 1..AskNumElements over every label
    ''' that any of its results names, in ascending order.
    ''' </summary>
    Public MustInherit Class Result
        Public Enum Quantity
            Displacement
            Stress
            StrainEnergy
            KineticEnergy
        End Enum

        Public Enum Component
            X
            Scalar
        End Enum

        Public Structure Type
            Public Quantity As Result.Quantity
        End Structure

        Friend ReadOnly Solution As SimSolution
        Friend ReadOnly Labels As Integer()

        Protected Sub New(ByVal solution As SimSolution)
            Me.Solution = solution
            Labels = (From lc In solution.Loadcases From it In lc.Iterations From rt In it.ResultTypes
                      From label In rt.Values.Keys Select label Distinct Order By label).ToArray()
        End Sub

        Public Function AskNumLoadcases() As Integer
            Return Solution.Loadcases.Length
        End Function

        Public Function AskNumIterations(ByVal loadcaseIndex As Integer) As Integer
            Return Solution.Loadcases(loadcaseIndex).Iterations.Length
        End Function

        Public Sub AskResultTypes(ByVal loadcaseIndex As Integer, ByVal iterationIndex As Integer,
                                  ByRef resultTypes As Type(), ByRef variableNames As String())
            Dim types As ResultType() = Solution.Loadcases(loadcaseIndex).Iterations(iterationIndex).ResultTypes
            resultTypes = types.Select(Function(t) New Type With {.Quantity = t.Quantity}).ToArray()
            variableNames = types.Select(Function(t) t.Name).ToArray()
        End Sub

        Public Function GetLoadcases() As BaseLoadcase()
            Return Solution.Loadcases.ToArray()
        End Function

        Public Function AskNumElements() As Integer
            Return Labels.Length
        End Function

        Public Function AskElementLabel(ByVal index As Integer) As Integer
            Return Labels(index - 1)
        End Function
    End Class

    Public Class SolutionResult
        Inherits Result

        Friend Sub New(ByVal solution As SimSolution)
            MyBase.New(solution)
        End Sub
    End Class

    Public Class ResultManager
        ''' <summary>Throws for a solution with no results: one that has no loadcase.</summary>
        Public Function CreateSolutionResult(ByVal solution As SimSolution) As SolutionResult
            If solution.Loadcases.Length = 0 Then Throw New InvalidOperationException("Solution " & solution.Name & " has no results")
            Return New SolutionResult(solution)
        End Function

        Public Function CreateResultParameters() As ResultParameters
            Return New ResultParameters()
        End Function

        Public Function CreateResultAccess(ByVal result As Result, ByVal parameters As ResultParameters) As ResultAccess
            Return New ResultAccess(result, parameters)
        End Function

        Public Sub DeleteResultParameters(ByVal parameters As ResultParameters)
            parameters.ResultType = Nothing
        End Sub

        ''' <summary>Releases the values; the access answers no more after this.</summary>
        Public Sub DeleteResultAccess(ByVal access As ResultAccess)
            access.Values = Nothing
        End Sub
    End Class

    Public Class ResultParameters
        Friend LoadcaseIndex As Integer
        Friend IterationIndex As Integer
        Friend ResultType As BaseResultType
        Friend Component As Result.Component

        Public Sub SetLoadcaseIteration(ByVal loadcaseIndex As Integer, ByVal iterationIndex As Integer)
            Me.LoadcaseIndex = loadcaseIndex
            Me.IterationIndex = iterationIndex
        End Sub

        Public Sub SetGenericResultType(ByVal resultType As BaseResultType)
            Me.ResultType = resultType
        End Sub

        Public Sub SetResultComponent(ByVal component As Result.Component)
            Me.Component = component
        End Sub
    End Class

    ''' <summary>
    ''' The element values of one result type at the loadcase and iteration of its parameters.
    ''' Energy results are scalars, so every component reads the one value.
    ''' </summary>
    Public Class ResultAccess
        Private ReadOnly labels As Integer()
        Friend Values As Dictionary(Of Integer, Double)

        Friend Sub New(ByVal result As Result, ByVal parameters As ResultParameters)
            labels = result.Labels
            Dim iteration As Iteration = result.Solution.Loadcases(parameters.LoadcaseIndex).Iterations(parameters.IterationIndex)
            ' Never reads the component set by SetResultComponent, so displacement and stress also
            ' give one value per element, unlike NX, where the component picks among the values of
            ' a vector or tensor result.
            Values = iteration.ResultTypes.First(Function(t) t.Quantity = parameters.ResultType.Quantity AndAlso
                                                      t.Name = parameters.ResultType.Name).Values
        End Sub

        Public Function IsResultDefined(ByVal indices As Integer()) As Boolean()
            Return indices.Select(Function(index) Values.ContainsKey(labels(index - 1))).ToArray()
        End Function

        Public Function AskElementResult(ByVal indices As Integer()) As Double()
            Return indices.Select(Function(index) AskElementResult(index)).ToArray()
        End Function

        ''' <summary>Throws where the element has no result.</summary>
        Public Function AskElementResult(ByVal index As Integer) As Double
            Dim value As Double
            If Not Values.TryGetValue(labels(index - 1), value) Then
                Throw New InvalidOperationException("No result defined for element " & labels(index - 1))
            End If
            Return value
        End Function
    End Class
End Namespace
