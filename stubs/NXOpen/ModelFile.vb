' Stand-in for the CAD host (stubs/ holds no part of it): opens a model file, the stand-in's own
' XML format of shared/STANDIN.md, into the model objects of a simulation part.
Friend Module ModelFile
    Private ReadOnly Invariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

    ''' <summary>Opens a .sim file: its groups, its FEM (with nested FEMs) and its solutions.</summary>
    Function Open(ByVal simFile As String) As CAE.SimPart
        Dim fullPath As String = IO.Path.GetFullPath(simFile)
        Dim sim As XElement = XDocument.Load(fullPath).Root
        Dim units As New UnitCollection(New Dictionary(Of String, Unit) From {
            {"Force", New Unit(sim.@force)}, {"Length", New Unit(sim.@length)}})
        Dim part As New CAE.SimPart(fullPath, units)
        AddGroups(sim, part, New Dictionary(Of String, CAE.Mesh), New Dictionary(Of Integer, CAE.FEElement))
        part.Simulation.RootOccurrence = OpenFem(sim.Element("fem"), part, 1)
        For Each solution As XElement In sim.Elements("solution")
            Dim loadcases = From lc In solution.Elements("loadcase")
                            Select New CAE.Loadcase(lc.@name, lc.Elements("iteration").Select(AddressOf OpenIteration).ToArray())
            part.Simulation.Solutions.Items.Add(New CAE.SimSolution(solution.@name, loadcases.ToArray()))
        Next
        Return part
    End Function

    ''' <summary>
    ''' Opens a FEM of the owning part as an occurrence; a FEM that holds FEMs is an assembly FEM
    ''' whose FE model has their occurrences as children.
    ''' </summary>
    Private Function OpenFem(ByVal fem As XElement, ByVal owner As BasePart, ByVal number As Integer) As CAE.FEModelOccurrence
        Dim femPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(owner.FullPath), owner.Name & "_fem" & number & ".fem")
        Dim childFems As XElement() = fem.Elements("fem").ToArray()
        Dim part As CAE.CaePart
        Dim model As CAE.BaseFEModel
        If childFems.Length = 0 Then
            Dim femPart As New CAE.BaseFemPart(femPath, owner.UnitCollection)
            part = femPart
            model = femPart.BaseFEModel
        Else
            Dim assyPart As New CAE.AssyFemPart(femPath, owner.UnitCollection)
            part = assyPart
            model = assyPart.BaseFEModel
        End If
        Dim elements As New Dictionary(Of Integer, CAE.FEElement)
        Dim meshes As Dictionary(Of String, CAE.Mesh) = fem.Elements("mesh").ToDictionary(
            Function(mesh) mesh.@name, Function(mesh) New CAE.Mesh(mesh.@name, GetElements(mesh.@elements, elements), part))
        AddGroups(fem, part, meshes, elements)
        Dim children As CAE.FEModelOccurrence() = childFems.Select(Function(child, i) OpenFem(child, part, i + 1)).ToArray()
        If TypeOf model Is CAE.AssyFEModel Then CType(model, CAE.AssyFEModel).Children.AddRange(children)
        Return New CAE.FEModelOccurrence(New Assemblies.Component(part, owner), model, children, owner)
    End Function

    Private Sub AddGroups(ByVal node As XElement, ByVal part As CAE.CaePart, ByVal meshes As Dictionary(Of String, CAE.Mesh),
                          ByVal elements As Dictionary(Of Integer, CAE.FEElement))
        For Each group As XElement In node.Elements("group")
            ' Its elements and meshes, in the order of the group's attributes.
            Dim entities As New List(Of TaggedObject)
            For Each attribute As XAttribute In group.Attributes()
                If attribute.Name.LocalName = "elements" Then entities.AddRange(GetElements(attribute.Value, elements))
                If attribute.Name.LocalName = "meshes" Then
                    entities.AddRange(From name In attribute.Value.Split(" "c, StringSplitOptions.RemoveEmptyEntries) Select meshes(name))
                End If
            Next
            part.CaeGroups.Items.Add(New CAE.CaeGroup(Integer.Parse(group.@label), group.@name, entities.ToArray(), part))
        Next
    End Sub

    ''' <summary>The part's elements of the given labels; a part has one element per label.</summary>
    Private Function GetElements(ByVal labels As String, ByVal elements As Dictionary(Of Integer, CAE.FEElement)) As CAE.FEElement()
        If labels Is Nothing Then Return {}
        Return labels.Split(" "c, StringSplitOptions.RemoveEmptyEntries).Select(
            Function(text)
                Dim label As Integer = Integer.Parse(text)
                If Not elements.ContainsKey(label) Then elements(label) = New CAE.FEElement(label)
                Return elements(label)
            End Function).ToArray()
    End Function

    ''' <summary>An iteration with its results, each a list of label:value pairs.</summary>
    Private Function OpenIteration(ByVal iteration As XElement) As CAE.Iteration
        Dim results = From result In iteration.Elements("result")
                      Select New CAE.ResultType([Enum].Parse(Of CAE.Result.Quantity)(result.@quantity), result.@name,
                          result.@values.Split(" "c, StringSplitOptions.RemoveEmptyEntries).Select(Function(pair) pair.Split(":"c)).ToDictionary(
                              Function(pair) Integer.Parse(pair(0)), Function(pair) Double.Parse(pair(1), Invariant)))
        Return New CAE.Iteration(iteration.@name, iteration.@type, iteration.@valuetype, Double.Parse(iteration.@value, Invariant),
                                 If(iteration.@unit Is Nothing, Nothing, New Unit(iteration.@unit)), results.ToArray())
    End Function
End Module
