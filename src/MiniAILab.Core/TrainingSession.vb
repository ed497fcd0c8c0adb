' Holds the training words, the category names and a network shaped 48, 24, 12, N, where N is the
' category capacity. Category i always maps to output i and target position i. Names are only
' appended, so their indices stay fixed until Reset. Samples are kept both in a list, which sets
' the training order, and in a dictionary keyed by the normalized word, which is used for lookups;
' every change updates both together. Adding or removing samples and widening the output layer all
' clear LastLoss, so a stale loss is never reported.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

''' <summary>Öffentliche Fassade: N-zu-1-Topologie mit expandierbarer Kategorieschicht.</summary>
Public NotInheritable Class TrainingSession
    Public Const MaximumCategories As Integer = 99
    Public Const DefaultCategoryCapacity As Integer = 16
    Public Const MaximumSamples As Integer = 10000
    Private ReadOnly _samples As New List(Of TrainingSample)()
    Private ReadOnly _samplesByWord As New Dictionary(Of String, TrainingSample)(StringComparer.Ordinal)
    Private ReadOnly _categories As New List(Of String)()
    Private ReadOnly _encoder As New WordEncoder()
    ''' <summary>
    ''' The fixed seed makes the sequence of shuffle orders repeat for every new session.
    ''' </summary>
    Private ReadOnly _shuffle As New Random(420)
    Private _network As NeuralNetwork
    Private _completedEpochs As Integer
    Public Property Network As NeuralNetwork
        Get
            Return _network
        End Get
        Private Set(value As NeuralNetwork)
            _network = value
        End Set
    End Property
    ''' <summary>
    ''' Read from the network's output layer, so it changes whenever the network is replaced and
    ''' always matches the target length of new samples.
    ''' </summary>
    Public ReadOnly Property CategoryCapacity As Integer
        Get
            Return Network.Sizes(3)
        End Get
    End Property
    Public Property CompletedEpochs As Integer
        Get
            Return _completedEpochs
        End Get
        Private Set(value As Integer)
            _completedEpochs = value
        End Set
    End Property
    Public Property LastLoss As Double?
    Public Property RequiresRetraining As Boolean
    Public Sub New(Optional seed As Integer? = Nothing,
                   Optional categoryCapacity As Integer = DefaultCategoryCapacity)
        ValidateCapacity(categoryCapacity)
        Network = New NeuralNetwork({48, 24, 12, categoryCapacity}, seed)
    End Sub

    Private Shared Sub ValidateCapacity(capacity As Integer)
        If capacity < 1 OrElse capacity > MaximumCategories Then
            Throw New ArgumentOutOfRangeException(NameOf(capacity), "Bitte 1 bis 99 Kategorieplätze wählen.")
        End If
    End Sub
    Public ReadOnly Property Samples As ReadOnlyCollection(Of TrainingSample)
        Get
            Return _samples.AsReadOnly()
        End Get
    End Property
    Public ReadOnly Property Categories As ReadOnlyCollection(Of String)
        Get
            Return _categories.AsReadOnly()
        End Get
    End Property
    Public Function AddSample(word As String, category As String) As Boolean
        ' Encoding runs before any check or change, so a word the encoder rejects leaves the
        ' session untouched.
        Dim input = _encoder.Encode(word)
        If String.IsNullOrWhiteSpace(category) OrElse category.Trim().Length > 24 Then _
            Throw New ArgumentException("Kategorie: 1 bis 24 Zeichen eingeben.")
        Dim key = WordEncoder.Normalize(word)
        Dim existing As TrainingSample = Nothing
        Dim isNewSample = Not _samplesByWord.TryGetValue(key, existing)
        ' The sample limit applies only to new words; adding a category to an existing word still
        ' works when the list is full.
        If isNewSample AndAlso _samples.Count >= MaximumSamples Then _
            Throw New InvalidOperationException("Maximal 10.000 Trainingsbegriffe. Vorhandene Begriffe können weiterhin aktualisiert werden.")
        category = category.Trim()
        ' Matching ignores case, so adding "tier" to an existing "Tier" reuses that slot and keeps
        ' the stored spelling.
        Dim index = _categories.FindIndex(Function(item) String.Equals(item, category, StringComparison.OrdinalIgnoreCase))
        If index < 0 Then
            If _categories.Count >= CategoryCapacity Then _
                Throw New InvalidOperationException($"Alle {CategoryCapacity} Kategorieplätze sind belegt. Bitte eine vorhandene Kategorie verwenden oder ein neues Gehirn mit mehr Plätzen anlegen.")
            index = _categories.Count
            _categories.Add(category)
        End If
        If isNewSample Then
            ' A zeroed target with one entry per output slot; AddCategory sets the entries for the
            ' sample's categories.
            existing = New TrainingSample With {.Target = New Double(CategoryCapacity - 1) {}}
            _samples.Add(existing) : _samplesByWord.Add(key, existing)
        End If
        ' The word and its encoding are replaced on every call, so the most recent spelling of the
        ' same normalized word is the one kept.
        existing.Word = word.Trim()
        existing.Input = input
        existing.AddCategory(_categories(index), index)
        LastLoss = Nothing
        Return isNewSample
    End Function
    Public Function ShuffledSamples() As TrainingSample()
        Dim result = _samples.ToArray()
        ' A Fisher–Yates shuffle over a copy, so the stored sample order never changes.
        For i = result.Length - 1 To 1 Step -1
            Dim j = _shuffle.Next(i + 1)
            Dim temp = result(i) : result(i) = result(j) : result(j) = temp
        Next
        Return result
    End Function
    Public Function ContainsWord(word As String) As Boolean
        Return _samplesByWord.ContainsKey(WordEncoder.Normalize(word))
    End Function
    Public Function RemoveSample(word As String) As Boolean
        Dim key = WordEncoder.Normalize(word)
        Dim existing As TrainingSample = Nothing
        If Not _samplesByWord.TryGetValue(key, existing) Then Return False
        _samplesByWord.Remove(key) : _samples.Remove(existing) : LastLoss = Nothing
        Network.ClearActivations()
        Return True
    End Function
    Public Sub FinishEpoch()
        CompletedEpochs += 1 : RequiresRetraining = False
    End Sub
    Friend Sub RestoreMetadata(categoryNames As String(), epochCount As Integer)
        ' Used only by Restore, before any sample is added, so the names keep their saved indices.
        _categories.AddRange(categoryNames) : CompletedEpochs = epochCount
    End Sub
    Public Function EvaluateLoss() As Double
        If _samples.Count = 0 Then Throw New InvalidOperationException("Es gibt noch keine Trainingsdaten.")
        Dim total = 0.0
        For Each sample In _samples
            total += Network.Loss(sample.Input, sample.Target)
        Next
        ' The mean loss per sample, so the value does not grow with the size of the training set.
        LastLoss = total / _samples.Count
        Return LastLoss.Value
    End Function

    Public Sub AddDemoData()
        Dim categoryNames = {"Tier", "Fahrzeug", "Farbe", "Lebensmittel"}
        ' Counts only the demo categories that are missing. All checks run before anything is
        ' added, so failing for lack of room changes nothing.
        Dim newCategoryCount = _categories.Count

        For Each categoryName In categoryNames
            If Not _categories.Exists(Function(item) String.Equals(item, categoryName, StringComparison.OrdinalIgnoreCase)) Then _
                newCategoryCount += 1
        Next
        If newCategoryCount > CategoryCapacity Then _
            Throw New InvalidOperationException("Die Beispieldaten benötigen Platz für Tier, Fahrzeug, Farbe und Lebensmittel. Bitte ein Gehirn mit mindestens vier passenden Kategorieplätzen verwenden.")

        Dim dataset As String()() = {
            ({"Hund", "Katze", "Pferd", "Maus", "Vogel"}),
            ({"Auto", "Bus", "LKW", "Traktor"}),
            ({"Rot", "Blau", "Grün", "Gelb"}),
            ({"Apfel", "Banane", "Brot"})}
        Dim newSampleCount = 0
        For Each words In dataset
            For Each word In words
                If Not _samplesByWord.ContainsKey(WordEncoder.Normalize(word)) Then newSampleCount += 1
            Next
        Next
        If _samples.Count + newSampleCount > MaximumSamples Then _
            Throw New InvalidOperationException("Für die Beispieldaten sind nicht genügend freie Trainingsplätze vorhanden (maximal 10.000 Begriffe).")
        For categoryIndex = 0 To categoryNames.Length - 1
            For Each word In dataset(categoryIndex)
                AddSample(word, categoryNames(categoryIndex))
            Next
        Next
    End Sub
    Public Function OutputName(index As Integer) As String
        If index < 0 OrElse index >= CategoryCapacity Then Throw New ArgumentOutOfRangeException(NameOf(index))
        ' Unused slots get a numbered placeholder; index 4 becomes "Frei 05".
        Return If(index < _categories.Count, _categories(index), $"Frei {(index + 1).ToString("00")}")
    End Function
    Public Sub ExpandCategoryCapacity(capacity As Integer)
        ValidateCapacity(capacity)
        If capacity <= CategoryCapacity Then Throw New ArgumentOutOfRangeException(NameOf(capacity), "Die neue Kategorienzahl muss größer als die bisherige sein.")
        Dim newNetwork As New NeuralNetwork({48, 24, 12, capacity}, Nothing)
        Dim oldParameters = Network.GetParameters(), newParameters = newNetwork.GetParameters()
        ' The old values fill the start of the new parameter array, and the rest keep the new
        ' network's random values.
        Array.Copy(oldParameters, newParameters, oldParameters.Length)
        newNetwork.SetParameters(newParameters) : newNetwork.ClearActivations()
        ' Every widened target is built before the network is swapped, so samples and network
        ' change together at the end.
        Dim targets As New List(Of Double())(_samples.Count)
        For Each sample In _samples
            ' New output slots get a target of 0, so existing samples count as not belonging to
            ' the new categories.
            Dim extended(capacity - 1) As Double
            Array.Copy(sample.Target, extended, sample.Target.Length)
            targets.Add(extended)
        Next
        Network = newNetwork
        For i = 0 To _samples.Count - 1
            _samples(i).Target = targets(i)
        Next
        LastLoss = Nothing
    End Sub
    Public Sub Reset(Optional categoryCapacity As Integer? = Nothing)
        Dim capacity = If(categoryCapacity, Me.CategoryCapacity)
        ValidateCapacity(capacity)
        ' With the same capacity the existing network is kept and only its weights are randomized.
        If capacity = Me.CategoryCapacity Then
            Network.RandomizeWeights()
        Else
            Network = New NeuralNetwork({48, 24, 12, capacity}, Nothing)
        End If
        _samples.Clear() : _samplesByWord.Clear() : _categories.Clear() : CompletedEpochs = 0 : LastLoss = Nothing : RequiresRetraining = False
    End Sub
End Class
