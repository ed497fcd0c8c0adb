Option Strict On
Option Explicit On

''' <summary>
''' Übersetzt ein geschriebenes Wort in 48 Merkmale zwischen 0 und 1: 30 Buchstabenanteile, die
''' ersten und letzten vier Buchstaben und zehn Formmerkmale. Das Netz lernt so Schreibmuster.
''' </summary>
Public NotInheritable Class WordEncoder
    Private Const FeatureCount As Integer = 48
    Private Const MaximumWordLength As Integer = 64
    Private Const Alphabet As String = "abcdefghijklmnopqrstuvwxyzäöüß"
    Private Const Vowels As String = "aeiouyäöü"
    ''' <summary>Inputs 30–33 read letters 1 to 4, inputs 34–37 the last four letters.</summary>
    Private Const PositionCount As Integer = 4
    Private Shared ReadOnly ShapeNames As String() = {
        "Wortlänge (Zeichen / 16, höchstens 1)", "Anteil der Vokale", "Anteil der Ziffern",
        "Anteil sonstiger Zeichen (Leer-, Binde-, Satzzeichen)", "Silben (Vokalgruppen / 6, höchstens 1)",
        "Anteil der Doppelbuchstaben", "Längste Konsonantenfolge (/ 6, höchstens 1)",
        "Anteil verschiedener Zeichen", "Beginnt mit einem Vokal (1 = ja)", "Endet auf einem Vokal (1 = ja)"}

    ''' <summary>The key of a word: trimmed and lower case. Nothing gives an empty key.</summary>
    Public Shared Function Normalize(word As String) As String
        If word Is Nothing Then Return String.Empty
        Return word.Trim().ToLowerInvariant()
    End Function

    Public Function Encode(word As String) As Double()
        If String.IsNullOrWhiteSpace(word) Then Throw New ArgumentException("Bitte ein Wort eingeben.")
        Dim key = Normalize(word)
        If key.Length > MaximumWordLength Then Throw New ArgumentException("Ein Wort darf höchstens 64 Zeichen lang sein.")
        Return Enumerable.Range(0, FeatureCount).Select(Function(index) Feature(index, key)).ToArray()
    End Function

    ''' <summary>What input neuron IN-(index + 1) measures and, for a word, its value.</summary>
    Public Function DescribeFeature(index As Integer, word As String) As String
        Dim description As String
        If index < Alphabet.Length Then
            description = $"Anteil des Buchstabens »{Alphabet(index)}«"
        ElseIf index < Alphabet.Length + PositionCount Then
            description = $"{index - Alphabet.Length + 1}. Buchstabe: Platz im Alphabet (0 = keiner)"
        ElseIf index < Alphabet.Length + 2 * PositionCount Then
            description = $"{index - Alphabet.Length - PositionCount + 1}. Buchstabe von hinten: Platz im Alphabet (0 = keiner)"
        Else
            description = ShapeNames(index - Alphabet.Length - 2 * PositionCount)
        End If
        Dim key = Normalize(word)
        If key.Length = 0 Then Return "Merkmal: " & description
        Return "Merkmal: " & description & Environment.NewLine & "Wert für »" & key & "«: " & Feature(index, key).ToString("F3")
    End Function

    Private Shared Function Feature(index As Integer, key As String) As Double
        Dim length = key.Length
        If index < Alphabet.Length Then Return key.Count(Function(c) c = Alphabet(index)) / length
        index -= Alphabet.Length
        If index < 2 * PositionCount Then
            ' The position counts from the front for the first four inputs and from the back for
            ' the next four; a word that is too short, or a sign outside the alphabet, gives 0.
            Dim position = If(index < PositionCount, index, length - 1 - (index - PositionCount))
            If position < 0 OrElse position >= length Then Return 0.0
            Return (Alphabet.IndexOf(key(position)) + 1) / CDbl(Alphabet.Length)
        End If
        Select Case index - 2 * PositionCount
            Case 0 : Return Math.Min(1.0, length / 16.0)
            Case 1 : Return key.Count(Function(c) Vowels.IndexOf(c) >= 0) / length
            Case 2 : Return key.Count(AddressOf Char.IsDigit) / length
            Case 3 : Return key.Count(Function(c) Not Char.IsLetterOrDigit(c)) / length
            Case 4 : Return Math.Min(1.0, Enumerable.Range(0, length).Count(Function(i) IsVowel(key, i) AndAlso Not IsVowel(key, i - 1)) / 6.0)
            Case 5 : Return Enumerable.Range(1, length - 1).Count(Function(i) key(i) = key(i - 1)) / length
            Case 6 : Return Math.Min(1.0, LongestConsonantRun(key) / 6.0)
            Case 7 : Return key.Distinct().Count() / length
            Case 8 : Return If(IsVowel(key, 0), 1.0, 0.0)
            Case Else : Return If(IsVowel(key, length - 1), 1.0, 0.0)
        End Select
    End Function

    Private Shared Function IsVowel(key As String, position As Integer) As Boolean
        Return position >= 0 AndAlso Vowels.IndexOf(key(position)) >= 0
    End Function

    Private Shared Function LongestConsonantRun(key As String) As Integer
        Dim longest = 0, current = 0
        For Each c In key
            current = If(Char.IsLetter(c) AndAlso Vowels.IndexOf(c) < 0, current + 1, 0)
            longest = Math.Max(longest, current)
        Next
        Return longest
    End Function
End Class
