' Pairs a discipline with one moment's efficacy evaluation.
Imports SUBSONIC

Public Class DL54_AvaliacaoDisciplina
    Public Property Disciplina As DL54_Disciplina
    Public Property Avaliacao As DL54_AvaliacaoMedidasMomento
End Class
