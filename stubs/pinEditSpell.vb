' Stand-in for the maker's separate spell-check component, which is not to be had:
' only the members the control calls, with the checking handed on to WeCantSpell.Hunspell.
' LicenseKey is kept as given and checks nothing.
Namespace Solberix.Components.Web.pinEdit.Spell

    Public Class pinEditSpell
        Private m_objWordList As WeCantSpell.Hunspell.WordList
        Private m_sUserDictionaryPath As String = ""
        Private ReadOnly m_colUserWords As New HashSet(Of String)
        Private ReadOnly m_colIgnored As New HashSet(Of String)
        Private ReadOnly m_colMarked As New List(Of String)

        Public Property LicenseKey As String = ""

        ' A folder that holds a Hunspell .dic file with its .aff beside it.
        Public WriteOnly Property DictionaryPath As String
            Set(ByVal Value As String)
                m_objWordList = WeCantSpell.Hunspell.WordList.CreateFromFiles(Directory.GetFiles(Value, "*.dic")(0))
            End Set
        End Property

        ' A plain word list, a word a line; addWord appends to it.
        Public WriteOnly Property UserDictionaryPath As String
            Set(ByVal Value As String)
                m_sUserDictionaryPath = Value
                If File.Exists(Value) Then m_colUserWords.UnionWith(File.ReadAllLines(Value))
            End Set
        End Property

        ' Wraps each unknown word of the text outside tags and entities in a spellerror span.
        Public Function spell(ByVal html As String) As String
            m_colMarked.Clear()
            html = Regex.Replace(html, "<span class=""?spellerror""?>(.*?)</span>", "$1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Return Regex.Replace(html, "<[^>]*>|&#?\w+;|\p{L}+(?:'\p{L}+)*", AddressOf Mark)
        End Function

        Private Function Mark(ByVal m As Match) As String
            Dim word As String = m.Value
            If word.StartsWith("<") OrElse word.StartsWith("&") OrElse m_colIgnored.Contains(word) OrElse m_colUserWords.Contains(word) OrElse m_objWordList.Check(word) Then Return word
            If Not m_colMarked.Contains(word) Then m_colMarked.Add(word)
            Return "<span class=""spellerror"">" & word & "</span>"
        End Function

        ' word:suggestion,suggestion for each word the last spell() marked, joined with |.
        Public Function Suggestions() As String
            Return String.Join("|", m_colMarked.Select(Function(w) w & ":" & String.Join(",", m_objWordList.Suggest(w))))
        End Function

        Public Sub addWord(ByVal word As String)
            m_colUserWords.Add(word)
            If m_sUserDictionaryPath <> "" Then File.AppendAllText(m_sUserDictionaryPath, word & Environment.NewLine)
        End Sub

        Public Sub IgnoreAll(ByVal word As String)
            m_colIgnored.Add(word)
        End Sub
    End Class

End Namespace
