''' <summary>
''' Holds one question, its answer and distractors, and its right, wrong and streak counts.
''' </summary>
Public Class question
    Public question As String
    Public answer As String
    Public timesRight As Short
    Public timesWrong As Short
    Public streak As Short
    Public Asked As Boolean
    Public qtype As Short
    Public distractors As String
End Class
