''' <summary>Open, save, show code and workspace, run, stop, step, function buttons, variables.</summary>
Public Class EditorTests

    ''' <summary>
    ''' Every test starts from this sample file, reopened by the constructor since xUnit builds a
    ''' new instance per test.
    ''' </summary>
    Private ReadOnly Sample As String = IO.Path.Combine(Application.StartupPath, "Programs", "Program.xml")

    Public Sub New()
        ClearOutput()
        OpenFile(Sample)
    End Sub

    <Fact>
    Public Sub OpenGivesTheEditorTheFileAndSaveWritesTheEditorsWorkspace()
        Dim file = OpenProgram(FunctionBlock("ring", Prints("ding")))
        ' Opening makes the file the current program and gives each function block a button named
        ' after it.
        Assert.Equal(file, OnUi(Function() ProgramFile_PathAndName))
        Assert.Equal({"ring"}, OnUi(Function() Window.PanelFunctions.Controls.Cast(Of Control).Select(Function(b) b.Text).ToArray()))
        ' Emptied first, so the checks below can only pass on what Save wrote from the editor.
        IO.File.WriteAllText(file, "")
        OnUi(Sub() Window.ButtonSave.PerformClick())
        Dim saved = IO.File.ReadAllText(file)
        Assert.StartsWith("<xml xmlns=", saved)
        Assert.Contains("<field name=""NAME"">ring</field>", saved)
    End Sub

    <Fact>
    Public Sub ShowCodeAndShowWorkspacePrintThemToTheOutputBox()
        OnUi(Sub() ShowBlocklyCode())
        Assert.Contains("BLOCKLY CODE", Output())
        Assert.Contains("function greet() {", Output())
        ' Generated code calls highlightBlock with a block's id before that block's statement.
        Assert.Contains(vbLf & "highlightBlock('printHello');" & vbLf & "window.alert('Hello from TalmeRa');", Output())
        OnUi(Sub() ShowBlocklyWorkspace())
        Assert.Contains("BLOCKLY WORKSPACE", Output())
        Assert.Contains("Hello from TalmeRa</field>", Output())
    End Sub

    <Fact>
    Public Sub RunPrintsEachStepEndsOnProgramEndAndShowsTheVariables()
        RunToEnd()
        Assert.EndsWith("Hello from TalmeRa" & vbCrLf & "PROGRAM_END" & vbCrLf, Output())
        ' A run leaves the variables list showing each variable's last value and the buttons back
        ' to idle.
        Assert.Equal({"count = 3"}, OnUi(Function() Window.ListBoxVariables.Items.Cast(Of String).ToArray()))
        Assert.True(OnUi(Function() Window.ButtonRun.Enabled AndAlso Not Window.ButtonStop.Enabled))
    End Sub

    <Fact>
    Public Sub StopEndsAProgramThatWouldRunForever()
        ' A while-TRUE loop printing tick never ends by itself.
        OpenProgram("<block type=""controls_whileUntil""><field name=""MODE"">WHILE</field><value name=""BOOL""><block type=""logic_boolean""><field name=""BOOL"">TRUE</field></block></value><statement name=""DO"">" & Prints("tick") & "</statement></block>")
        OnUi(Sub() Window.ButtonRun.PerformClick())
        WaitFor(Function() Output().Contains("tick"), "the loop to print")
        ' While it runs, Stop is enabled and Run is not.
        Assert.True(OnUi(Function() Window.ButtonStop.Enabled AndAlso Not Window.ButtonRun.Enabled))
        OnUi(Sub() Window.ButtonStop.PerformClick())
        ' Running is read on the UI thread; the stopped program must not have printed its end.
        WaitFor(Function() Not OnUi(Function() Running), "the stop")
        Assert.DoesNotContain("PROGRAM_END", Output())
    End Sub

    <Fact>
    Public Sub StepRunsOneBlockAtATimeAndStartsAgainAfterTheEnd()
        OpenProgram(Prints("one", "two"))
        Dim steps As New List(Of String)
        For i = 1 To 5
            ClearOutput()
            OnUi(Sub() Window.ButtonStep.PerformClick())
            ' Gives each step time to print before its output is taken; the outputs cycle through
            ' end, one, two.
            Thread.Sleep(300)
            steps.Add(Output())
        Next
        ' The first step finds no program running, so it starts one and stops on its first block.
        Assert.Equal({"PROGRAM_END", "one", "two", "PROGRAM_END", "one"}, steps.Select(Function(s) s.Trim()).ToArray())
    End Sub

    <Fact>
    Public Sub AFunctionButtonRunsTheFunctionBesideTheMainCode()
        ' Controls(0) is the first function button, greet's in the sample.
        OnUi(Sub() CType(Window.PanelFunctions.Controls(0), Button).PerformClick())
        WaitFor(Function() Not OnUi(Function() Running) AndAlso Output().Contains("PROGRAM_END"), "the run to end")
        Assert.Equal({"Starting function greet", "Hello from TalmeRa", "greetings", "PROGRAM_END"}, Output().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

    <Fact>
    Public Sub AFunctionButtonRunsTheFunctionAloneWithoutMainCode()
        OpenProgram(FunctionBlock("ring", Prints("ding", "dong")))
        ClearOutput()
        For i = 1 To 2
            ' Each of the two clicks prints the same four lines: Distinct gives the four, and
            ' eight lines in all shows neither run printed twice or stopped short.
            OnUi(Sub() CType(Window.PanelFunctions.Controls(0), Button).PerformClick())
            WaitFor(Function() Not OnUi(Function() Running), "the run to end")
        Next
        Assert.Equal({"Starting function ring", "ding", "dong", "PROGRAM_END"}, Output().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Distinct())
        Assert.Equal(8, Output().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Length)
    End Sub

    <Fact>
    Public Sub AnEmptyWorkspaceReadsBackWholeAndRunsToItsEnd()
        OpenProgram("")
        ' Reading the workspace back sets WorkspaceXML; an empty one keeps its namespace.
        OnUi(Sub() GetBlocklyWorkspace())
        Assert.Equal("<xml xmlns=""https://developers.google.com/blockly/xml""></xml>", OnUi(Function() WorkspaceXML))
        Assert.Equal(0, OnUi(Function() Window.PanelFunctions.Controls.Count))
        RunToEnd()
        ' With no blocks, the run prints only its end.
        Assert.Equal("PROGRAM_END", Output().Trim())
    End Sub

    <Fact>
    Public Sub HighlightBlockMarksThatBlockInTheEditor()
        OnUi(Sub() HighlightBlock("printHello"))
        ' InPage returns JSON, so the script's true comes back as the text true.
        WaitFor(Function() InPage("Blockly.getMainWorkspace().getBlockById('printHello').getSvgRoot().classList.contains('blocklyHighlighted')") = "true", "the highlight")
    End Sub

    <Fact>
    Public Sub ProgramEndInAStepsTextEndsTheLoopAndOtherTextDoesNot()
        OnUi(Sub() ExecutionLoopEnabled = True)
        ' Neither PROGRAM_ENDS, which only starts like the end line, nor the COM line ends the
        ' loop.
        Command("PROGRAM_ENDS" & vbLf & "COM_Nothing 1")
        Assert.True(OnUi(Function() ExecutionLoopEnabled))
        ' A PROGRAM_END line turns the loop off even after other text.
        Command("done" & vbLf & "PROGRAM_END")
        Assert.False(OnUi(Function() ExecutionLoopEnabled))
    End Sub

End Class
