Option Strict On

Imports System.Text.RegularExpressions

Public Class WordParser
    Implements IEnumerable

    Public Class WordParserEnumerator
        Implements IEnumerator

        ''' <summary>
        ''' Words are runs of letters, digits and underscores; any other character separates them.
        ''' </summary>
        Private re As New Regex("\w+")

        ' The string that will be searched.
        Private source As String

        ' Current character index in the string. The only purpose of the 
        ' IEnumerator.Reset method is to reset this index.
        Private CharIndex As Integer

        ' This string is used by the For Each's iterations. It could be
        ' declared directly inside MoveNext(), but stored in the class 
        ' for debugging reasons.
        Private CurrentWord As String

        ''' <summary>
        ''' A null source makes the first MoveNext throw from Regex.Match.
        ''' </summary>
        Public Sub New(ByVal sourceString As String)
            source = sourceString
            Reset()
        End Sub

        ''' <summary>
        ''' Reset and Current are Private, so they are reachable only through IEnumerator.
        ''' </summary>
        Private Sub Reset() Implements IEnumerator.Reset
            CharIndex = 0
        End Sub

        Private ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                Return CurrentWord
            End Get
        End Property

        ''' <summary>
        ''' Each search resumes at the end of the previous match, so no word is returned twice.
        ''' </summary>
        Private Function MoveNext() As Boolean Implements IEnumerator.MoveNext

            Dim wordMatch As Match = re.Match(source, CharIndex)

            If Not wordMatch.Success Then Return False
            CurrentWord = wordMatch.Value
            ' For "ab cd", the first match is at index 0 with length 2, so CharIndex becomes 2 and
            ' the next search finds "cd" at 3.
            CharIndex = wordMatch.Index + wordMatch.Length
            Return True
        End Function
    End Class

    Private m_source As String
    Public Sub New(ByVal sourceString As String)
        m_source = sourceString
    End Sub

    ''' <summary>
    ''' Each For Each gets a new enumerator at index 0, so changing Source affects only later loops.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return New WordParserEnumerator(m_source)
    End Function

    Public Property Source() As String
        Get
            Return m_source
        End Get

        Set(ByVal Value As String)
            m_source = Value
        End Set
    End Property

End Class
