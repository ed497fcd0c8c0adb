' Saves a training session and its settings as JSON and rebuilds them, checking every field on the
' way back in. Save builds a BrainDocument from the session and runs it through Restore before
' touching the disk, so a document that Load would reject is never written. The JSON goes to a
' uniquely named temporary file, which then replaces or becomes the target. Load checks the file
' size, deserializes, and passes the result to the same Restore. Restore validates the version,
' topology, categories, samples and settings, then replays every sample into a fresh
' TrainingSession through AddSample. Format 1 stores one category name per sample; later formats
' store indices into Categories.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json


<DataContract> Public NotInheritable Class LabSettings
    ''' <summary>
    ''' Upper bound for Speed in ValidateSettings, which accepts 0 up to this value.
    ''' </summary>
    Public Const RealtimeSpeed As Integer = 3

    <DataMember(IsRequired:=True)> Public Property LearningRate As Double = 0.03
    <DataMember(IsRequired:=True)> Public Property EpochsPerRun As Integer = 1000
    <DataMember(IsRequired:=True)> Public Property Speed As Integer = 1
    <DataMember(IsRequired:=True)> Public Property QueryWord As String = String.Empty
    <DataMember(IsRequired:=True)> Public Property TrainingWord As String = String.Empty
    <DataMember(IsRequired:=True)> Public Property CategoryText As String = String.Empty
End Class
''' <summary>
''' Format 1 fills only Category, and later formats fill only CategoryIndices. EmitDefaultValue
''' False leaves the null one out of the JSON, and Restore rejects a sample that has the wrong one
''' set for its version.
''' </summary>
<DataContract> Public NotInheritable Class SavedSample
    <DataMember(IsRequired:=True)> Public Property Word As String
    <DataMember(EmitDefaultValue:=False)> Public Property Category As String
    <DataMember(EmitDefaultValue:=False)> Public Property CategoryIndices As Integer()
End Class
''' <summary>
''' Order fixes the member order in the JSON. RequiresRetraining is the only member that is not
''' IsRequired, so a document without it still deserializes and reads as False.
''' </summary>
<DataContract> Public NotInheritable Class BrainDocument
    <DataMember(IsRequired:=True, Order:=0)> Public Property FormatVersion As Integer
    <DataMember(IsRequired:=True, Order:=1)> Public Property EncoderVersion As Integer
    <DataMember(IsRequired:=True, Order:=2)> Public Property LayerSizes As Integer()
    <DataMember(IsRequired:=True, Order:=3)> Public Property Categories As String()
    <DataMember(IsRequired:=True, Order:=4)> Public Property Samples As SavedSample()
    ''' <summary>
    ''' Flat weight array from NeuralNetwork.GetParameters; Restore passes it unchanged to
    ''' SetParameters.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=5)> Public Property Parameters As Double()
    <DataMember(IsRequired:=True, Order:=6)> Public Property CompletedEpochs As Integer
    <DataMember(IsRequired:=True, Order:=7)> Public Property LastLoss As Double?
    <DataMember(IsRequired:=True, Order:=8)> Public Property Settings As LabSettings
    <DataMember(Order:=9)> Public Property RequiresRetraining As Boolean
End Class
''' <summary>
''' Returned by Load and Restore. The Friend constructor means only this library can create one.
''' </summary>
Public NotInheritable Class LoadedBrain
    Public ReadOnly Property Session As TrainingSession
    Public ReadOnly Property Settings As LabSettings
    Friend Sub New(session As TrainingSession, settings As LabSettings)
        Me.Session = session
        Me.Settings = settings
    End Sub
End Class
Public NotInheritable Class SessionStorage
    ''' <summary>
    ''' Written into every new document; Restore accepts versions 1 up to this value.
    ''' </summary>
    Public Const FormatVersion As Integer = 3

    ' Bewusst großzügig, damit die bisherigen Sicherungen beim Update unabhängig
    ' von der Kategorienzahl weiterhin geöffnet werden können.
    Private Const MaximumFileBytes As Integer = 5 * 1024 * 1024

    Private Sub New()
    End Sub
    Public Shared Function CreateDocument(session As TrainingSession, settings As LabSettings) As BrainDocument
        If session Is Nothing Then Throw New ArgumentNullException(NameOf(session))
        ' Each sample's categories are written as their positions in session.Categories, so a
        ' sample in the first and third category becomes [0, 2]. EncoderVersion is fixed at 1, the
        ' only value Restore accepts. The settings object is stored as the same reference.
        Return New BrainDocument With {.FormatVersion = FormatVersion, .EncoderVersion = 1, .LayerSizes = session.Network.Sizes, .Categories = session.Categories.ToArray(), .Samples = session.Samples.Select(Function(sample) New SavedSample With {.Word = sample.Word, .CategoryIndices = sample.Categories.Select(Function(category) session.Categories.IndexOf(category)).ToArray()}).ToArray(), .Parameters = session.Network.GetParameters(), .CompletedEpochs = session.CompletedEpochs, .LastLoss = session.LastLoss, .Settings = settings, .RequiresRetraining = session.RequiresRetraining}
    End Function
    Public Shared Sub Save(path As String, session As TrainingSession, settings As LabSettings)
        ' The round trip throws on anything Load would refuse, before any file is created, so an
        ' existing save stays as it was.
        Dim document = CreateDocument(session, settings) : Dim restoredSession = Restore(document)
        ' Uses the loss that Restore recomputes, so the file holds the value a later Load will
        ' produce. With no samples Restore computes no loss, and the stored loss becomes Nothing.
        If document.LastLoss.HasValue Then document.LastLoss = restoredSession.Session.LastLoss
        Dim targetPath = IO.Path.GetFullPath(path)
        Directory.CreateDirectory(IO.Path.GetDirectoryName(targetPath))
        ' The GUID suffix gives a unique name in the target directory. With CreateNew the open
        ' fails instead of overwriting a file that already has that name.
        Dim temporaryPath = $"{targetPath}.{Guid.NewGuid():N}.tmp"
        Try
            Using stream As New FileStream(temporaryPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                Dim serializer As New DataContractJsonSerializer(GetType(BrainDocument))
                serializer.WriteObject(stream, document)
                ' The size is known only after writing. Throwing here jumps to Finally, which
                ' deletes the temporary file and leaves the target untouched. The limit is the
                ' same one Load enforces.
                If stream.Length > MaximumFileBytes Then Throw New InvalidDataException("Der gespeicherte Stand ist zu groß (maximal 5 MB).")
                ' Flush(True) pushes the data to disk before the file is swapped in.
                stream.Flush(True)
            End Using
            If File.Exists(targetPath) Then
                ' The previous save is kept as a .bak file next to the target; True ignores errors
                ' in merging file metadata.
                File.Replace(temporaryPath, targetPath, targetPath & ".bak", True)
            Else
                File.Move(temporaryPath, targetPath)
            End If
        Finally
            ' After a successful Replace or Move the temporary file is gone, so this only removes
            ' leftovers from a failed save.
            If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
        End Try
    End Sub
    Public Shared Function Load(path As String) As LoadedBrain
        Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' Rejects empty and oversized files before the serializer reads anything.
            If stream.Length = 0 OrElse stream.Length > MaximumFileBytes Then _
                Throw New InvalidDataException("Die Datei ist leer oder größer als 5 MB.")
            Dim serializer As New DataContractJsonSerializer(GetType(BrainDocument))
            Return Restore(DirectCast(serializer.ReadObject(stream), BrainDocument))
        End Using
    End Function
    Public Shared Function Restore(document As BrainDocument) As LoadedBrain
        If document Is Nothing Then Throw New InvalidDataException("Kein Gehirn in der Datei gefunden.")
        If document.FormatVersion < 1 OrElse document.FormatVersion > FormatVersion OrElse document.EncoderVersion <> 1 Then _
            Throw New InvalidDataException("Dateiformat oder Wort-Encoding dieser Datei wird nicht unterstützt.")
        ' The shape must be exactly 48, 24, 12, N with N from 1 to MaximumCategories, the only
        ' shape the TrainingSession constructor builds.
        If document.LayerSizes Is Nothing OrElse document.LayerSizes.Length <> 4 OrElse document.LayerSizes(0) <> 48 OrElse document.LayerSizes(1) <> 24 OrElse document.LayerSizes(2) <> 12 OrElse document.LayerSizes(3) < 1 OrElse document.LayerSizes(3) > TrainingSession.MaximumCategories Then _
            Throw New InvalidDataException("Die Netzstruktur passt nicht zu dieser Anwendung (48 → 24 → 12 → 1–99).")
        ' Files from formats 1 and 2 always had eight outputs.
        If document.FormatVersion < 3 AndAlso document.LayerSizes(3) <> 8 Then _
            Throw New InvalidDataException("Alte Gehirndateien müssen acht Ausgänge besitzen.")
        ' With the file's output count, CategoryCapacity equals LayerSizes(3). The random weights
        ' from a Nothing seed are overwritten by SetParameters further down.
        Dim session As New TrainingSession(Nothing, document.LayerSizes(3))
        If document.Categories Is Nothing OrElse document.Categories.Length > session.CategoryCapacity Then Throw New InvalidDataException("Ungültige Kategorienliste.")
        Dim categorySet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each category In document.Categories
            ' Names must be non-blank, already trimmed, at most 24 characters, and unique ignoring
            ' case, so "Tier" and "tier" together are rejected. These are the same rules AddSample
            ' applies when it matches names.
            If String.IsNullOrWhiteSpace(category) OrElse category.Length > 24 OrElse category <> category.Trim() OrElse Not categorySet.Add(category) Then _
                Throw New InvalidDataException("Ungültige oder doppelte Kategorie.")
        Next
        If document.Samples Is Nothing OrElse document.Samples.Length > TrainingSession.MaximumSamples Then Throw New InvalidDataException("Ungültige Trainingsliste (maximal 10.000 Beispiele).")
        ' The upper limit leaves room for a run of up to 100000 epochs, the EpochsPerRun maximum,
        ' before the counter could overflow.
        If document.CompletedEpochs < 0 OrElse document.CompletedEpochs > Integer.MaxValue - 100000 Then Throw New InvalidDataException("Ungültige Epochenzahl.")
        If document.LastLoss.HasValue AndAlso (Not MathHelpers.IsFinite(document.LastLoss.Value) OrElse document.LastLoss.Value < 0) Then Throw New InvalidDataException("Ungültiger Loss.")
        ' Categories are restored before any sample. That way AddSample finds each name at its
        ' saved index instead of appending names in the order samples mention them.
        ValidateSettings(document.Settings) : session.RestoreMetadata(document.Categories, document.CompletedEpochs)
        ' Uses the same normalized, ordinal key as the session's word dictionary. A duplicate
        ' would otherwise be silently merged by AddSample instead of rejected.
        Dim words As New HashSet(Of String)(StringComparer.Ordinal)
        For Each saved In document.Samples
            If saved Is Nothing Then Throw New InvalidDataException("Ein Trainingsbeispiel fehlt.")
            If Not words.Add(WordEncoder.Normalize(saved.Word)) Then Throw New InvalidDataException("Ein Trainingswort ist mehrfach vorhanden.")
            If document.FormatVersion = 1 Then
                If saved.Category Is Nothing OrElse Not categorySet.Contains(saved.Category) OrElse saved.CategoryIndices IsNot Nothing Then _
                    Throw New InvalidDataException("Ungültige Kategorie im alten Dateiformat.")
                session.AddSample(saved.Word, saved.Category)
            Else
                ' Indices must be present and non-empty, with no more entries than there are
                ' output slots, and Category must be absent.
                If saved.Category IsNot Nothing OrElse saved.CategoryIndices Is Nothing OrElse saved.CategoryIndices.Length = 0 OrElse saved.CategoryIndices.Length > session.CategoryCapacity Then _
                    Throw New InvalidDataException("Ungültige Mehrfachzuordnung.")
                Dim indices As New HashSet(Of Integer)()
                For Each index In saved.CategoryIndices
                    If index < 0 OrElse index >= document.Categories.Length OrElse Not indices.Add(index) Then _
                        Throw New InvalidDataException("Unbekannter oder doppelter Kategorieplatz.")
                    ' The first call creates the sample and later calls add further categories to
                    ' it. Indices [0, 2] give two calls and one sample in both categories.
                    session.AddSample(saved.Word, document.Categories(index))
                Next
            End If
        Next
        ' Runs after all the samples and before the loss evaluation, so EvaluateLoss uses the
        ' saved weights, not the random ones.
        session.Network.SetParameters(document.Parameters)
        ' A format 1 file that has samples always has to be trained again.
        session.RequiresRetraining = document.RequiresRetraining OrElse (document.FormatVersion = 1 AndAlso session.Samples.Count > 0)
        ' AddSample has cleared LastLoss, so the loss is recomputed from the restored weights
        ' instead of trusting the stored number. This happens only if the file recorded a loss.
        If document.LastLoss.HasValue AndAlso session.Samples.Count > 0 Then session.EvaluateLoss()
        Return New LoadedBrain(session, document.Settings)
    End Function
    ''' <summary>
    ''' Allowed ranges: learning rate 0.001 to 1 and finite, epochs per run 1 to 100000, speed 0 to
    ''' RealtimeSpeed. The text fields must be non-null, with the query at most
    ''' QueryEngine.MaximumQueryLength characters, the training word at most 64 and the category at
    ''' most 24.
    ''' </summary>
    Private Shared Sub ValidateSettings(settings As LabSettings)
        If settings Is Nothing Then Throw New InvalidDataException("Die Einstellungen fehlen.")
        If (Not MathHelpers.IsFinite(settings.LearningRate)) OrElse settings.LearningRate < 0.001 OrElse settings.LearningRate > 1 Then _
            Throw New InvalidDataException("Ungültige Lernrate.")
        If settings.EpochsPerRun < 1 OrElse settings.EpochsPerRun > 100000 OrElse settings.Speed < 0 OrElse
           settings.Speed > LabSettings.RealtimeSpeed Then _
            Throw New InvalidDataException("Ungültige Trainingseinstellungen.")
        If settings.QueryWord Is Nothing OrElse settings.QueryWord.Length > QueryEngine.MaximumQueryLength OrElse settings.TrainingWord Is Nothing OrElse settings.TrainingWord.Length > 64 OrElse settings.CategoryText Is Nothing OrElse settings.CategoryText.Length > 24 Then _
            Throw New InvalidDataException("Ungültige Eingabefelder.")
    End Sub
End Class
