' Stand-in for the CAD host's API (stubs/ holds no part of the real one): a Block Styler dialog
' on the console. It reads the blocks of a .dlx file, keeps each block's properties, and its
' Show runs the handlers and takes the user's commands from standard input.
Namespace BlockStyler
    Public Class BlockDialog
        Private ReadOnly blocks As New List(Of UIBlock)
        Private applyHandler As Func(Of Integer)
        Private okHandler As Func(Of Integer)
        Private updateHandler As Func(Of UIBlock, Integer)
        Private initializeHandler As Action
        Private dialogShownHandler As Action

        ''' <summary>The dialog itself: its label is the title, FindBlock finds its blocks.</summary>
        Public ReadOnly Property TopBlock As CompositeBlock

        ''' <summary>Each element of the .dlx file is a block: its name the type, its id attribute the id.</summary>
        Friend Sub New(ByVal dialogFile As String)
            For Each element As XElement In XDocument.Load(dialogFile).Root.Descendants()
                Dim depth As Integer = element.Ancestors().Count() - 1
                If element.Name.LocalName = "ListBox" Then
                    blocks.Add(New ListBox(element.@id, depth))
                Else
                    blocks.Add(New UIBlock(element.@id, element.Name.LocalName, depth))
                End If
            Next
            TopBlock = New CompositeBlock(blocks)
        End Sub

        Public Sub AddApplyHandler(ByVal handler As Func(Of Integer))
            applyHandler = handler
        End Sub

        Public Sub AddOkHandler(ByVal handler As Func(Of Integer))
            okHandler = handler
        End Sub

        Public Sub AddUpdateHandler(ByVal handler As Func(Of UIBlock, Integer))
            updateHandler = handler
        End Sub

        Public Sub AddInitializeHandler(ByVal handler As Action)
            initializeHandler = handler
        End Sub

        Public Sub AddDialogShownHandler(ByVal handler As Action)
            dialogShownHandler = handler
        End Sub

        ''' <summary>
        ''' Initializes and prints the dialog, then takes a command a line: "id = value" sets a
        ''' block and runs the update handler, "apply" runs the apply handler, "ok" the OK handler
        ''' and closes when it returns 0; "cancel" or the end of input closes.
        ''' </summary>
        Public Sub Show()
            ' Calls each handler without checking that it was added, so Show, or a command that
            ' reaches a handler never added, throws a NullReferenceException, unlike NX, where a
            ' dialog runs with only the callbacks it registers.
            initializeHandler()
            Print()
            dialogShownHandler()
            Do
                Dim command As String = Console.ReadLine()?.Trim()
                If command Is Nothing OrElse command = "cancel" Then Exit Do
                If command = "apply" Then
                    applyHandler()
                ElseIf command = "ok" Then
                    If okHandler() = 0 Then Exit Do
                ElseIf command.Contains("=") Then
                    Dim id As String = command.Substring(0, command.IndexOf("="c)).Trim()
                    Dim block As UIBlock = TopBlock.FindBlock(id)
                    Dim refusal As String = If(block Is Nothing, "no block " & id, block.SetValue(command.Substring(command.IndexOf("="c) + 1).Trim()))
                    If refusal Is Nothing Then
                        updateHandler(block)
                        Print()
                    Else
                        Console.WriteLine("Refused: " & refusal)
                    End If
                ElseIf command <> "" Then
                    Console.WriteLine("Refused: unknown command " & command)
                End If
            Loop
        End Sub

        Public Sub Dispose()
            blocks.Clear()
        End Sub

        ''' <summary>Prints the title and every shown block.</summary>
        Private Sub Print()
            Console.WriteLine("== " & TopBlock.Label & " ==")
            For Each block As UIBlock In blocks
                If block.Properties("Show") Then Console.WriteLine(block.Describe())
            Next
        End Sub
    End Class

    Public Class UIBlock
        Friend ReadOnly Id As String
        Friend ReadOnly BlockType As String
        Friend ReadOnly Depth As Integer
        Friend ReadOnly Properties As New Dictionary(Of String, Object) From {{"Show", True}, {"Enable", True}}
        Friend ReadOnly EnumMembers As New Dictionary(Of String, String())

        Friend Sub New(ByVal id As String, ByVal blockType As String, ByVal depth As Integer)
            Me.Id = id
            Me.BlockType = blockType
            Me.Depth = depth
        End Sub

        Public Function GetProperties() As PropertyList
            Return New PropertyList(Me)
        End Function

        Friend ReadOnly Property Label As String
            Get
                Return If(Properties.ContainsKey("Label"), CStr(Properties("Label")), "")
            End Get
        End Property

        ''' <summary>A line: id, type, label and value, and whether it is disabled.</summary>
        Friend Function Describe() As String
            Dim text As String = New String(" "c, 2 * Depth) & Id & " [" & BlockType & "] " & Label
            Select Case BlockType
                Case "Enumeration"
                    text &= " = " & EnumMembers("Value")(CInt(Properties("Value"))) & "  {" & String.Join(" | ", EnumMembers("Value")) & "}"
                Case "Toggle"
                    text &= " = " & CBool(Properties("Value")).ToString().ToLower()
                Case "Integer"
                    text &= " = " & CStr(Properties("Value")) & "  (" & CStr(Properties("MinimumValue")) & ".." & CStr(Properties("MaximumValue")) & ")"
                Case "String"
                    text &= " = " & CStr(Properties("Value"))
                Case "ListBox"
                    Dim items As String() = Properties("ListItems")
                    Dim selected As Integer() = Properties("SelectedItems")
                    text &= " = " & String.Join(", ", items.Select(Function(item, i) (i + 1).ToString() & ":" & item & If(selected.Contains(i), "*", "")))
            End Select
            Return text & If(Properties("Enable"), "", " (disabled)")
        End Function

        ''' <summary>Sets the block's value from a command; answers why not, or Nothing when set.</summary>
        Friend Function SetValue(ByVal text As String) As String
            If Not Properties("Show") OrElse Not Properties("Enable") Then Return Id & " is hidden or disabled"
            Select Case BlockType
                Case "Enumeration"
                    Dim member As Integer = Array.IndexOf(EnumMembers("Value"), text)
                    If member < 0 Then Return text & " is no member of " & Id
                    Properties("Value") = member
                Case "Toggle"
                    If text <> "true" AndAlso text <> "false" Then Return Id & " takes true or false"
                    Properties("Value") = (text = "true")
                Case "Integer"
                    Dim number As Integer
                    If Not Integer.TryParse(text, number) OrElse number < Properties("MinimumValue") OrElse number > Properties("MaximumValue") Then
                        Return text & " is out of the range of " & Id
                    End If
                    Properties("Value") = number
                Case "String"
                    Properties("Value") = text
                Case "ListBox"
                    Dim count As Integer = CType(Properties("ListItems"), String()).Length
                    Dim numbers As String() = text.Split(","c, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
                    Dim number As Integer
                    If numbers.Any(Function(n) Not Integer.TryParse(n, number) OrElse number < 1 OrElse number > count) Then
                        Return text & " names no items of " & Id
                    End If
                    Properties("SelectedItems") = numbers.Select(Function(n) Integer.Parse(n) - 1).ToArray()
                Case Else
                    Return Id & " has no value"
            End Select
            Return Nothing
        End Function
    End Class

    Public Class ListBox
        Inherits UIBlock

        Friend Sub New(ByVal id As String, ByVal depth As Integer)
            MyBase.New(id, "ListBox", depth)
        End Sub
    End Class

    Public Class CompositeBlock
        Inherits UIBlock

        Private ReadOnly blocks As List(Of UIBlock)

        Friend Sub New(ByVal blocks As List(Of UIBlock))
            MyBase.New("", "Dialog", 0)
            Me.blocks = blocks
        End Sub

        ''' <summary>The block of the given id, Nothing when the dialog has none.</summary>
        Public Function FindBlock(ByVal id As String) As UIBlock
            Return blocks.Find(Function(block) block.Id = id)
        End Function
    End Class

    ''' <summary>A block's properties by name; Dispose lets go of the block.</summary>
    Public Class PropertyList
        Private block As UIBlock

        Friend Sub New(ByVal block As UIBlock)
            Me.block = block
        End Sub

        Public Sub Dispose()
            block = Nothing
        End Sub

        Public Sub SetString(ByVal name As String, ByVal value As String)
            block.Properties(name) = value
        End Sub

        Public Function GetString(ByVal name As String) As String
            Return CStr(block.Properties(name))
        End Function

        Public Sub SetLogical(ByVal name As String, ByVal value As Boolean)
            block.Properties(name) = value
        End Sub

        Public Function GetLogical(ByVal name As String) As Boolean
            Return CBool(block.Properties(name))
        End Function

        Public Sub SetInteger(ByVal name As String, ByVal value As Integer)
            block.Properties(name) = value
        End Sub

        Public Function GetInteger(ByVal name As String) As Integer
            Return CInt(block.Properties(name))
        End Function

        ''' <summary>Sets the members of an enumeration and puts its value back to the first.</summary>
        Public Sub SetEnumMembers(ByVal name As String, ByVal members As String())
            block.EnumMembers(name) = members
            block.Properties(name) = 0
        End Sub

        Public Sub SetEnum(ByVal name As String, ByVal member As Integer)
            If member < 0 OrElse member >= block.EnumMembers(name).Length Then Throw New ArgumentOutOfRangeException(name)
            block.Properties(name) = member
        End Sub

        Public Function GetEnum(ByVal name As String) As Integer
            Return CInt(block.Properties(name))
        End Function

        Public Function GetEnumAsString(ByVal name As String) As String
            Return block.EnumMembers(name)(GetEnum(name))
        End Function

        ''' <summary>Sets a presentation property, such as a style or layout, by its name.</summary>
        Public Sub SetEnumAsString(ByVal name As String, ByVal value As String)
            ' Stores the string itself rather than the index of the named member, so a later
            ' GetEnum or GetEnumAsString on the same name fails, unlike NX, where this sets the
            ' enumeration to the member of that name.
            block.Properties(name) = value
        End Sub

        Public Sub SetStrings(ByVal name As String, ByVal values As String())
            block.Properties(name) = values
        End Sub

        Public Function GetStrings(ByVal name As String) As String()
            Return CType(block.Properties(name), String())
        End Function

        Public Sub SetIntegerVector(ByVal name As String, ByVal values As Integer())
            block.Properties(name) = values
        End Sub

        Public Function GetIntegerVector(ByVal name As String) As Integer()
            Return CType(block.Properties(name), Integer())
        End Function
    End Class
End Namespace
