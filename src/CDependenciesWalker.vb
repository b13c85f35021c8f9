' Collects every assembly that a given assembly references, directly or through other references,
' and then drops the ones whose names match exclusion patterns. GetDependencies recurses
' depth-first and gathers the names in the instance field m_ReferencedAssemblies, using the two
' SmartAdd overloads to merge results and IsDuplicated to skip names it has already seen.
' GetDependenciesFiltered runs that walk first, then takes patterns from the shared parser's
' -e/--exclude switches and from exclude.xml. Option Compare Text makes the FullName equality
' tests and the Like patterns case-insensitive. Because the field is never cleared, a second call
' on the same instance adds to the earlier result.
Option Compare Text
Imports System
Imports System.Reflection
Imports System.Xml
Imports System.IO

Class CDependenciesWalker
    ''' <summary>
    ''' A name is added to the field before recursing into it, so a reference cycle that leads back
    ''' to it is seen as a duplicate and stops. For example, if A references B and B references C, B
    ''' is added, the walk recurses into B, C is added, and the result is [B, C]. Each call returns
    ''' the whole field, not just the names found at that level.
    ''' </summary>
    Public Function GetDependencies(ByVal objAssembly As [Assembly]) As AssemblyName()
        Dim i As Integer
        Dim arrReferencedAssemblies As AssemblyName() = objAssembly.GetReferencedAssemblies()
        For i = 0 To arrReferencedAssemblies.GetUpperBound(0)
            If Not IsDuplicated(arrReferencedAssemblies(i), m_ReferencedAssemblies) Then
                m_ReferencedAssemblies = SmartAdd(arrReferencedAssemblies(i), m_ReferencedAssemblies)
                ' Resolves the reference by its name through normal assembly loading. If it cannot
                ' be found, the exception is not caught here and reaches the general handler in
                ' Main.
                Dim objDepAs As [Assembly] = [Assembly].Load(arrReferencedAssemblies(i))
                Dim objNewArr As AssemblyName() = GetDependencies(objDepAs)
                m_ReferencedAssemblies = SmartAdd(m_ReferencedAssemblies, objNewArr)
            End If
        Next
        Return m_ReferencedAssemblies
    End Function

    Public Function GetDependenciesFiltered(ByVal objAssembly As [Assembly]) As AssemblyName()
        Dim objDependences As AssemblyName() = GetDependencies(objAssembly)
        Dim list As New ArrayList()
        Dim listExcludes As ArrayList = New ArrayList

        ' Manage exclusions from command line
        Dim i As Integer = 1
        Try
            ' GetSwitchParam returns the i-th argument after the last -e or --exclude. The loop
            ' ends when that call throws BadCmdException, which is swallowed below. For example,
            ' "-e Sys* Micro* -o x" gives i=1 "Sys*", i=2 "Micro*", and i=3 "-o" throws, so two
            ' patterns are kept.
            While CFusion.m_objParser.GetSwitchParam("-e", "--exclude", i) <> ""
                listExcludes.Add(CFusion.m_objParser.GetSwitchParam("-e", "--exclude", i))
                i += 1
            End While
        Catch BCEx As CParser.BadCmdException
        End Try

        ' Filter dependencies with exclude.xml
        Dim j As Integer
        For j = 0 To objDependences.GetUpperBound(0)
            Dim bExclude As Boolean = False
            Try
                ' exclude.xml is reopened for every dependency, relative to the working directory.
                ' If it is missing, only the -e patterns below filter the dependency.
                Dim ReadXML As XmlTextReader = New XmlTextReader("exclude.xml")
                ' Stops the reader from fetching any external resource that the XML refers to.
                ReadXML.XmlResolver = Nothing
                While ReadXML.Read
                    If ReadXML.NodeType = XmlNodeType.Element AndAlso _
                            ReadXML.Name = "exclude" Then
                        ' Moves to the node after the start tag, expected to be its text, whose
                        ' Value becomes the Like pattern.
                        ReadXML.Read()
                        ' Like accepts the wildcards *, ? and #, so a pattern such as "System*"
                        ' excludes every System assembly, matched case-insensitively.
                        If objDependences(j).Name Like ReadXML.Value Then
                            bExclude = True
                            Exit While
                        End If
                    End If
                End While
                ReadXML.Close()
            Catch NothingToDo As FileNotFoundException
                Debug.WriteLine("[Warning] exclude.xml not found")
            End Try
            Dim k As Integer
            For k = 0 To objDependences.GetUpperBound(0)
                Dim l As Integer
                ' Tests the dependency's simple name against each -e pattern gathered above.
                For l = 0 To listExcludes.Count - 1
                    If objDependences(j).Name Like CType(listExcludes.Item(l), String) Then
                        bExclude = True
                        Exit For
                    End If
                Next
            Next
            If bExclude = False Then
                list.Add(objDependences(j))
            End If
        Next
        ' The typed overload of ToArray is needed so the result can be cast to AssemblyName().
        Return CType(list.ToArray(GetType(AssemblyName)), AssemblyName())
    End Function

    ''' <summary>
    ''' n counts pairs of elements that are the same AssemblyName object (Is compares references,
    ''' not names). The result is sized Arr1.Length + Arr2.Length - n and begins with a copy of
    ''' Arr1.
    ''' </summary>
    Protected Shared Function SmartAdd(ByVal Arr1() As AssemblyName, ByVal Arr2() As AssemblyName) As AssemblyName()
        Dim n As Integer = 0, i As Integer
        For i = 0 To Arr1.GetUpperBound(0)
            Dim j As Integer = 0
            While j <= Arr2.GetUpperBound(0)
                If Arr1(i) Is Arr2(j) Then
                    n = n + 1
                End If
                j = j + 1
            End While
        Next
        Dim nSize As Integer = Arr1.Length + Arr2.Length - n
        Dim result(nSize - 1) As AssemblyName
        Arr1.CopyTo(result, 0)
        Dim k As Integer
        For k = 0 To Arr2.GetUpperBound(0) - 1
            If IsDuplicated(Arr2(k), result) = False Then
                result(k + Arr1.Length) = Arr2(k)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the same array untouched if a name with this FullName is already present. Otherwise
    ''' it returns a new array one longer with the name appended, so an empty array becomes a
    ''' one-element array.
    ''' </summary>
    Protected Shared Function SmartAdd(ByVal objName As AssemblyName, ByVal Arr() As AssemblyName) As AssemblyName()
        If IsDuplicated(objName, Arr) = True Then Return Arr
        Dim nSize As Integer = Arr.Length + 1
        Dim result(nSize - 1) As AssemblyName
        Arr.CopyTo(result, 0)
        result(nSize - 1) = objName
        Return result
    End Function

    ''' <summary>
    ''' Linear scan by FullName. An empty array gives False.
    ''' </summary>
    Protected Shared Function IsDuplicated(ByVal objName As AssemblyName, ByVal objArr() As AssemblyName) As Boolean
        Dim i As Integer
        For i = 0 To objArr.GetUpperBound(0)
            If objName.FullName = objArr(i).FullName Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Starts as an empty array with upper bound -1, so loops over it run zero times until the
    ''' first name is added.
    ''' </summary>
    Private m_ReferencedAssemblies As AssemblyName() = New AssemblyName(-1) {}
End Class
