Imports MiniAILab.Core
Imports Xunit

Public Class NetworkTests
    <Fact>
    Public Sub TrainStepsAlongTheGradientOfTheLoss()
        ' Seed 3 makes the starting weights repeatable, so each checked index hits the same values
        ' on every run.
        Dim network As New NeuralNetwork({48, 24, 12, 5}, 3)
        Dim input = New WordEncoder().Encode("Traktor"), target = {1.0, 0.0, 1.0, 0.0, 0.0}
        Dim start = network.GetParameters()
        ' With so small a rate, the parameter change divided by the rate equals the gradient Train
        ' used for that parameter.
        network.Train(input, target, 0.000001)
        Dim stepped = network.GetParameters()
        ' One weight of each layer, and the last bias.
        For Each index In {30, 1200, 1500, start.Length - 1}
            ' In GetParameters' order, layer 0 fills indices 0–1175 (24 neurons × 49 values),
            ' layer 1 fills 1176–1475 (12 × 25) and layer 2 fills 1476–1540 (5 × 13). So 30, 1200
            ' and 1500 fall in one layer each, and the last index is the final output bias.
            Dim plus = CType(start.Clone(), Double()), minus = CType(start.Clone(), Double())
            plus(index) += 0.00001 : minus(index) -= 0.00001
            ' Central difference: the loss at ±0.00001 around the start value, divided by 0.00002,
            ' gives the numeric derivative.
            network.SetParameters(plus) : Dim lossPlus = network.Loss(input, target)
            network.SetParameters(minus) : Dim lossMinus = network.Loss(input, target)
            ' Both derivatives must agree to four decimal places, which checks Train's output −
            ' target shortcut and the Tanh factor against the real loss.
            Assert.Equal((lossPlus - lossMinus) / 0.00002, (start(index) - stepped(index)) / 0.000001, 4)
        Next
    End Sub

    <Fact>
    Public Sub LossStaysFiniteForSaturatedOutputs()
        Dim network As New NeuralNetwork({48, 24, 12, 2}, 1)
        Dim values = network.GetParameters()
        ' Each output neuron stores 12 weights followed by its bias, so Length − 1 is the second
        ' output's bias and Length − 14 is the first output's bias.
        values(values.Length - 1) = 1000.0
        values(values.Length - 14) = -1000.0
        network.SetParameters(values)
        Dim input = New WordEncoder().Encode("Hund")
        ' With biases of ±1000, Exp overflows or underflows, and the sigmoid gives exactly 0 and 1
        ' in Double precision.
        Assert.Equal({0.0, 1.0}, network.Forward(input))
        Dim loss = network.Loss(input, {1.0, 0.0})
        ' Each output is the opposite of its target, so Log(0) would appear without the clamp. At
        ' 1e-12 each term is about 27.6, and the two terms sum to more than 40.
        Assert.True(MathHelpers.IsFinite(loss) AndAlso loss > 40, loss.ToString())
    End Sub

    <Fact>
    Public Sub SetParametersRefusesABadArrayAndChangesNothing()
        Dim network As New NeuralNetwork({48, 24, 12, 3}, 1)
        Dim values = network.GetParameters()
        ' Nothing and an array one value short both fail the length check.
        Assert.Throws(Of ArgumentException)(Sub() network.SetParameters(Nothing))
        Assert.Throws(Of ArgumentException)(Sub() network.SetParameters(values.Take(values.Length - 1).ToArray()))
        For Each bad In {Double.NaN, Double.PositiveInfinity}
            Dim damaged = Enumerable.Repeat(0.5, values.Length).ToArray()
            ' Only the last value is bad, so a setter that wrote values before checking them would
            ' already have changed all the others.
            damaged(damaged.Length - 1) = bad
            Assert.Throws(Of ArgumentException)(Sub() network.SetParameters(damaged))
        Next
        Assert.Equal(values, network.GetParameters())
    End Sub

    <Fact>
    Public Sub SnapshotIsACopyOfWeightsAndActivations()
        Dim network As New NeuralNetwork({48, 24, 12, 3}, 1)
        Dim input = New WordEncoder().Encode("Hund")
        Dim output = network.Forward(input)
        Dim snapshot = network.GetSnapshot()
        ' There are four activation arrays: the input layer plus the three computed layers.
        Assert.Equal(4, snapshot.Activations.Length)
        Assert.Equal(input, snapshot.Activations(0))
        Assert.Equal(output, snapshot.Activations(3))
        ' Dimension 1 is the source neuron, so the last layer's weights read the 12 neurons before
        ' it.
        Assert.Equal(12, snapshot.Layers(2).Weights.GetLength(1))
        ' Index 12 in GetParameters is the 13th incoming weight of the first neuron in layer 0, so
        ' the snapshot keeps the (target, source) order.
        Assert.Equal(network.GetParameters()(12), snapshot.Layers(0).Weights(0, 12))
        Dim weight = snapshot.Layers(0).Weights(0, 0)
        network.Train(input, {1.0, 1.0, 1.0}, 0.5)
        network.ClearActivations()
        ' Training and clearing after the snapshot must leave its weights and activations as they
        ' were.
        Assert.Equal(weight, snapshot.Layers(0).Weights(0, 0))
        Assert.Equal(output, snapshot.Activations(3))
        ' A fresh snapshot shows the cleared hidden activations as zeros.
        Assert.All(network.GetSnapshot().Activations(1), Sub(value) Assert.Equal(0.0, value))
    End Sub

    <Fact>
    Public Sub SpellingsThatNormalizeJoinsEncodeAlike()
        Dim encoder As New WordEncoder()
        Assert.Equal("", WordEncoder.Normalize(Nothing))
        Assert.Equal("grün", WordEncoder.Normalize("  GRÜN "))
        Assert.Equal(encoder.Encode("Grün"), encoder.Encode(" gRÜN "))
        ' Same letters in a different order: only the position features tell the two words apart.
        Assert.NotEqual(encoder.Encode("Rot"), encoder.Encode("Tor"))
        ' Umlauts, a hyphen, a space and digits still keep every feature between 0 and 1.
        Assert.All(encoder.Encode("Zwölf-Ölkännchen 42"), Sub(value) Assert.InRange(value, 0.0, 1.0))
        Assert.Equal(48, encoder.Encode("a").Length)
        ' An empty word gives the description alone, with no value line.
        Assert.Contains("»a«", encoder.DescribeFeature(0, ""))
        Assert.EndsWith("»hund«: 0.000", encoder.DescribeFeature(0, "Hund").Replace(",", "."))
        ' Replace allows for cultures that write a decimal comma; "aa" consists only of a's, so
        ' feature 0 is 1.000, while "hund" has no a and gives 0.000.
        Assert.EndsWith("»aa«: 1.000", encoder.DescribeFeature(0, "AA").Replace(",", "."))
    End Sub
End Class
