' Splits a free-text query into terms and runs each one through a network, giving one
' QueryPrediction per term in input order. Parse enforces the limits first. Every term is encoded
' before any forward pass, so one bad term fails the whole query. The session overload reuses the
' network overload and only sets the third prediction value from the session's ContainsWord.
Imports System.Text.RegularExpressions

''' <summary>
''' Wertet eine ganze Wortliste mit einem trainierten Netzwerk aus.
''' </summary>
Public NotInheritable Class QueryEngine
    Public Const MaximumTerms As Integer = 50
    Public Const MaximumQueryLength As Integer = 4096

    ''' <summary>
    ''' The private constructor blocks instances, so only the shared members are used.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Parse(query As String) As String()
        If String.IsNullOrWhiteSpace(query) Then
            Throw New ArgumentException("Bitte mindestens einen Begriff eingeben.")
        End If
        ' The length is checked before trimming, so surrounding whitespace counts toward the
        ' limit.
        If query.Length > MaximumQueryLength Then
            Throw New ArgumentException("Die Abfrage darf höchstens 4.096 Zeichen enthalten.")
        End If

        ' Splits on runs of whitespace, commas and semicolons, so "a, b;;c" gives three terms. The
        ' Where drops the empty piece that a leading separator such as ",a" produces.
        Dim terms = Regex.Split(query.Trim(), "[\s,;]+").
            Where(Function(term) term.Length > 0).
            ToArray()

        ' Reached for input made only of separators, such as ",,;".
        If terms.Length = 0 Then
            Throw New ArgumentException("Bitte mindestens einen Begriff eingeben.")
        End If
        If terms.Length > MaximumTerms Then
            Throw New ArgumentException("Bitte höchstens 50 Begriffe gleichzeitig abfragen.")
        End If
        Return terms
    End Function

    Public Shared Function Evaluate(query As String,
                                    network As NeuralNetwork) As List(Of QueryPrediction)
        If network Is Nothing Then Throw New ArgumentNullException(NameOf(network))
        Dim terms = Parse(query)
        Dim encoder As New WordEncoder()
        Dim encodedTerms As New List(Of Double())()
        For index As Integer = 0 To terms.Length - 1
            Try
                encodedTerms.Add(encoder.Encode(terms(index)))
            Catch ex As ArgumentException
                ' Prefixes the 1-based position, so a bad third term reports "Begriff 3: ...".
                Throw New ArgumentException(
                    $"Begriff {index + 1}: {ex.Message}",
                    NameOf(query),
                    ex)
            End Try
        Next

        Dim results As New List(Of QueryPrediction)()
        For index As Integer = 0 To terms.Length - 1
            results.Add(New QueryPrediction(
                terms(index),
                network.Forward(encodedTerms(index)),
                False))
        Next
        Return results
    End Function

    Public Shared Function Evaluate(query As String,
                                    session As TrainingSession) As List(Of QueryPrediction)
        If session Is Nothing Then Throw New ArgumentNullException(NameOf(session))
        Return Evaluate(query, session.Network).
            Select(Function(prediction) New QueryPrediction(
                prediction.Word,
                prediction.Probabilities,
                session.ContainsWord(prediction.Word))).
            ToList()
    End Function
End Class
