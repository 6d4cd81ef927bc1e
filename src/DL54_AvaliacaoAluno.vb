' Groups one student with that student's evaluations for each discipline.
Imports SUBSONIC

Public Class DL54_AvaliacaoAluno
    Public Property Aluno As DL54_Aluno
    Public Property Avaliacoes As New List(Of DL54_AvaliacaoDisciplina)
End Class
