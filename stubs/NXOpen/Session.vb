' Stand-in for the CAD host's API (stubs/ holds no part of the real one): the session, its
' listing window, parts and environment, the UI with its message box, and the objects every
' model object is built on. The listing window and message boxes work on the console.

Public Class Session
    Private Shared ReadOnly theSession As New Session

    ''' <summary>What a journal's GetUnloadOption answers: when the host unloads it.</summary>
    Public Enum LibraryUnloadOption
        Explicitly = 0
        Immediately = 1
        AtTermination = 2
    End Enum

    Public Shared Function GetSession() As Session
        Return theSession
    End Function

    Public ReadOnly Property ListingWindow As New ListingWindow
    Public ReadOnly Property Parts As New PartCollection
    Public ReadOnly Property ResultManager As New CAE.ResultManager

    Public Function GetEnvironmentVariableValue(ByVal name As String) As String
        Return Environment.GetEnvironmentVariable(name)
    End Function
End Class

''' <summary>The listing window is standard output; it takes lines once it is open.</summary>
Public Class ListingWindow
    Private isOpen As Boolean

    Public Sub Open()
        isOpen = True
    End Sub

    Public Sub WriteLine(ByVal text As String)
        If Not isOpen Then Throw New InvalidOperationException("The listing window is not open")
        Console.WriteLine(text)
    End Sub
End Class

Public Class PartCollection
    Private work As BasePart

    ''' <summary>The part the host opened, Nothing when none is open.</summary>
    Public Property BaseWork As BasePart
        Get
            Return work
        End Get
        Friend Set(ByVal value As BasePart)
            work = value
        End Set
    End Property
End Class

Public Class UI
    Private Shared ReadOnly theUI As New UI

    Public Shared Function GetUI() As UI
        Return theUI
    End Function

    Public ReadOnly Property NXMessageBox As New NXMessageBox

    ''' <summary>Builds a dialog from its .dlx file.</summary>
    Public Function CreateDialog(ByVal dialogFile As String) As BlockStyler.BlockDialog
        Return New BlockStyler.BlockDialog(dialogFile)
    End Function
End Class

Public Class NXMessageBox
    Public Enum DialogType
        [Error]
        Question
    End Enum

    ''' <summary>
    ''' Prints "[Type] title: text". A question reads one line of standard input and answers 1
    ''' for yes or y, else 2; any other message box answers 1, its OK.
    ''' </summary>
    Public Function Show(ByVal title As String, ByVal type As DialogType, ByVal text As String) As Integer
        Console.WriteLine("[" & type.ToString() & "] " & title & ": " & text)
        If type <> DialogType.Question Then Return 1
        Dim answer As String = Console.ReadLine()
        If answer IsNot Nothing AndAlso {"yes", "y"}.Contains(answer.Trim().ToLower()) Then Return 1
        Return 2
    End Function
End Class

Public Enum Tag As UInteger
    Null = 0
End Enum

''' <summary>Every object the host hands out has a tag of its own.</summary>
Public MustInherit Class TaggedObject
    Private Shared lastTag As UInteger

    Public ReadOnly Property Tag As Tag

    Protected Sub New()
        lastTag += 1UI
        Tag = CType(lastTag, Tag)
    End Sub
End Class

Public Interface INXObject
    ReadOnly Property OwningPart As BasePart
End Interface

Public MustInherit Class NXObject
    Inherits TaggedObject
    Implements INXObject

    Private ReadOnly owner As BasePart

    Public ReadOnly Property Name As String

    ''' <summary>The part that holds the object; a part holds itself.</summary>
    Public ReadOnly Property OwningPart As BasePart Implements INXObject.OwningPart
        Get
            Return If(owner, TryCast(Me, BasePart))
        End Get
    End Property

    Protected Sub New(ByVal name As String, ByVal owningPart As BasePart)
        Me.Name = name
        owner = owningPart
    End Sub
End Class

Public MustInherit Class BasePart
    Inherits NXObject

    Public ReadOnly Property FullPath As String
    Public ReadOnly Property UnitCollection As UnitCollection

    Protected Sub New(ByVal fullPath As String, ByVal units As UnitCollection)
        MyBase.New(IO.Path.GetFileNameWithoutExtension(fullPath), Nothing)
        Me.FullPath = fullPath
        UnitCollection = units
    End Sub
End Class

Public Class Unit
    Public ReadOnly Property Abbreviation As String

    Friend Sub New(ByVal abbreviation As String)
        Me.Abbreviation = abbreviation
    End Sub
End Class

''' <summary>A part's base units by measure, such as "Force" and "Length".</summary>
Public Class UnitCollection
    Private ReadOnly baseUnits As Dictionary(Of String, Unit)

    Friend Sub New(ByVal baseUnits As Dictionary(Of String, Unit))
        Me.baseUnits = baseUnits
    End Sub

    Public Function GetBase(ByVal measure As String) As Unit
        Return baseUnits(measure)
    End Function
End Class

Namespace Assemblies
    ''' <summary>An occurrence of a part in another part.</summary>
    Public Class Component
        Inherits NXObject

        Public ReadOnly Property Prototype As INXObject

        Friend Sub New(ByVal prototype As BasePart, ByVal owningPart As BasePart)
            MyBase.New(prototype.Name, owningPart)
            Me.Prototype = prototype
        End Sub
    End Class
End Namespace
