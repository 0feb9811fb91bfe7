''' <summary>
''' Builds and runs the "Energy Table" Block Styler dialog, which lets the user pick strain or
''' kinetic energy results, a solution, load cases or iterations, element groups and output targets,
''' then passes the chosen menu object to doIt. The constructor loads the dialog layout and
''' registers the callbacks, and Block Styler then drives them: initialize_cb binds every block
''' field with FindBlock and fills the widgets, dialogShown_cb syncs enable states, update_cb reacts
''' to each changed widget, and ok_cb delegates to apply_cb. All callbacks after initialize_cb rely
''' on the block fields it binds. apply_cb writes the widget values back into shared settings such
''' as outputList_sw and outputTextFilename, which initialize_cb reads as the starting values the
''' next time the dialog opens.
''' </summary>
Public Class EnergyTable_bs

    'class members
    Public Shared theEnergyTable_bs As EnergyTable_bs
    ''' <summary>
    ''' Path or file name passed to CreateDialog; it becomes Embedded_DLX.tempDlxFile only when that
    ''' file exists on disk.
    ''' </summary>
    Private theDialogName As String
    ''' <summary>
    ''' Dialog handle that owns every block below; Dispose releases it and sets it to Nothing.
    ''' </summary>
    Private theDialog As NXOpen.BlockStyler.BlockDialog
    ''' <summary>
    ''' Block fields stay Nothing until initialize_cb looks them up by the names given in the dialog
    ''' layout, so update_cb can only match a changed block against them after that point.
    ''' </summary>
    Private group As NXOpen.BlockStyler.UIBlock ' Block type: Group
    '
    Private enum0 As NXOpen.BlockStyler.UIBlock ' Block type: Enumeration
    ''' <summary>
    ''' group1 holds the solution, load case and iteration selectors whose contents depend on the
    ''' choice made in enum0.
    ''' </summary>
    Private group1 As NXOpen.BlockStyler.UIBlock ' Block type: Group
    '
    Private enum01 As NXOpen.BlockStyler.UIBlock ' Block type: Enumeration
    ''' <summary>
    ''' enum02 is shown only for nonlinear solutions, where it picks one load case whose iterations
    ''' are then listed in list_box0.
    ''' </summary>
    Private enum02 As NXOpen.BlockStyler.UIBlock ' Block type: Enumeration
    ''' <summary>
    ''' label0 text switches between loads and iterations to match what list_box0 currently lists.
    ''' </summary>
    Private label0 As NXOpen.BlockStyler.UIBlock ' Block type: Label
    ''' <summary>
    ''' list_box0 is typed as ListBox so that its SelectedItems can be read back as a vector of
    ''' indices in apply_cb.
    ''' </summary>
    Private list_box0 As NXOpen.BlockStyler.ListBox ' Block type: ListBox
    Private group2 As NXOpen.BlockStyler.UIBlock ' Block type: Group
    '
    Private label01 As NXOpen.BlockStyler.UIBlock ' Block type: Label
    Private list_box01 As NXOpen.BlockStyler.ListBox ' Block type: ListBox
    Private group3 As NXOpen.BlockStyler.UIBlock ' Block type: Group
    Private group4 As NXOpen.BlockStyler.UIBlock ' Block type: Group
    '
    Private toggle0 As NXOpen.BlockStyler.UIBlock ' Block type: Toggle
    Private integer0 As NXOpen.BlockStyler.UIBlock ' Block type: Integer
    Private group5 As NXOpen.BlockStyler.UIBlock ' Block type: Group
    '
    Private toggle01 As NXOpen.BlockStyler.UIBlock ' Block type: Toggle
    Private toggle02 As NXOpen.BlockStyler.UIBlock ' Block type: Toggle
    Private string0 As NXOpen.BlockStyler.UIBlock ' Block type: String
    Private integer01 As NXOpen.BlockStyler.UIBlock ' Block type: Integer
    Private group6 As NXOpen.BlockStyler.UIBlock ' Block type: Group
    '
    Private toggle03 As NXOpen.BlockStyler.UIBlock ' Block type: Toggle
    Private toggle04 As NXOpen.BlockStyler.UIBlock ' Block type: Toggle
    Private string01 As NXOpen.BlockStyler.UIBlock ' Block type: String
    '
    Public Sub New()
        ' Any failure while creating the dialog is rethrown, so Main's Catch shows it and the
        ' Finally still runs.
        Try
            theDialogName = "EnergyTable_bs.dlx"
            ' The existence test happens on each construction, so a temp layout file that appears
            ' later is picked up by the next instance.
            If System.IO.File.Exists(Embedded_DLX.tempDlxFile) Then
                theDialogName = Embedded_DLX.tempDlxFile ' use temporary file created by Embedded_DLX if it exists
            End If
            ' Handlers must be registered right after creation and before Show, because Block
            ' Styler calls initialize_cb and dialogShown_cb while the dialog is being shown.
            theDialog = theUI.CreateDialog(theDialogName)
            '
            theDialog.AddApplyHandler(AddressOf apply_cb)
            theDialog.AddOkHandler(AddressOf ok_cb)
            theDialog.AddUpdateHandler(AddressOf update_cb)
            theDialog.AddInitializeHandler(AddressOf initialize_cb)
            theDialog.AddDialogShownHandler(AddressOf dialogShown_cb)
            '
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Entry point: it stores the instance in the shared field so the callbacks belong to a
    ''' reachable object, shows the dialog, and reports any exception in an error box.
    ''' </summary>
    Shared Sub Main()

        Try

            ' If the constructor throws, theEnergyTable_bs keeps its previous value, so the
            ' Finally block below can still dispose an earlier instance.
            theEnergyTable_bs = New EnergyTable_bs()
            '
            ' The following method shows the dialog immediately
            theEnergyTable_bs.Show()


        Catch ex As Exception

            ' The full exception text, including the stack trace, is shown to the user instead of
            ' being rethrown, so Main itself never fails outward.
            theUI.NXMessageBox.Show("Block Styler", NXOpen.NXMessageBox.DialogType.Error, ex.ToString())


        Finally

            ' The dialog is disposed once Show returns or fails, so a second run of Main always
            ' builds a fresh dialog.
            If (theEnergyTable_bs IsNot Nothing) Then
                theEnergyTable_bs.Dispose()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Asks NX to unload this library immediately after it finishes running; the argument is
    ''' ignored.
    ''' </summary>
    Public Shared Function GetUnloadOption(ByVal arg As String) As Integer

        Return NXOpen.Session.LibraryUnloadOption.Immediately

    End Function

    ''' <summary>
    ''' Returns 0 through unloadLibraryReturnCode, since nothing in the Try block can change it.
    ''' </summary>
    Public Shared Function UnloadLibrary(ByVal arg As String) As Integer

        Dim unloadLibraryReturnCode As Integer
        Try


            unloadLibraryReturnCode = 0

        Catch ex As Exception

            theUI.NXMessageBox.Show("Block Styler", NXOpen.NXMessageBox.DialogType.Error, ex.ToString())

        End Try
        Return unloadLibraryReturnCode

    End Function


    ''' <summary>
    ''' Errors raised while the dialog is displayed are shown in a message box and not passed to the
    ''' caller.
    ''' </summary>
    Public Sub Show()
        Try
            theDialog.Show()
        Catch ex As Exception
            theUI.NXMessageBox.Show("Block Styler", NXOpen.NXMessageBox.DialogType.Error, ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' This can be called more than once; after the first call theDialog is Nothing and later calls
    ''' do nothing.
    ''' </summary>
    Public Sub Dispose()
        If theDialog IsNot Nothing Then
            theDialog.Dispose()
            theDialog = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Binds every block field and sets its labels, ranges, list items and starting values from the
    ''' shared settings, so it must finish before dialogShown_cb, update_cb or apply_cb use those
    ''' fields.
    ''' </summary>
    Public Sub initialize_cb()
        ' --------------------------------------------------------------------------
        ' Called by Block UI Styler when the dialog is shown
        ' --------------------------------------------------------------------------
        Try
            ''
            ''

            group = theDialog.TopBlock.FindBlock("group")
            '
            enum0 = theDialog.TopBlock.FindBlock("enum0")
            group1 = theDialog.TopBlock.FindBlock("group1")
            '
            enum01 = theDialog.TopBlock.FindBlock("enum01")
            enum02 = theDialog.TopBlock.FindBlock("enum02")
            label0 = theDialog.TopBlock.FindBlock("label0")
            ' FindBlock returns a plain UIBlock, so the list boxes are cast to reach the ListBox
            ' type; a block with another type under that name would throw here.
            list_box0 = CType(theDialog.TopBlock.FindBlock("list_box0"), NXOpen.BlockStyler.ListBox)
            '
            ' Zero offset after: list_box0
            group2 = theDialog.TopBlock.FindBlock("group2")
            '
            label01 = theDialog.TopBlock.FindBlock("label01")
            list_box01 = CType(theDialog.TopBlock.FindBlock("list_box01"), NXOpen.BlockStyler.ListBox)
            '
            ' Zero offset after: list_box01
            group3 = theDialog.TopBlock.FindBlock("group3")
            group4 = theDialog.TopBlock.FindBlock("group4")
            '
            toggle0 = theDialog.TopBlock.FindBlock("toggle0")
            integer0 = theDialog.TopBlock.FindBlock("integer0")
            '
            ' Zero offset after: integer0
            group5 = theDialog.TopBlock.FindBlock("group5")
            '
            toggle01 = theDialog.TopBlock.FindBlock("toggle01")
            toggle02 = theDialog.TopBlock.FindBlock("toggle02")
            string0 = theDialog.TopBlock.FindBlock("string0")
            integer01 = theDialog.TopBlock.FindBlock("integer01")
            '
            ' Zero offset after: integer01
            group6 = theDialog.TopBlock.FindBlock("group6")
            '
            toggle03 = theDialog.TopBlock.FindBlock("toggle03")
            toggle04 = theDialog.TopBlock.FindBlock("toggle04")
            string01 = theDialog.TopBlock.FindBlock("string01")
            '
            ' Zero offset after: string01
            '
            '
            '
            Dim theProp As NXOpen.BlockStyler.PropertyList
            theProp = theDialog.TopBlock.GetProperties()
            ' Each PropertyList is disposed right after use and the same variable is reused for
            ' the next block.
            theProp.SetString("Label", "Energy Table")
            theProp.Dispose()
            ''
            theProp = group.GetProperties()
            theProp.SetString("Label", "Results Type")
            theProp.Dispose()
            ''
            theProp = enum0.GetProperties()
            theProp.SetString("Label", "")
            theProp.SetEnumAsString("PresentationStyle", "Radio Box")
            theProp.SetEnumAsString("Layout", "Horizontal")
            ' Value
            Dim enum0values1(1) As String
            ' The member order fixes the index that the other callbacks test: index 0 selects the
            ' strain energy menu and index 1 the kinetic energy menu.
            enum0values1(0) = "Strain Energy"
            enum0values1(1) = "Kinetic Energy"
            theProp.SetEnumMembers("Value", enum0values1)
            theProp.SetLogical("RetainValue", False)
            ' If one kind of result set is missing, the radio box is locked to the other kind. For
            ' example, with KEsolutions Nothing the value becomes 0 (Strain Energy) and the box is
            ' disabled; if both are Nothing, the second check runs last and leaves the value at 1.
            If KEsolutions Is Nothing Then
                theProp.SetEnum("Value", 0)
                theProp.SetLogical("Enable", False)
            End If
            If SEsolutions Is Nothing Then
                theProp.SetEnum("Value", 1)
                theProp.SetLogical("Enable", False)
            End If
            theProp.Dispose()
            ''
            theProp = group1.GetProperties()
            theProp.SetString("Label", "Results Selection")
            theProp.Dispose()
            ''

            Dim myMenu As ResultsTools.resultMenuOptions

            ' The strain energy menu is the default, matching enum0's default value of 0, and it
            ' is switched to kinetic only when SEsolutions is absent, in line with the enum0 lock
            ' above.
            myMenu = mySEResultMenuOptions
            If SEsolutions Is Nothing Then myMenu = myKEResultMenuOptions

            theProp = enum01.GetProperties()
            theProp.SetString("Label", "Select Solution")
            ' Resetting selectedSolution to 0 keeps the widgets below in step with enum01, which
            ' shows its first member because RetainValue is False.
            myMenu.selectedSolution = 0
            ' Value
            theProp.SetEnumMembers("Value", myMenu.solutionNames)
            theProp.SetLogical("RetainValue", False)
            theProp.Dispose()
            ''
            If myMenu.solutions(myMenu.selectedSolution).maxIterationsPerLoadcase = 0 Then   'Linear
                '
                theProp = enum02.GetProperties()
                ' Linear case: a solution with maxIterationsPerLoadcase of 0 has no iterations to
                ' choose, so the load case dropdown is hidden and list_box0 lists the load cases
                ' directly.
                theProp.SetLogical("Show", False)
                theProp.Dispose()
                '
                theProp = label0.GetProperties()
                theProp.SetString("Label", "Select Load(s):")
                theProp.Dispose()
                ''
                theProp = list_box0.GetProperties()
                ' List height grows only for longer lists: 7 load case names give a height of 10
                ' rows, and 3 names give 5.
                If myMenu.solutions(myMenu.selectedSolution).loadcaseNames.Length > 5 Then
                    theProp.SetInteger("Height", 10)
                Else
                    theProp.SetInteger("Height", 5)
                End If
                theProp.SetLogical("SingleSelect", False)
                theProp.SetStrings("ListItems", myMenu.solutions(myMenu.selectedSolution).loadcaseNames)
                ' Every item starts selected, so pressing OK without touching the list uses all
                ' load cases.
                selectAllListboxItems(theProp)
                theProp.Dispose()
                ''
            Else  'Nonlinear
                '
                theProp = enum02.GetProperties()
                ' Nonlinear case: enum02 picks a single load case, starting at index 0, and
                ' list_box0 lists that load case's iterations.
                theProp.SetString("Label", "Select Load Case")
                myMenu.selectedLoadcase = 0
                ' Value
                theProp.SetEnumMembers("Value", myMenu.solutions(myMenu.selectedSolution).loadcaseNames)
                theProp.SetLogical("Show", True)
                theProp.SetLogical("RetainValue", False)
                theProp.Dispose()
                ''
                theProp = label0.GetProperties()
                theProp.SetString("Label", "Select Iteration(s):")
                theProp.Dispose()
                ''
                theProp = list_box0.GetProperties()
                ' The height rule matches the linear branch but counts the iterations of load case
                ' 0 in the selected solution.
                If myMenu.solutions(myMenu.selectedSolution).loadcases(myMenu.selectedLoadcase).iterationNames.Length > 5 Then
                    theProp.SetInteger("Height", 10)
                Else
                    theProp.SetInteger("Height", 5)
                End If
                theProp.SetLogical("SingleSelect", False)
                theProp.SetStrings("ListItems", myMenu.solutions(myMenu.selectedSolution).loadcases(myMenu.selectedLoadcase).iterationNames)
                selectAllListboxItems(theProp)
                theProp.Dispose()
                ''
            End If
            ''
            '
            '
            theProp = group2.GetProperties()
            theProp.SetString("Label", "Group Selection")
            theProp.Dispose()
            '
            theProp = label01.GetProperties()
            theProp.SetString("Label", "Select Group(s):")
            theProp.Dispose()
            ''
            theProp = list_box01.GetProperties()
            ' The group list does not depend on the results type, so it is filled once here from
            ' elemGroupNames and never refreshed by update_cb.
            If elemGroupNames.Length > 5 Then
                theProp.SetInteger("Height", 10)
            Else
                theProp.SetInteger("Height", 5)
            End If
            theProp.SetLogical("SingleSelect", False)
            theProp.SetStrings("ListItems", elemGroupNames)
            selectAllListboxItems(theProp)
            theProp.Dispose()
            '
            theProp = group3.GetProperties()
            theProp.SetString("Label", "Output")
            theProp.Dispose()
            '
            theProp = group4.GetProperties()
            theProp.SetString("Label", "List Window")
            theProp.Dispose()
            ''
            ''
            theProp = toggle0.GetProperties()
            theProp.SetString("Label", "Write to List Window")
            ' Value
            theProp.SetLogical("Value", outputList_sw)
            theProp.Dispose()
            ''
            theProp = integer0.GetProperties()
            theProp.SetString("Label", "Columns per Page")
            ' List window columns are limited to the range 1 to 8.
            theProp.SetInteger("MinimumValue", 1)
            theProp.SetInteger("MaximumValue", 8)
            theProp.SetEnumAsString("PresentationStyle", "Spin")
            ' Value
            theProp.SetInteger("Value", outputListCols)
            theProp.Dispose()
            ''
            '
            '
            theProp = group5.GetProperties()
            theProp.SetString("Label", "Text File")
            ' The Text File and CSV sections start collapsed, while their toggles still carry the
            ' saved values.
            theProp.SetLogical("Expanded", False)
            theProp.Dispose()
            ''
            theProp = toggle01.GetProperties()
            theProp.SetString("Label", "Write to Text File" & vbTab & vbTab & vbTab)
            ' Value
            theProp.SetLogical("Value", outputText_sw)
            theProp.Dispose()
            ''
            theProp = toggle02.GetProperties()
            theProp.SetString("Label", "Append")
            ' Value
            theProp.SetLogical("Value", appendText_sw)
            theProp.Dispose()
            ''
            theProp = string0.GetProperties()
            theProp.SetString("Label", "Output Text Filename")
            theProp.SetEnumAsString("PresentationStyle", "Wide")
            ' Value
            theProp.SetString("Value", outputTextFilename)
            theProp.SetLogical("RetainValue", False)
            theProp.Dispose()
            ''
            theProp = integer01.GetProperties()
            theProp.SetString("Label", "Columns per Page")
            theProp.SetInteger("MinimumValue", 1)
            ' The text file column count has no practical upper limit, only a minimum of 1.
            theProp.SetInteger("MaximumValue", Integer.MaxValue)
            theProp.SetEnumAsString("PresentationStyle", "Spin")
            ' Value
            theProp.SetInteger("Value", outputTextCols)
            theProp.Dispose()
            ''
            '
            '
            theProp = group6.GetProperties()
            theProp.SetString("Label", "Comma Separated Value (CSV) File")
            theProp.SetLogical("Expanded", False)
            theProp.Dispose()
            ''
            theProp = toggle03.GetProperties()
            theProp.SetString("Label", "Write to CSV File" & vbTab & vbTab & vbTab)
            ' Value
            theProp.SetLogical("Value", outputCsv_sw)
            theProp.Dispose()
            ''
            theProp = toggle04.GetProperties()
            theProp.SetString("Label", "Append")
            ' Value
            theProp.SetLogical("Value", appendCsv_sw)
            theProp.Dispose()
            ''
            theProp = string01.GetProperties()
            theProp.SetString("Label", "Output CSV Filename")
            theProp.SetEnumAsString("PresentationStyle", "Wide")
            ' Value
            theProp.SetString("Value", outputCsvFilename)
            theProp.SetLogical("RetainValue", False)
            theProp.Dispose()
            ''

            ''
        Catch ex As Exception
            theUI.NXMessageBox.Show("Block Styler", NXOpen.NXMessageBox.DialogType.Error, ex.ToString())

        End Try
    End Sub
    ''' <summary>
    ''' Runs after the dialog appears and makes each output section's dependent widgets enabled only
    ''' while its write toggle is on. Initialize_cb sets the values but not these enable states. For
    ''' example, a saved outputText_sw of False leaves Append, the filename and the columns
    ''' disabled.
    ''' </summary>
    Public Sub dialogShown_cb()
        Try
            '
            Dim theProp1 As NXOpen.BlockStyler.PropertyList
            Dim theProp2 As NXOpen.BlockStyler.PropertyList
            '
            theProp1 = toggle0.GetProperties()
            theProp2 = integer0.GetProperties()
            ' Each dependent Enable simply mirrors the toggle's current Value; update_cb repeats
            ' the same pairing when a toggle changes.
            theProp2.SetLogical("Enable", theProp1.GetLogical("Value"))
            theProp2.Dispose()
            theProp1.Dispose()
            '
            theProp1 = toggle01.GetProperties()
            theProp2 = toggle02.GetProperties()
            theProp2.SetLogical("Enable", theProp1.GetLogical("Value"))
            theProp2.Dispose()
            theProp2 = string0.GetProperties()
            theProp2.SetLogical("Enable", theProp1.GetLogical("Value"))
            theProp2.Dispose()
            theProp2 = integer01.GetProperties()
            theProp2.SetLogical("Enable", theProp1.GetLogical("Value"))
            theProp2.Dispose()
            theProp1.Dispose()
            '
            theProp1 = toggle03.GetProperties()
            theProp2 = toggle04.GetProperties()
            theProp2.SetLogical("Enable", theProp1.GetLogical("Value"))
            theProp2.Dispose()
            theProp2 = string01.GetProperties()
            theProp2.SetLogical("Enable", theProp1.GetLogical("Value"))
            theProp2.Dispose()
            theProp1.Dispose()
            '
        Catch ex As Exception
            theUI.NXMessageBox.Show("Block Styler", NXOpen.NXMessageBox.DialogType.Error, ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Reads every widget into menu selections and shared output settings, checks for overwrites
    ''' and the output choice, and calls doIt only when nothing failed. It returns 0 on success and
    ''' 1 otherwise, and the settings stay stored even when 1 is returned.
    ''' </summary>
    Public Function apply_cb() As Integer
        ' --------------------------------------------------------------------------
        ' Called by Block UI Styler when the OK or Apply button is clicked
        ' --------------------------------------------------------------------------
        Dim errorCode As Integer = 0
        Try

            Dim myMenu As ResultsTools.resultMenuOptions
            '
            Dim theProp As NXOpen.BlockStyler.PropertyList
            ''
            theProp = enum0.GetProperties()
            ' Keeps both the index, used to choose the menu, and the display text, for example
            ' "Kinetic Energy" for index 1, which is stored in selectedResultsTypeName.
            Dim iType As Integer = theProp.GetEnum("Value")
            selectedResultsTypeName = theProp.GetEnumAsString("Value")
            theProp.Dispose()
            ''
            myMenu = mySEResultMenuOptions
            If (iType = 1) Then
                myMenu = myKEResultMenuOptions
            End If
            ''
            theProp = enum01.GetProperties()
            ' The solution index chosen in enum01 is written into the chosen menu object before it
            ' decides the linear or nonlinear path.
            myMenu.selectedSolution = theProp.GetEnum("Value")
            theProp.Dispose()
            ''

            If myMenu.solutions(myMenu.selectedSolution).maxIterationsPerLoadcase = 0 Then   'Linear
                ' Linear: the selected list indices become selectedLoadcases, for example {0, 2}
                ' when the first and third loads are selected.
                theProp = list_box0.GetProperties()
                myMenu.selectedLoadcases = theProp.GetIntegerVector("SelectedItems")
                theProp.Dispose()
                '
                ReDim myMenu.selectedIterations(0)
                ' Linear results carry no iterations, so selectedIterations is set to the single
                ' index 0.
                myMenu.selectedIterations(0) = 0

            Else  'Nonlinear
                '
                theProp = enum02.GetProperties()
                ' Nonlinear: if load case 2 is chosen in enum02 and iterations 0 and 3 in
                ' list_box0, the result is selectedLoadcases = {2} and selectedIterations = {0,
                ' 3}.
                myMenu.selectedLoadcase = theProp.GetEnum("Value")
                theProp.Dispose()
                ''
                ReDim myMenu.selectedLoadcases(0)
                myMenu.selectedLoadcases(0) = myMenu.selectedLoadcase
                '
                theProp = list_box0.GetProperties()
                myMenu.selectedIterations = theProp.GetIntegerVector("SelectedItems")
                theProp.Dispose()
                ''

            End If
            ''
            theProp = list_box01.GetProperties()
            ' Group indices refer to positions in elemGroupNames, because list_box01 was filled
            ' from that array.
            selectedGroups = theProp.GetIntegerVector("SelectedItems")
            theProp.Dispose()
            ''
            theProp = toggle0.GetProperties()
            outputList_sw = theProp.GetLogical("Value")
            theProp.Dispose()
            ''
            theProp = integer0.GetProperties()
            outputListCols = theProp.GetInteger("Value")
            theProp.Dispose()
            ''
            theProp = toggle01.GetProperties()
            outputText_sw = theProp.GetLogical("Value")
            theProp.Dispose()
            ''
            theProp = toggle02.GetProperties()
            appendText_sw = theProp.GetLogical("Value")
            theProp.Dispose()
            ''
            theProp = string0.GetProperties()
            outputTextFilename = theProp.GetString("Value")
            theProp.Dispose()
            ''
            theProp = integer01.GetProperties()
            outputTextCols = theProp.GetInteger("Value")
            theProp.Dispose()
            ''
            theProp = toggle03.GetProperties()
            outputCsv_sw = theProp.GetLogical("Value")
            theProp.Dispose()
            ''
            theProp = toggle04.GetProperties()
            appendCsv_sw = theProp.GetLogical("Value")
            theProp.Dispose()
            ''
            theProp = string01.GetProperties()
            outputCsvFilename = theProp.GetString("Value")
            theProp.Dispose()
            ''
            Dim answer As Integer

            ' Each overwrite prompt appears only when its output is switched on and the named file
            ' already exists; an existing file that belongs to a switched-off output is ignored.
            If outputText_sw Then
                If IO.File.Exists(outputTextFilename) Then
                    answer = theUI.NXMessageBox.Show(MessageBoxTitle, _
                                                      NXOpen.NXMessageBox.DialogType.Question, _
                                                      "Output text file already exists. OK to Overwrite?")
                    ' A reply of 2 to either prompt sets errorCode to 1, and nothing resets it, so
                    ' one such reply is enough to skip doIt.
                    If answer = 2 Then errorCode = 1
                End If
            End If

            If outputCsv_sw Then
                If IO.File.Exists(outputCsvFilename) Then
                    answer = theUI.NXMessageBox.Show(MessageBoxTitle, _
                                                      NXOpen.NXMessageBox.DialogType.Question, _
                                                      "Output CSV file already exists. OK to Overwrite?")
                    If answer = 2 Then errorCode = 1
                End If
            End If

            If errorCode = 0 Then
                ' Or (not OrElse) evaluates all three switches, which are plain Booleans, so the
                ' result is the same; doIt runs only if at least one output is on.
                If outputList_sw Or outputText_sw Or outputCsv_sw Then
                    doIt(myMenu)
                Else
                    ' No output target chosen: 1 is returned and an error box is shown, and doIt
                    ' is not called.
                    errorCode = 1
                    theUI.NXMessageBox.Show(MessageBoxTitle, _
                                            NXOpen.NXMessageBox.DialogType.Error, _
                                            "No output selected")
                End If
            End If

        Catch ex As Exception
            ' Any exception, including one thrown inside doIt, is turned into an error box and a
            ' return of 1.
            errorCode = 1
            theUI.NXMessageBox.Show("Block Styler", NXOpen.NXMessageBox.DialogType.Error, ex.ToString())

        End Try
        apply_cb = errorCode
    End Function

    ''' <summary>
    ''' Keeps dependent widgets in step with the widget that just changed, branching on block
    ''' identity against the fields bound in initialize_cb. It always returns 0, and exceptions are
    ''' only shown in a message box.
    ''' </summary>
    Public Function update_cb(ByVal block As NXOpen.BlockStyler.UIBlock) As Integer
        Try

            ' The results type changed: the solution list is refilled from the newly chosen menu,
            ' and the load or iteration widgets are rebuilt for that menu's current
            ' selectedSolution.
            If block Is enum0 Then
                Dim theProp As NXOpen.BlockStyler.PropertyList
                theProp = enum0.GetProperties()
                Dim iType As Integer = theProp.GetEnum("Value")
                theProp.Dispose()
                ''
                Dim myMenu As ResultsTools.resultMenuOptions
                myMenu = mySEResultMenuOptions
                If (iType = 1) Then
                    myMenu = myKEResultMenuOptions
                End If
                ''
                theProp = enum01.GetProperties()
                ' Only the member names are replaced here; this branch neither reads enum01's
                ' value nor resets the menu's selectedSolution.
                theProp.SetEnumMembers("Value", myMenu.solutionNames)
                theProp.Dispose()
                ''
                If myMenu.solutions(myMenu.selectedSolution).maxIterationsPerLoadcase = 0 Then   'Linear
                    '
                    theProp = enum02.GetProperties()
                    ' This rebuild follows the same linear or nonlinear split as initialize_cb,
                    ' but it leaves the list heights unchanged.
                    theProp.SetLogical("Show", False)
                    theProp.Dispose()
                    '
                    theProp = label0.GetProperties()
                    theProp.SetString("Label", "Select Load(s):")
                    theProp.Dispose()
                    ''
                    theProp = list_box0.GetProperties()
                    ' The list is refilled and fully selected again, so earlier selections in
                    ' list_box0 are discarded.
                    theProp.SetStrings("ListItems", myMenu.solutions(myMenu.selectedSolution).loadcaseNames)
                    selectAllListboxItems(theProp)
                    theProp.Dispose()
                    ''
                Else  'Nonlinear
                    '
                    theProp = enum02.GetProperties()
                    ' enum02 gets the load case names again; its value is not set, and the
                    ' iteration list uses the menu's stored selectedLoadcase.
                    theProp.SetString("Label", "Select Load Case")
                    theProp.SetEnumMembers("Value", myMenu.solutions(myMenu.selectedSolution).loadcaseNames)
                    theProp.SetLogical("Show", True)
                    theProp.Dispose()
                    '
                    theProp = label0.GetProperties()
                    theProp.SetString("Label", "Select Iteration(s):")
                    theProp.Dispose()
                    ''
                    theProp = list_box0.GetProperties()
                    theProp.SetStrings("ListItems", myMenu.solutions(myMenu.selectedSolution).loadcases(myMenu.selectedLoadcase).iterationNames)
                    selectAllListboxItems(theProp)
                    theProp.Dispose()
                    ''
                End If
                ''



            ElseIf block Is enum01 Then
                '
                Dim theProp As NXOpen.BlockStyler.PropertyList
                ' The solution changed: the results type is read again to pick the same menu that
                ' apply_cb will use.
                theProp = enum0.GetProperties()
                Dim iType As Integer = theProp.GetEnum("Value")
                theProp.Dispose()
                ''
                Dim myMenu As ResultsTools.resultMenuOptions
                myMenu = mySEResultMenuOptions
                If (iType = 1) Then
                    myMenu = myKEResultMenuOptions
                End If
                ''
                theProp = enum01.GetProperties()
                Dim iSolution As Integer = theProp.GetEnum("Value")
                theProp.Dispose()
                ' The new solution index is stored on the menu before the linear test, so the test
                ' and the list contents reflect the newly chosen solution.
                myMenu.selectedSolution = iSolution
                If myMenu.solutions(myMenu.selectedSolution).maxIterationsPerLoadcase = 0 Then   'Linear
                    '
                    theProp = enum02.GetProperties()
                    theProp.SetLogical("Show", False)
                    theProp.Dispose()
                    '
                    theProp = label0.GetProperties()
                    theProp.SetString("Label", "Select Load(s):")
                    theProp.Dispose()
                    ''
                    theProp = list_box0.GetProperties()
                    theProp.SetStrings("ListItems", myMenu.solutions(myMenu.selectedSolution).loadcaseNames)
                    selectAllListboxItems(theProp)
                    theProp.Dispose()
                    ''
                Else  'Nonlinear
                    '
                    theProp = enum02.GetProperties()
                    theProp.SetString("Label", "Select Load Case")
                    theProp.SetEnumMembers("Value", myMenu.solutions(myMenu.selectedSolution).loadcaseNames)
                    theProp.SetLogical("Show", True)
                    theProp.Dispose()
                    '
                    theProp = label0.GetProperties()
                    theProp.SetString("Label", "Select Iteration(s):")
                    theProp.Dispose()
                    ''
                    theProp = list_box0.GetProperties()
                    ' Nonlinear: the iterations come from the menu's stored selectedLoadcase,
                    ' which this branch does not update from enum02.
                    theProp.SetStrings("ListItems", myMenu.solutions(myMenu.selectedSolution).loadcases(myMenu.selectedLoadcase).iterationNames)
                    selectAllListboxItems(theProp)
                    theProp.Dispose()
                    ''
                End If
                ''


            ElseIf block Is enum02 Then
                '
                Dim theProp As NXOpen.BlockStyler.PropertyList
                ' The load case changed (reachable only in the nonlinear layout, where enum02 is
                ' shown): the type and solution are read first so the right menu and solution are
                ' indexed.
                theProp = enum0.GetProperties()
                Dim iType As Integer = theProp.GetEnum("Value")
                theProp.Dispose()
                ''
                Dim myMenu As ResultsTools.resultMenuOptions
                myMenu = mySEResultMenuOptions
                If (iType = 1) Then
                    myMenu = myKEResultMenuOptions
                End If
                ''
                theProp = enum01.GetProperties()
                Dim iSolution As Integer = theProp.GetEnum("Value")
                theProp.Dispose()
                myMenu.selectedSolution = iSolution
                ''
                theProp = enum02.GetProperties()
                Dim iLoadcase As Integer = theProp.GetEnum("Value")
                theProp.Dispose()
                ' Storing the load case index keeps the menu in step with enum02 before the
                ' iteration list is rebuilt from it.
                myMenu.selectedLoadcase = iLoadcase
                ''
                theProp = list_box0.GetProperties()
                theProp.SetLogical("SingleSelect", False)
                ' For example, choosing the second load case lists loadcases(1).iterationNames and
                ' selects all of them.
                theProp.SetStrings("ListItems", myMenu.solutions(myMenu.selectedSolution).loadcases(myMenu.selectedLoadcase).iterationNames)
                selectAllListboxItems(theProp)
                theProp.Dispose()
                ''


            ElseIf block Is label0 Then
                '
            ElseIf block Is list_box0 Then
                '
            ElseIf block Is label01 Then
                '
            ElseIf block Is list_box01 Then
                '
            ElseIf block Is toggle0 Then
                '
                Dim theProp1 As NXOpen.BlockStyler.PropertyList
                Dim theProp2 As NXOpen.BlockStyler.PropertyList
                ' The list window toggle enables or disables only the columns spinner.
                theProp1 = toggle0.GetProperties()
                theProp2 = integer0.GetProperties()
                theProp2.SetLogical("Enable", theProp1.GetLogical("Value"))
                theProp2.Dispose()
                theProp1.Dispose()


            ElseIf block Is integer0 Then
                '
            ElseIf block Is toggle01 Then
                '
                Dim theProp1 As NXOpen.BlockStyler.PropertyList
                Dim theProp2 As NXOpen.BlockStyler.PropertyList
                ' The text file toggle drives three widgets: Append, the filename and the column
                ' count.
                theProp1 = toggle01.GetProperties()
                theProp2 = toggle02.GetProperties()
                theProp2.SetLogical("Enable", theProp1.GetLogical("Value"))
                theProp2.Dispose()
                theProp2 = string0.GetProperties()
                theProp2.SetLogical("Enable", theProp1.GetLogical("Value"))
                theProp2.Dispose()
                theProp2 = integer01.GetProperties()
                theProp2.SetLogical("Enable", theProp1.GetLogical("Value"))
                theProp2.Dispose()
                theProp1.Dispose()


            ElseIf block Is toggle02 Then
                '
            ElseIf block Is string0 Then
                '
            ElseIf block Is integer01 Then
                '
            ElseIf block Is toggle03 Then
                '
                Dim theProp1 As NXOpen.BlockStyler.PropertyList
                Dim theProp2 As NXOpen.BlockStyler.PropertyList
                ' The CSV toggle drives Append and the filename; the CSV section has no column
                ' widget.
                theProp1 = toggle03.GetProperties()
                theProp2 = toggle04.GetProperties()
                theProp2.SetLogical("Enable", theProp1.GetLogical("Value"))
                theProp2.Dispose()
                theProp2 = string01.GetProperties()
                theProp2.SetLogical("Enable", theProp1.GetLogical("Value"))
                theProp2.Dispose()
                theProp1.Dispose()


            ElseIf block Is toggle04 Then
                '
            ElseIf block Is string01 Then
                '
            End If

        Catch ex As Exception
            theUI.NXMessageBox.Show("Block Styler", NXOpen.NXMessageBox.DialogType.Error, ex.ToString())
        End Try
        ' The caller always gets 0 here, whichever branch ran and whether or not an exception was
        ' caught.
        Return 0
    End Function

    ''' <summary>
    ''' OK reuses the Apply logic, so OK also runs doIt and returns the same code apply_cb produced.
    ''' </summary>
    Public Function ok_cb() As Integer
        ' --------------------------------------------------------------------------
        ' Called by Block UI Styler when the OK or Apply button is clicked
        ' --------------------------------------------------------------------------
        Dim errorCode As Integer = 0
        Try
            ' apply_cb catches its own exceptions, so this handler's Catch only covers failures
            ' outside that method.
            errorCode = apply_cb()
        Catch ex As Exception
            errorCode = 1
            theUI.NXMessageBox.Show("Block Styler", NXOpen.NXMessageBox.DialogType.Error, ex.ToString())
        End Try
        Return errorCode

    End Function
    '
    Public Sub selectAllListboxItems(ByVal proplist As NXOpen.BlockStyler.PropertyList)
        ' Selects every item currently in the list by its index, using the ListItems already set
        ' on the same property list, so it must be called after SetStrings.
        Dim numListItems As Integer = proplist.GetStrings("ListItems").Length
        ' The array has numListItems elements: for 4 items the upper bound is 3, and for an empty
        ' list an upper bound of -1 makes a zero-length array.
        Dim selectedItems(numListItems - 1) As Integer
        ' For 4 items the loop builds {0, 1, 2, 3}; for an empty list it does not run.
        For i As Integer = 0 To numListItems - 1
            selectedItems(i) = i
        Next
        ' Writing the full index vector replaces any earlier selection instead of adding to it.
        proplist.SetIntegerVector("SelectedItems", selectedItems)
    End Sub

End Class
