/*
 * Plain data classes for the site: romaneios (loads) with their item rows, the registries of
 * producers, clients, drivers, vehicles and users, cash-flow entries, withdrawals, and the
 * typed-in particular sale with its rows. Stored fields are set by whoever loads or saves them;
 * the expression-bodied totals are worked out again from the item lists on every read and are
 * never stored here. A Romaneio's totals add up its Itens, and a ParticularOnline's totals add up
 * only its complete rows. Report and summary classes carry figures already computed elsewhere.
 */
using System.ComponentModel.DataAnnotations;

namespace SistemaRomaneio.Models;

/// <summary>
/// One load note; its quantity, weight and money totals all derive from Itens, so a romaneio read
/// without its items reports zero for each of them.
/// </summary>
public class Romaneio
{
    public int Id { get; set; }
    public string Numero { get; set; } = string.Empty;
    /// <summary>
    /// The default is the local date at the moment the object is built, not when it is saved.
    /// </summary>
    public DateOnly Data { get; set; } = DateOnly.FromDateTime(DateTime.Today);
    public string Produtor { get; set; } = string.Empty;
    public string Motorista { get; set; } = string.Empty;
    public string Placa { get; set; } = string.Empty;
    public string Origem { get; set; } = string.Empty;
    public string Destino { get; set; } = string.Empty;
    public string Variedade { get; set; } = "Batata";
    public string Safra { get; set; } = string.Empty;
    public string Transportadora { get; set; } = string.Empty;
    public string Comprador { get; set; } = string.Empty;
    public string Vendedor { get; set; } = string.Empty;
    public decimal ValorPagoProdutor { get; set; }
    public string PedidoNota { get; set; } = string.Empty;
    public string Contato { get; set; } = string.Empty;
    public string Telefone { get; set; } = string.Empty;
    public string Status { get; set; } = "Aberto";
    public string Observacoes { get; set; } = string.Empty;
    public DateTime CreatedAt { get; set; }
    /// <summary>
    /// Starts empty and is never null unless a caller assigns null, in which case every total below
    /// throws.
    /// </summary>
    public List<RomaneioItem> Itens { get; set; } = new();

    /// <summary>
    /// Sums run on each access. Example: items of 10 and 2.5 sacks give 12.5.
    /// </summary>
    public decimal QuantidadeTotal => Itens.Sum(item => item.Quantidade);
    /// <summary>
    /// Each item's own PesoTotalKg is quantity times unit weight, so this sums products, for
    /// example 10 × 50 + 2 × 60 = 620 kg.
    /// </summary>
    public decimal PesoTotalKg => Itens.Sum(item => item.PesoTotalKg);
    public decimal ValorTotal => Itens.Sum(item => item.ValorTotal);

    /// <summary>
    /// ValorPagoProdutor is a per-sack rate, so the producer's total follows the quantity.
    /// </summary>
    public decimal ValorPagoProdutorTotal => ValorPagoProdutor * QuantidadeTotal;
    /// <summary>
    /// What remains for the seller once the producer is paid. Example: 10 sacks at 25.50 give
    /// ValorTotal 255, a rate of 20 gives 200 to the producer, leaving 55; a producer rate above
    /// the item value makes it negative.
    /// </summary>
    public decimal ValorVendedor => ValorTotal - ValorPagoProdutorTotal;

    /// <summary>
    /// Null while there is no quantity to average over.
    /// </summary>
    public decimal? ValorMedioQuantidade => QuantidadeTotal > 0 ? ValorTotal / QuantidadeTotal : null;
}

/// <summary>
/// One row of a romaneio, tied to it by RomaneioId; the Display names give the form labels.
/// </summary>
public class RomaneioItem
{
    public int Id { get; set; }
    public int RomaneioId { get; set; }
    public string Lote { get; set; } = string.Empty;
    public string Produtor { get; set; } = string.Empty;
    [Display(Name = "Classificação")]
    public string Classificacao { get; set; } = "Comercial";
    [Display(Name = "Embalagem")]
    public string TipoEmbalagem { get; set; } = "Saco 50 kg";
    public decimal Quantidade { get; set; }
    [Display(Name = "Peso unitário (kg)")]
    public decimal PesoUnitarioKg { get; set; }
    [Display(Name = "Valor por quantidade")]
    public decimal ValorQuantidade { get; set; }
    [Display(Name = "Observações")]
    public string Observacoes { get; set; } = string.Empty;

    /// <summary>
    /// Example: 12.75 sacks of 50 kg give 637.5 kg.
    /// </summary>
    public decimal PesoTotalKg => Quantidade * PesoUnitarioKg;
    /// <summary>
    /// Example: 10 sacks at 25.50 give 255.00.
    /// </summary>
    public decimal ValorTotal => Quantidade * ValorQuantidade;
}

/// <summary>
/// A registered producer; only Nome is required by validation.
/// </summary>
public class Produtor
{
    public int Id { get; set; }
    [Required(ErrorMessage = "Informe o nome do produtor.")]
    public string Nome { get; set; } = string.Empty;
    public string Documento { get; set; } = string.Empty;
    public string Telefone { get; set; } = string.Empty;
    public string Cidade { get; set; } = string.Empty;
    /// <summary>
    /// A running money balance kept with the producer, stored as entered.
    /// </summary>
    public decimal Credito { get; set; }
    /// <summary>
    /// A percentage such as 1.5 for 1.5%, not a fraction; the particular sale uses it for the fundo
    /// rural discount.
    /// </summary>
    public decimal FundoRuralPercentual { get; set; }
    public string Observacoes { get; set; } = string.Empty;
    /// <summary>
    /// New records start active; deactivating keeps the row but drops it from lists that ask only
    /// for active ones.
    /// </summary>
    public bool Ativo { get; set; } = true;
    public DateTime CriadoEm { get; set; }
}

/// <summary>
/// Unlike Produtor and Motorista, Nome carries no [Required], so validation accepts a blank client
/// name.
/// </summary>
public class Cliente
{
    public int Id { get; set; }
    public string Nome { get; set; } = string.Empty;
    public string Documento { get; set; } = string.Empty;
    public string Telefone { get; set; } = string.Empty;
    public string Cidade { get; set; } = string.Empty;
    public string Observacoes { get; set; } = string.Empty;
    public bool Ativo { get; set; } = true;
    public DateTime CriadoEm { get; set; }
}

public class Motorista
{
    public int Id { get; set; }
    [Required(ErrorMessage = "Informe o nome do motorista.")]
    public string Nome { get; set; } = string.Empty;
    public string Documento { get; set; } = string.Empty;
    public string Cnh { get; set; } = string.Empty;
    public string Categoria { get; set; } = string.Empty;
    public string Telefone { get; set; } = string.Empty;
    public string Cep { get; set; } = string.Empty;
    public string Cidade { get; set; } = string.Empty;
    public string Observacoes { get; set; } = string.Empty;
    public bool Ativo { get; set; } = true;
    public DateTime CriadoEm { get; set; }
}

/// <summary>
/// A vehicle by plate, with the freight carrier's contact and payment details kept on the same row.
/// </summary>
public class Veiculo
{
    public int Id { get; set; }
    public string Placa { get; set; } = string.Empty;
    public string Modelo { get; set; } = string.Empty;
    public string FreteiroNome { get; set; } = string.Empty;
    public string FreteiroDocumento { get; set; } = string.Empty;
    public string FreteiroTelefone { get; set; } = string.Empty;
    public string FreteiroCidade { get; set; } = string.Empty;
    public string FreteiroPix { get; set; } = string.Empty;
    public string FreteiroBanco { get; set; } = string.Empty;
    public string Observacoes { get; set; } = string.Empty;
    public bool Ativo { get; set; } = true;
    public DateTime CriadoEm { get; set; }
}

/// <summary>
/// A login account without its password, which is kept apart; Nome is what sellers are matched by,
/// and a null Perfil is read as "Vendedor" at sign-in.
/// </summary>
public class SistemaUsuario
{
    public int Id { get; set; }
    public string Usuario { get; set; } = string.Empty;
    public string Nome { get; set; } = string.Empty;
    public string? Perfil { get; set; } = "Vendedor";
    public bool Ativo { get; set; } = true;
    public DateTime CriadoEm { get; set; }
}

/// <summary>
/// A withdrawal taken against a producer's or seller's earnings; Tipo says which, and Nome names
/// the person.
/// </summary>
public class RetiradaPrestacao
{
    public int Id { get; set; }
    public DateOnly Data { get; set; } = DateOnly.FromDateTime(DateTime.Today);
    public string Tipo { get; set; } = "Produtor";
    public string Nome { get; set; } = string.Empty;
    public decimal Valor { get; set; }
    public string Observacoes { get; set; } = string.Empty;
    public DateTime CriadoEm { get; set; }
}

/// <summary>
/// One person's standing: Saldo is earned minus withdrawn, for example 0 earned and 50 withdrawn
/// gives -50.
/// </summary>
public class PrestacaoContaResumo
{
    public string Tipo { get; set; } = string.Empty;
    public string Nome { get; set; } = string.Empty;
    public decimal ValorGerado { get; set; }
    public decimal ValorRetirado { get; set; }
    public decimal Saldo => ValorGerado - ValorRetirado;
}

/// <summary>
/// One name and value pair of the cash-flow summary table.
/// </summary>
public class FluxoCaixaDashboardItem
{
    public string Indicador { get; set; } = string.Empty;
    public decimal Valor { get; set; }
}

/// <summary>
/// A cash-flow entry; Tipo defaults to "Entrada", Status to "Pendente" and Origem to "Manual" for
/// entries typed by hand.
/// </summary>
public class FluxoCaixaLancamento
{
    public int Id { get; set; }
    public DateOnly Data { get; set; } = DateOnly.FromDateTime(DateTime.Today);
    public string Tipo { get; set; } = "Entrada";
    public string Categoria { get; set; } = string.Empty;
    public string Pessoa { get; set; } = string.Empty;
    public string Descricao { get; set; } = string.Empty;
    public decimal Valor { get; set; }
    public DateOnly? DataVencimento { get; set; }
    public DateOnly? DataEfetiva { get; set; }
    public string FormaPagamento { get; set; } = string.Empty;
    public string Status { get; set; } = "Pendente";
    public string Carga { get; set; } = string.Empty;
    public decimal ValorBruto { get; set; }
    public decimal Descontos { get; set; }
    /// <summary>
    /// Stored as set; nothing here works it out from ValorBruto and Descontos.
    /// </summary>
    public decimal ValorLiquido { get; set; }
    public string Observacoes { get; set; } = string.Empty;
    public string Origem { get; set; } = "Manual";
    /// <summary>
    /// Id of the record the entry came from when Origem is not manual, with ReferenciaExibicao as
    /// the text to show for it.
    /// </summary>
    public int ReferenciaId { get; set; }
    public string ReferenciaExibicao { get; set; } = string.Empty;
    public DateTime CriadoEm { get; set; }
}

/// <summary>
/// A saved particular sale as listed, with totals already worked out and stored.
/// </summary>
public class ParticularResumo
{
    public int Id { get; set; }
    public string Numero { get; set; } = string.Empty;
    public DateOnly Data { get; set; }
    public string Cliente { get; set; } = string.Empty;
    public string Vendedor { get; set; } = string.Empty;
    public string Status { get; set; } = string.Empty;
    public decimal Sacos { get; set; }
    public decimal Mercadorias { get; set; }
    public decimal Frete { get; set; }
    public decimal FundoRural { get; set; }
    public decimal TotalGeral { get; set; }
}

/// <summary>
/// A sale ("particular") typed on the site. The totals count only the complete item rows, the ones
/// SaveParticularOnlineAsync stores.
/// </summary>
public class ParticularOnline
{
    /// <summary>
    /// Defaults to the local date when the form model is built.
    /// </summary>
    public DateOnly Data { get; set; } = DateOnly.FromDateTime(DateTime.Today);
    public DateOnly? Vencimento { get; set; }
    public string FormaPagamento { get; set; } = string.Empty;
    public string Cliente { get; set; } = string.Empty;
    public string Vendedor { get; set; } = string.Empty;
    public string Motorista { get; set; } = string.Empty;
    public string MotoristaCpf { get; set; } = string.Empty;
    public string Placa { get; set; } = string.Empty;
    public string Transportadora { get; set; } = string.Empty;
    public string PedidoNota { get; set; } = string.Empty;
    public decimal ValorFrete { get; set; }
    public decimal ValorNotaFiscal { get; set; }
    /// <summary>
    /// Only this text, trimmed and in any case, switches the discount on; UsaFundoRural reads it.
    /// </summary>
    public string FundoRuralFlag { get; set; } = "Sem fundo rural";
    public List<ParticularOnlineItem> Itens { get; set; } = new();

    /// <summary>
    /// The fundo rural discount that SaveParticularOnlineAsync works out from each producer's
    /// percentage; zero until it is saved.
    /// </summary>
    public decimal TotalFundoRural { get; set; }

    /// <summary>
    /// A null flag counts as empty, so it gives false; " COM FUNDO RURAL " gives true.
    /// </summary>
    public bool UsaFundoRural =>
        string.Equals((FundoRuralFlag ?? string.Empty).Trim(), "Com fundo rural", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Blank form rows are skipped. Example: rows of 10 × 60 and 20 × 30 with four blank rows give
    /// 1,200.00.
    /// </summary>
    public decimal TotalItens => Itens.Where(item => item.IsValid).Sum(item => item.Total);
    /// <summary>
    /// With the same rows this gives 30 sacks, which TotalFrete multiplies by the per-sack freight.
    /// </summary>
    public decimal TotalSacos => Itens.Where(item => item.IsValid).Sum(item => item.Quantidade);

    /// <summary>
    /// ValorFrete is a per-sack rate.
    /// </summary>
    public decimal TotalFrete => ValorFrete * TotalSacos;

    /// <summary>
    /// Items less the fundo rural, never below zero. Example: 1,200.00 − 7.50 = 1,192.50; a
    /// discount larger than the items gives 0.
    /// </summary>
    public decimal TotalMercadoriasLiquido => Math.Max(0, TotalItens - TotalFundoRural);
}

public class ParticularOnlineItem
{
    public string Produtor { get; set; } = string.Empty;
    public string Variedade { get; set; } = string.Empty;
    public string Classificacao { get; set; } = string.Empty;
    public string TipoSacaria { get; set; } = string.Empty;
    public decimal Quantidade { get; set; }
    public decimal PesoUnitarioKg { get; set; }
    public decimal ValorUnitario { get; set; }

    /// <summary>
    /// Counted for every row, complete or not; the sale's totals filter with IsValid first.
    /// </summary>
    public decimal Total => Quantidade * ValorUnitario;

    /// <summary>
    /// A row is complete with a producer, variety, class, sack type and a positive quantity; blank
    /// rows of the form are not.
    /// </summary>
    public bool IsValid =>
        !string.IsNullOrWhiteSpace(Produtor) &&
        !string.IsNullOrWhiteSpace(Variedade) &&
        !string.IsNullOrWhiteSpace(Classificacao) &&
        !string.IsNullOrWhiteSpace(TipoSacaria) &&
        Quantidade > 0;
}

/// <summary>
/// A receipt of product from a producer; units default to sacks of 50 kg, and the kilogram, balance
/// and washing figures are stored as given, not derived from Quantidade.
/// </summary>
public class ProdutoRecebido
{
    public int Id { get; set; }
    public DateOnly DataRecebimento { get; set; } = DateOnly.FromDateTime(DateTime.Today);
    public string Produtor { get; set; } = string.Empty;
    public string Lote { get; set; } = string.Empty;
    public string TipoUnidade { get; set; } = "Sacas";
    public decimal Quantidade { get; set; }
    public decimal PesoUnitarioKg { get; set; } = 50;
    public string Motorista { get; set; } = string.Empty;
    public string Veiculo { get; set; } = string.Empty;
    public decimal ValorFreteRoca { get; set; }
    public decimal ValorSacaProdutor { get; set; }
    public decimal QuantidadeKg { get; set; }
    public decimal SaldoKg { get; set; }
    public decimal MediaSacasPorBag { get; set; }
    public decimal BagsLavados { get; set; }
    public decimal SacosProduzidos { get; set; }
    public DateTime CriadoEm { get; set; }
}

/// <summary>
/// One line of a producer's running account; Movimento and SaldoAtualProdutor arrive already
/// computed.
/// </summary>
public class ContaCorrenteProdutorItem
{
    public int Id { get; set; }
    public DateOnly Data { get; set; }
    public string Produtor { get; set; } = string.Empty;
    public string Operacao { get; set; } = string.Empty;
    public string Categoria { get; set; } = string.Empty;
    public string Descricao { get; set; } = string.Empty;
    public decimal Credito { get; set; }
    public decimal Debito { get; set; }
    public decimal Movimento { get; set; }
    public decimal SaldoAtualProdutor { get; set; }
    public string Status { get; set; } = string.Empty;
    public string Origem { get; set; } = string.Empty;
    public string Referencia { get; set; } = string.Empty;
}

public class RelatorioCampo
{
    public string Nome { get; set; } = string.Empty;
    public string Rotulo { get; set; } = string.Empty;
    public string Tipo { get; set; } = string.Empty;
}

/// <summary>
/// A custom report: the column definitions and one dictionary of possibly null values per row.
/// </summary>
public class RelatorioPersonalizadoResultado
{
    public List<RelatorioCampo> Campos { get; set; } = new();
    public List<Dictionary<string, object?>> Linhas { get; set; } = new();
}

/// <summary>
/// Totals grouped under one name, with the number of romaneios counted in it.
/// </summary>
public class QuantidadeResumo
{
    public string Nome { get; set; } = string.Empty;
    public string Detalhe { get; set; } = string.Empty;
    public int Romaneios { get; set; }
    public decimal QuantidadeTotal { get; set; }
    public decimal PesoTotalKg { get; set; }
    public decimal ValorTotal { get; set; }
}
