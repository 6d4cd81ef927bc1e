Public Class AvaliacaoMedidasServiceTests
    Inherits Escola

    <Fact>
    Public Sub SavedRatingsAreListedPerSubject()
        AddTurma(1, "A", 7)
        AddOferta(100, 1, 5, "MAT")
        AddAluno(1, "Rui", 1, 2)
        AddAluno(2, "Ana", 1, 1)
        AddProcesso(1, True, #10/1/2024#, 1)
        AddProcesso(2, True, #10/1/2024#, 2)

        Dim saved = DL54_AvaliacaoMedidasService.SaveAvaliacoesMedidas(AppItem.Regular, AnoLetivo, New List(Of DL54_AvaliacaoAlunoDisciplinaMomento) From {
            Avaliar(1, 1, 7, 5, 11, DL54_AvaliacaoMedidas.Eficazes, "bem"),
            Avaliar(2, 1, 7, 5, 11, DL54_AvaliacaoMedidas.NadaEficazes)}, "prof", "127.0.0.1")

        Dim lista = DL54_AvaliacaoMedidasService.GetAvaliacoesPorDisciplina(AppItem.Regular, AnoLetivo, 1, 5, {100}.ToList, 0, 1, 7, Periodos, Periodos(0), False)

        Assert.True(saved.IsValid)
        Assert.Equal({"Ana", "Rui"}, lista.Select(Function(x) x.Aluno.Nome))
        Assert.Equal(DL54_AvaliacaoMedidas.NadaEficazes, lista(0).Avaliacoes(0).EficaciaMedidas)
        Assert.Equal(DL54_AvaliacaoMedidas.Eficazes, lista(1).Avaliacoes(0).EficaciaMedidas)
        Assert.Equal("bem", lista(1).Avaliacoes(0).Obs)
        Assert.Equal(3, lista(1).Avaliacoes.Count)
    End Sub
End Class
