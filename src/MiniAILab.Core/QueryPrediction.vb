' Holds one query's output probabilities, one per category slot. Each category counts as matched
' on its own once it reaches RecognitionThreshold, and WinnerIndex still picks out the single
' highest output.
Option Strict On
Option Explicit On
Option Infer Off

''' <summary>N-zu-1-Ergebnis: jede Kategorie ist unabhängig aktiv oder inaktiv.</summary>
Public NotInheritable Class QueryPrediction
    Public Const RecognitionThreshold As Double = 0.5
    Public ReadOnly Property Word As String
    Public ReadOnly Property Probabilities As Double()
    Public ReadOnly Property IsKnownWord As Boolean
    Public Sub New(word As String, probabilities As Double(), Optional isKnownWord As Boolean = False)
        ' The copy keeps later changes to the caller's array from altering the prediction.
        Me.Word = word : Me.Probabilities = CType(probabilities.Clone(), Double())
        Me.IsKnownWord = isKnownWord
    End Sub
    Public ReadOnly Property WinnerIndex As Integer
        Get
            Return Array.IndexOf(Probabilities, Probabilities.Max())
        End Get
    End Property
    Public Function MatchedIndices(categoryCount As Integer) As Integer()
        If categoryCount < 0 OrElse categoryCount > Probabilities.Length Then Throw New ArgumentOutOfRangeException(NameOf(categoryCount))
        ' Only the first categoryCount outputs are checked. Probabilities [0.7, 0.2, 0.5] with a
        ' count of 3 give [0, 2], because 0.5 meets the threshold.
        Return Enumerable.Range(0, categoryCount).Where(Function(index) Probabilities(index) >= RecognitionThreshold).ToArray()
    End Function
End Class
