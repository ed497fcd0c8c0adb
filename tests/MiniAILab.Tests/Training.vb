Imports MiniAILab.Core

''' <summary>Trains a session the way MainForm.TrainingTick does.</summary>
Friend Module Training
    ''' <summary>
    ''' Each epoch trains every sample once in shuffled order and then calls FinishEpoch; the loss
    ''' is evaluated once at the end, so LastLoss holds a value for the tests that read it.
    ''' </summary>
    Public Sub Run(session As TrainingSession, epochs As Integer, Optional rate As Double = 0.03)
        For epoch = 1 To epochs
            For Each sample In session.ShuffledSamples()
                session.Network.Train(sample.Input, sample.Target, rate)
            Next
            session.FinishEpoch()
        Next
        session.EvaluateLoss()
    End Sub

    Public Function Probabilities(session As TrainingSession, word As String) As Double()
        ' Returns the probabilities of the query's first term.
        Return QueryEngine.Evaluate(word, session)(0).Probabilities
    End Function
End Module
