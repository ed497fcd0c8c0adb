Imports MiniAILab.Core
Imports Xunit

Public Class TrainingSessionTests
    <Fact>
    Public Sub StartsAsTheEmptyBrainTheHeaderDescribes()
        ' With no seed and 16 slots, the sizes 48 + 24 + 12 + 16 give the 100 neurons checked
        ' below.
        Dim session As New TrainingSession(Nothing, 16)
        Assert.Equal({48, 24, 12, 16}, session.Network.Sizes)
        Assert.Equal(16, session.CategoryCapacity)
        Assert.Empty(session.Samples)
        Assert.Equal(100, session.Network.NeuronCount)
        ' That makes 1152 + 288 + 192 = 1632 weights, and one bias for each neuron outside the
        ' input layer, 52 in all.
        Assert.Equal(48 * 24 + 24 * 12 + 12 * 16, session.Network.WeightCount)
        Assert.Equal(24 + 12 + 16, session.Network.BiasCount)
    End Sub

    <Fact>
    Public Sub AddingTheSameWordAgainAddsACategory()
        Dim session As New TrainingSession(1)
        ' True marks a new word; the same normalized word returns False and gains the new category
        ' instead.
        Assert.True(session.AddSample("Hund", "Tier"))
        Assert.False(session.AddSample(" hund ", "Haustier"))
        Dim sample = Assert.Single(session.Samples)
        Assert.Equal("hund", sample.Word)
        Assert.Equal({"Tier", "Haustier"}, sample.Categories)
        ' Slots are given in order of first use, so Tier is slot 0 and Haustier is slot 1.
        Assert.Equal({1.0, 1.0, 0.0}, sample.Target.Take(3))
        Assert.Equal(16, sample.Target.Length)
        ' "tier" reuses the slot of "Tier" and adds no category name twice.
        Assert.True(session.AddSample("Katze", "tier"))
        Assert.Equal({"Tier", "Haustier"}, session.Categories)
        ' Katze's own list shows the stored spelling "Tier", not the "tier" it was added with.
        Assert.Equal({"Tier"}, session.Samples(1).Categories)
    End Sub

    <Fact>
    Public Sub RefusedPairsLeaveTheSessionAsItWas()
        ' The second argument gives the session a single category slot.
        Dim session As New TrainingSession(1, 1)
        session.AddSample("Hund", "Tier")
        Assert.Throws(Of ArgumentException)(Function() session.AddSample("  ", "Tier"))
        Assert.Throws(Of ArgumentException)(Function() session.AddSample(Nothing, "Tier"))
        ' 65 characters is one more than a word may have after trimming.
        Assert.Throws(Of ArgumentException)(Function() session.AddSample(New String("a"c, 65), "Tier"))
        Assert.Throws(Of ArgumentException)(Function() session.AddSample("Katze", " "))
        ' A category name of 25 characters is refused.
        Assert.Throws(Of ArgumentException)(Function() session.AddSample("Katze", New String("k"c, 25)))
        ' The only slot is taken, so a second category is refused, even for a known word.
        Dim full = Assert.Throws(Of InvalidOperationException)(Function() session.AddSample("Hund", "Haustier"))
        ' The message begins with the number of slots.
        Assert.StartsWith("Alle 1 Kategorieplätze sind belegt", full.Message)
        Assert.Equal({"Tier"}, session.Categories)
        Assert.Equal({"Tier"}, Assert.Single(session.Samples).Categories)
        ' A word of exactly 64 characters after trimming is accepted.
        Assert.True(session.AddSample(" " & New String("b"c, 64) & " ", "Tier"))
    End Sub

    <Fact>
    Public Sub TenThousandWordsAreTheLimitForNewWordsOnly()
        ' With two slots, category B still fits once the word limit is reached.
        Dim session As New TrainingSession(1, 2)
        For index = 1 To TrainingSession.MaximumSamples
            session.AddSample("w" & index.ToString(), "A")
        Next
        ' A new word beyond MaximumSamples is refused.
        Assert.Throws(Of InvalidOperationException)(Function() session.AddSample("neu", "A"))
        ' The demo data would add new words, so it is refused at the limit as well.
        Assert.Throws(Of InvalidOperationException)(Sub() session.AddDemoData())
        Assert.Equal(TrainingSession.MaximumSamples, session.Samples.Count)
        ' An existing word can still take a new category at the limit.
        Assert.False(session.AddSample("w1", "B"))
        Assert.Equal({"A", "B"}, session.Samples(0).Categories)
    End Sub

    <Fact>
    Public Sub ExampleDataFillsFourCategoriesOrNothing()
        Dim session As New TrainingSession(1)
        session.AddDemoData()
        ' The demo data holds 16 words spread over four categories.
        Assert.Equal(16, session.Samples.Count)
        Assert.Equal({"Tier", "Fahrzeug", "Farbe", "Lebensmittel"}, session.Categories)

        Dim small As New TrainingSession(1, 3)
        ' Three slots cannot hold the four demo categories, and nothing at all is added.
        Assert.Throws(Of InvalidOperationException)(Sub() small.AddDemoData())
        Assert.Empty(small.Samples)
        Assert.Empty(small.Categories)

        ' An existing category of the same name counts as room; an unrelated one takes a slot.
        Dim reused As New TrainingSession(1, 4)
        reused.AddSample("Hund", "tier")
        reused.AddDemoData()
        ' The existing "tier" serves for the demo's Tier regardless of case and keeps its stored
        ' spelling.
        Assert.Equal({"tier", "Fahrzeug", "Farbe", "Lebensmittel"}, reused.Categories)
        Assert.Equal(16, reused.Samples.Count)
        Dim crowded As New TrainingSession(1, 4)
        crowded.AddSample("Stein", "Mineral")
        ' Mineral takes one of the four slots, which leaves three for four demo categories, so the
        ' whole call is refused.
        Assert.Throws(Of InvalidOperationException)(Sub() crowded.AddDemoData())
        Assert.Single(crowded.Samples)
    End Sub

    <Fact>
    Public Sub TrainingSortsEveryExampleWordIntoItsOwnCategory()
        ' Without a seed the starting weights differ on each run, so the checks below must hold
        ' for any start.
        Dim session As New TrainingSession(Nothing)
        session.AddDemoData()
        Dim untrained = session.EvaluateLoss()
        Training.Run(session, 1000)
        Assert.Equal(1000, session.CompletedEpochs)
        ' After 1000 epochs the loss must be below a tenth of the untrained loss.
        Assert.True(session.LastLoss.Value < untrained / 10, $"Loss {untrained} → {session.LastLoss}")
        For Each sample In session.Samples
            Dim prediction = QueryEngine.Evaluate(sample.Word, session)(0)
            Assert.True(prediction.IsKnownWord)
            ' Each word must match its own category's slot and no other used slot.
            Assert.Equal({session.Categories.IndexOf(sample.Categories(0))}, prediction.MatchedIndices(session.Categories.Count))
        Next
    End Sub

    <Fact>
    Public Sub DeletingAWordKeepsItsCategorySlot()
        Dim session As New TrainingSession(1)
        session.AddSample("Hund", "Tier")
        session.AddSample("Hund", "Haustier")
        session.AddSample("Rot", "Farbe")
        ' A loss is computed first, so the Null check below shows that removal clears it.
        session.EvaluateLoss()
        ' Removal normalizes the word the same way AddSample does.
        Assert.True(session.RemoveSample(" HUND"))
        Assert.False(session.ContainsWord("hund"))
        ' A second removal finds nothing and returns False.
        Assert.False(session.RemoveSample("Hund"))
        Assert.Equal({"Rot"}, session.Samples.Select(Function(sample) sample.Word))
        Assert.Equal({"Tier", "Haustier", "Farbe"}, session.Categories)
        Assert.Null(session.LastLoss)
        Assert.True(session.AddSample("Katze", "Vogel"))
        ' Categories whose words were removed keep their slots, so Vogel gets slot 3 after Tier,
        ' Haustier and Farbe.
        Assert.Equal(3, session.Categories.IndexOf("Vogel"))
    End Sub

    <Fact>
    Public Sub NewBrainStartsEmptyWithTheChosenSlots()
        Dim session As New TrainingSession(1)
        session.AddDemoData()
        Training.Run(session, 2)
        ' Reset drops words, categories, epochs and loss, and sets a new capacity.
        session.Reset(3)
        Assert.Equal(3, session.CategoryCapacity)
        Assert.Empty(session.Samples)
        Assert.Empty(session.Categories)
        Assert.Equal(0, session.CompletedEpochs)
        Assert.Null(session.LastLoss)
        Assert.True(session.AddSample("Hund", "Tier"))
        ' 100 and 0 are out of range, and a refused Reset leaves the capacity at 3.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() session.Reset(100))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() session.Reset(0))
        Assert.Equal(3, session.CategoryCapacity)
    End Sub

    <Fact>
    Public Sub MoreCategoriesKeepWordsAssignmentsAndLearnedOutputs()
        Dim session As New TrainingSession(1)
        session.AddDemoData()
        Training.Run(session, 50)
        Dim before = Probabilities(session, "Katze")
        ' Grows the output from 16 to 20 slots.
        session.ExpandCategoryCapacity(20)
        Dim after = Probabilities(session, "Katze")
        Assert.Equal(20, after.Length)
        ' The first 16 outputs are unchanged, which fits GetParameters' order: a larger output
        ' layer only appends values.
        Assert.Equal(before, after.Take(16))
        Assert.Equal(16, session.Samples.Count)
        Assert.All(session.Samples, Sub(sample) Assert.Equal(20, sample.Target.Length))
        ' New slots start at 0 in every sample's target.
        Assert.Equal({0.0, 0.0, 0.0, 0.0}, session.Samples(0).Target.Skip(16))
        Assert.False(session.AddSample("Hund", "Haustier"))
        Assert.Equal({"Tier", "Haustier"}, session.Samples(0).Categories)
        ' Expanding to the current size is refused.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() session.ExpandCategoryCapacity(20))
    End Sub
End Class
