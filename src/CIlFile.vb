' Performs plain-text edits on an IL file identified only by its path. Every public method reads
' the whole file again, and the methods that change it rewrite the whole file, so each call sees
' the results of earlier calls and nothing is cached between them. GetCloseBraceIndex, by matching
' braces, finds where an .assembly extern or .namespace block ends, so those blocks can be cut out
' or copied.
Imports System
Imports System.IO

Class CIlFile
    Public Sub New(ByVal path As String)
        m_path = path
    End Sub

    Public Function ReadToEnd() As String
        Dim objReader As New StreamReader(m_path)
        Dim text As String = objReader.ReadToEnd
        objReader.Close()
        Return text
    End Function

    Public Sub RemoveExterns(ByVal Assemblies() As System.Reflection.AssemblyName)
        Dim fileBuffer As String = ReadToEnd()
        Dim i As Integer

        For i = 0 To Assemblies.GetUpperBound(0)
            ' The name must end at white space, so "Lib" does not match the block of "LibX".
            Dim objMatch As Match = Regex.Match(fileBuffer, _
            "\.assembly extern " + Regex.Escape(Assemblies(i).Name) + "\s")
            ' A dependency of a dependency has no extern block in this file, so nothing is cut.
            If Not objMatch.Success Then Continue For
            Dim startIndex As Integer = objMatch.Index
            ' Adding 1 makes the removed range include the closing brace. For example, a block
            ' starting at 100 whose brace is at 150 removes 51 characters.
            Dim closeBraceIndex As Integer = GetCloseBraceIndex(fileBuffer, startIndex) + 1
            fileBuffer = fileBuffer.Remove(startIndex, closeBraceIndex - startIndex)
        Next

        Dim objOut As New StreamWriter(m_path)
        objOut.Write(fileBuffer)
        objOut.Close()
    End Sub

    ''' <summary>
    ''' The counter starts at -1, meaning no brace has been seen yet. The first "{" sets it to 1,
    ''' and the method returns the index where the count falls back to 0. For example, "x{a{b}c}"
    ''' from 0 goes 1, 2, 1, 0 and returns 7. A "}" before any "{", or braces that never balance,
    ''' give -1.
    ''' </summary>
    Protected Function GetCloseBraceIndex(ByVal sIn As String, ByVal nStart As Integer) As Integer
        Dim nTopBrace As Integer = -1
        Dim i As Integer
        For i = nStart To sIn.Length - 1
            If sIn(i) = "{"c Then
                If nTopBrace = -1 Then
                    nTopBrace = 1
                Else
                    nTopBrace = nTopBrace + 1
                End If
            ElseIf sIn(i) = "}"c Then
                If nTopBrace < 1 Then
                    Return -1
                Else
                    nTopBrace = nTopBrace - 1
                End If
            End If
            If nTopBrace = 0 Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Function GetNamespaces() As String
        Dim fileBuffer As String = ReadToEnd()
        Dim sNamespaces As String = ""
        ' Each block found is copied and then removed from the local buffer, so the next IndexOf
        ' finds the following block. The file on disk is not changed.
        Dim startIndex As Integer = fileBuffer.IndexOf(".namespace")
        While startIndex <> -1
            Dim nCloseBrace As Integer = GetCloseBraceIndex(fileBuffer, startIndex) + 1
            sNamespaces = sNamespaces + fileBuffer.Substring(startIndex, nCloseBrace - startIndex) + vbLf
            fileBuffer = fileBuffer.Remove(startIndex, nCloseBrace - startIndex)
            startIndex = fileBuffer.IndexOf(".namespace")
        End While
        Return sNamespaces
    End Function

    Public Sub AddNamespaces(ByVal sNamespaces As String)
        Dim fileBuffer As String = ReadToEnd()
        Dim objOut As New StreamWriter(m_path)
        ' The blocks are appended after a line feed at the end of the existing text.
        objOut.Write(fileBuffer + vbLf + sNamespaces)
        objOut.Close()
    End Sub

    Public Sub ReplaceExternCalls(ByVal sAssemblyName As String, ByVal sNewAssemblyName As String)
        Dim fileBuffer As String = ReadToEnd()
        ' String.Replace changes every occurrence and is case-sensitive. With "Lib" and "",
        ' "[Lib]" is removed; with a non-empty name it becomes "[NewName]".
        fileBuffer = fileBuffer.Replace("[" + sAssemblyName + "]", _
        IIf(sNewAssemblyName.Length = 0, "", "[" + sNewAssemblyName + "]"))
        Dim objOut As New StreamWriter(m_path)
        objOut.Write(fileBuffer)
        objOut.Close()
    End Sub

    Private m_path As String
End Class
