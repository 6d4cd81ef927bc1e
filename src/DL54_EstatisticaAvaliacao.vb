''' <summary>
''' Holds four auto-properties (Aluno, Turma, Disciplina, Avaliacao) with no logic; each stays
''' Nothing until set.
''' </summary>
Public Class DL54_EstatisticaAvaliacao

    Public Property Aluno As DL54_Aluno

    Public Property Turma As DL54_Turma

    Public Property Disciplina As DL54_DisciplinaSimplesComNome

    Public Property Avaliacao As DL54_AvaliacaoMedidasMomento
    
End Class
