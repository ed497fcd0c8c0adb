Imports MiniAILab.Core
Imports Xunit

Public Class QueryTests
    <Fact>
    Public Sub OneWordGivesAProbabilityPerSlotAndKnowsTheData()
        Dim session As New TrainingSession(1)
        session.AddDemoData()
        ' Uses the test module's loop: 1000 epochs at rate 0.03.
        Training.Run(session, 1000)
        ' Surrounding spaces are allowed, and the term still counts as the known demo word.
        Dim known = Assert.Single(QueryEngine.Evaluate(" hund ", session))
        Assert.True(known.IsKnownWord)
        ' There is one probability per output slot of the session (16 here), not just one for each
        ' of the four categories in use.
        Assert.Equal(16, known.Probabilities.Length)
        ' Passing Categories.Count restricts matching to used slots, so unused outputs are never
        ' reported.
        Assert.Equal({0}, known.MatchedIndices(session.Categories.Count))
        Assert.Equal(0, known.WinnerIndex)
        Assert.False(Assert.Single(QueryEngine.Evaluate("Zebra", session)).IsKnownWord)
    End Sub

    <Fact>
    Public Sub ACategoryMatchesFromFiftyPercentInUsedSlotsOnly()
        ' 0.5 matches and 0.4999 does not; the fourth value, 0.7, lies outside the three used
        ' slots.
        Dim prediction As New QueryPrediction("x", {0.5, 0.4999, 0.9, 0.7})
        Assert.Equal({0, 2}, prediction.MatchedIndices(3))
        Assert.Empty(prediction.MatchedIndices(0))
        ' Asking for more slots than there are probabilities is refused.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() prediction.MatchedIndices(5))
    End Sub

    <Fact>
    Public Sub SeveralTermsAreEvaluatedOneByOne()
        Dim session As New TrainingSession(1)
        session.AddDemoData()
        ' Commas, semicolons, spaces and line breaks all separate terms, empty pieces are dropped,
        ' and the order is kept.
        Dim results = QueryEngine.Evaluate("Hund, Auto; xyz" & vbCrLf & ",Rot", session)
        Assert.Equal({"Hund", "Auto", "xyz", "Rot"}, results.Select(Function(result) result.Word))
        Assert.Equal({True, True, False, True}, results.Select(Function(result) result.IsKnownWord))
        ' Each result's probabilities equal a direct Forward on the encoded term.
        Assert.Equal(session.Network.Forward(New WordEncoder().Encode("Auto")), results(1).Probabilities)
    End Sub

    <Fact>
    Public Sub ABadTermFailsTheWholeQuery()
        Dim session As New TrainingSession(1)
        Dim tooLong = Assert.Throws(Of ArgumentException)(Function() QueryEngine.Evaluate("Hund Auto " & New String("x"c, 65), session))
        ' The message names the failing term by its position, counting from 1.
        Assert.StartsWith("Begriff 3: ", tooLong.Message)
        ' 50 terms pass and 51 are refused; a query of separators alone and one of 4097 characters
        ' also fail.
        Assert.Equal(50, QueryEngine.Evaluate(String.Join(" ", Enumerable.Repeat("a", 50)), session).Count)
        Assert.Throws(Of ArgumentException)(Function() QueryEngine.Evaluate(String.Join(" ", Enumerable.Repeat("a", 51)), session))
        Assert.Throws(Of ArgumentException)(Function() QueryEngine.Evaluate(" ,; ", session))
        Assert.Throws(Of ArgumentException)(Function() QueryEngine.Evaluate(New String("a"c, 4097), session))
    End Sub
End Class
