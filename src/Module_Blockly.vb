' Drives a Blockly editor hosted in the WebView2 control on Form1 by sending JavaScript calls and
' reading back their JSON-encoded replies. Code and workspace XML are fetched by Async Subs that
' fill the shared fields BlocklyCode and WorkspaceXML, while synchronous callers poll those fields
' with DoEvents until a usable value appears or one second passes. Running a program means
' initInterpreter followed by ExecutionLoop, which repeatedly asks the page for one interpreter
' step and feeds any returned text to the output box and command decoder until
' ExecutionLoopEnabled is cleared.
Imports System.IO
Imports Newtonsoft.Json

Module Module_Blockly

    ''' <summary>
    ''' Folder for Blockly assets under the application's startup folder; the toolbox is read from
    ''' its XML subfolder.
    ''' </summary>
    Friend ReadOnly BlocklyFilesPath As String = Application.StartupPath & "\Blockly\Files\"
    ''' <summary>
    ''' Delay per block in ExecutionLoop: 0 means near full speed, under 100 a blocking sleep,
    ''' otherwise a non-blocking Task.Delay.
    ''' </summary>
    Friend LoopMillisec As Integer
    ''' <summary>
    ''' Used only when LoopMillisec is 0; it must then be nonzero, because it is the divisor of a
    ''' Mod.
    ''' </summary>
    Friend SleepEveryNloops As Integer

    ''' <summary>
    ''' Stays Nothing if the toolbox file is missing, and is then sent to the page as JSON null.
    ''' </summary>
    Private ToolboxXML As String
    Friend WorkspaceXML As String
    ''' <summary>
    ''' Last generated code, shared by ReadBlocklyCode (writer), GetBlocklyCode (poller) and
    ''' MainCodePresent (reader).
    ''' </summary>
    Private BlocklyCode As String = ""

    ''' <summary>
    ''' The only exit condition of ExecutionLoop; clearing it anywhere, as GetBlocklyWorkspace does,
    ''' ends the loop at its next pass.
    ''' </summary>
    Friend ExecutionLoopEnabled As Boolean
    Friend BlocksCounter As Integer


#Region "Basic functions"

    ' =============================================================================================
    '   READ BLOCKY TOOLBOX XML
    ' =============================================================================================
    Friend Sub ReadBloclyToolboxFromFile()

        ' A missing file is skipped silently and leaves any earlier toolbox text in place.
        If IO.File.Exists(BlocklyFilesPath & "XML\blockyToolbox.xml") Then
            ToolboxXML = System.IO.File.ReadAllText(BlocklyFilesPath & "XML\blockyToolbox.xml")
        End If
    End Sub


    ' =============================================================================================
    '   EXECUTE ANY JAVASCRIPT FUNCTION
    ' =============================================================================================
    Public Sub ExecuteScriptFunction(FunctionName As String)
        ' Not awaited, so this returns before the script runs and any result is discarded.
        Form1.WV2.ExecuteScriptAsync(FunctionName)
    End Sub

#End Region


#Region "Get code and workspace"

    ' =============================================================================================
    '   GET CODE FROM BLOCKLY
    ' =============================================================================================
    Friend Function GetBlocklyCode() As String

        ' ReadBlocklyCode is not awaited, so this polls instead. DoEvents lets the WebView2 reply
        ' run on the UI thread, and each pass asks again. After 100 passes of about 10 ms each it
        ' gives up and returns "".
        For i = 1 To 100        ' 1 second of trying (10 msec x 100)
            ReadBlocklyCode()
            Application.DoEvents()
            Threading.Thread.Sleep(10)
            If BlocklyCode IsNot Nothing AndAlso BlocklyCode <> "" Then
                Return BlocklyCode
            End If
        Next
        ' All 100 passes ended with an empty or null reply.
        Return ""
    End Function


    ' =============================================================================================
    '   READ THE CODE FROM BLOCKLY (ASYNC)
    ' =============================================================================================
    Friend Async Sub ReadBlocklyCode()
        ' Clearing first lets the pollers tell a fresh reply from a stale one.
        BlocklyCode = ""
        Dim result As String = Await Form1.WV2.ExecuteScriptAsync("getBlocklyCode()")
        ' ExecuteScriptAsync returns the result as JSON, so a JS string comes back quoted and
        ' escaped and must be deserialized; a JS null or undefined gives Nothing.
        BlocklyCode = CStr(JsonConvert.DeserializeObject(result))
    End Sub


    ' =============================================================================================
    '   SHOW CODE FROM BLOCKLY to main text box
    ' =============================================================================================
    Friend Sub ShowBlocklyCode()
        Dim s As String = "Print " & vbCrLf
        s &= "=================================================== " & vbCrLf
        s &= "  BLOCKLY CODE " & vbCrLf
        s &= "=================================================== " & vbCrLf
        ' Holds "" when the code could not be read within one second.
        s &= GetBlocklyCode()
        s &= "=================================================== " & vbCrLf
        AddTextToOutputBox(s)
    End Sub


    ' =============================================================================================
    '   GET BLOCKLY XML WORKSPACE
    ' =============================================================================================
    Friend Sub GetBlocklyWorkspace()
        ' Stops any running ExecutionLoop before the workspace is read.
        Module_Blockly.ExecutionLoopEnabled = False
        ' TRY TO READ BLOCKLY WORKSPACE UP TO 1 SECOND
        For i = 1 To 100
            ReadBlocklyWorkspace()
            Application.DoEvents()
            Threading.Thread.Sleep(10)
            ' Only a reply shaped like a whole Blockly XML document counts; an empty or partial
            ' string keeps the loop going.
            If WorkspaceXML IsNot Nothing AndAlso
               WorkspaceXML.StartsWith("<xml xmlns=") AndAlso
               WorkspaceXML.EndsWith("</xml>") Then
                Click2()
                Exit Sub
            End If
            ' Called after each failed pass; after 100 failures WorkspaceXML keeps whatever the
            ' last reply was, possibly "".
            Click1c()
        Next
    End Sub


    ' =============================================================================================
    '   READ THE BLOCKLY XML WORKSPACE (ASYNC)
    ' =============================================================================================
    Private Async Sub ReadBlocklyWorkspace()
        ' Reset before each request; a reply from an earlier pass may still arrive and fill it
        ' later.
        WorkspaceXML = ""
        Dim s As String = Await Form1.WV2.ExecuteScriptAsync("getWorkspaceAsText()")
        WorkspaceXML = CStr(JsonConvert.DeserializeObject(s))
    End Sub


    ' =============================================================================================
    '   SHOW BLOCKLY XML WORKSPACE to main text box
    ' =============================================================================================
    Friend Sub ShowBlocklyWorkspace()
        GetBlocklyWorkspace()
        Dim s = "Print " & vbCrLf
        s &= "=================================================== " & vbCrLf
        s &= "  BLOCKLY WORKSPACE " & vbCrLf
        s &= "=================================================== " & vbCrLf
        ' Printed as is, even when the read timed out.
        s &= WorkspaceXML & vbCrLf
        s &= "=================================================== " & vbCrLf
        AddTextToOutputBox(s)
    End Sub


    ' =============================================================================================
    '   INITIALIZE ALL IOS FOUND, WITH A BLOCKLY WORKSPACE ALREADY IN MEMORY
    ' =============================================================================================
    Friend Sub InitializeButtonUsingLastWorkspace()
        ' The interpreter is reset before the code is read, and the page's interpreter threads are
        ' cleared once Form1 has built its buttons from that code.
        Module_Blockly.ExecuteScriptFunction("initInterpreter()")
        Form1.InitButtons(Module_Blockly.GetBlocklyCode)
        Module_Blockly.ExecuteScriptFunction("clearInterpreterThreads()")
    End Sub

#End Region


#Region "Start running"

    ' =============================================================================================
    '   EXECUTE A FUNCTION ADDED TO THE KEYBOARD SHORTCUTS DICTIONARY
    ' =============================================================================================
    Friend Sub ExecuteFunctionByIdentifier(ByVal Identifier As String)
        ' Turns a multi-line block label into a single JS identifier, e.g. "Start Motor" & vbCrLf
        ' & "Fast" becomes "Start_Motor__Fast" and then "Start_Motor_Fast".
        Identifier = Identifier.Replace(" ", "_")
        Identifier = Identifier.Replace(vbCrLf, "__")   ' REPLACE NEW LINES WITH DOUBLE UNDERSCORE
        Identifier = Identifier.Replace("__", "_")      ' REPLACE DOUBLE UNDERSCORE WITH SINGLE UNDERSCORE
        AddTextToOutputBox("Starting function " & Identifier)
        ' With main code present, the loop is started before the function block is queued; without
        ' it, the block is queued first and the loop started afterwards.
        If MainCodePresent() Then
            If Not Running Then
                StartRunningToExecuteFunction()
            End If
            ' The identifier is JSON-serialized so it reaches JS as a quoted string literal.
            ExecuteScriptFunction("runFunctionBlock(" & JsonConvert.SerializeObject(Identifier) & ")")
        Else
            ExecuteScriptFunction("runFunctionBlock(" & JsonConvert.SerializeObject(Identifier) & ")")
            StartRunningToExecuteFunction()
        End If
    End Sub
    Friend Function MainCodePresent() As Boolean
        ' Tests the cached code from the last read, not a fresh one; a line beginning with
        ' highlightBlock marks main code.
        If BlocklyCode IsNot Nothing AndAlso
           BlocklyCode.Contains(vbLf & "highlightBlock") Then
            Return True
        Else
            Return False
        End If
    End Function

    ' =============================================================================================
    '   RUN THE EXECUTION LOOP IF IS NOT ALREADY RUNNING
    ' =============================================================================================
    Friend Sub StartRunningToExecuteFunction()
        ' The Running check keeps a second ExecutionLoop from starting while one is active.
        If Running = False Then
            Running = True
            Form1.UpdateStartStopButtons()
            StartRunningTime()
            Module_Blockly.ExecuteScriptFunction("initInterpreter()")
            ' An Async Sub runs only up to its first Await, so this call returns while the loop
            ' continues in the background.
            Module_Blockly.ExecutionLoop()
        End If
    End Sub


    ' =============================================================================================
    '   HIGHLIGHT A BLOCKLY BLOCK ON THE CODE
    ' =============================================================================================
    Friend Async Sub HighlightBlock(ByVal id As String)
        Await Module_Blockly.ExecuteScriptFunctionAsync("highlightBlock", {id})
    End Sub

#End Region


#Region "Execute one step"

    ' =============================================================================================
    '   RUN ONE STEP (ONE BLOCKLY BLOADK) EXECUTE
    ' =============================================================================================
    Friend Async Sub RunSingleStep()
        StartRunningTime()
        ' Uses the manual step entry point rather than the one ExecutionLoop uses.
        Dim result = Await Module_Blockly.ExecuteScriptFunctionAsync("runInterpreterStepManual", {""})
        ' At program end the interpreter is reset and one step is run at once; the "PROGRAM_END"
        ' text itself still goes to the output and decoder below, while the restarted step's
        ' result is not shown.
        If result = "PROGRAM_END" Then
            ExecuteScriptFunction("initInterpreter()")
            Await ExecuteScriptFunctionAsync("runInterpreterStepManual", {""})
        End If
        ' In VB string comparison Nothing equals "", so a null reply is skipped here.
        If result <> "" Then
            AddTextToOutputBox(result)
            DecodeCommands_OUTPUT(result)
        End If
        BlocksCounter += 1
        Form1.ShowVariableList()
    End Sub


    ' =============================================================================================
    '   SINGLE STEP EXECUTION LOOP (BLOCKLY BLOCKS)
    ' =============================================================================================
    Friend Async Sub ExecutionLoop()
        ExecutionLoopEnabled = True
        BlocksCounter = 0
        StartRunningTime()
        Do
            ' Each pass awaits one interpreter step, which returns control to the UI thread while
            ' the page works.
            Dim result = Await Module_Blockly.ExecuteScriptFunctionAsync("runInterpreterStep", {""})
            If result <> "" Then
                AddTextToOutputBox(result)
                DecodeCommands_OUTPUT(result)
            End If
            If LoopMillisec = 0 Then
                ' BlocksCounter starts at 0, so the first pass sleeps; with SleepEveryNloops = 50
                ' it sleeps 1 ms at blocks 0, 50, 100 and so on.
                If BlocksCounter Mod SleepEveryNloops = 0 Then Threading.Thread.Sleep(1)
            ElseIf LoopMillisec < 100 Then
                ' Short delays block the UI thread for that time.
                Threading.Thread.Sleep(LoopMillisec)
            Else
                ' Longer delays are awaited, so the UI stays responsive between blocks.
                Await Task.Delay(LoopMillisec)
            End If
            BlocksCounter += 1
        Loop While ExecutionLoopEnabled
        ' Runs only after ExecutionLoopEnabled has been cleared.
        Form1.ShowVariableList()
        Form1.StopRunning_AndUpdateButton()
    End Sub

#End Region


#Region "Execute the not so nice 'TRY AGAIN' in blockly to start executing the main code"

    ' =============================================================================================
    '   RUN TOOLBOX AND WORKSPACE
    ' =============================================================================================
    Friend Async Sub SetBlocklyToolboxAndWorkspace()
        ' ReadBloclyToolboxFromFile must run first for ToolboxXML to hold the toolbox; both
        ' strings are JSON-encoded into the call.
        Await Module_Blockly.ExecuteScriptFunctionAsync("initToolboxAndWorkspace", {ToolboxXML, WorkspaceXML})
    End Sub


    ' =============================================================================================
    '   EXECUTE ANY JAVASCRIPT FUNCTION WITH PARAMETERS AND RETURN THE RESULT (ASYNC)
    ' =============================================================================================
    Public Async Function ExecuteScriptFunctionAsync(FunctionName As String, Parameters As Object()) As Task(Of String)
        ' Builds "name(arg1, arg2);" with each argument JSON-serialized, e.g. ("highlightBlock",
        ' {"a1"}) gives highlightBlock("a1"); an empty array gives name(); and Parameters must not
        ' be Nothing.
        Dim script As String = FunctionName & "("
        Dim i As Integer = 0
        While i < Parameters.Length
            script &= JsonConvert.SerializeObject(Parameters(i))
            If i < Parameters.Length - 1 Then script &= ", "
            i += 1
        End While
        script &= ");"
        Dim result As String = Await Form1.WV2.ExecuteScriptAsync(script)
        ' Deserializing turns the JSON-encoded reply back into plain text; a JS null or undefined
        ' gives Nothing.
        Return CStr(JsonConvert.DeserializeObject(result))
    End Function


    ' =============================================================================================
    '   EXECUTE ANY JAVASCRIPT FUNCTION (ASYNC)
    ' =============================================================================================
    Public Async Sub ExecuteScriptFunctionAsync(FunctionName As String)
        ' FunctionName must be complete script text, parentheses included, and since this is an
        ' Async Sub callers cannot await it.
        Await Form1.WV2.ExecuteScriptAsync(FunctionName)
    End Sub

#End Region


End Module
