' Stand-in for the CAD host's API (stubs/ holds no part of the real one): the CAE parts of an
' opened model, their groups, meshes and elements, the simulation and its FE model occurrences.
Namespace CAE
    Public MustInherit Class CaePart
        Inherits BasePart

        Public ReadOnly Property CaeGroups As New CaeGroupCollection
        Public ReadOnly Property SmartSelectionMgr As New SmartSelectionManager

        Protected Sub New(ByVal fullPath As String, ByVal units As UnitCollection)
            MyBase.New(fullPath, units)
        End Sub
    End Class

    Public Class SimPart
        Inherits CaePart

        Public ReadOnly Property Simulation As SimSimulation

        Friend Sub New(ByVal fullPath As String, ByVal units As UnitCollection)
            MyBase.New(fullPath, units)
            Simulation = New SimSimulation(Me)
        End Sub
    End Class

    Public Class BaseFemPart
        Inherits CaePart

        ''' <summary>The FEM's FE model: an AssyFEModel for an assembly FEM.</summary>
        Public ReadOnly Property BaseFEModel As BaseFEModel

        Friend Sub New(ByVal fullPath As String, ByVal units As UnitCollection)
            MyBase.New(fullPath, units)
            BaseFEModel = If(TypeOf Me Is AssyFemPart, New AssyFEModel(Me), New BaseFEModel(Me))
        End Sub
    End Class

    ''' <summary>An assembly FEM, a FEM whose FE model holds the occurrences of other FEMs.</summary>
    Public Class AssyFemPart
        Inherits BaseFemPart

        Public Shadows ReadOnly Property BaseFEModel As AssyFEModel
            Get
                Return CType(MyBase.BaseFEModel, AssyFEModel)
            End Get
        End Property

        Friend Sub New(ByVal fullPath As String, ByVal units As UnitCollection)
            MyBase.New(fullPath, units)
        End Sub
    End Class

    Public Class BaseFEModel
        Inherits NXObject

        Friend Sub New(ByVal owningPart As BasePart)
            MyBase.New("FEModel", owningPart)
        End Sub
    End Class

    Public Class AssyFEModel
        Inherits BaseFEModel

        Friend ReadOnly Children As New List(Of FEModelOccurrence)

        Friend Sub New(ByVal owningPart As BasePart)
            MyBase.New(owningPart)
        End Sub

        Public Function GetChildren() As FEModelOccurrence()
            Return Children.ToArray()
        End Function
    End Class

    ''' <summary>A FEM's FE model as it occurs in the simulation or in an assembly FEM.</summary>
    Public Class FEModelOccurrence
        Inherits NXObject

        Private ReadOnly component As Assemblies.Component
        Private ReadOnly children As FEModelOccurrence()

        Public ReadOnly Property Prototype As BaseFEModel

        Friend Sub New(ByVal component As Assemblies.Component, ByVal prototype As BaseFEModel,
                       ByVal children As FEModelOccurrence(), ByVal owningPart As BasePart)
            MyBase.New(component.Name, owningPart)
            Me.component = component
            Me.Prototype = prototype
            Me.children = children
        End Sub

        Public Function GetComponent() As Assemblies.Component
            Return component
        End Function

        Public Function GetChildren() As FEModelOccurrence()
            Return children
        End Function

        ''' <summary>Finds "CaeGroup[name]" among the groups of the occurring part; throws when none.</summary>
        Public Function FindObject(ByVal journalIdentifier As String) As NXObject
            ' Resolves only "CaeGroup[name]" identifiers and throws an ArgumentException for any
            ' other, unlike NX, whose FindObject also resolves journal identifiers of other object
            ' kinds in the occurrence.
            Dim part As CaePart = CType(component.Prototype, CaePart)
            For Each group As CaeGroup In part.CaeGroups
                If journalIdentifier = "CaeGroup[" & group.Name & "]" Then Return group
            Next
            Throw New ArgumentException("No object " & journalIdentifier & " in " & part.FullPath)
        End Function
    End Class

    Public Class SimSimulation
        Inherits NXObject

        Friend RootOccurrence As FEModelOccurrence

        Public ReadOnly Property Solutions As New SimSolutionCollection

        Friend Sub New(ByVal owningPart As SimPart)
            MyBase.New("Simulation", owningPart)
        End Sub

        ''' <summary>The occurrence of the simulation's FEM.</summary>
        Public ReadOnly Property Femodel As FEModelOccurrence
            Get
                Return RootOccurrence
            End Get
        End Property
    End Class

    Public Class SimSolutionCollection
        Friend ReadOnly Items As New List(Of SimSolution)

        Public Function ToArray() As SimSolution()
            Return Items.ToArray()
        End Function
    End Class

    Public Class CaeGroupCollection
        Friend ReadOnly Items As New List(Of CaeGroup)

        Public Function ToArray() As CaeGroup()
            Return Items.ToArray()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of CaeGroup)
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class CaeGroup
        Inherits NXObject

        Private ReadOnly entities As TaggedObject()

        Public ReadOnly Property Label As Integer

        Friend Sub New(ByVal label As Integer, ByVal name As String, ByVal entities As TaggedObject(), ByVal owningPart As BasePart)
            MyBase.New(name, owningPart)
            Me.Label = label
            Me.entities = entities
        End Sub

        ''' <summary>The group's elements and meshes, in the order the model file gives them.</summary>
        Public Function GetEntities() As TaggedObject()
            Return entities
        End Function
    End Class

    Public Class FEElement
        Inherits TaggedObject

        Public ReadOnly Property Label As Integer

        Friend Sub New(ByVal label As Integer)
            Me.Label = label
        End Sub
    End Class

    Public Class Mesh
        Inherits NXObject

        Friend ReadOnly Elements As FEElement()

        Friend Sub New(ByVal name As String, ByVal elements As FEElement(), ByVal owningPart As BasePart)
            MyBase.New(name, owningPart)
            Me.Elements = elements
        End Sub
    End Class

    ''' <summary>Declared by the journals; they call none of its members.</summary>
    Public Interface IMeshManager
    End Interface

    Public Class SmartSelectionManager
        Public Function CreateRelatedElemMethod(ByVal mesh As Mesh) As RelatedElemMethod
            Return New RelatedElemMethod(mesh)
        End Function
    End Class

    ''' <summary>Finds the elements related to a mesh: the mesh's own.</summary>
    Public Class RelatedElemMethod
        Private ReadOnly mesh As Mesh

        Friend Sub New(ByVal mesh As Mesh)
            Me.mesh = mesh
        End Sub

        Public Function GetElements() As FEElement()
            Return mesh.Elements.ToArray()
        End Function
    End Class
End Namespace
