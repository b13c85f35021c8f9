''' <summary>
''' Tests CIlFile against small IL texts: IlFile writes each text to one temp file and builds a
''' CIlFile on it, and Dispose deletes that file. The cases cover collecting namespace blocks
''' together with their nested ones, removing an extern assembly block through its matching closing
''' brace while keeping its line break, leaving longer names such as LibX and names absent from the
''' file untouched, and dropping one bracketed assembly prefix from calls while other prefixes stay.
''' </summary>
Public Class CIlFileTests : Implements IDisposable
    Private ReadOnly m_path As String = Path.GetTempFileName()

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(m_path)
    End Sub

    Private Function IlFile(ByVal text As String) As CIlFile
        File.WriteAllText(m_path, text)
        Return New CIlFile(m_path)
    End Function

    <Fact> Public Sub GetNamespacesReturnsEveryBlockWithItsNestedOnes()
        Dim objFile As CIlFile = IlFile(".assembly A {}" + vbLf + ".namespace A { .namespace A.B { .class X {} } }" + vbLf + ".namespace C {}")
        Assert.Equal(".namespace A { .namespace A.B { .class X {} } }" + vbLf + ".namespace C {}" + vbLf, objFile.GetNamespaces())
    End Sub

    <Fact> Public Sub RemoveExternsCutsThroughTheMatchingBraceAndSkipsMissingBlocksAndLongerNames()
        Dim objFile As CIlFile = IlFile(".assembly extern LibX {}" + vbLf + ".assembly extern Lib { .ver 1:0:0:0 { } }" + vbLf + ".assembly App {}")
        objFile.RemoveExterns(New AssemblyName() {New AssemblyName("Lib"), New AssemblyName("LibOfLib")})
        Assert.Equal(".assembly extern LibX {}" + vbLf + vbLf + ".assembly App {}", objFile.ReadToEnd())
    End Sub

    <Fact> Public Sub ReplaceExternCallsWithNothingDropsThePrefix()
        Dim objFile As CIlFile = IlFile("call void [Lib]Lib.C::M() [mscorlib]System.String")
        objFile.ReplaceExternCalls("Lib", "")
        Assert.Equal("call void Lib.C::M() [mscorlib]System.String", objFile.ReadToEnd())
    End Sub
End Class
