''' <summary>
''' Collects the CAE groups reachable from a CAE part: the part's own groups, plus group occurrences
''' found by walking the FE model occurrence trees of an assembly FEM or simulation part.
''' getCaeGroups picks the starting occurrences by part kind and hands each to
''' processFEModelOccurrence. That function recurses depth-first through child occurrences and looks
''' up each component prototype's groups by name inside the occurrence. The module-level theLWPrefix
''' is shared by all calls: each level adds a tab and puts back the previous value before returning,
''' so the debug lines written to theLW are indented by depth. The merged result holds no
''' duplicates.
''' </summary>
Module TraverseAssyFemGroups
    ''' <summary>
    ''' Indentation for debug output, shared across the recursion; each processFEModelOccurrence
    ''' call adds one tab and restores the caller's value before it returns.
    ''' </summary>
    Dim theLWPrefix As String = ""

    ' Returns a list of Cae Groups in the caePart
    Public Function getCaeGroups(ByVal caePart As NXOpen.CAE.CaePart) As NXOpen.CAE.CaeGroup()
        ' A missing part gives Nothing rather than an empty array, so callers must test for
        ' Nothing.
        If Nothing Is caePart Then
            Return Nothing
        End If

        '------ Declarations
        Dim meshManager As NXOpen.CAE.IMeshManager = Nothing

        Dim femodelOccs As New List(Of NXOpen.CAE.FEModelOccurrence)

        Dim feModel As NXOpen.CAE.BaseFEModel = Nothing
        Dim baseFemPart As NXOpen.CAE.BaseFemPart = Nothing
        Dim assyFemPart As NXOpen.CAE.AssyFemPart = Nothing
        Dim simPart As NXOpen.CAE.SimPart = Nothing

        ' No occurrences are added on this branch, so only the part's own groups are returned. An
        ' assembly FEM part is a base FEM part too, and goes on to the next branch.
        If TypeOf caePart Is NXOpen.CAE.BaseFemPart AndAlso Not TypeOf caePart Is NXOpen.CAE.AssyFemPart Then
            baseFemPart = caePart
            feModel = baseFemPart.BaseFEModel
        ElseIf TypeOf caePart Is NXOpen.CAE.AssyFemPart Then
            ' For an assembly FEM, its top-level child occurrences are the roots of the walk. With
            ' no assembly FE model the list stays empty, and only the part's own groups come back.
            assyFemPart = caePart
            Dim assyFEModel As NXOpen.CAE.AssyFEModel = assyFemPart.BaseFEModel
            If assyFEModel IsNot Nothing Then
                femodelOccs.AddRange(assyFEModel.GetChildren())
            End If
        ElseIf TypeOf caePart Is NXOpen.CAE.SimPart Then
            ' For a simulation part, the one FE model occurrence of its simulation is the single
            ' root, and the walk reaches nested occurrences through it.
            simPart = caePart

            femodelOccs.Add(simPart.Simulation.Femodel)
        End If

        If DEBUG Then
            theLW.Open()
            theLW.WriteLine(theLWPrefix + "Start of test case 1 " + vbCrLf)
        End If

        Dim allCaeGroups As New List(Of NXOpen.CAE.CaeGroup) ' ----- Look in assembly then look at children.
        ' Groups owned directly by the part come first in the result, ahead of any found in
        ' occurrences.
        allCaeGroups.AddRange(caePart.CaeGroups.ToArray())

        Dim caeGroupsFound As New List(Of NXOpen.CAE.CaeGroup)
        If femodelOccs IsNot Nothing Then
            For Each feModelOcc As NXOpen.CAE.FEModelOccurrence In femodelOccs
                caeGroupsFound.AddRange(processFEModelOccurrence(feModelOcc))
            Next
        ElseIf DEBUG Then
            theLW.WriteLine(theLWPrefix + "There are no FEModelOccs at this level " + vbLf)
        End If

        ' Merges the traversal results in order, skipping groups that List.Contains already finds
        ' by equality. For example, own groups A, B plus found B, C, C give A, B, C.
        For Each caeGroup As NXOpen.CAE.CaeGroup In caeGroupsFound
            If allCaeGroups.Contains(caeGroup) = False Then
                allCaeGroups.Add(caeGroup)
            End If
        Next

        If DEBUG Then
            theLW.WriteLine(vbCrLf + theLWPrefix + "End of test case 1 ")
        End If

        Return allCaeGroups.ToArray()

    End Function

    ' Returns a List of CAEGroups . 
    Function processFEModelOccurrence(ByRef feModelOcc As NXOpen.CAE.FEModelOccurrence) As List(Of NXOpen.CAE.CaeGroup)
        ' Gathers group occurrences for this occurrence and then, recursively, for all its
        ' descendants. This occurrence's matches come first, followed by each child's list in
        ' child order.
        Dim caeGroupsForList As New List(Of NXOpen.CAE.CaeGroup)
        Dim theExistingCaeGroupOcc As NXOpen.CAE.CaeGroup = Nothing

        ' Saved so it can be restored just before returning, which keeps sibling calls and the
        ' caller at their own indentation.
        Dim theLWPreviousPrefix As String = theLWPrefix
        theLWPrefix = theLWPrefix + vbTab
        If DEBUG Then
            theLW.WriteLine(vbCrLf + theLWPrefix + "processFEModelOccurrence Start" + vbCrLf + vbCrLf)
            theLW.WriteLine(theLWPrefix + "Input FEModelOccurrence[" + feModelOcc.Tag.ToString() + "] has ")
            theLW.WriteLine(theLWPrefix + "Owning Part = " + feModelOcc.OwningPart.FullPath)
        End If

        ' Only process Cae Groups from Components ======================================
        ' If I have an element
        '       get all the Cae Groups
        If feModelOcc.GetComponent() IsNot Nothing Then

            ' Groups are gathered only when the occurrence has a component. An occurrence without
            ' one adds nothing itself, but its children are still visited.
            Dim theComponent As NXOpen.Assemblies.Component = feModelOcc.GetComponent()
            Dim thePrototype As NXOpen.INXObject = theComponent.Prototype


            If thePrototype IsNot Nothing Then
                Dim prototypeTypeName As String = "No Type "
                Dim prototypeTag As NXOpen.Tag = NXOpen.Tag.Null
                ' Tag and type name are read only when the prototype is a tagged object; otherwise
                ' the defaults are what the debug line prints.
                If TypeOf theComponent.Prototype Is NXOpen.TaggedObject Then
                    prototypeTag = CType(theComponent.Prototype, NXOpen.TaggedObject).Tag
                    prototypeTypeName = CType(theComponent.Prototype, NXOpen.TaggedObject).GetType.ToString()
                End If

                Dim feModel As NXOpen.CAE.BaseFEModel = Nothing
                Dim baseFemPart As NXOpen.CAE.BaseFemPart = Nothing

                If TypeOf theComponent.Prototype Is NXOpen.CAE.BaseFemPart Then
                    baseFemPart = theComponent.Prototype
                    feModel = baseFemPart.BaseFEModel
                End If

                ' The prototype part holds the group definitions, and each definition is matched
                ' to its occurrence in this FE model occurrence by name.
                If TypeOf theComponent.Prototype Is NXOpen.CAE.CaePart Then
                    Dim caePart As NXOpen.CAE.CaePart = theComponent.Prototype
                    Dim caeGroups As NXOpen.CAE.CaeGroupCollection = caePart.CaeGroups

                    For Each aCaeGroup As NXOpen.CAE.CaeGroup In caeGroups
                        If DEBUG Then
                            theLW.WriteLine(theLWPrefix + "Cae Group = [" + aCaeGroup.Name + "] tag = " + aCaeGroup.Tag.ToString() + " part = " + aCaeGroup.OwningPart.FullPath)
                        End If

                        theExistingCaeGroupOcc = Nothing
                        ' Looks up the occurrence by the identifier "CaeGroup[name]". A throwing
                        ' lookup is swallowed and treated as not found, so one unresolved group
                        ' does not stop the loop. For example, with prototype groups Top and
                        ' Bottom where only Top resolves, only Top's occurrence is added.
                        Try
                            theExistingCaeGroupOcc = feModelOcc.FindObject("CaeGroup[" + aCaeGroup.Name + "]")
                        Catch ex As Exception
                        End Try

                        If theExistingCaeGroupOcc IsNot Nothing Then
                            If DEBUG Then
                                theLW.WriteLine(theLWPrefix + "Cae Group Occ = [" + theExistingCaeGroupOcc.Name + "] tag = " + theExistingCaeGroupOcc.Tag.ToString + _
                                            " part = " + theExistingCaeGroupOcc.OwningPart.FullPath)
                            End If
                            caeGroupsForList.Add(theExistingCaeGroupOcc)
                        Else
                            If DEBUG Then
                                theLW.WriteLine(theLWPrefix + "Cae Group  Occ not found ")
                            End If
                        End If
                    Next
                End If
                If DEBUG Then
                    theLW.WriteLine(theLWPrefix + "Owning Comp Prototype = " + prototypeTypeName + " tag = " + prototypeTag.ToString() + " part = " + thePrototype.OwningPart.FullPath)
                End If
            Else
                If DEBUG Then
                    theLW.WriteLine(theLWPrefix + "Owning Comp Prototype = NONE ")
                End If
            End If

            If DEBUG Then
                theLW.WriteLine(theLWPrefix + "Owning Comp = " + feModelOcc.GetComponent.Name)
            End If

        Else
            If DEBUG Then
                theLW.WriteLine(theLWPrefix + "Owning Comp = NONE ")
            End If
        End If
        If feModelOcc.Prototype IsNot Nothing Then
            Dim prototypeTypeName As String = "No Type "
            Dim prototypeTag As NXOpen.Tag = NXOpen.Tag.Null
            If TypeOf feModelOcc.Prototype Is NXOpen.TaggedObject Then
                prototypeTag = CType(feModelOcc.Prototype, NXOpen.TaggedObject).Tag
                prototypeTypeName = CType(feModelOcc.Prototype, NXOpen.TaggedObject).GetType.ToString()
            End If
            If DEBUG Then
                theLW.WriteLine(theLWPrefix + "Prototype tag = [" + prototypeTag.ToString() + "] type =" + prototypeTypeName)
                theLW.WriteLine(theLWPrefix + ControlChars.Tab + "Owning Part = " + feModelOcc.Prototype.OwningPart.FullPath)
            End If
        Else
            If DEBUG Then
                theLW.WriteLine(theLWPrefix + "No Prototype exists ")
            End If
        End If

        ' Children are handled after this occurrence's own groups, which fixes the depth-first
        ' order of the returned list.
        Dim childFeModelOccs() As NXOpen.CAE.FEModelOccurrence = feModelOcc.GetChildren()
        If DEBUG Then
            If childFeModelOccs Is Nothing Then
                theLW.WriteLine(theLWPrefix + ControlChars.Tab + "FEModelOccurrence has no children ")
            Else
                theLW.WriteLine(theLWPrefix + ControlChars.Tab + "Input FEModelOccurrence has [" + childFeModelOccs.Length.ToString() + "] children ")
            End If

        End If
        For Each theChildFEModelOcc As NXOpen.CAE.FEModelOccurrence In childFeModelOccs

            ' Each child returns its own subtree's groups, so recursion depth follows the depth of
            ' the occurrence tree.
            caeGroupsForList.AddRange(processFEModelOccurrence(theChildFEModelOcc))

        Next
        If DEBUG Then
            theLW.WriteLine(vbCrLf + theLWPrefix + "processFEModelOccurrence End" + vbCrLf)
        End If

        ' Restored before returning so that the caller's later debug lines keep their indentation.
        theLWPrefix = theLWPreviousPrefix
        Return caeGroupsForList
    End Function


    ''' <summary>
    ''' NX calls this to decide when to unload the library; the argument is not used.
    ''' </summary>
    Public Function GetUnloadOption(ByVal dummy As String) As Integer
        'Unloads the image immediately after execution within NX
        GetUnloadOption = NXOpen.Session.LibraryUnloadOption.Immediately
    End Function

End Module
