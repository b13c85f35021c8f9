''' <summary>
''' Merges Top.exe, which calls Mid.dll, which calls Low.dll (tests/data), in lib/, with
''' Fusion.exe run in work/, a folder that holds exclude.xml.
''' </summary>
Public Class CFusionTests : Implements IDisposable
    ''' <summary>
    ''' A random folder under the temp path, so each test instance builds its own tree and deletes
    ''' all of it in Dispose.
    ''' </summary>
    Private ReadOnly m_root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Field initializers run in declaration order, so m_root is set before lib and work are
    ''' created beneath it.
    ''' </summary>
    Private ReadOnly m_lib As String = Directory.CreateDirectory(Path.Combine(m_root, "lib")).FullName
    Private ReadOnly m_work As String = Directory.CreateDirectory(Path.Combine(m_root, "work")).FullName

    Public Sub New()
        ' Each test gets its own copy of exclude.xml, so ExcludedLibraryStaysAReference can delete
        ' it without touching other tests.
        File.Copy(Path.Combine(BinFolder, "exclude.xml"), Path.Combine(m_work, "exclude.xml"))
        Dim ilasm As String = Path.Combine(StubsFolder, "ilasm.exe")
        ' Output paths are relative to m_root, the working folder for ilasm, so all three
        ' assemblies land in lib/.
        Run(ilasm, "/dll /output:lib/Low.dll """ + Path.Combine(BinFolder, "data", "Low.il") + """", m_root)
        Run(ilasm, "/dll /output:lib/Mid.dll """ + Path.Combine(BinFolder, "data", "Mid.il") + """", m_root)
        Run(ilasm, "/output:lib/Top.exe """ + Path.Combine(BinFolder, "data", "Top.il") + """", m_root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_root, True)
    End Sub

    <Fact> Public Sub MergedExecutableRunsWithoutItsLibraries()
        ' m_lib is given as MONO_PATH so Fusion can resolve Mid and Low, and it is expected to
        ' list them in that order.
        Dim output As String = RunFusion("-i ../lib/Top.exe -o Merged.exe", m_work, m_lib)
        Assert.Contains("- Mid" + vbLf + "- Low" + vbLf, output)
        ' Merged.exe runs from a folder with no libraries and an empty MONO_PATH, so its output
        ' shows Mid and Low were merged in.
        Dim alone As String = Directory.CreateDirectory(Path.Combine(m_root, "alone")).FullName
        File.Copy(Path.Combine(m_work, "Merged.exe"), Path.Combine(alone, "Merged.exe"))
        Assert.Equal("Hello from Mid and low" + vbLf, Run("mono", "Merged.exe", alone))
    End Sub

    <Fact> Public Sub ExcludedLibraryStaysAReference()
        ' The pattern m?d, with a lowercase m, is expected to exclude Mid.
        Dim output As String = RunFusion("-i ../lib/Top.exe -o Merged.exe -e m?d", m_work, m_lib)
        Assert.DoesNotContain("- Mid", output)
        Dim references As AssemblyName() = [Assembly].LoadFile(Path.Combine(m_work, "Merged.exe")).GetReferencedAssemblies()
        Assert.Contains(references, Function(objName) objName.Name = "Mid")
        ' Without exclude.xml the -e patterns alone decide.
        File.Delete(Path.Combine(m_work, "exclude.xml"))
        ' With mscorlib also excluded, Low must be the only dependency listed between the two
        ' progress lines.
        output = RunFusion("-i ../lib/Top.exe -o Merged.exe -e mscorlib m?d", m_work, m_lib)
        Assert.Contains("Getting dependencies [DONE]" + vbLf + "- Low" + vbLf + "Deassembling input", output)
    End Sub

    <Fact> Public Sub OutputNameWithoutDotIsReported()
        Dim output As String = RunFusion("-i ../lib/Top.exe -o Merged", m_work, m_lib)
        ' The error is expected right after the deassembly step, and no Merged.il may be left
        ' behind.
        Assert.Contains("Deassembling input" + vbLf + "[Error] ", output)
        Assert.False(File.Exists(Path.Combine(m_work, "Merged.il")))
    End Sub
End Class
