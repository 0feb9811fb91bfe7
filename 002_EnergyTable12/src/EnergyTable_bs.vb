' Drives an NX Block Styler dialog that gathers settings for an energy results table and passes
' them to EnergyTable.doIt. Main creates the instance, and its constructor loads the dialog layout
' and registers the callbacks. The dialog then calls initialize_cb to bind the blocks and fill
' them from EnergyTable's shared fields, dialogShown_cb to sync enable states, update_cb as
' controls change, and apply_cb or ok_cb to read everything back. Each callback picks strain or
' kinetic menu options from the results-type index: index 1 means kinetic and any other index
' means strain. Those shared EnergyTable fields hold both the dialog's starting values and its
' output.
Imports NXOpen
Imports NXOpen.BlockStyler
Imports System.IO

Public Class EnergyTable_bs

    ''' <summary>
    ''' Holds the single instance created by Main, so the shared entry point can dispose it after
    ''' the dialog returns.
    ''' </summary>
    Public Shared theEnergyTable_bs As EnergyTable_bs

    ''' <summary>
    ''' DLX name passed to CreateDialog: either the default file name or the temp path, when that
    ''' file exists.
    ''' </summary>
    Private theDialogName As String

    Private theDialog As NXOpen.BlockStyler.BlockDialog

    ''' <summary>
    ''' The block fields start empty and are bound in initialize_cb by FindBlock, using the same
    ''' string as each field name.
    ''' </summary>
    Private group As NXOpen.BlockStyler.UIBlock 'block type: Group

    ''' <summary>
    ''' Results-type radio box. Index 0 selects the strain menu options and index 1 the kinetic
    ''' ones, in every callback.
    ''' </summary>
    Private enum0 As NXOpen.BlockStyler.UIBlock 'block type: Enumeration

    Private group1 As NXOpen.BlockStyler.UIBlock 'block type: Group
    ''' <summary>
    ''' Solution enumeration. Its index is stored as selectedSolution on the active menu options.
    ''' </summary>
    Private enum01 As NXOpen.BlockStyler.UIBlock 'block type: Enumeration
    ''' <summary>
    ''' Load case enumeration, shown only for solutions whose maxIterationsPerLoadcase is non-zero.
    ''' </summary>
    Private enum02 As NXOpen.BlockStyler.UIBlock 'block type: Enumeration
    Private label0 As NXOpen.BlockStyler.UIBlock ' block type:Label
    ''' <summary>
    ''' Shared list whose contents switch between load case names and iteration names, depending on
    ''' the chosen solution. label0 is relabelled to match.
    ''' </summary>
    Private list_box0 As NXOpen.BlockStyler.ListBox 'block type: ListBox

    Private group2 As NXOpen.BlockStyler.UIBlock 'block type: Group
    Private label01 As NXOpen.BlockStyler.UIBlock ' block type:Label
    ''' <summary>
    ''' Element group list. The indices of its selected rows become EnergyTable.selectedGroups.
    ''' </summary>
    Private list_box01 As NXOpen.BlockStyler.ListBox 'block type: ListBox

    Private group3 As NXOpen.BlockStyler.UIBlock 'block type: Group

    Private group4 As NXOpen.BlockStyler.UIBlock 'block type: Group
    ''' <summary>
    ''' Each output toggle enables or disables the controls inside its own group, both in
    ''' dialogShown_cb and in update_cb.
    ''' </summary>
    Private toggle0 As NXOpen.BlockStyler.UIBlock 'block type: Toggle
    Private integer0 As NXOpen.BlockStyler.UIBlock 'block type: Integer

    Private group5 As NXOpen.BlockStyler.UIBlock 'block type: Group
    Private toggle01 As NXOpen.BlockStyler.UIBlock 'block type: Toggle
    Private toggle02 As NXOpen.BlockStyler.UIBlock 'block type: Toggle
    Private string0 As NXOpen.BlockStyler.UIBlock 'block type: String
    Private integer01 As NXOpen.BlockStyler.UIBlock 'block type: Integer

    Private group6 As NXOpen.BlockStyler.UIBlock 'block type: Group
    Private toggle03 As NXOpen.BlockStyler.UIBlock 'block type: Toggle
    Private toggle04 As NXOpen.BlockStyler.UIBlock 'block type: Toggle
    Private string01 As NXOpen.BlockStyler.UIBlock 'block type: String

    '------------------------------------------------------------------------------
    'Constructor for NX Styler class
    '------------------------------------------------------------------------------
    Public Sub New()
        Try

            'Initialize and create Block UI dialog for block styler
            'UI dialog file type is .dlx

            theDialogName = "EnergyTable_bs.dlx"

            'Take DLX from resource+temp dir if existing instead of original file
            If File.Exists(Embedded_DLX.tempDlxFile) Then
                theDialogName = Embedded_DLX.tempDlxFile
            End If

            ' The handlers are registered here, before Show, which lets the dialog call
            ' initialize_cb, update_cb, apply_cb and the others later.
            theDialog = EnergyTable.theUI.CreateDialog(theDialogName)
            theDialog.AddApplyHandler(AddressOf apply_cb)
            theDialog.AddOkHandler(AddressOf ok_cb)
            theDialog.AddUpdateHandler(AddressOf update_cb)
            theDialog.AddInitializeHandler(AddressOf initialize_cb)
            theDialog.AddDialogShownHandler(AddressOf dialogShown_cb)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    '------------------------------------------------------------------------------
    'Launching function of block styler for NX Open
    '------------------------------------------------------------------------------
    Public Shared Sub Main()
        Try
            ' If the constructor throws, the assignment never happens, and the error is shown by
            ' the Catch below.
            theEnergyTable_bs = New EnergyTable_bs
            'The following method shows the dialog immediately
            theEnergyTable_bs.Show()
        Catch ex As Exception
            EnergyTable.theUI.NXMessageBox.Show("Block Styler", NXOpen.NXMessageBox.DialogType.Error, ex.ToString)
        Finally
            ' Finally disposes the dialog whether Show returned normally or an error was reported.
            If theEnergyTable_bs IsNot Nothing Then
                theEnergyTable_bs.Dispose()
            End If
        End Try
    End Sub
    '------------------------------------------------------------------------------
    'This method specifies how a shared image is unloaded from memory
    ' by the Block UI styler. This method gets called internally after the OK or 
    'Cancel button is pressed. Specify how your nx open application 
    ' should be unloaded
    '------------------------------------------------------------------------------
    Public Shared Function GetUnloadOption(ByVal arg As String) As Integer
        ' Immediately asks NX to unload the library as soon as the dialog finishes.
        GetUnloadOption = NXOpen.Session.LibraryUnloadOption.Immediately
    End Function

    '------------------------------------------------------------------------------
    'Function to unload the assembly from image
    '------------------------------------------------------------------------------
    Public Shared Function UnloadLibrary(ByVal arg As String) As Integer
        Try
            ' Returning 0 lets unloading proceed. Nothing is released here.
            Return 0 'Allow application to be unloaded.
        Catch ex As Exception
            EnergyTable.theUI.NXMessageBox.Show("Block Styler", NXOpen.NXMessageBox.DialogType.Error, ex.ToString)
        End Try
    End Function

    '------------------------------------------------------------------------------
    'Function to show the block dialog
    '------------------------------------------------------------------------------
    Public Sub Show()
        Try
            theDialog.Show()
        Catch ex As Exception
            EnergyTable.theUI.NXMessageBox.Show("Block Styler", NXOpen.NXMessageBox.DialogType.Error, ex.ToString)
        End Try
    End Sub
    Public Sub Dispose()
        ' Guarding and then clearing the reference makes a second Dispose call do nothing.
        If theDialog IsNot Nothing Then
            theDialog.Dispose()
            theDialog = Nothing
        End If
    End Sub

    '------------------------------------------------------------------------------
    ' Method Name: Initialize_cb
    ' Description:
    '    This callback is executed just before the dialog launch. Thus any value 
    '     set here will take precedence and dialog will be launched showing that value.
    ' Input Arguments:
    '    None
    ' Return Value: 
    '    None
    '------------------------------------------------------------------------------
    Public Sub initialize_cb()
        Try
            ' FindBlock looks up each block by its ID in the layout. Every string below must match
            ' an ID in the DLX file, or the field stays unusable.
            group = theDialog.TopBlock.FindBlock("group")
            enum0 = theDialog.TopBlock.FindBlock("enum0")
            group1 = theDialog.TopBlock.FindBlock("group1")
            enum01 = theDialog.TopBlock.FindBlock("enum01")
            enum02 = theDialog.TopBlock.FindBlock("enum02")
            label0 = theDialog.TopBlock.FindBlock("label0")
            list_box0 = theDialog.TopBlock.FindBlock("list_box0")
            group2 = theDialog.TopBlock.FindBlock("group2")
            label01 = theDialog.TopBlock.FindBlock("label01")
            list_box01 = theDialog.TopBlock.FindBlock("list_box01")
            group3 = theDialog.TopBlock.FindBlock("group3")
            group4 = theDialog.TopBlock.FindBlock("group4")
            toggle0 = theDialog.TopBlock.FindBlock("toggle0")
            integer0 = theDialog.TopBlock.FindBlock("integer0")
            group5 = theDialog.TopBlock.FindBlock("group5")
            toggle01 = theDialog.TopBlock.FindBlock("toggle01")
            toggle02 = theDialog.TopBlock.FindBlock("toggle02")
            string0 = theDialog.TopBlock.FindBlock("string0")
            integer01 = theDialog.TopBlock.FindBlock("integer01")
            group6 = theDialog.TopBlock.FindBlock("group6")
            toggle03 = theDialog.TopBlock.FindBlock("toggle03")
            toggle04 = theDialog.TopBlock.FindBlock("toggle04")
            string01 = theDialog.TopBlock.FindBlock("string01")


            '---------Dialog Explicit Code Begin-------------------------------

            Dim propList As PropertyList

            propList = theDialog.TopBlock.GetProperties
            propList.SetString("Label", "Energy Table")
            ' Each property list is disposed right after use. The same get, set, dispose pattern
            ' repeats for every block that follows.
            propList.Dispose()

            propList = group.GetProperties
            propList.SetString("Label", "Results Type")
            propList.Dispose()

            propList = enum0.GetProperties
            propList.SetString("Label", "")
            propList.SetEnumAsString("PresentationStyle", "Radio Box")
            propList.SetEnumAsString("Layout", "Horizontal")
            Dim items1(1) As String
            items1(0) = "Strain Energy"
            items1(1) = "Kinetic Energy"
            propList.SetEnumMembers("Value", items1)
            ' With RetainValue off, the dialog opens with the values set here rather than ones
            ' remembered by NX.
            propList.SetLogical("RetainValue", False)
            ' When one energy type has no solutions, the radio box is forced to the other type and
            ' locked. No kinetic solutions gives index 0 (strain), and no strain solutions gives
            ' index 1 (kinetic). If both are Nothing, the second check runs last, so the box shows
            ' index 1, disabled.
            If EnergyTable.KEsolutions Is Nothing Then
                propList.SetEnum("Value", 0)
                propList.SetLogical("Enable", False)
            End If
            If EnergyTable.SEsolutions Is Nothing Then
                propList.SetEnum("Value", 1)
                propList.SetLogical("Enable", False)
            End If
            propList.Dispose()

            propList = group1.GetProperties
            propList.SetString("Label", "Results Selection")
            propList.Dispose()

            ' Mirrors the radio box choice above: strain options by default, kinetic ones only
            ' when there are no strain solutions. This keeps the lists built below consistent with
            ' the selected type.
            Dim myMenu As ResultsTools.resultMenuOptions
            myMenu = EnergyTable.mySEResultMenuOptions
            If EnergyTable.SEsolutions Is Nothing Then
                myMenu = EnergyTable.myKEResultMenuOptions
            End If

            propList = enum01.GetProperties
            propList.SetString("Label", "Select Solution")
            ' The first solution is always the starting selection, so the load case and iteration
            ' lists below come from solutions(0).
            myMenu.selectedSolution = 0
            propList.SetEnumMembers("Value", myMenu.solutionNames)
            propList.SetLogical("RetainValue", False)
            propList.Dispose()

            ' A solution with zero iterations per load case is treated as non-iterative: enum02 is
            ' hidden and list_box0 lists load cases directly. Otherwise, the load cases go into
            ' enum02 and list_box0 lists the iterations of the chosen case.
            If myMenu.solutions(myMenu.selectedSolution).maxIterationsPerLoadcase = 0 Then
                propList = enum02.GetProperties
                propList.SetLogical("Show", False)
                propList.Dispose()

                propList = label0.GetProperties
                propList.SetString("Label", "Select Load(s):")
                propList.Dispose()

                propList = list_box0.GetProperties
                ' List height grows from 5 to 10 rows once there are more than 5 entries. For
                ' example, 7 load cases give a height of 10, while exactly 5 keep it at 5.
                If myMenu.solutions(myMenu.selectedSolution).loadcaseNames.Length > 5 Then
                    propList.SetInteger("Height", 10)
                Else
                    propList.SetInteger("Height", 5)
                End If
                propList.SetLogical("SingleSelect", False)
                propList.SetStrings("ListItems", myMenu.solutions(myMenu.selectedSolution).loadcaseNames)
                ' Every item starts selected, so pressing Apply without touching the list
                ' processes all loads.
                selectAllListboxItems(propList)
                propList.Dispose()
            Else

                propList = enum02.GetProperties
                propList.SetString("Label", "Select Load Case")
                ' Load case 0 is the starting choice, matching the enum's first member, so the
                ' iterations shown come from loadcases(0).
                myMenu.selectedLoadcase = 0
                propList.SetEnumMembers("Value", myMenu.solutions(myMenu.selectedSolution).loadcaseNames)
                propList.SetLogical("Show", True)
                propList.SetLogical("RetainValue", False)
                propList.Dispose()

                propList = label0.GetProperties
                propList.SetString("Label", "Select Iteration(s):")
                propList.Dispose()

                propList = list_box0.GetProperties
                If myMenu.solutions(myMenu.selectedSolution).loadcases(myMenu.selectedLoadcase).iterationNames.Length > 5 Then
                    propList.SetInteger("Height", 10)
                Else
                    propList.SetInteger("Height", 5)
                End If
                propList.SetLogical("SingleSelect", False)
                propList.SetStrings("ListItems", myMenu.solutions(myMenu.selectedSolution).loadcases(myMenu.selectedLoadcase).iterationNames)
                selectAllListboxItems(propList)
                propList.Dispose()

            End If


            propList = group2.GetProperties
            propList.SetString("Label", "Group Selection")
            propList.Dispose()

            propList = label01.GetProperties
            propList.SetString("Label", "Select Group(s):")
            propList.Dispose()

            propList = list_box01.GetProperties
            ' Same 5- or 10-row rule as list_box0, driven by the number of element group names.
            If EnergyTable.elemGroupNames.Length > 5 Then
                propList.SetInteger("Height", 10)
            Else
                propList.SetInteger("Height", 5)
            End If
            propList.SetLogical("SingleSelect", False)
            propList.SetStrings("ListItems", EnergyTable.elemGroupNames)
            selectAllListboxItems(propList)
            propList.Dispose()

            propList = group3.GetProperties
            propList.SetString("Label", "Output")
            propList.Dispose()

            propList = group4.GetProperties
            propList.SetString("Label", "List Window")
            propList.Dispose()

            propList = toggle0.GetProperties
            propList.SetString("Label", "Write to List Window")
            ' The toggles, counts and filenames are seeded from EnergyTable's shared fields, which
            ' apply_cb overwrites with whatever the user submits.
            propList.SetLogical("Value", EnergyTable.outputList_sw)
            propList.Dispose()

            propList = integer0.GetProperties
            propList.SetString("Label", "Columns per Page")
            ' List window columns per page are limited to 1 through 8, while the text file count
            ' at integer01 is bounded only below, by 1.
            propList.SetInteger("MinimumValue", 1)
            propList.SetInteger("MaximumValue", 8)
            propList.SetEnumAsString("PresentationStyle", "Spin")
            propList.SetInteger("Value", EnergyTable.outputListCols)
            propList.Dispose()

            propList = group5.GetProperties
            propList.SetString("Label", "Text File")
            ' The text and CSV groups start collapsed, leaving the list window settings visible
            ' first.
            propList.SetLogical("Expanded", False)
            propList.Dispose()

            propList = toggle01.GetProperties
            propList.SetString("Label", "Write to Text File" & vbTab & vbTab & vbTab)
            propList.SetLogical("Value", EnergyTable.outputText_sw)
            propList.Dispose()

            propList = toggle02.GetProperties
            propList.SetString("Label", "Append")
            propList.SetLogical("Value", EnergyTable.appendText_sw)
            propList.Dispose()

            propList = string0.GetProperties
            propList.SetString("Label", "Output Text Filename")
            propList.SetEnumAsString("PresentationStyle", "Wide")
            ' Filenames are shown as stored. apply_cb reads them back unchanged and checks whether
            ' the file exists only when the matching toggle is on.
            propList.SetString("Value", EnergyTable.outputTextFilename)
            propList.SetLogical("RetainValue", False)
            propList.Dispose()

            propList = integer01.GetProperties
            propList.SetString("Label", "Columns per Page")
            propList.SetInteger("MinimumValue", 1)
            propList.SetInteger("MaximumValue", Integer.MaxValue)
            propList.SetEnumAsString("PresentationStyle", "Spin")
            propList.SetInteger("Value", EnergyTable.outputTextCols)
            propList.Dispose()

            propList = group6.GetProperties
            propList.SetString("Label", "Comma Separated Value (CSV) File")
            propList.SetLogical("Expanded", False)
            propList.Dispose()

            propList = toggle03.GetProperties
            propList.SetString("Label", "Write to CSV File" & vbTab & vbTab & vbTab)
            propList.SetLogical("Value", EnergyTable.outputCsv_sw)
            propList.Dispose()

            propList = toggle04.GetProperties
            propList.SetString("Label", "Append")
            propList.SetLogical("Value", EnergyTable.appendCsv_sw)
            propList.Dispose()

            propList = string01.GetProperties
            propList.SetString("Label", "Output CSV Filename")
            propList.SetEnumAsString("PresentationStyle", "Wide")
            propList.SetString("Value", EnergyTable.outputCsvFilename)
            propList.SetLogical("RetainValue", False)
            propList.Dispose()


            '---------Dialog Explicit Code End---------------------------------

        Catch ex As Exception
            EnergyTable.theUI.NXMessageBox.Show("Block Styler", NXOpen.NXMessageBox.DialogType.Error, ex.ToString)
        End Try
    End Sub
    Public Sub dialogShown_cb()
        ' Runs once the dialog appears and matches each dependent control's Enable to its toggle's
        ' current value, because initialize_cb only set the toggle values. update_cb repeats the
        ' same pairings whenever a toggle changes later.
        Try
            Dim propList As PropertyList
            propList = toggle0.GetProperties
            Dim propList2 As PropertyList
            propList2 = integer0.GetProperties
            propList2.SetLogical("Enable", propList.GetLogical("Value"))
            propList2.Dispose()
            propList.Dispose()
            ' One read of toggle01 governs three dependents: append, filename and column count for
            ' the text file.
            propList = toggle01.GetProperties
            propList2 = toggle02.GetProperties
            propList2.SetLogical("Enable", propList.GetLogical("Value"))
            propList2.Dispose()
            propList2 = string0.GetProperties
            propList2.SetLogical("Enable", propList.GetLogical("Value"))
            propList2.Dispose()
            propList2 = integer01.GetProperties
            propList2.SetLogical("Enable", propList.GetLogical("Value"))
            propList2.Dispose()
            propList.Dispose()
            ' toggle03 governs only append and filename, since the CSV group has no column count.
            propList = toggle03.GetProperties
            propList2 = toggle04.GetProperties
            propList2.SetLogical("Enable", propList.GetLogical("Value"))
            propList2.Dispose()
            propList2 = string01.GetProperties
            propList2.SetLogical("Enable", propList.GetLogical("Value"))
            propList2.Dispose()
            propList.Dispose()
        Catch ex As Exception
            EnergyTable.theUI.NXMessageBox.Show("Block Styler", NXOpen.NXMessageBox.DialogType.Error, ex.ToString)
        End Try
    End Sub

    '------------------------------------------------------------------------------
    'Method Name: Apply_cb
    ' Description:  This callback is executed after a button is pressed.
    '    The purpose of this callback is to "Apply" the settings and NOT to close the dialog.
    ' Input Arguments:
    '     None
    ' Return Value: 
    '      Integer
    '------------------------------------------------------------------------------
    Public Function apply_cb() As Integer
        ' errorCode stays 0 when the run goes ahead. It becomes 1 for a declined overwrite, for no
        ' output selected, or for any exception.
        Dim errorCode As Integer = 0
        Try

            Dim propList As PropertyList

            Dim resultsTypeId As Integer

            propList = enum0.GetProperties
            ' The index, not the label, decides which menu options are used. The label text is
            ' stored separately on EnergyTable.
            resultsTypeId = propList.GetEnum("Value")
            EnergyTable.selectedResultsTypeName = propList.GetEnumAsString("Value")
            propList.Dispose()

            Dim myMenu As ResultsTools.resultMenuOptions
            myMenu = EnergyTable.mySEResultMenuOptions
            ' Index 1 picks the kinetic options and any other index keeps strain, matching
            ' initialize_cb and update_cb.
            If resultsTypeId = 1 Then
              myMenu = EnergyTable.myKEResultMenuOptions
            End If

            propList = enum01.GetProperties
            myMenu.selectedSolution = propList.GetEnum("Value")
            propList.Dispose()

            ' The two branches fill the same pair of fields in different ways. Non-iterative:
            ' selectedLoadcases comes from the list and selectedIterations is fixed to {0}.
            ' Iterative: the single chosen load case, say 2, becomes selectedLoadcases = {2}, and
            ' the list's selected rows become selectedIterations.
            If myMenu.solutions(myMenu.selectedSolution).maxIterationsPerLoadcase = 0 Then
                propList = list_box0.GetProperties
                ' GetIntegerVector returns the zero-based indices of the selected rows, e.g. {0,
                ' 2} when the first and third loads are picked.
                myMenu.selectedLoadcases = propList.GetIntegerVector("SelectedItems")
                propList.Dispose()

                ' ReDim replaces the array with one element, so any earlier iteration selection is
                ' discarded before 0 is stored.
                ReDim myMenu.selectedIterations(0)
                myMenu.selectedIterations(0) = 0
            Else
                propList = enum02.GetProperties
                myMenu.selectedLoadcase = propList.GetEnum("Value")
                propList.Dispose()

                ReDim myMenu.selectedLoadcases(0)
                myMenu.selectedLoadcases(0) = myMenu.selectedLoadcase

                propList = list_box0.GetProperties
                myMenu.selectedIterations = propList.GetIntegerVector("SelectedItems")
                propList.Dispose()
            End If


            propList = list_box01.GetProperties
            ' Group indices refer to positions in EnergyTable.elemGroupNames, since that array
            ' filled the list.
            EnergyTable.selectedGroups = propList.GetIntegerVector("SelectedItems")
            propList.Dispose()

            propList = toggle0.GetProperties
            EnergyTable.outputList_sw = propList.GetLogical("Value")
            propList.Dispose()

            propList = integer0.GetProperties
            EnergyTable.outputListCols = propList.GetInteger("Value")
            propList.Dispose()

            propList = toggle01.GetProperties
            EnergyTable.outputText_sw = propList.GetLogical("Value")
            propList.Dispose()

            propList = toggle02.GetProperties
            EnergyTable.appendText_sw = propList.GetLogical("Value")
            propList.Dispose()

            propList = string0.GetProperties
            EnergyTable.outputTextFilename = propList.GetString("Value")
            propList.Dispose()

            propList = integer01.GetProperties
            EnergyTable.outputTextCols = propList.GetInteger("Value")
            propList.Dispose()

            propList = toggle03.GetProperties
            EnergyTable.outputCsv_sw = propList.GetLogical("Value")
            propList.Dispose()

            propList = toggle04.GetProperties
            EnergyTable.appendCsv_sw = propList.GetLogical("Value")
            propList.Dispose()

            propList = string01.GetProperties
            EnergyTable.outputCsvFilename = propList.GetString("Value")
            propList.Dispose()

            ' Overwrite is asked about only when that output is on and the file already exists. A
            ' reply of 2 sets errorCode to 1, which stops doIt. The CSV question is still asked
            ' even after the text one is declined.
            If EnergyTable.outputText_sw Then
                If File.Exists(EnergyTable.outputTextFilename) Then
                    If EnergyTable.theUI.NXMessageBox.Show(EnergyTable.MessageBoxTitle, NXOpen.NXMessageBox.DialogType.Question, "Output text file already exists. OK to Overwrite?") = 2 Then
                        errorCode = 1
                    End If
                End If
            End If

            If EnergyTable.outputCsv_sw Then
                If File.Exists(EnergyTable.outputCsvFilename) Then
                    If EnergyTable.theUI.NXMessageBox.Show(EnergyTable.MessageBoxTitle, NXOpen.NXMessageBox.DialogType.Question, "Output CSV file already exists. OK to Overwrite?") = 2 Then
                        errorCode = 1
                    End If
                End If
            End If

            If errorCode = 0 Then
                ' At least one of the list, text or CSV outputs must be on. Otherwise nothing runs
                ' and an error is shown.
                If EnergyTable.outputList_sw Or EnergyTable.outputText_sw Or EnergyTable.outputCsv_sw Then
                    ' doIt receives the menu options chosen by results type, carrying the
                    ' selections written above. The remaining settings reach it through the
                    ' EnergyTable fields set earlier in this method.
                    EnergyTable.doIt(myMenu)
                Else
                    errorCode = 1
                    EnergyTable.theUI.NXMessageBox.Show(EnergyTable.MessageBoxTitle, NXOpen.NXMessageBox.DialogType.Error, "No output selected")
                End If
            End If
            

        Catch ex As Exception
            errorCode = 1
            EnergyTable.theUI.NXMessageBox.Show("Block Styler", NXOpen.NXMessageBox.DialogType.Error, ex.ToString)
        End Try

        ' Assigning to the function name returns errorCode. The Catch path has already set it to
        ' 1.
        apply_cb = errorCode
    End Function
    
    'Method Name: Update_cb
    ' Description:  This callback is triggered when an item is modified and 
    '     1) action property of the item is set to true 
    '      OR 
    '     2) immediate action property is set to true   
    ' Input Arguments:
    '    block: item which got modified Ex: group0
    ' Return Value: 
    '      Integer
    '------------------------------------------------------------------------------
    Public Function update_cb(ByVal block As NXOpen.BlockStyler.UIBlock) As Integer
        ' Each branch re-reads enum0 to pick strain or kinetic options, then rebuilds whichever
        ' parts of the solution, load case and iteration cascade sit below the changed block. The
        ' block is matched by reference against the fields bound in initialize_cb.
        Try
            Dim myMenu As ResultsTools.resultMenuOptions
            Dim propList As PropertyList
            If block Is enum0 Then
                Dim resultsTypeId As Integer

                propList = enum0.GetProperties
                resultsTypeId = propList.GetEnum("Value")
                propList.Dispose()

                myMenu = EnergyTable.mySEResultMenuOptions
                If resultsTypeId = 1 Then
                    myMenu = EnergyTable.myKEResultMenuOptions
                End If

                propList = enum01.GetProperties
                ' Switching the results type replaces the solution names with those of the new
                ' type. The lists below are rebuilt from that menu's stored selectedSolution and
                ' selectedLoadcase.
                propList.SetEnumMembers("Value", myMenu.solutionNames)
                propList.Dispose()

                ' Same branch test as initialize_cb: zero iterations per load case means listing
                ' loads, otherwise listing the iterations of the current load case.
                If myMenu.solutions(myMenu.selectedSolution).maxIterationsPerLoadcase = 0 Then
                    propList = enum02.GetProperties
                    propList.SetLogical("Show", False)
                    propList.Dispose()

                    propList = label0.GetProperties
                    propList.SetString("Label", "Select Load(s):")
                    propList.Dispose()

                    propList = list_box0.GetProperties
                    propList.SetStrings("ListItems", myMenu.solutions(myMenu.selectedSolution).loadcaseNames)
                    ' The rebuilt list is fully selected again, discarding whatever the user had
                    ' picked before.
                    selectAllListboxItems(propList)
                    propList.Dispose()
                Else
                    propList = enum02.GetProperties
                    propList.SetString("Label", "Select Load Case")
                    propList.SetEnumMembers("Value", myMenu.solutions(myMenu.selectedSolution).loadcaseNames)
                    propList.SetLogical("Show", True)
                    propList.Dispose()

                    propList = label0.GetProperties
                    propList.SetString("Label", "Select Iteration(s):")
                    propList.Dispose()

                    propList = list_box0.GetProperties
                    propList.SetStrings("ListItems", myMenu.solutions(myMenu.selectedSolution).loadcases(myMenu.selectedLoadcase).iterationNames)
                    selectAllListboxItems(propList)
                    propList.Dispose()

                End If

            ElseIf block Is enum01 Then
                Dim resultsTypeId As Integer

                propList = enum0.GetProperties
                resultsTypeId = propList.GetEnum("Value")
                propList.Dispose()

                myMenu = EnergyTable.mySEResultMenuOptions
                If resultsTypeId = 1 Then
                    myMenu = EnergyTable.myKEResultMenuOptions
                End If

                propList = enum01.GetProperties
                Dim selectedSolution As Integer = propList.GetEnum("Value")
                propList.Dispose()

                ' The new solution index is recorded on the menu options before it is used to
                ' index solutions below.
                myMenu.selectedSolution = selectedSolution

                If myMenu.solutions(myMenu.selectedSolution).maxIterationsPerLoadcase = 0 Then
                    propList = enum02.GetProperties
                    propList.SetLogical("Show", False)
                    propList.Dispose()

                    propList = label0.GetProperties
                    propList.SetString("Label", "Select Load(s):")
                    propList.Dispose()

                    propList = list_box0.GetProperties
                    propList.SetStrings("ListItems", myMenu.solutions(myMenu.selectedSolution).loadcaseNames)
                    selectAllListboxItems(propList)
                    propList.Dispose()
                Else
                    propList = enum02.GetProperties
                    propList.SetString("Label", "Select Load Case")
                    propList.SetEnumMembers("Value", myMenu.solutions(myMenu.selectedSolution).loadcaseNames)
                    propList.SetLogical("Show", True)
                    propList.Dispose()

                    propList = label0.GetProperties
                    propList.SetString("Label", "Select Iteration(s):")
                    propList.Dispose()

                    propList = list_box0.GetProperties
                    ' The iterations come from the menu's stored selectedLoadcase, because this
                    ' branch does not read enum02.
                    propList.SetStrings("ListItems", myMenu.solutions(myMenu.selectedSolution).loadcases(myMenu.selectedLoadcase).iterationNames)
                    selectAllListboxItems(propList)
                    propList.Dispose()

                End If
            ElseIf block Is enum02 Then
                Dim resultsTypeId As Integer

                propList = enum0.GetProperties
                resultsTypeId = propList.GetEnum("Value")
                propList.Dispose()

                myMenu = EnergyTable.mySEResultMenuOptions
                If resultsTypeId = 1 Then
                    myMenu = EnergyTable.myKEResultMenuOptions
                End If

                propList = enum01.GetProperties
                Dim selectedSolution As Integer = propList.GetEnum("Value")
                propList.Dispose()

                myMenu.selectedSolution = selectedSolution

                Dim selectedLoadcase As Integer

                propList = enum02.GetProperties
                selectedLoadcase = propList.GetEnum("Value")
                propList.Dispose()

                ' Only the iteration list depends on the load case, so it is the one control
                ' rebuilt here, with all its rows selected again.
                myMenu.selectedLoadcase = selectedLoadcase

                propList = list_box0.GetProperties
                propList.SetLogical("SingleSelect", False)
                propList.SetStrings("ListItems", myMenu.solutions(myMenu.selectedSolution).loadcases(myMenu.selectedLoadcase).iterationNames)
                selectAllListboxItems(propList)
                propList.Dispose()

            ElseIf block Is label0 Then
            ElseIf block Is list_box0 Then
            ElseIf block Is label01 Then
            ElseIf block Is list_box01 Then
            ElseIf block Is toggle0 Then
                ' Enables the column count only while list window output is on.
                Dim propList2 As PropertyList
                propList = toggle0.GetProperties
                propList2 = integer0.GetProperties
                propList2.SetLogical("Enable", propList.GetLogical("Value"))
                propList2.Dispose()
                propList.Dispose()
            ElseIf block Is integer0 Then
            ElseIf block Is toggle01 Then
                Dim propList2 As PropertyList
                ' Same pairing as dialogShown_cb: the text-file toggle drives append, filename and
                ' column count together.
                propList = toggle01.GetProperties
                propList2 = toggle02.GetProperties
                propList2.SetLogical("Enable", propList.GetLogical("Value"))
                propList2.Dispose()
                propList2 = string0.GetProperties
                propList2.SetLogical("Enable", propList.GetLogical("Value"))
                propList2.Dispose()
                propList2 = integer01.GetProperties
                propList2.SetLogical("Enable", propList.GetLogical("Value"))
                propList2.Dispose()
                propList.Dispose()
            ElseIf block Is toggle02 Then
            ElseIf block Is string0 Then
            ElseIf block Is integer01 Then
            ElseIf block Is toggle03 Then
                Dim propList2 As PropertyList
                ' The CSV toggle drives only append and filename.
                propList = toggle03.GetProperties
                propList2 = toggle04.GetProperties
                propList2.SetLogical("Enable", propList.GetLogical("Value"))
                propList2.Dispose()
                propList2 = string01.GetProperties
                propList2.SetLogical("Enable", propList.GetLogical("Value"))
                propList2.Dispose()
                propList.Dispose()
            ElseIf block Is toggle04 Then
            ElseIf block Is string01 Then
            End If
        Catch ex As Exception
            EnergyTable.theUI.NXMessageBox.Show("Block Styler", NXOpen.NXMessageBox.DialogType.Error, ex.ToString)
        End Try
        ' Always returns 0, including after an error has been reported.
        Return 0
    End Function

    '------------------------------------------------------------------------------
    'Method Name: OK_cb
    ' Description:  This callback is executed just before the dialog closes. 
    '     Applying the settings and closing the dialog take place when a button is pressed. 
    ' Input Arguments:
    '        None
    ' Return Value: 
    '      Integer
    '------------------------------------------------------------------------------

    Public Function ok_cb() As Integer
        Dim errorCode As Integer = 0
        Try
            ' OK performs the same read-back and run as Apply, and passes on its error code
            ' unchanged.
            errorCode = apply_cb()
        Catch ex As Exception
            errorCode = 1
            EnergyTable.theUI.NXMessageBox.Show("Block Styler", NXOpen.NXMessageBox.DialogType.Error, ex.ToString)
        End Try
        Return errorCode
    End Function
    ''' <summary>
    ''' Selects every row of the list whose properties are passed in, by setting SelectedItems to
    ''' the indices 0 through n-1. For 3 items it sets {0, 1, 2}, and with no items ReDim to -1
    ''' gives an empty array, so nothing is selected. It reads ListItems back, so it must be called
    ''' after SetStrings.
    ''' </summary>
    Sub selectAllListboxItems(ByVal proplist As PropertyList)
        Dim numoflist As Integer = proplist.GetStrings("ListItems").Length
        Dim selitems As Integer()
        ReDim selitems(numoflist - 1)
        Dim i As Integer
        For i = 0 To numoflist - 1
            selitems(i) = i
        Next i
        proplist.SetIntegerVector("SelectedItems", selitems)
    End Sub
End Class
