<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program's own window, started once for all the tests on a UI thread of its own, as TalmeRa.exe
''' starts it (the default instance of Form1), with the sample program file. Tests act on it through OnUi.
''' </summary>
Friend Module Program

    ''' <summary>What the page held right after the start.</summary>
    Friend StartToolboxItems, StartWorkspace As String
    Private ReadOnly Started As Lazy(Of Form1) = New Lazy(Of Form1)(AddressOf StartWindow)

    Friend ReadOnly Property Window As Form1
        Get
            Return Started.Value
        End Get
    End Property

    Private Function StartWindow() As Form1
        Dim window As Form1 = Nothing
        Dim loaded As New ManualResetEventSlim
        Dim ui As New Thread(Sub()
                                 window = TalmeRa.My.MyProject.Forms.Form1
                                 AddHandler window.WV2.NavigationCompleted,
                                     Sub()
                                         StartToolboxItems = window.WV2.ExecuteScriptAsync("Blockly.getMainWorkspace().getToolbox().getToolboxItems().length").Result
                                         StartWorkspace = window.WV2.ExecuteScriptAsync("getWorkspaceAsText()").Result
                                         loaded.Set()
                                     End Sub
                                 Application.Run(window)
                             End Sub) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(loaded.Wait(60000), "the page did not load")
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() window.Invoke(Sub() window.Close())
        Return window
    End Function

    Friend Function OnUi(Of T)(work As Func(Of T)) As T
        Return CType(Window.Invoke(work), T)
    End Function

    Friend Sub OnUi(work As Action)
        Window.Invoke(work)
    End Sub

    ''' <summary>The value of a script in the page, as JSON text.</summary>
    Friend Function InPage(script As String) As String
        Return OnUi(Function() Window.WV2.ExecuteScriptAsync(script)).Result
    End Function

    Friend Function Output() As String
        Return OnUi(Function() Window.TextBoxOutput.Text)
    End Function

    ''' <summary>Decodes the lines as a step's printed text; returns what that put in the output box.</summary>
    Friend Function Command(lines As String) As String
        ClearOutput()
        OnUi(Sub() DecodeCommands_OUTPUT(lines))
        Return Output().Trim()
    End Function

    Friend Sub ClearOutput()
        OnUi(Sub() Window.TextBoxOutput.Clear())
    End Sub

    ''' <summary>Writes the blocks to a program file and opens it as the Open button does.</summary>
    Friend Function OpenProgram(blocks As String) As String
        Dim file = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "<xml xmlns=""https://developers.google.com/blockly/xml"">" & blocks & "</xml>")
        OpenFile(file)
        Return file
    End Function

    ''' <summary>Opens the program file as the Open button does, then gives the page's last replies to reads
    ''' of the workspace time to land, as a user's pause does, before the next read is asked for.</summary>
    Friend Sub OpenFile(file As String)
        OnUi(Sub() Window.OpenProgramFile(file))
        Thread.Sleep(200)
    End Sub

    ''' <summary>Print blocks, one after the other.</summary>
    Friend Function Prints(ParamArray texts As String()) As String
        Return texts.Reverse().Aggregate("", Function(after, text) "<block type=""text_print""><value name=""TEXT""><block type=""text""><field name=""TEXT"">" &
            text & "</field></block></value>" & If(after = "", "", "<next>" & after & "</next>") & "</block>")
    End Function

    Friend Function FunctionBlock(name As String, body As String) As String
        Return "<block type=""procedures_defnoreturn"" y=""200""><field name=""NAME"">" & name & "</field><statement name=""STACK"">" & body & "</statement></block>"
    End Function

    Friend Sub RunToEnd()
        OnUi(Sub() Window.ButtonRun.PerformClick())
        WaitFor(Function() Not OnUi(Function() Running), "the run to end")
    End Sub

    ''' <summary>Waits up to 20 seconds for the condition, letting the UI thread run meanwhile.</summary>
    Friend Sub WaitFor(condition As Func(Of Boolean), what As String)
        Dim clock = Diagnostics.Stopwatch.StartNew()
        Do Until condition()
            Assert.True(clock.ElapsedMilliseconds < 20000, "timed out waiting for " & what)
            Thread.Sleep(50)
        Loop
    End Sub

End Module
