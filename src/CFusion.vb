' Console entry point that folds an input assembly and its dependencies into a single assembly at
' the IL level. It loads the -i input, asks CDependenciesWalker for the filtered dependencies, and
' runs ildasm on the input and on each dependency. It then cuts the dependencies' .assembly extern
' blocks out of the input IL, appends every dependency's .namespace blocks to it, strips the
' "[Name]" prefixes from references, and runs ilasm on the result. The order matters, because
' every CIlFile call rereads and rewrites the input IL file on disk. A missing switch raises
' BadCmdException and prints usage; any other exception prints its message.
Imports System
Imports System.Reflection
Imports System.Diagnostics

Friend Class CFusion
    ''' <summary>
    ''' Shared so that CDependenciesWalker can read the -e/--exclude switches from the same
    ''' arguments.
    ''' </summary>
    Public Shared m_objParser As CParser

    <STAThread()> Public Shared Sub Main(ByVal args() As String)
        m_objParser = New CParser(args)
        Try
            ' Both required switches are read before any output, so a missing -i or -o goes
            ' straight to the usage text.
            Dim strAssemblyFile As String = m_objParser.GetSwitchParam("-i", "--input", 1)
            Dim strOutputFile As String = m_objParser.GetSwitchParam("-o", "--output", 1)

            Console.Write("Evmenia Fusion.net 0.1 alpha" + vbLf + _
            "Copyright (C) 2002 by Garbebex Vallavo" + vbLf + _
            "http://www.evmenia.net/fusion" + vbLf + vbLf)

            ' Loading input assembly
            Console.WriteLine("Loading assemblies")
            Console.Write("- " + strAssemblyFile)
            Dim asm As [Assembly] = [Assembly].LoadFrom(strAssemblyFile)
            Console.WriteLine(" [DONE]")


            ' Getting dependencies
            Dim objDepWalker As New CDependenciesWalker
            Console.Write("Getting dependencies")
            Dim objDependences As AssemblyName() = objDepWalker.GetDependenciesFiltered(asm)
            Console.WriteLine(" [DONE]")

            Dim i As Integer
            For i = 0 To objDependences.GetUpperBound(0)
                Console.WriteLine("- " + objDependences(i).Name)
            Next

            ' Deassemble input
            Console.WriteLine("Deassembling input")

            ' Strips the extension from the output path, so "out\app.exe" becomes "out\app" and
            ' the IL file is "out\app.il". An output name with no dot makes LastIndexOf return -1,
            ' Substring then throws, and the general handler reports the error.
            Dim strFilePATH As String = strOutputFile.Substring(0, strOutputFile.LastIndexOf("."))
            ' The paths are quoted so that spaces survive, for example /OUT:"out\app.il" "C:\in
            ' dir\app.exe".
            Dim sParam As String = "/OUT:""" + strFilePATH + ".il"" """ + asm.Location + """"
            Console.Write("- " + strAssemblyFile + " to " + strFilePATH + ".il")
            ' Blocks until ildasm exits. A nonzero exit code ends the run before any dependency is
            ' touched.
            Dim nRetCode As Integer = RunIldasm(sParam)
            If nRetCode = 0 Then
                Console.WriteLine(" [DONE]")
            Else
                Console.WriteLine(" [FAILED]")
                Console.WriteLine("[Error] ildasm.exe returned " + nRetCode.ToString)
                Console.WriteLine("Command line: ildasm.exe " + sParam)
                Return
            End If

            Console.WriteLine("Deassembling dependencies")

            Dim j As Integer
            For j = 0 To objDependences.GetUpperBound(0)
                ' Reloads the dependency by its full name to find the file it came from. Its IL is
                ' written, unquoted, as Name.il in the working directory.
                Dim dep As [Assembly] = [Assembly].Load(objDependences(j).FullName)
                sParam = "/OUT:" + objDependences(j).Name + ".il """ + dep.Location + """"
                Console.Write("- " + objDependences(j).Name + " to " + objDependences(j).Name + ".il")
                nRetCode = RunIldasm(sParam)
                If nRetCode = 0 Then
                    Console.WriteLine(" [DONE]")
                Else
                    Console.WriteLine(" [FAILED]")
                    Console.WriteLine("[Error] ildasm.exe returned " + nRetCode.ToString)
                    Console.WriteLine("Command line: ildasm.exe " + sParam)
                    ' Stops disassembling the remaining dependencies, but the steps below still
                    ' run.
                    Exit For
                End If
            Next

            ' Remove extern references from input
            Console.Write("Removing extern references" + vbLf + "- " + strFilePATH + ".il")
            ' The CIlFile object holds only the path; the file is read again in each method.
            Dim objAssemblyFile As New CIlFile(strFilePATH + ".il")
            objAssemblyFile.RemoveExterns(objDependences)
            Console.WriteLine(" [DONE]")

            ' Load namespace entries from extern references
            Console.WriteLine("Loading namespaces from dependencies")

            ' Accumulates the .namespace blocks of all dependencies. Each block already ends with
            ' a line feed added by GetNamespaces.
            Dim strAllNamespaces As String = ""
            Dim k As Integer
            For k = 0 To objDependences.GetUpperBound(0)
                Console.Write("- " + objDependences(k).Name + ".il")
                Dim objDepFile As New CIlFile(objDependences(k).Name + ".il")
                strAllNamespaces = strAllNamespaces + objDepFile.GetNamespaces
                Console.WriteLine(" [DONE]")
            Next

            Console.Write("Adding namespaces to" + vbLf + "- " + strFilePATH + ".il")
            objAssemblyFile.AddNamespaces(strAllNamespaces)
            Console.WriteLine(" [DONE]")
            Console.WriteLine("Removing externs calls from " + strFilePATH + ".il")
            For k = 0 To objDependences.GetUpperBound(0)
                Console.Write("- " + objDependences(k).Name)
                ' An empty replacement removes the prefix, so "[Lib]Lib.Foo" becomes "Lib.Foo" and
                ' now refers to types appended to the same file.
                objAssemblyFile.ReplaceExternCalls(objDependences(k).Name, "")
                Console.WriteLine(" [DONE]")
            Next

            ' Reassemble
            Console.Write("Generating assembly " + vbLf + " -" + strFilePATH + ".exe")
            ' Only the quoted IL path is passed, so ilasm chooses the output name itself.
            sParam = """" + strFilePATH + ".il"""
            nRetCode = RunIlasm(sParam)
            If nRetCode = 0 Then
                Console.WriteLine(" [DONE]")
            Else
                Console.WriteLine(" [FAILED]")
                Console.WriteLine("[Error] ilasm.exe returned " + nRetCode.ToString)
                Console.WriteLine("Command line: ilasm.exe " + sParam)
            End If

        Catch objBadCmd As CParser.BadCmdException
            CParser.BadCmdException.Usage()
        Catch objException As Exception
            Console.WriteLine("[Error] " + objException.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Process.Start finds ildasm.exe through the usual search path, and the exit code is returned
    ''' only after the process ends.
    ''' </summary>
    Private Shared Function RunIldasm(ByVal sParam As String) As Integer
        Dim objIlDasm As Process = Process.Start("ildasm.exe", sParam)
        objIlDasm.WaitForExit()
        Return objIlDasm.ExitCode
    End Function

    ''' <summary>
    ''' Same as RunIldasm, but for ilasm.exe.
    ''' </summary>
    Private Shared Function RunIlasm(ByVal sParam As String) As Integer
        Dim objIlAsm As Process = Process.Start("ilasm.exe", sParam)
        objIlAsm.WaitForExit()
        Return objIlAsm.ExitCode
    End Function
End Class
