''' <summary>
''' All switch lookups are exact, case-sensitive comparisons against the raw argument array.
''' </summary>
Friend Class CParser

#Region "Exceptions"
    Public Class BadCmdException : Inherits Exception
        Public Shared Sub Usage()
            Console.WriteLine("Evmenia Fusion.net usage:" + vbLf + "[under construction]")
        End Sub
    End Class
#End Region

    '''<summary>
    ''' Class constructor.
    '''</summary>
    '''<remarks>
    ''' Command line arguments are passed to the constructor by type main function.
    '''</remarks>
    Public Sub New(ByVal args() As String)
        m_args = args
    End Sub

    '''<summary>
    ''' Check if the selected switch is present in the command line.
    '''</summary>
    Public Function HasSwitch(ByVal ShortSwitch As String, ByVal LongSwitch As String) As Boolean
        Dim i As Integer
        For i = m_args.GetLowerBound(0) To m_args.GetUpperBound(0)
            If m_args(i) = ShortSwitch OrElse m_args(i) = LongSwitch Then
                Return True
            End If
        Next
        Return False
    End Function

    '''<summary>
    ''' Gets the string following the selected switch.
    '''</summary>
    Public Function GetSwitchParam(ByVal ShortSwitch As String, ByVal LongSwitch As String, ByVal nParam As Integer) As String
        ' The loop does not stop at the first hit, so the last occurrence of a repeated switch
        ' wins.
        Dim i As Integer, nSwitchPosition As Integer = -1
        For i = 0 To m_args.GetUpperBound(0)
            If m_args(i) = ShortSwitch OrElse m_args(i) = LongSwitch Then
                nSwitchPosition = i
            End If
        Next
        If nSwitchPosition = -1 Then Throw New BadCmdException
        Try
            ' nParam is the offset after the switch. With "-e a b", offset 1 gives "a" and offset
            ' 2 gives "b". Running past the end or reaching another switch both become
            ' BadCmdException.
            If m_args(nSwitchPosition + nParam).StartsWith("-") Then Throw New BadCmdException
            Return m_args(nSwitchPosition + nParam)
        Catch Ex As Exception
            Throw New BadCmdException
        End Try
    End Function

    Private m_args() As String
End Class
