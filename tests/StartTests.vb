Public Class StartTests

    <Fact>
    Public Sub WindowOpensWithToolboxWorkspaceAndFunctionButtons()
        Assert.True(OnUi(Function() Window.Visible))
        Assert.Equal("6", InPage("Blockly.getMainWorkspace().getToolbox().getToolboxItems().length"))
        Assert.Contains("Hello from TalmeRa", InPage("getWorkspaceAsText()"))
        Assert.Equal({"greet"}, OnUi(Function() Window.PanelFunctions.Controls.Cast(Of Control).Select(Function(b) b.Text).ToArray()))
    End Sub

End Class
