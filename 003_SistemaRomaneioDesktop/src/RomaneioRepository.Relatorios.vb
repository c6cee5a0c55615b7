' Renders the romaneio database as plain-text reports, and loads and saves the "particular" view
' of a single romaneio. BuildReport, BuildCustomReport and BuildSaldoProdutoresVendedorReport each
' write the same header into a StringBuilder: sender block, title, period and generation time.
' Each then appends tables, taken from QueryTable or from the per-report helpers, through
' AppendTable and returns the text. BuildParticularReport either renders a ParticularInfo it is
' given or first loads one with GetParticularInfo. SaveParticularInfo writes a ParticularInfo back
' in one transaction: the romaneio update, the cadastro step, the fundo rural recalculation,
' optional cash flow entries and the producer credit recalculation all run before a single commit.
Partial Public Class RomaneioRepository

    ''' <summary>
    ''' Builds one named report. The type passes through NormalizeReportType, so an unknown or blank
    ''' name reaches Case Else and yields the per-romaneio listing. Every branch shares the header
    ''' written before the Select Case.
    ''' </summary>
    Public Function BuildReport(tipo As String, remetenteNome As String, dataInicial As Date?, dataFinal As Date?) As String
        Dim sb As New System.Text.StringBuilder()
        Dim relatorio = NormalizeReportType(tipo)
        Dim dateFilter = BuildDateFilter("r.Data", dataInicial, dataFinal)
        ' Entradas reads ProdutoRecebido alone, with no r alias and its own date column, so it
        ' needs a second filter built on the bare column name.
        Dim recebimentoDateFilter = BuildDateFilter("DataRecebimento", dataInicial, dataFinal)

        AppendEmpresaHeader(sb, remetenteNome)
        sb.AppendLine($"Relatorio: {relatorio}")
        sb.AppendLine(BuildPeriodoText(dataInicial, dataFinal))
        ' No culture is passed here, so the "/" separators follow the current culture, while the
        ' period line fixes pt-BR.
        sb.AppendLine($"Gerado em: {Date.Now:dd/MM/yyyy HH:mm}")
        sb.AppendLine(New String("-"c, 80))

        Select Case relatorio
            Case "Entradas"
                ' BagsRecebidos adds washed bags to the quantity only for Bag units; other units
                ' report 0. For example, Quantidade 10 and BagsLavados 2 on a Bag row gives 12.
                AppendTable(sb, QueryTable($"
                    SELECT DataRecebimento AS Data, Produtor, Lote, TipoUnidade AS Unidade,
                           Quantidade,
                           CASE WHEN TipoUnidade = 'Bag' THEN Quantidade + BagsLavados ELSE 0 END AS BagsRecebidos,
                           QuantidadeKg, SaldoKg
                    FROM ProdutoRecebido
                    WHERE {recebimentoDateFilter}
                    ORDER BY DataRecebimento DESC, Id DESC;"))
                sb.AppendLine()
                sb.AppendLine("Total entradas")
                ' The totals use the same filter as the listing, so they sum exactly the rows
                ' shown above. COALESCE turns an empty period into zeros instead of nulls.
                AppendTable(sb, QueryTable($"
                    SELECT COALESCE(SUM(Quantidade), 0) AS Quantidade,
                           COALESCE(SUM(CASE WHEN TipoUnidade = 'Bag' THEN Quantidade + BagsLavados ELSE 0 END), 0) AS BagsRecebidos,
                           COALESCE(SUM(QuantidadeKg), 0) AS TotalKg,
                           COALESCE(SUM(SaldoKg), 0) AS SaldoKg
                    FROM ProdutoRecebido
                    WHERE {recebimentoDateFilter};"))
            Case "Saidas"
                ' Only romaneios that are closed or have already lowered stock count as outgoing.
                ' SacosRestantes divides the current remaining kg of every receipt for the same
                ' producer and lot, matched without regard to case or period, by the item's unit
                ' weight. For example, 1500 kg left at 50 kg per sack gives 30. A zero unit weight
                ' yields 0 instead of dividing.
                AppendTable(sb, QueryTable($"
                    SELECT r.Data, r.Numero, r.Comprador AS Cliente, i.Produtor, i.Lote,
                           i.Variedade, i.Classificacao, i.TipoEmbalagem AS TipoSacaria,
                           i.Quantidade, i.Quantidade * i.PesoUnitarioKg AS PesoKg,
                           CASE
                               WHEN i.PesoUnitarioKg > 0 THEN
                                   (SELECT COALESCE(SUM(pr.SaldoKg), 0)
                                    FROM ProdutoRecebido pr
                                    WHERE LOWER(pr.Produtor) = LOWER(i.Produtor)
                                      AND LOWER(pr.Lote) = LOWER(i.Lote)) / i.PesoUnitarioKg
                               ELSE 0
                           END AS SacosRestantes,
                           i.ValorQuantidade AS ValorUnitario,
                           i.Quantidade * i.ValorQuantidade AS ValorTotal
                    FROM Romaneios r
                    INNER JOIN RomaneioItens i ON i.RomaneioId = r.Id
                    WHERE ({dateFilter}) AND (r.Status = 'Fechado' OR r.EstoqueBaixado = 1)
                    ORDER BY r.Data DESC, r.Numero DESC, i.Id;"))
                sb.AppendLine()
                sb.AppendLine("Total saidas")
                ' Remaining sacks are grouped by producer, lot and unit weight before summing, so
                ' a lot sold on several items counts once. Summing the detail column would not.
                ' For example, three 50 kg items from a lot with 1500 kg left give 30, not 90. The
                ' inner query uses alias r2, so the filter text is rewritten from r.Data to
                ' r2.Data. That works only while BuildDateFilter echoes the column name it was
                ' given.
                AppendTable(sb, QueryTable($"
                    SELECT COALESCE(SUM(i.Quantidade), 0) AS Sacos,
                           COALESCE(SUM(i.Quantidade * i.PesoUnitarioKg), 0) AS PesoKg,
                           (
                               SELECT COALESCE(SUM(
                                   CASE WHEN base.PesoUnitarioKg > 0 THEN base.SaldoKg / base.PesoUnitarioKg ELSE 0 END
                               ), 0)
                               FROM (
                                   SELECT i2.Produtor, i2.Lote, i2.PesoUnitarioKg,
                                          (SELECT COALESCE(SUM(pr.SaldoKg), 0)
                                           FROM ProdutoRecebido pr
                                           WHERE LOWER(pr.Produtor) = LOWER(i2.Produtor)
                                             AND LOWER(pr.Lote) = LOWER(i2.Lote)) AS SaldoKg
                                   FROM Romaneios r2
                                   INNER JOIN RomaneioItens i2 ON i2.RomaneioId = r2.Id
                                   WHERE ({dateFilter.Replace("r.Data", "r2.Data")}) AND (r2.Status = 'Fechado' OR r2.EstoqueBaixado = 1)
                                   GROUP BY i2.Produtor, i2.Lote, i2.PesoUnitarioKg
                               ) base
                           ) AS SacosRestantes,
                           COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS ValorTotal
                    FROM Romaneios r
                    INNER JOIN RomaneioItens i ON i.RomaneioId = r.Id
                    WHERE ({dateFilter}) AND (r.Status = 'Fechado' OR r.EstoqueBaixado = 1);"))
            Case "Prestacao"
                ' Prestacao prints the summary table first and then the withdrawals, both for the
                ' same period.
                AppendTable(sb, GetPrestacaoResumoTable(dataInicial, dataFinal))
                sb.AppendLine()
                sb.AppendLine("Retiradas")
                AppendTable(sb, GetPrestacaoTable(dataInicial, dataFinal))
            Case "Conta corrente produtor"
                ' This helper writes its own tables straight into sb. It gets two empty text
                ' arguments plus the period.
                AppendContaCorrenteProdutorReport(sb, "", "", dataInicial, dataFinal)
            Case "Fluxo caixa"
                AppendTable(sb, GetFluxoCaixaResumoTable(dataInicial, dataFinal))
                sb.AppendLine()
                sb.AppendLine("Lancamentos")
                AppendTable(sb, GetFluxoCaixaTable(dataInicial, dataFinal))
            Case "Fluxo recebimentos"
                AppendFluxoRecebimentosReport(sb, dataInicial, dataFinal)
            Case "Fluxo pagamentos"
                AppendFluxoPagamentosReport(sb, dataInicial, dataFinal)
            Case "Fluxo acertos"
                AppendFluxoAcertosReport(sb, dataInicial, dataFinal)
            Case "Fluxo diario"
                AppendFluxoDiarioReport(sb, dataInicial, dataFinal)
            Case "Fluxo alertas"
                AppendFluxoAlertasReport(sb, dataInicial, dataFinal)
            Case "Fluxo total a receber do mes"
                AppendFluxoTotalReceberMesReport(sb, dataInicial, dataFinal)
            Case "Fluxo recebimentos por cliente"
                AppendFluxoRecebimentosPorClienteReport(sb, dataInicial, dataFinal)
            Case "Fluxo inadimplencia"
                AppendFluxoInadimplenciaReport(sb, dataInicial, dataFinal)
            Case "Fluxo caixa projetado"
                AppendFluxoProjetadoReport(sb, dataInicial, dataFinal)
            Case "Fluxo receita por produtor"
                ' The three revenue reports share one helper and differ only in the dimension name
                ' passed.
                AppendFluxoReceitaPorDimensaoReport(sb, dataInicial, dataFinal, "Produtor")
            Case "Fluxo receita por lavoura"
                AppendFluxoReceitaPorDimensaoReport(sb, dataInicial, dataFinal, "Lavoura")
            Case "Fluxo receita por variedade"
                AppendFluxoReceitaPorDimensaoReport(sb, dataInicial, dataFinal, "Variedade")
            Case "Particulares"
                AppendParticularesReport(sb, dataInicial, dataFinal)
            Case "Por produtor"
                ' Items drive this query through an INNER JOIN, so romaneios without items are
                ' left out. COUNT DISTINCT counts each romaneio once, however many items it has.
                ' Unlike Saidas, there is no status filter, so open romaneios count too.
                AppendTable(sb, QueryTable($"
                    SELECT i.Produtor AS Produtor,
                           COUNT(DISTINCT r.Id) AS Romaneios,
                           COALESCE(SUM(i.Quantidade),0) AS Quantidade,
                           COALESCE(SUM(i.Quantidade*i.PesoUnitarioKg),0) AS PesoTotalKg,
                           COALESCE(SUM(i.Quantidade*i.ValorQuantidade),0) AS ValorTotal
                    FROM RomaneioItens i
                    INNER JOIN Romaneios r ON r.Id=i.RomaneioId
                    WHERE {dateFilter}
                    GROUP BY i.Produtor
                    ORDER BY i.Produtor;"))
            Case "Por cliente"
                ' The LEFT JOIN keeps romaneios without items. These still add to the client's
                ' Romaneios count, and COALESCE shows their sums as 0.
                AppendTable(sb, QueryTable($"
                    SELECT r.Comprador AS Cliente,
                           COUNT(DISTINCT r.Id) AS Romaneios,
                           COALESCE(SUM(i.Quantidade),0) AS Quantidade,
                           COALESCE(SUM(i.Quantidade*i.PesoUnitarioKg),0) AS PesoTotalKg,
                           COALESCE(SUM(i.Quantidade*i.ValorQuantidade),0) AS ValorTotal
                    FROM Romaneios r
                    LEFT JOIN RomaneioItens i ON i.RomaneioId=r.Id
                    WHERE {dateFilter}
                    GROUP BY r.Comprador
                    ORDER BY r.Comprador;"))
            Case "Por romaneio"
                AppendRomaneioReport(sb, dataInicial, dataFinal)
            Case "Media por saco"
                AppendMediaPorSacoReport(sb, dataInicial, dataFinal)
            Case Else
                ' One row per romaneio. TotalPagoProdutor prefers this romaneio's 'Credito
                ' produtor' cash entries, each minus the 'SaqueCreditoProdutor' withdrawals that
                ' reference it. With no such entry the sum is null. COALESCE then falls back to
                ' quantity times the latest positive ValorSacaProdutor for the producer and lot,
                ' or r.ValorPagoProdutor. ValorVendedor repeats that whole expression subtracted
                ' from ValorTotal, so both copies must change together. For example, a credit of
                ' 1000 with 200 withdrawn gives 800, and a sale of 3000 then gives ValorVendedor
                ' 2200.
                AppendTable(sb, QueryTable($"
                    SELECT r.Id, r.Numero, r.Data, GROUP_CONCAT(DISTINCT i.Produtor) AS Produtores, r.Comprador, r.Vendedor, r.Status,
                           COALESCE(SUM(i.Quantidade), 0) AS Quantidade,
                           COALESCE(SUM(i.Quantidade * i.PesoUnitarioKg), 0) AS PesoTotalKg,
                           COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS ValorTotal,
                           COALESCE((SELECT SUM(fc.Valor - COALESCE((SELECT SUM(s.Valor) FROM FluxoCaixa s WHERE s.Origem = 'SaqueCreditoProdutor' AND s.ReferenciaId = fc.Id), 0)) FROM FluxoCaixa fc WHERE fc.Categoria = 'Credito produtor' AND fc.ReferenciaId = r.Id), COALESCE(SUM(i.Quantidade * COALESCE((SELECT pr.ValorSacaProdutor FROM ProdutoRecebido pr WHERE pr.Produtor = i.Produtor AND pr.Lote = i.Lote AND pr.ValorSacaProdutor > 0 ORDER BY pr.DataRecebimento DESC, pr.Id DESC LIMIT 1), r.ValorPagoProdutor)), 0)) AS TotalPagoProdutor,
                           COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) - COALESCE((SELECT SUM(fc.Valor - COALESCE((SELECT SUM(s.Valor) FROM FluxoCaixa s WHERE s.Origem = 'SaqueCreditoProdutor' AND s.ReferenciaId = fc.Id), 0)) FROM FluxoCaixa fc WHERE fc.Categoria = 'Credito produtor' AND fc.ReferenciaId = r.Id), COALESCE(SUM(i.Quantidade * COALESCE((SELECT pr.ValorSacaProdutor FROM ProdutoRecebido pr WHERE pr.Produtor = i.Produtor AND pr.Lote = i.Lote AND pr.ValorSacaProdutor > 0 ORDER BY pr.DataRecebimento DESC, pr.Id DESC LIMIT 1), r.ValorPagoProdutor)), 0)) AS ValorVendedor
                    FROM Romaneios r
                    LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
                    WHERE {dateFilter}
                    GROUP BY r.Id
                    ORDER BY r.Id DESC;"))
        End Select

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The caller picks columns by display name. Each name maps case-insensitively to a fixed SQL
    ''' fragment, so only expressions from the map reach the SELECT, and unknown names are dropped
    ''' without notice.
    ''' </summary>
    Public Function BuildCustomReport(campos As IEnumerable(Of String), remetenteNome As String, dataInicial As Date?, dataFinal As Date?) As String
        ' A null list counts as empty and blank names are removed. Order is kept and duplicates
        ' are not, so a repeated name yields a repeated column.
        Dim camposSelecionados = If(campos, Enumerable.Empty(Of String)()).Where(Function(c) Not String.IsNullOrWhiteSpace(c)).ToList()
        If camposSelecionados.Count = 0 Then
            ' With nothing chosen, a default layout of seven columns is used.
            camposSelecionados.AddRange({"Data", "Romaneio", "Cliente", "Produtor", "Lote", "Quantidade", "Valor total"})
        End If

        ' Keys are the names shown to the user; values are select expressions that carry their own
        ' alias. A new column needs only a new entry here.
        Dim mapa As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Data", "r.Data AS Data"},
            {"Romaneio", "r.Numero AS Romaneio"},
            {"Cliente", "r.Comprador AS Cliente"},
            {"Vendedor", "r.Vendedor AS Vendedor"},
            {"Status", "r.Status AS Status"},
            {"Produtor", "i.Produtor AS Produtor"},
            {"Lote", "i.Lote AS Lote"},
            {"Variedade", "i.Variedade AS Variedade"},
            {"Classificacao", "i.Classificacao AS Classificacao"},
            {"Tipo sacaria", "i.TipoEmbalagem AS TipoSacaria"},
            {"Quantidade", "i.Quantidade AS Quantidade"},
            {"Peso kg", "i.Quantidade * i.PesoUnitarioKg AS PesoKg"},
            {"Valor unitario", "i.ValorQuantidade AS ValorUnitario"},
            {"Valor total", "i.Quantidade * i.ValorQuantidade AS ValorTotal"},
            {"Sacos restantes", "CASE WHEN i.PesoUnitarioKg > 0 THEN (SELECT COALESCE(SUM(pr.SaldoKg), 0) FROM ProdutoRecebido pr WHERE LOWER(pr.Produtor) = LOWER(i.Produtor) AND LOWER(pr.Lote) = LOWER(i.Lote)) / i.PesoUnitarioKg ELSE 0 END AS SacosRestantes"}
        }

        Dim selecionadasSql As New List(Of String)
        For Each campo In camposSelecionados
            If mapa.ContainsKey(campo) Then
                selecionadasSql.Add(mapa(campo))
            End If
        Next
        ' If every chosen name was unknown, Data is used so the SELECT list is never empty.
        If selecionadasSql.Count = 0 Then
            selecionadasSql.Add(mapa("Data"))
        End If

        Dim filtroData = BuildDateFilter("r.Data", dataInicial, dataFinal)
        Dim sb As New System.Text.StringBuilder()
        AppendEmpresaHeader(sb, remetenteNome)
        sb.AppendLine("Relatorio: Personalizado")
        sb.AppendLine(BuildPeriodoText(dataInicial, dataFinal))
        sb.AppendLine($"Gerado em: {Date.Now:dd/MM/yyyy HH:mm}")
        sb.AppendLine(New String("-"c, 80))
        ' The LEFT JOIN lists romaneios without items with null item columns. There is no status
        ' filter here, unlike the Saidas report.
        AppendTable(sb, QueryTable($"
            SELECT {String.Join("," & Environment.NewLine, selecionadasSql)}
            FROM Romaneios r
            LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
            WHERE {filtroData}
            ORDER BY r.Data DESC, r.Numero DESC, i.Id;"))
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' No sender name is passed, so the header takes AppendEmpresaHeader's blank-name path. The
    ''' conta corrente table is called without dates, so it is not limited to the period, unlike the
    ''' other two tables.
    ''' </summary>
    Public Function BuildSaldoProdutoresVendedorReport(Optional dataInicial As Date? = Nothing, Optional dataFinal As Date? = Nothing) As String
        Dim sb As New System.Text.StringBuilder()
        AppendEmpresaHeader(sb, "")
        sb.AppendLine("RELATORIO DE SALDO DOS PRODUTORES E VENDEDOR")
        sb.AppendLine(BuildPeriodoText(dataInicial, dataFinal))
        sb.AppendLine($"Gerado em: {Date.Now:dd/MM/yyyy HH:mm}")
        sb.AppendLine(New String("="c, 80))
        sb.AppendLine()
        sb.AppendLine("RESUMO DE SALDOS")
        sb.AppendLine(New String("-"c, 80))
        AppendTable(sb, GetPrestacaoResumoTable(dataInicial, dataFinal))
        sb.AppendLine()
        sb.AppendLine("CONTA CORRENTE DOS PRODUTORES")
        sb.AppendLine(New String("-"c, 80))
        AppendTable(sb, GetContaCorrenteProdutorResumoTable("", ""))
        sb.AppendLine()
        sb.AppendLine("RESUMO DO FLUXO DE CAIXA")
        sb.AppendLine(New String("-"c, 80))
        AppendTable(sb, GetFluxoCaixaResumoTable(dataInicial, dataFinal))
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The Case labels of BuildReport. NormalizeReportType maps a requested name onto one of them.
    ''' </summary>
    Private Shared ReadOnly TiposRelatorio As String() = {
        "Entradas", "Saidas", "Prestacao", "Conta corrente produtor", "Fluxo caixa", "Fluxo recebimentos",
        "Fluxo pagamentos", "Fluxo acertos", "Fluxo diario", "Fluxo alertas", "Fluxo total a receber do mes",
        "Fluxo recebimentos por cliente", "Fluxo inadimplencia", "Fluxo caixa projetado", "Fluxo receita por produtor",
        "Fluxo receita por lavoura", "Fluxo receita por variedade", "Particulares", "Por produtor", "Por cliente",
        "Por romaneio", "Media por saco"
    }

    ''' <summary>
    ''' Matches the name ignoring case, accents and repeated spaces, so "Média  por saco" gives
    ''' "Media por saco". Any other name comes back trimmed, and a blank one as "Romaneios"; both
    ''' fall to the Case Else listing.
    ''' </summary>
    Private Shared Function NormalizeReportType(tipo As String) As String
        ' A null name is treated as empty, and the trimmed text is kept for the fallback return.
        Dim texto = (If(tipo, "")).Trim()
        Dim semAcentos As New System.Text.StringBuilder()
        ' FormD splits an accented letter into its base letter and a combining mark. Dropping the
        ' NonSpacingMark characters leaves the base, so "é" becomes "e".
        For Each ch In texto.Normalize(System.Text.NormalizationForm.FormD)
            If Globalization.CharUnicodeInfo.GetUnicodeCategory(ch) <> Globalization.UnicodeCategory.NonSpacingMark Then
                semAcentos.Append(ch)
            End If
        Next
        ' Runs of spaces collapse to one, so "Fluxo   caixa" matches "Fluxo caixa". Only the space
        ' character is split on.
        Dim chave = String.Join(" ", semAcentos.ToString().Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
        Dim encontrado = TiposRelatorio.FirstOrDefault(Function(t) String.Equals(t, chave, StringComparison.OrdinalIgnoreCase))
        If encontrado IsNot Nothing Then Return encontrado
        ' An unmatched name comes back as typed, accents included, and that text is what the
        ' header prints after "Relatorio:".
        Return If(texto = "", "Romaneios", texto)
    End Function

    ''' <summary>
    ''' The period line of a report header, with dates as dd/MM/yyyy. A missing end is described
    ''' rather than left blank.
    ''' </summary>
    Private Shared Function BuildPeriodoText(dataInicial As Date?, dataFinal As Date?) As String
        ' The pt-BR culture fixes the dd/MM/yyyy output to slash separators whatever the machine's
        ' culture is.
        Dim culture = Globalization.CultureInfo.GetCultureInfo("pt-BR")
        ' Both dates give a range. Each single date gives an open-ended phrase, and neither gives
        ' the all-records text.
        If dataInicial.HasValue AndAlso dataFinal.HasValue Then
            Return $"Periodo: {dataInicial.Value.ToString("dd/MM/yyyy", culture)} a {dataFinal.Value.ToString("dd/MM/yyyy", culture)}"
        End If
        If dataInicial.HasValue Then
            Return $"Periodo: a partir de {dataInicial.Value.ToString("dd/MM/yyyy", culture)}"
        End If
        If dataFinal.HasValue Then
            Return $"Periodo: ate {dataFinal.Value.ToString("dd/MM/yyyy", culture)}"
        End If
        Return "Periodo: todos os registros"
    End Function

    ''' <summary>
    ''' Writes the sender block that opens every report. A named active sender is used when found;
    ''' otherwise GetEmpresa falls back to the first active sender, the Empresa row or the default
    ''' name. Blank fields are left out.
    ''' </summary>
    Private Sub AppendEmpresaHeader(sb As System.Text.StringBuilder, remetenteNome As String)
        Dim empresa As EmpresaInfo = Nothing
        ' The named lookup is tried only when a name is given. A result with a blank Nome is
        ' treated as not found.
        If Not String.IsNullOrWhiteSpace(remetenteNome) Then
            empresa = GetRemetente(remetenteNome)
        End If
        If empresa Is Nothing OrElse String.IsNullOrWhiteSpace(empresa.Nome) Then
            empresa = GetEmpresa()
        End If

        sb.AppendLine(empresa.Nome)
        If Not String.IsNullOrWhiteSpace(empresa.Documento) Then
            sb.AppendLine($"CPF/CNPJ: {empresa.Documento}")
        End If
        ' The CEP gets its label only when present, so an empty value is filtered out with the
        ' other blank parts.
        Dim cep = If(String.IsNullOrWhiteSpace(empresa.Cep), "", $"CEP {empresa.Cep}")
        ' The non-blank parts are joined with " - ". A sender with only Endereco and Cidade prints
        ' "Endereco - Cidade".
        Dim endereco = String.Join(" - ", {empresa.Endereco, empresa.Bairro, empresa.Cidade, cep}.Where(Function(parte) Not String.IsNullOrWhiteSpace(parte)))
        If endereco <> "" Then
            sb.AppendLine(endereco)
        End If
        If Not String.IsNullOrWhiteSpace(empresa.Telefone) Then
            sb.AppendLine($"Telefone: {empresa.Telefone}")
        End If
        ' The blank line separates the sender block from the report title.
        sb.AppendLine()
    End Sub

    '///// /////////////////////////////////////////////////////////////////////////////
    '///// PARTICULAR - RELATORIO ESPECIAL COM FUNDO RURAL E POSTA ////////////////////
    '///// /////////////////////////////////////////////////////////////////////////////

    ''' <summary>
    ''' Gera o relatório de um Particular a partir do romaneio.
    ''' </summary>
    Public Function BuildParticularReport(romaneioId As Integer, remetenteNome As String) As String
        ' Get particular info
        Dim info = GetParticularInfo(romaneioId)

        ' When the romaneio does not exist, GetParticularInfo returns an empty ParticularInfo, so
        ' the report prints with empty fields.
        Return BuildParticularReport(info, remetenteNome)
    End Function

    ''' <summary>
    ''' The printable particular, built only from info, so unsaved edits show as typed: sender
    ''' header, shipment data, one row per item and the ParticularInfo totals.
    ''' </summary>
    Public Function BuildParticularReport(info As ParticularInfo, remetenteNome As String) As String
        ' A null info is rendered as an empty particular instead of failing.
        If info Is Nothing Then info = New ParticularInfo()
        Dim culture = Globalization.CultureInfo.GetCultureInfo("pt-BR")
        Dim sb As New System.Text.StringBuilder()
        AppendEmpresaHeader(sb, remetenteNome)
        sb.AppendLine($"PARTICULAR {info.Numero}")
        sb.AppendLine($"Data: {info.Data.ToString("dd/MM/yyyy", culture)}")
        sb.AppendLine(New String("-"c, 80))
        sb.AppendLine($"Cliente: {info.Cliente}  Cidade/UF: {JoinCidadeUf(info.ClienteCidade, info.ClienteUf)}")
        sb.AppendLine($"Vendedor: {info.Vendedor}")
        sb.AppendLine($"Motorista: {info.Motorista}  CPF: {info.MotoristaCpf}  Cidade/UF: {JoinCidadeUf(info.MotoristaCidade, info.MotoristaUf)}")
        sb.AppendLine($"Placa: {info.Placa}  Transportadora: {info.Transportadora}  Pedido/Nota: {info.PedidoNota}")
        sb.AppendLine(New String("-"c, 80))

        sb.AppendLine("ITENS")
        ' Typed columns hand the numbers to AppendTable as Decimal, so no text round trip can
        ' misread them.
        Dim itens As New DataTable()
        itens.Columns.Add("Produtor", GetType(String))
        itens.Columns.Add("Quantidade", GetType(Decimal))
        itens.Columns.Add("Descricao", GetType(String))
        itens.Columns.Add("Sacaria", GetType(String))
        itens.Columns.Add("ValorUnitario", GetType(Decimal))
        itens.Columns.Add("ValorTotal", GetType(Decimal))
        ' Rows follow the order of info.Itens, which GetParticularInfo fills by item Id.
        For Each item In info.Itens
            itens.Rows.Add(item.Produtor, item.Quantidade, item.Descricao, item.TipoSacaria, item.PrecoUnitario, item.Total)
        Next
        ' An empty item list prints a message instead of a table with only headers.
        If itens.Rows.Count = 0 Then
            sb.AppendLine("Nenhum item no particular.")
        Else
            AppendTable(sb, itens)
        End If
        sb.AppendLine(New String("-"c, 80))

        sb.AppendLine("TOTAIS")
        ' Totals are read from ParticularInfo rather than summed here, so the printout matches
        ' whatever that class computes. Sacks use N2, and money uses C2 in pt-BR currency.
        sb.AppendLine($"Total de sacos: {info.TotalSacos.ToString("N2", culture)}")
        sb.AppendLine($"Total mercadorias: {info.TotalItens.ToString("C2", culture)}")
        ' The flag texts are printed in parentheses beside the values they qualify.
        sb.AppendLine($"Valor nota fiscal: {info.ValorNotaFiscal.ToString("C2", culture)}  ({info.FundoRuralFlag})")
        sb.AppendLine($"Fundo rural: {info.TotalFundoRural.ToString("C2", culture)}")
        sb.AppendLine($"Total mercadorias liquido: {info.TotalMercadoriasLiquido.ToString("C2", culture)}")
        sb.AppendLine($"Frete por saco: {info.ValorFrete.ToString("C2", culture)}  Total frete: {info.TotalFrete.ToString("C2", culture)}  ({info.BatataPostaFlag})")
        sb.AppendLine($"TOTAL GERAL: {info.TotalGeral.ToString("C2", culture)}")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Carrega as informações de um Particular para visualização no formulário.
    ''' </summary>
    Public Function GetParticularInfo(romaneioId As Integer) As ParticularInfo
        ' RomaneioId is set up front so that a loaded result already carries the id
        ' SaveParticularInfo needs.
        Dim result As New ParticularInfo With {.RomaneioId = romaneioId}

        Using connection = OpenConnection()
            ' Buscar dados do romaneio
            Using cmd = connection.CreateCommand()
                ' Romaneios store client and driver names, not ids, so both are joined by name
                ' without regard to case. The LEFT JOINs keep the romaneio when no record matches,
                ' and COALESCE turns missing fields into empty strings. LIMIT 1 keeps a single row
                ' even if a name matches several records.
                cmd.CommandText = "
                    SELECT r.Numero, r.Data, r.Comprador AS Cliente, r.Vendedor, r.Motorista, r.Placa, r.Transportadora, r.PedidoNota,
                           r.ValorFrete, r.ValorNotaFiscal, r.FundoRuralFlag, r.BatataPostaFlag,
                           COALESCE(c.Cidade, '') AS CidadeCliente,
                           COALESCE(m.Documento, '') AS MotoristaCpf,
                           COALESCE(m.Cidade, '') AS MotoristaCidade
                    FROM Romaneios r
                    LEFT JOIN Clientes c ON LOWER(c.Nome) = LOWER(r.Comprador)
                    LEFT JOIN Motoristas m ON LOWER(m.Nome) = LOWER(r.Motorista)
                    WHERE r.Id = $id
                    LIMIT 1;"
                cmd.Parameters.AddWithValue("$id", romaneioId)

                Using reader = cmd.ExecuteReader()
                    If reader.Read() Then
                        result.Numero = reader.GetString(reader.GetOrdinal("Numero"))
                        Dim dataParsed As Date
                        ' Data is read as text. A value that does not parse leaves result.Data at
                        ' its default instead of throwing. SaveParticularInfo writes it as
                        ' yyyy-MM-dd.
                        If Date.TryParse(reader.GetString(reader.GetOrdinal("Data")), dataParsed) Then
                            result.Data = dataParsed
                        End If
                        result.Cliente = reader.GetString(reader.GetOrdinal("Cliente"))
                        result.Vendedor = reader.GetString(reader.GetOrdinal("Vendedor"))
                        ' The stored city text is split, and Item1 and Item2 fill the city and UF
                        ' fields.
                        Dim clienteCidadeCompleta = SplitCidadeUf(reader.GetString(reader.GetOrdinal("CidadeCliente")))
                        result.ClienteCidade = clienteCidadeCompleta.Item1
                        result.ClienteUf = clienteCidadeCompleta.Item2
                        result.Motorista = reader.GetString(reader.GetOrdinal("Motorista"))
                        result.MotoristaCpf = reader.GetString(reader.GetOrdinal("MotoristaCpf"))
                        Dim motoristaCidadeCompleta = SplitCidadeUf(reader.GetString(reader.GetOrdinal("MotoristaCidade")))
                        result.MotoristaCidade = motoristaCidadeCompleta.Item1
                        result.MotoristaUf = motoristaCidadeCompleta.Item2
                        result.Placa = reader.GetString(reader.GetOrdinal("Placa"))
                        result.Transportadora = reader.GetString(reader.GetOrdinal("Transportadora"))
                        result.PedidoNota = reader.GetString(reader.GetOrdinal("PedidoNota"))
                        ' Money columns are read as Double and converted to Decimal for the
                        ' ParticularInfo fields.
                        result.ValorFrete = Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("ValorFrete")))
                        result.ValorNotaFiscal = Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("ValorNotaFiscal")))
                        result.FundoRuralFlag = reader.GetString(reader.GetOrdinal("FundoRuralFlag"))
                        result.BatataPostaFlag = reader.GetString(reader.GetOrdinal("BatataPostaFlag"))
                    Else
                        ' A missing romaneio returns a fresh ParticularInfo, not the partly filled
                        ' result, so it carries no RomaneioId.
                        Return New ParticularInfo()
                    End If
                End Using
            End Using

            ' Buscar itens
            Using cmd = connection.CreateCommand()
                ' Descricao joins variety and classification with a space, and TRIM removes the
                ' leftover space when one of them is empty. The producer's fundo rural percentage
                ' is matched by name without regard to case, and is 0 when no producer matches.
                cmd.CommandText = "
                    SELECT i.Produtor,
                           i.Quantidade,
                           TRIM(i.Variedade || ' ' || i.Classificacao) AS Descricao,
                           i.TipoEmbalagem,
                           i.ValorQuantidade,
                           i.Quantidade * i.ValorQuantidade AS ValorTotal,
                           COALESCE(p.FundoRuralPercentual, 0) AS FundoRuralPercentual
                    FROM RomaneioItens i
                    INNER JOIN Romaneios r ON r.Id = i.RomaneioId
                    LEFT JOIN Produtores p ON LOWER(p.Nome) = LOWER(i.Produtor)
                    WHERE i.RomaneioId = $id
                    ORDER BY i.Id;"
                cmd.Parameters.AddWithValue("$id", romaneioId)

                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim item As New ParticularItemInfo()
                        item.Produtor = reader.GetString(reader.GetOrdinal("Produtor"))
                        item.Quantidade = Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("Quantidade")))
                        item.Descricao = reader.GetString(reader.GetOrdinal("Descricao"))
                        item.TipoSacaria = reader.GetString(reader.GetOrdinal("TipoEmbalagem"))
                        item.PrecoUnitario = Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("ValorQuantidade")))
                        ' The line total comes from SQL as quantity times unit price, not from a
                        ' computation in VB.
                        item.Total = Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("ValorTotal")))
                        item.FundoRuralPercentual = Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("FundoRuralPercentual")))
                        result.Itens.Add(item)
                    End While
                End Using
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Salva as informações de um Particular: atualiza o romaneio e registra no fluxo de caixa.
    ''' </summary>
    Public Sub SaveParticularInfo(info As ParticularInfo, Optional gerarFluxoCaixa As Boolean = True, Optional marcarComoAcerto As Boolean = False)
        ' Nothing is saved for a null info or a non-positive id, as with the empty object
        ' GetParticularInfo returns for a missing romaneio.
        If info Is Nothing OrElse info.RomaneioId <= 0 Then
            Return
        End If

        Using connection = OpenConnection()
            ' Every step uses this transaction. If any step throws before Commit, disposing the
            ' uncommitted transaction rolls back the update and all later writes.
            Using transaction = connection.BeginTransaction()
                ' Atualizar dados do romaneio
                Using cmd = connection.CreateCommand()
                    cmd.Transaction = transaction
                    ' Status changes to 'Acerto' only when marcarComoAcerto is set; otherwise the
                    ' CASE keeps the current value.
                    cmd.CommandText = "
                        UPDATE Romaneios
                        SET Data = $data,
                            Comprador = $comprador,
                            Vendedor = $vendedor,
                            Motorista = $motorista,
                            Placa = $placa,
                            Transportadora = $transportadora,
                            PedidoNota = $pedidoNota,
                            ValorFrete = $valorFrete,
                            ValorNotaFiscal = $valorNotaFiscal,
                            FundoRuralFlag = $fundoRuralFlag,
                            BatataPostaFlag = $batataPostaFlag,
                            Status = CASE WHEN $marcarComoAcerto = 1 THEN 'Acerto' ELSE Status END
                        WHERE Id = $id;"
                    ' The date is stored as yyyy-MM-dd text, the form the date filters and
                    ' GetParticularInfo read back.
                    cmd.Parameters.AddWithValue("$data", info.Data.ToString("yyyy-MM-dd"))
                    cmd.Parameters.AddWithValue("$comprador", If(info.Cliente, "").Trim())
                    cmd.Parameters.AddWithValue("$vendedor", If(info.Vendedor, "").Trim())
                    cmd.Parameters.AddWithValue("$motorista", If(info.Motorista, "").Trim())
                    ' The plate is trimmed and upper-cased, so the same plate typed in different
                    ' case is stored the same way.
                    cmd.Parameters.AddWithValue("$placa", If(info.Placa, "").Trim().ToUpperInvariant())
                    cmd.Parameters.AddWithValue("$transportadora", If(info.Transportadora, "").Trim())
                    cmd.Parameters.AddWithValue("$pedidoNota", If(info.PedidoNota, "").Trim())
                    cmd.Parameters.AddWithValue("$valorFrete", info.ValorFrete)
                    cmd.Parameters.AddWithValue("$valorNotaFiscal", info.ValorNotaFiscal)
                    ' Missing flags are stored as the "without" option of each flag.
                    cmd.Parameters.AddWithValue("$fundoRuralFlag", If(info.FundoRuralFlag, "Sem fundo rural").Trim())
                    cmd.Parameters.AddWithValue("$batataPostaFlag", If(info.BatataPostaFlag, "Batata nao posta").Trim())
                    cmd.Parameters.AddWithValue("$marcarComoAcerto", If(marcarComoAcerto, 1, 0))
                    cmd.Parameters.AddWithValue("$id", info.RomaneioId)
                    cmd.ExecuteNonQuery()
                End Using

                ' Garantir cadastros
                EnsureCadastrosParticular(connection, transaction, info)

                ' The later steps run in a fixed order inside the same transaction: fundo rural,
                ' optional cash flow, then producer credits.
                RecalcularFundoRuralParticular(connection, transaction, info)

                ' When gerarFluxoCaixa is False, no cash entries are written, but the producer
                ' credit recalculation below still runs.
                If gerarFluxoCaixa Then
                    ' Registrar no fluxo de caixa
                    GerarFluxoCaixaParticular(connection, transaction, info)
                End If

                RecalcularCreditosProdutores(connection, transaction)

                ' A single commit makes the update and all recalculations visible together.
                transaction.Commit()
            End Using
        End Using
    End Sub

End Class
