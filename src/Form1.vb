Imports System.Text.RegularExpressions

Public Class Form1
    Inherits Form

    ''' <summary>
    ''' WithEvents lets Form1 handle this control's NavigationCompleted, and the workspace can only
    ''' be loaded once that event has fired.
    ''' </summary>
    Friend WithEvents WV2 As New Microsoft.Web.WebView2.WinForms.WebView2 With {.Dock = DockStyle.Fill}
    Friend TextBoxOutput As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Bottom, .Height = 180}
    Friend ListBoxVariables As New ListBox With {.Dock = DockStyle.Right, .Width = 220}
    Friend PanelFunctions As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 32}
    Private PanelButtons As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 32}
    Friend WithEvents ButtonOpen As New Button With {.Text = "Open"}
    Friend WithEvents ButtonSave As New Button With {.Text = "Save"}
    Friend WithEvents ButtonRun As New Button With {.Text = "Run"}
    Friend WithEvents ButtonStop As New Button With {.Text = "Stop", .Enabled = False}
    Friend WithEvents ButtonStep As New Button With {.Text = "Step"}
    Friend WithEvents ButtonShowCode As New Button With {.Text = "Show code", .AutoSize = True}
    Friend WithEvents ButtonShowWorkspace As New Button With {.Text = "Show workspace", .AutoSize = True}
    ''' <summary>
    ''' The value is a loop period in milliseconds from 0 to 2000. Its starting value of 10 is
    ''' copied into LoopMillisec in the constructor, because ValueChanged does not fire for the
    ''' initial value.
    ''' </summary>
    Friend WithEvents LoopSpeed As New NumericUpDown With {.Maximum = 2000, .Value = 10, .Width = 70}

    Public Sub New()
        Text = "TalmeRa"
        StartPosition = FormStartPosition.Manual
        Bounds = New Rectangle(0, 0, 1200, 800)
        PanelButtons.Controls.AddRange({ButtonOpen, ButtonSave, ButtonRun, ButtonStop, ButtonStep, ButtonShowCode,
                                        ButtonShowWorkspace, New Label With {.Text = "Loop ms", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}, LoopSpeed})
        Controls.AddRange({WV2, ListBoxVariables, PanelFunctions, PanelButtons, TextBoxOutput})
        LoopMillisec = CInt(LoopSpeed.Value)
        SleepEveryNloops = 50
    End Sub

    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' An empty separator argument gives the running platform's folder separator. Setting
        ' Source loads the Blockly page, which later raises NavigationCompleted.
        WV2.Source = New Uri(PlatformAdjustedFileName(BlocklyFilesPath & "index.html", ""))
    End Sub

    ''' <summary>
    ''' The page has to be loaded before the toolbox and workspace can be set into it. The toolbox
    ''' is read first, then the workspace XML is set, and the function buttons are built last from
    ''' the resulting workspace.
    ''' </summary>
    Private Sub WV2_NavigationCompleted(sender As Object, e As EventArgs) Handles WV2.NavigationCompleted
        ReadBloclyToolboxFromFile()
        ' If there is no program file yet, WorkspaceXML keeps whatever value it already holds.
        If IO.File.Exists(ProgramFile_PathAndName) Then WorkspaceXML = IO.File.ReadAllText(ProgramFile_PathAndName)
        SetBlocklyToolboxAndWorkspace()
        InitializeButtonUsingLastWorkspace()
    End Sub

    ''' <summary>
    ''' The execution loop, speech, serial port and any processes the program opened are all shut
    ''' down together. AppsTests checks each of these after FormClosing.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ExecutionLoopEnabled = False
        TTS_CloseAll()
        COM_Close()
        CloseAllOpenedProcesses()
    End Sub

    ' ============================================================================= PROGRAM FILE
    Private Sub ButtonOpen_Click(sender As Object, e As EventArgs) Handles ButtonOpen.Click
        Using dialog As New OpenFileDialog With {.InitialDirectory = IO.Path.GetDirectoryName(ProgramFile_PathAndName)}
            If dialog.ShowDialog() = DialogResult.OK Then OpenProgramFile(dialog.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' The file is read before ProgramFile_PathAndName is changed, so a failed read throws and
    ''' leaves the previous path in place for Save.
    ''' </summary>
    Friend Sub OpenProgramFile(FileName As String)
        WorkspaceXML = IO.File.ReadAllText(FileName)
        ProgramFile_PathAndName = FileName
        SetBlocklyToolboxAndWorkspace()
        InitializeButtonUsingLastWorkspace()
    End Sub

    Private Sub ButtonSave_Click(sender As Object, e As EventArgs) Handles ButtonSave.Click
        GetBlocklyWorkspace()
        ' The folder is created first so that the first save works even when the Programs folder
        ' does not exist yet.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ProgramFile_PathAndName))
        IO.File.WriteAllText(ProgramFile_PathAndName, WorkspaceXML)
        AddTextToOutputBox("Saved " & ProgramFile_PathAndName)
    End Sub

    ' ============================================================================= RUN - STOP - STEP
    Private Sub ButtonRun_Click(sender As Object, e As EventArgs) Handles ButtonRun.Click
        StartRunningToExecuteFunction()
    End Sub

    Private Sub ButtonStop_Click(sender As Object, e As EventArgs) Handles ButtonStop.Click
        ' This only clears ExecutionLoopEnabled. Running and the buttons are reset by
        ' StopRunning_AndUpdateButton.
        ExecutionLoopEnabled = False
    End Sub

    Private Sub ButtonStep_Click(sender As Object, e As EventArgs) Handles ButtonStep.Click
        RunSingleStep()
    End Sub

    Private Sub ButtonShowCode_Click(sender As Object, e As EventArgs) Handles ButtonShowCode.Click
        ShowBlocklyCode()
    End Sub

    Private Sub ButtonShowWorkspace_Click(sender As Object, e As EventArgs) Handles ButtonShowWorkspace.Click
        ShowBlocklyWorkspace()
    End Sub

    Private Sub LoopSpeed_ValueChanged(sender As Object, e As EventArgs) Handles LoopSpeed.ValueChanged
        LoopMillisec = CInt(LoopSpeed.Value)
    End Sub

    ''' <summary>
    ''' Run and Step are disabled while Running is True, and Stop is enabled only then.
    ''' </summary>
    Friend Sub UpdateStartStopButtons()
        ButtonRun.Enabled = Not Running
        ButtonStep.Enabled = Not Running
        ButtonStop.Enabled = Running
    End Sub

    Friend Sub StopRunning_AndUpdateButton()
        Running = False
        ' Function threads left by a Stop would otherwise take the next function run.
        ExecuteScriptFunction("clearInterpreterThreads()")
        UpdateStartStopButtons()
    End Sub

    ' ============================================================================= FUNCTION BUTTONS - VARIABLES
    ''' <summary>One button for each function defined in the code, its text the function's name.</summary>
    Friend Sub InitButtons(code As String)
        PanelFunctions.Controls.Clear()
        ' Multiline makes ^ match at the start of each line, so only unindented declarations
        ' become buttons. For example, "function blink(" gives a button named blink, while an
        ' indented "  function inner(" gives none.
        For Each m As Match In Regex.Matches(code, "^function (\w+)\(", RegexOptions.Multiline)
            Dim b As New Button With {.Text = m.Groups(1).Value, .AutoSize = True}
            ' The lambda captures the button itself, so the function name is read from its text at
            ' click time.
            AddHandler b.Click, Sub() ExecuteFunctionByIdentifier(b.Text)
            PanelFunctions.Controls.Add(b)
        Next
    End Sub

    ''' <summary>
    ''' Async Sub returns to the caller at the Await, and the list is cleared and refilled only
    ''' after the script's result arrives.
    ''' </summary>
    Friend Async Sub ShowVariableList()
        Dim variables = Await ExecuteScriptFunctionAsync("getVariablesAsText", New Object() {})
        ListBoxVariables.Items.Clear()
        ' An empty result leaves the list empty instead of adding one blank item. Lines are
        ' separated by LF alone.
        If variables <> "" Then ListBoxVariables.Items.AddRange(variables.Split(CChar(vbLf)))
    End Sub

End Class
