Imports System.IO
Imports MiniAILab.Core
Imports Xunit

Public Class StorageTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path, so tests share no files; Dispose
    ''' deletes it with its contents.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "MiniAILabTests" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
    End Sub

    Private Shared Function TrainedDemo() As TrainingSession
        Dim session As New TrainingSession(1)
        session.AddDemoData()
        ' This gives an existing word a second category, so saving must keep several categories
        ' per sample.
        session.AddSample("Hund", "Haustier")
        ' Twenty epochs keep setup fast; the tests need changed weights, not good answers.
        Training.Run(session, 20)
        Return session
    End Function

    <Fact>
    Public Sub SavedBrainLoadsWithTheSameAnswersAndKeepsABackup()
        Dim session = TrainedDemo()
        Dim settings As New LabSettings With {.LearningRate = 0.05, .EpochsPerRun = 200, .Speed = 3, .QueryWord = "Hund, Auto", .TrainingWord = "Maus", .CategoryText = "Tier"}
        ' The subfolder does not exist yet, so Save is expected to create it.
        Dim brainPath = Path.Combine(_folder, "sub", "Gehirn.json")
        SessionStorage.Save(brainPath, session, settings)
        Dim loaded = SessionStorage.Load(brainPath)
        Assert.Equal(session.Categories, loaded.Session.Categories)
        ' Words and categories are compared as "word:cat1+cat2" strings, which also checks the
        ' order of the categories.
        Assert.Equal(session.Samples.Select(Function(sample) sample.Word & ":" & String.Join("+", sample.Categories)),
                     loaded.Session.Samples.Select(Function(sample) sample.Word & ":" & String.Join("+", sample.Categories)))
        ' Equal probabilities for the same word show that the parameters survive the round trip
        ' exactly.
        Assert.Equal(Probabilities(session, "Hund"), Probabilities(loaded.Session, "Hund"))
        Assert.Equal(20, loaded.Session.CompletedEpochs)
        Assert.Equal(session.LastLoss.Value, loaded.Session.LastLoss.Value, 12)
        Assert.False(loaded.Session.RequiresRetraining)
        Assert.Equal({0.05, 200, 3}, {loaded.Settings.LearningRate, loaded.Settings.EpochsPerRun, loaded.Settings.Speed})
        Assert.Equal({"Hund, Auto", "Maus", "Tier"}, {loaded.Settings.QueryWord, loaded.Settings.TrainingWord, loaded.Settings.CategoryText})

        ' The bytes of the first save are kept to compare with the backup made by the second save.
        Dim firstSave = File.ReadAllBytes(brainPath)
        session.RemoveSample("Maus")
        SessionStorage.Save(brainPath, session, settings)
        ' Saving over an existing file must leave the previous content byte for byte in a .bak
        ' file beside it.
        Assert.Equal(firstSave, File.ReadAllBytes(brainPath & ".bak"))
        ' After "Maus" is removed, 15 of the 16 samples remain, so the load reads the new save and
        ' not the backup.
        Assert.Equal(15, SessionStorage.Load(brainPath).Session.Samples.Count)
        ' Only the file and its backup remain, so saving leaves no other files in the folder.
        Assert.Equal({"Gehirn.json", "Gehirn.json.bak"}, Directory.GetFiles(Path.GetDirectoryName(brainPath)).Select(AddressOf Path.GetFileName).OrderBy(Function(name) name))
    End Sub

    <Fact>
    Public Sub DamagedOrOversizedFilesAreRefused()
        Dim document = SessionStorage.CreateDocument(TrainedDemo(), New LabSettings())
        ' Dropping one parameter makes the count wrong, and Restore must refuse the document.
        document.Parameters = document.Parameters.Skip(1).ToArray()
        Assert.Throws(Of ArgumentException)(Function() SessionStorage.Restore(document))

        Directory.CreateDirectory(_folder)
        Dim big = Path.Combine(_folder, "gross.json")
        ' VB array bounds are inclusive, so this writes 5 × 1024 × 1024 + 1 bytes, one more than 5
        ' MiB.
        File.WriteAllBytes(big, New Byte(5 * 1024 * 1024) {})
        Assert.Throws(Of InvalidDataException)(Function() SessionStorage.Load(big))
        Dim empty = Path.Combine(_folder, "leer.json")
        File.WriteAllText(empty, "")
        ' An empty file is refused with the same exception type as an oversized one.
        Assert.Throws(Of InvalidDataException)(Function() SessionStorage.Load(empty))
        Dim broken = Path.Combine(_folder, "kaputt.json")
        File.WriteAllText(broken, "{""FormatVersion"":3,")
        ' Truncated JSON must surface as a serialization error; ThrowsAny also accepts derived
        ' exception types.
        Assert.ThrowsAny(Of Runtime.Serialization.SerializationException)(Function() SessionStorage.Load(broken))
    End Sub

    <Fact>
    Public Sub FormatOneLoadsAndAsksForRetraining()
        ' In format 1, each sample has a single Category, and this layout has eight output slots.
        Dim document As New BrainDocument With {
            .FormatVersion = 1, .EncoderVersion = 1, .LayerSizes = {48, 24, 12, 8}, .Categories = {"Tier", "Farbe"},
            .Samples = {New SavedSample With {.Word = "Hund", .Category = "Tier"}, New SavedSample With {.Word = "Rot", .Category = "Farbe"}},
            .Parameters = New NeuralNetwork({48, 24, 12, 8}, 1).GetParameters(), .CompletedEpochs = 7, .LastLoss = 0.5, .Settings = New LabSettings()}
        Dim loaded = SessionStorage.Restore(document)
        Assert.True(loaded.Session.RequiresRetraining)
        ' The capacity is expected to follow the last layer size, 8.
        Assert.Equal(8, loaded.Session.CategoryCapacity)
        ' The single Category of each saved sample becomes that sample's category list.
        Assert.Equal({"Farbe"}, loaded.Session.Samples(1).Categories)
        Assert.Equal(loaded.Session.EvaluateLoss(), loaded.Session.LastLoss.Value)
        ' One finished epoch clears the retraining flag.
        loaded.Session.FinishEpoch()
        Assert.False(loaded.Session.RequiresRetraining)

        document.FormatVersion = 2
        document.LayerSizes = {48, 24, 12, 16}
        ' Format 2 is refused with a 16-slot layout, and so is the unknown format 4.
        Assert.Throws(Of InvalidDataException)(Function() SessionStorage.Restore(document))
        document.FormatVersion = 4
        Assert.Throws(Of InvalidDataException)(Function() SessionStorage.Restore(document))
    End Sub
End Class
