''' <summary>
''' Checks the shared window's start: visible, six toolbox items, and a first workspace equal to the
''' sample file once decoded from JSON and stripped of the default function comment.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub WindowOpensWithTheToolboxAndTheProgramFilesWorkspace()
        Assert.True(OnUi(Function() Window.Visible))
        Assert.Equal("6", StartToolboxItems)
        Assert.Equal(IO.File.ReadAllText(IO.Path.Combine(Application.StartupPath, "Programs", "Program.xml")).Trim(),
                     Newtonsoft.Json.JsonConvert.DeserializeObject(Of String)(StartWorkspace).Replace("<comment pinned=""false"" h=""80"" w=""160"">Describe this function...</comment>", ""))
    End Sub

End Class
