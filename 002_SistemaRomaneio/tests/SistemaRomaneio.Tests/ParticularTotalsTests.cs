using Microsoft.Extensions.DependencyInjection;
using SistemaRomaneio.Data;
using SistemaRomaneio.Models;
using Xunit;

namespace SistemaRomaneio.Tests;

public class ParticularTotalsTests
{
    [Fact]
    public async Task SavedParticular_NetsTheFundoRuralAndChargesFreightPerSack()
    {
        using var factory = new RomaneioWebFactory();
        var database = factory.Services.GetRequiredService<RomaneioDatabase>();
        await database.AddProdutorAsync(new Produtor { Nome = "Produtor FR", FundoRuralPercentual = 2m });
        var particular = new ParticularOnline
        {
            Cliente = "Cliente",
            Vendedor = "Ana",
            ValorFrete = 1.5m,
            ValorNotaFiscal = 1000m,
            FundoRuralFlag = "Com fundo rural",
            Itens =
            {
                new ParticularOnlineItem { Produtor = "Produtor FR", Variedade = "AGATA", Classificacao = "ESPECIAL", TipoSacaria = "SC-25", Quantidade = 40m, ValorUnitario = 25m },
                // A blank row of the form counts for nothing.
                new ParticularOnlineItem { Quantidade = 7m, ValorUnitario = 9m }
            }
        };

        var id = await database.SaveParticularOnlineAsync(particular);

        // Items 40 x 25 = 1000; fundo rural 2% of the whole invoice = 20; freight 1,50 x 40 = 60.
        var resumo = Assert.Single(await database.GetParticularesResumoAsync(), item => item.Id == id);
        Assert.Equal(20m, resumo.FundoRural);
        Assert.Equal(1040m, resumo.TotalGeral);
        var lancamentos = await database.GetFluxoCaixaLancamentosAsync("Todos");
        var receber = Assert.Single(lancamentos, item => item.Origem == "ParticularProdutos");
        Assert.Equal(980m, receber.Valor);
        Assert.Equal(20m, receber.Descontos);
        Assert.Equal(60m, Assert.Single(lancamentos, item => item.Origem == "ParticularFrete").Valor);
    }
}
