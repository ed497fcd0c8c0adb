Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

''' <summary>Ein Trainingswort mit seinen Kategorien; Target hat einen Eintrag je Ausgang.</summary>
Public NotInheritable Class TrainingSample
    Private ReadOnly _categories As New List(Of String)()
    Public Property Word As String
    Public Property Input As Double()
    Public Property Target As Double()

    ''' <summary>The names in the order they were added.</summary>
    Public ReadOnly Property Categories As ReadOnlyCollection(Of String)
        Get
            Return _categories.AsReadOnly()
        End Get
    End Property

    Public Sub AddCategory(name As String, index As Integer)
        Target(index) = 1.0
        If Not _categories.Contains(name) Then _categories.Add(name)
    End Sub
End Class
