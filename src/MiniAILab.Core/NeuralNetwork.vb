Option Strict On
Option Explicit On

''' <summary>Vollständig verbundenes Netz: Tanh in den verdeckten Schichten, Sigmoid am Ausgang.</summary>
Public NotInheritable Class NeuralNetwork
    Private ReadOnly _sizes As Integer()
    ''' <summary>
    ''' _weights(layer) is indexed (target neuron, source neuron) and connects layer to layer + 1.
    ''' </summary>
    Private ReadOnly _weights As Double()(,)
    Private ReadOnly _biases As Double()()
    ''' <summary>One array per layer, the input included.</summary>
    Private ReadOnly _activations As Double()()
    Private ReadOnly _random As Random

    Public Sub New(sizes As Integer(), seed As Integer?)
        _sizes = CType(sizes.Clone(), Integer())
        _random = If(seed.HasValue, New Random(seed.Value), New Random())
        ReDim _weights(_sizes.Length - 2)
        ReDim _biases(_sizes.Length - 2)
        ReDim _activations(_sizes.Length - 1)
        For layer = 0 To _sizes.Length - 1
            _activations(layer) = New Double(_sizes(layer) - 1) {}
        Next
        For layer = 0 To _sizes.Length - 2
            _weights(layer) = New Double(_sizes(layer + 1) - 1, _sizes(layer) - 1) {}
            _biases(layer) = New Double(_sizes(layer + 1) - 1) {}
        Next
        RandomizeWeights()
    End Sub

    Public ReadOnly Property Sizes As Integer()
        Get
            Return CType(_sizes.Clone(), Integer())
        End Get
    End Property

    Public ReadOnly Property NeuronCount As Integer
        Get
            Return _sizes.Sum()
        End Get
    End Property

    Public ReadOnly Property WeightCount As Integer
        Get
            Return _weights.Sum(Function(weights) weights.Length)
        End Get
    End Property

    Public ReadOnly Property BiasCount As Integer
        Get
            Return _biases.Sum(Function(biases) biases.Length)
        End Get
    End Property

    ''' <summary>
    ''' Weights are uniform within ±sqrt(6 / (inputs + outputs)), the range that suits Tanh; biases
    ''' start within ±0.1.
    ''' </summary>
    Public Sub RandomizeWeights()
        For layer = 0 To _weights.Length - 1
            Dim limit = Math.Sqrt(6.0 / (_sizes(layer) + _sizes(layer + 1)))
            For target = 0 To _sizes(layer + 1) - 1
                For source = 0 To _sizes(layer) - 1
                    _weights(layer)(target, source) = (_random.NextDouble() * 2.0 - 1.0) * limit
                Next
                _biases(layer)(target) = (_random.NextDouble() * 2.0 - 1.0) * 0.1
            Next
        Next
        ClearActivations()
    End Sub

    Public Sub ClearActivations()
        For Each values In _activations
            Array.Clear(values, 0, values.Length)
        Next
    End Sub

    Public Function Forward(input As Double()) As Double()
        Array.Copy(input, _activations(0), _sizes(0))
        Dim outputLayer = _weights.Length - 1
        For layer = 0 To outputLayer
            Dim source = _activations(layer), result = _activations(layer + 1)
            For target = 0 To result.Length - 1
                Dim sum = _biases(layer)(target)
                For index = 0 To source.Length - 1
                    sum += _weights(layer)(target, index) * source(index)
                Next
                result(target) = If(layer = outputLayer, 1.0 / (1.0 + Math.Exp(-sum)), Math.Tanh(sum))
            Next
        Next
        Return CType(_activations(_activations.Length - 1).Clone(), Double())
    End Function

    ''' <summary>
    ''' One SGD step. With sigmoid outputs and binary cross-entropy the output error is simply
    ''' output − target; Tanh layers pass it back scaled by 1 − a².
    ''' </summary>
    Public Sub Train(input As Double(), target As Double(), rate As Double)
        Forward(input)
        Dim last = _activations.Length - 1
        Dim delta(_sizes(last) - 1) As Double
        For index = 0 To delta.Length - 1
            delta(index) = _activations(last)(index) - target(index)
        Next
        For layer = _weights.Length - 1 To 0 Step -1
            Dim source = _activations(layer)
            Dim previous(source.Length - 1) As Double
            For neuron = 0 To delta.Length - 1
                For index = 0 To source.Length - 1
                    ' The error is passed back with the weight as it was before this update.
                    previous(index) += _weights(layer)(neuron, index) * delta(neuron)
                    _weights(layer)(neuron, index) -= rate * delta(neuron) * source(index)
                Next
                _biases(layer)(neuron) -= rate * delta(neuron)
            Next
            For index = 0 To previous.Length - 1
                previous(index) *= 1.0 - source(index) * source(index)
            Next
            delta = previous
        Next
    End Sub

    ''' <summary>
    ''' Binary cross-entropy summed over all outputs. Outputs are clamped away from 0 and 1, so the
    ''' result stays finite.
    ''' </summary>
    Public Function Loss(input As Double(), target As Double()) As Double
        Dim output = Forward(input)
        Dim total = 0.0
        For index = 0 To output.Length - 1
            Dim p = Math.Min(1.0 - 0.000000000001, Math.Max(0.000000000001, output(index)))
            total -= target(index) * Math.Log(p) + (1.0 - target(index)) * Math.Log(1.0 - p)
        Next
        Return total
    End Function

    ''' <summary>
    ''' Layer by layer and, within a layer, neuron by neuron: its incoming weights, then its bias.
    ''' A larger output layer therefore only appends values after a smaller one's.
    ''' </summary>
    Public Function GetParameters() As Double()
        Dim values As New List(Of Double)(WeightCount + BiasCount)
        For layer = 0 To _weights.Length - 1
            For target = 0 To _sizes(layer + 1) - 1
                For source = 0 To _sizes(layer) - 1
                    values.Add(_weights(layer)(target, source))
                Next
                values.Add(_biases(layer)(target))
            Next
        Next
        Return values.ToArray()
    End Function

    ''' <summary>All values are checked before any is set, so a refused array changes nothing.</summary>
    Public Sub SetParameters(values As Double())
        If values Is Nothing OrElse values.Length <> WeightCount + BiasCount Then _
            Throw New ArgumentException("Die Anzahl der Gewichte und Biases passt nicht zum Netz.")
        If Not values.All(AddressOf MathHelpers.IsFinite) Then _
            Throw New ArgumentException("Gewichte und Biases müssen endliche Zahlen sein.")
        Dim position = 0
        For layer = 0 To _weights.Length - 1
            For target = 0 To _sizes(layer + 1) - 1
                For source = 0 To _sizes(layer) - 1
                    _weights(layer)(target, source) = values(position) : position += 1
                Next
                _biases(layer)(target) = values(position) : position += 1
            Next
        Next
    End Sub

    ''' <summary>A copy, so training can go on while the snapshot is drawn.</summary>
    Public Function GetSnapshot() As NetworkSnapshot
        Return New NetworkSnapshot(Sizes,
                                   Enumerable.Range(0, _weights.Length).Select(Function(layer) New LayerSnapshot(CType(_weights(layer).Clone(), Double(,)), CType(_biases(layer).Clone(), Double()))).ToArray(),
                                   _activations.Select(Function(values) CType(values.Clone(), Double())).ToArray())
    End Function
End Class

Public NotInheritable Class NetworkSnapshot
    Public ReadOnly Property Sizes As Integer()
    Public ReadOnly Property Layers As LayerSnapshot()
    Public ReadOnly Property Activations As Double()()
    Friend Sub New(sizes As Integer(), layers As LayerSnapshot(), activations As Double()())
        Me.Sizes = sizes : Me.Layers = layers : Me.Activations = activations
    End Sub
End Class

Public NotInheritable Class LayerSnapshot
    ''' <summary>Indexed (target neuron, source neuron).</summary>
    Public ReadOnly Property Weights As Double(,)
    Public ReadOnly Property Biases As Double()
    Friend Sub New(weights As Double(,), biases As Double())
        Me.Weights = weights : Me.Biases = biases
    End Sub
End Class

Public NotInheritable Class MathHelpers
    Private Sub New()
    End Sub
    ''' <summary>.NET Framework 4.8 has no Double.IsFinite.</summary>
    Public Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class
