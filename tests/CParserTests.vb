''' <summary>
''' Tests CParser: the usage text is captured by briefly redirecting Console.Out, then compared with
''' what Fusion prints when -o is missing. GetSwitchParam is expected to return the nth value after
''' the last short or long form of a switch, and to throw BadCmdException when that position holds
''' another switch or lies past the end.
''' </summary>
Public Class CParserTests
    <Fact> Public Sub MissingOutputPrintsOnlyTheUsage()
        Dim usage As New StringWriter()
        Dim objConsole As TextWriter = Console.Out
        Console.SetOut(usage)
        CParser.BadCmdException.Usage()
        Console.SetOut(objConsole)
        Assert.Equal(usage.ToString(), RunFusion("-i Top.exe", BinFolder))
    End Sub

    <Fact> Public Sub GetSwitchParamReadsAfterTheLastSwitch()
        Dim objParser As New CParser(New String() {"-o", "a.exe", "--output", "b.exe", "-e", "A*", "B"})
        Assert.Equal("b.exe", objParser.GetSwitchParam("-o", "--output", 1))
        Assert.Equal("A*", objParser.GetSwitchParam("-e", "--exclude", 1))
        Assert.Equal("B", objParser.GetSwitchParam("-e", "--exclude", 2))
    End Sub

    <Fact> Public Sub GetSwitchParamRejectsASwitchOrTheEnd()
        Dim objParser As New CParser(New String() {"-i", "-o", "b.exe"})
        Assert.Throws(Of CParser.BadCmdException)(Function() objParser.GetSwitchParam("-i", "--input", 1))
        Assert.Throws(Of CParser.BadCmdException)(Function() objParser.GetSwitchParam("-o", "--output", 2))
    End Sub
End Class
