' Formats the main form's data grids and drives the romaneio, romaneio item and received-product
' screens. A shared cell-formatting handler picks date, money or quantity formatting in pt-BR by
' matching column names and header text against word lists, and falls back to the value's runtime
' type. The click handlers read the form's controls into info objects or argument lists, call
' `_db`, and then call `RefreshAll` once the database call has succeeded. Form fields are shared
' state: `_romBagLavado` and `_romMediaSacasPorBag` are set by the average calculation, read by
' `GetProvavelSacosVenda` and zeroed after an item is added. Saving a receipt runs in a fixed
' order: validate, ask for the due days, store the receipt, post the financial entries, then reset
' the inputs.
Imports System.Globalization

Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Tests run in a fixed order and each branch returns when its test matches. A column whose
    ''' name or header matches two lists is handled only by the earlier branch: identifier, then
    ''' date, then money, then quantity or numeric type. When parsing fails, `FormattingApplied`
    ''' stays false and the grid shows the raw value.
    ''' </summary>
    Private Shared Sub FormatNumericGridCell(sender As Object, e As DataGridViewCellFormattingEventArgs)
        Dim grid = TryCast(sender, DataGridView)
        ' A header cell has a `ColumnIndex` of -1, and a null value has nothing to format.
        If grid Is Nothing OrElse e.ColumnIndex < 0 OrElse e.Value Is Nothing Then Return

        Dim column = grid.Columns(e.ColumnIndex)
        ' Identifier columns such as "RomaneioId" hold numeric values and would otherwise reach
        ' the numeric-type fallback below and be shown with decimals, so they leave here
        ' untouched.
        If IsIdentifierColumn(column.Name) OrElse IsIdentifierColumn(column.HeaderText) Then Return

        If IsDateColumn(column.Name) OrElse IsDateColumn(column.HeaderText) Then
            Dim parsedDate As Date
            If TryParseDateCell(e.Value, parsedDate) Then
                ' Only the day, month and year are shown, so any time part of the parsed value is
                ' dropped from the display.
                e.Value = parsedDate.ToString("dd/MM/yyyy", CultureInfo.GetCultureInfo("pt-BR"))
                e.FormattingApplied = True
            End If
            Return
        End If

        If IsMoneyColumn(column.Name) OrElse IsMoneyColumn(column.HeaderText) Then
            Dim money As Decimal
            If TryParseDecimalFlexible(e.Value, money) Then
                ' With pt-BR, "C2" shows 1234.5 as "R$ 1.234,50".
                e.Value = money.ToString("C2", CultureInfo.GetCultureInfo("pt-BR"))
                e.FormattingApplied = True
            End If
            Return
        End If

        ' The runtime-type test lets any numeric cell not caught above get two decimals even when
        ' its name matches no list. For example, an Int32 value of 3 is shown as "3,00".
        If IsQuantityOrWeightColumn(column.Name) OrElse IsQuantityOrWeightColumn(column.HeaderText) OrElse IsNumericColumnType(e.Value.GetType()) Then
            Dim number As Decimal
            If TryParseDecimalFlexible(e.Value, number) Then
                e.Value = number.ToString("N2", CultureInfo.GetCultureInfo("pt-BR"))
                e.FormattingApplied = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Relies on the `TypeCode` of the type. Boolean, Char, String and DateTime are not numeric
    ''' here, and a `Nothing` type is rejected before the lookup.
    ''' </summary>
    Private Shared Function IsNumericColumnType(valueType As Type) As Boolean
        If valueType Is Nothing Then Return False

        Dim code = Type.GetTypeCode(valueType)
        Return code = TypeCode.Byte OrElse
               code = TypeCode.SByte OrElse
               code = TypeCode.Int16 OrElse
               code = TypeCode.UInt16 OrElse
               code = TypeCode.Int32 OrElse
               code = TypeCode.UInt32 OrElse
               code = TypeCode.Int64 OrElse
               code = TypeCode.UInt64 OrElse
               code = TypeCode.Single OrElse
               code = TypeCode.Double OrElse
               code = TypeCode.Decimal
    End Function

    ''' <summary>
    ''' Matching is a case-insensitive substring test, so "DataVencimento" and "dataRecebimento"
    ''' both match. "Pago", "CriadoEm" and "CreatedAt" match only as whole names. A null name is
    ''' treated as empty and matches nothing.
    ''' </summary>
    Private Shared Function IsDateColumn(columnName As String) As Boolean
        Dim name = If(columnName, "")
        Return name.IndexOf("data", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("vencimento", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("recebimento", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("pagamento", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("previsto", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               String.Equals(name, "Pago", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(name, "CriadoEm", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(name, "CreatedAt", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Tries, in order: a value already typed as Date, the exact invariant formats on trimmed text,
    ''' a general pt-BR parse (day before month), and finally a general invariant parse (month
    ''' before day). Null, DBNull and blank text return False and leave `parsed` untouched.
    ''' </summary>
    Private Shared Function TryParseDateCell(value As Object, ByRef parsed As Date) As Boolean
        If value Is Nothing OrElse value Is DBNull.Value Then Return False
        If TypeOf value Is Date Then
            parsed = CDate(value)
            Return True
        End If

        Dim text = Convert.ToString(value)
        If String.IsNullOrWhiteSpace(text) Then Return False

        Dim exactFormats = New String() {
            "yyyy-MM-dd",
            "yyyy-MM-ddTHH:mm:ss",
            "yyyy-MM-ddTHH:mm:ss.fffffffK",
            "dd/MM/yyyy",
            "d/M/yyyy",
            "dd/MM/yyyy HH:mm:ss"
        }

        ' The "K" specifier accepts a trailing offset or "Z" on ISO timestamps. Text with a
        ' single-digit day and month, such as "5/6/2024", is caught by "d/M/yyyy", which reads it
        ' day first before any month-first fallback is reached.
        If Date.TryParseExact(text.Trim(), exactFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
            Return True
        End If

        If Date.TryParse(text, CultureInfo.GetCultureInfo("pt-BR"), DateTimeStyles.None, parsed) Then
            Return True
        End If

        Return Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, parsed)
    End Function

    ''' <summary>
    ''' Any name ending in "id" in any letter case counts, whatever word comes before it. "Ativo" is
    ''' excluded explicitly, so it is never formatted as a number.
    ''' </summary>
    Private Shared Function IsIdentifierColumn(columnName As String) As Boolean
        Dim name = If(columnName, "")
        Return String.Equals(name, "Id", StringComparison.OrdinalIgnoreCase) OrElse
               name.EndsWith("Id", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(name, "Ativo", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Ordinal comparison does not fold accents, which is why "media" and "média" are both listed.
    ''' Short fragments such as "kg" and "bag" match anywhere in a name, for example "PesoKg" or
    ''' "BagsRestantes".
    ''' </summary>
    Private Shared Function IsQuantityOrWeightColumn(columnName As String) As Boolean
        Dim name = If(columnName, "")
        Return name.IndexOf("quantidade", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("peso", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("kg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("tonelada", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("saca", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("saco", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("bag", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("media", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("média", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("restante", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("estimativa", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Typed numbers are converted directly. A Single or Double outside Decimal's range makes
    ''' `Convert.ToDecimal` throw, and nothing here catches it. Text is parsed with
    ''' `NumberStyles.Number`, which allows signs and group separators but no currency symbol, so
    ''' "R$ 10,00" fails both parses.
    ''' </summary>
    Private Shared Function TryParseDecimalFlexible(value As Object, ByRef number As Decimal) As Boolean
        If value Is Nothing OrElse value Is DBNull.Value Then Return False
        If IsNumericColumnType(value.GetType()) Then
            number = Convert.ToDecimal(value)
            Return True
        End If

        Dim text = Convert.ToString(value)
        If String.IsNullOrWhiteSpace(text) Then Return False

        ' The machine's culture, which the grids' text is written in, is tried first. Under pt-BR,
        ' "1.234,50" gives 1234.50. Invariant is only the fallback.
        If Decimal.TryParse(text, NumberStyles.Number, CultureInfo.CurrentCulture, number) Then Return True
        ' Reached only when the current-culture parse has failed.
        Return Decimal.TryParse(text, NumberStyles.Number, CultureInfo.InvariantCulture, number)
    End Function

    ''' <summary>
    ''' Accented and plain spellings are both listed for the same reason as in the quantity list.
    ''' "Saldo" matches only as a whole name.
    ''' </summary>
    Private Shared Function IsMoneyColumn(columnName As String) As Boolean
        Dim name = If(columnName, "")
        Return name.IndexOf("valor", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("preco", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("preço", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("credito", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               name.IndexOf("crédito", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               String.Equals(name, "Saldo", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Builds the stock message for the item being entered. The database is queried only when both
    ''' producer and lot are filled; otherwise the average and the remaining bags stay 0. Even then,
    ''' the projected sale can still come from the form's average fields, which is why `infoVenda`
    ''' is appended to the "informe produtor e lote" message. Example: 1000 kg available at 50 kg a
    ''' sack gives 20 sc, 20 at 50 kg and 40 at 25 kg. An item of 25 sc needs 1250 kg, leaving -250
    ''' kg, so the text turns Firebrick.
    ''' </summary>
    Private Sub RefreshItemDisponivel(sender As Object, e As EventArgs)
        ' Returns quietly until the label and both text inputs exist.
        If _itemDisponivelLabel Is Nothing OrElse _itemProdutor Is Nothing OrElse _itemLote Is Nothing Then Return
        Dim produtor = _itemProdutor.Text.Trim()
        Dim lote = _itemLote.Text.Trim()
        Dim mediaProdutoRecebido = If(Not String.IsNullOrWhiteSpace(produtor) AndAlso Not String.IsNullOrWhiteSpace(lote), _db.GetMediaSacasPorBagProdutoRecebido(produtor, lote), 0D)
        Dim bagsRestantes = If(Not String.IsNullOrWhiteSpace(produtor) AndAlso Not String.IsNullOrWhiteSpace(lote), _db.GetBagsRestantesProdutoRecebido(produtor, lote), 0D)
        Dim previsaoVenda = GetProvavelSacosVenda(mediaProdutoRecebido, bagsRestantes)
        Dim infoMedia = If(mediaProdutoRecebido > 0, $"{Environment.NewLine}Media produto recebido: {mediaProdutoRecebido:N2} sc/bag", "")
        Dim infoVenda = If(previsaoVenda > 0,
                           $"{Environment.NewLine}Bags restantes: {bagsRestantes:N2} | Venda provavel pela media: {previsaoVenda:N2} sacos",
                           "")
        If String.IsNullOrWhiteSpace(produtor) OrElse String.IsNullOrWhiteSpace(lote) Then
            _itemDisponivelLabel.ForeColor = Color.FromArgb(71, 85, 105)
            _itemDisponivelLabel.Text = "Disponivel: informe produtor e lote" & infoVenda
            Return
        End If
        Dim disponivelKg = _db.GetEstoqueDisponivelKg(produtor, lote)
        ' A missing or zero unit weight falls back to 50 kg, which also keeps the division on the
        ' next line from dividing by zero.
        Dim pesoSaca = If(_itemPeso IsNot Nothing AndAlso _itemPeso.Value > 0D, _itemPeso.Value, 50D)
        Dim disponivelSacos = disponivelKg / pesoSaca
        Dim quantidade = If(_itemQuantidade Is Nothing, 0D, _itemQuantidade.Value)
        Dim kgNecessario = quantidade * pesoSaca
        Dim saldoHipotetico = disponivelKg - kgNecessario
        _itemDisponivelLabel.ForeColor = If(saldoHipotetico < 0D, Color.Firebrick, Color.FromArgb(33, 97, 54))
        _itemDisponivelLabel.Text = $"Disponivel {produtor} lote {lote}: {disponivelKg:N2} kg | {disponivelSacos:N2} sc de {pesoSaca:N2} kg | 50kg: {(disponivelKg / 50D):N2} | 25kg: {(disponivelKg / 25D):N2}" &
                                    Environment.NewLine &
                                    $"Item: {quantidade:N2} sc = {kgNecessario:N2} kg | Saldo depois: {saldoHipotetico:N2} kg" & infoMedia & infoVenda
    End Sub

    ''' <summary>
    ''' Prefers the database figures: 4 remaining bags at 12.5 sc/bag gives 50 sacks. Without them,
    ''' it uses the washed bags times the average typed on the form. A result of 0 hides the
    ''' projected-sale line in `RefreshItemDisponivel`.
    ''' </summary>
    Private Function GetProvavelSacosVenda(mediaProdutoRecebido As Decimal, bagsRestantes As Decimal) As Decimal
        If bagsRestantes > 0D AndAlso mediaProdutoRecebido > 0D Then Return bagsRestantes * mediaProdutoRecebido
        If _romBagLavado IsNot Nothing AndAlso _romMediaSacasPorBag IsNot Nothing AndAlso _romBagLavado.Value > 0D AndAlso _romMediaSacasPorBag.Value > 0D Then
            Return _romBagLavado.Value * _romMediaSacasPorBag.Value
        End If
        Return 0D
    End Function

    Private Sub RefreshNextNumero()
        ' Each control is checked separately, so either one may be absent without stopping the
        ' other update.
        If _romNumero IsNot Nothing Then _romNumero.Text = _db.GetNextNumero()
        If _romData IsNot Nothing Then _romData.Value = Date.Today
    End Sub

    ''' <summary>
    ''' "Vendedor" loads names from "Usuarios". Any other selection, including none, loads names
    ''' from "Produtores".
    ''' </summary>
    Private Sub RefreshPrestacaoNames()
        If _prestNome Is Nothing OrElse _prestTipo Is Nothing Then Return
        Dim tipo = Convert.ToString(_prestTipo.SelectedItem)
        FillCombo(_prestNome, If(tipo = "Vendedor", _db.GetNames("Usuarios"), _db.GetNames("Produtores")))
    End Sub

    ''' <summary>
    ''' A selected id of 0 or less clears the items grid instead of querying the database.
    ''' </summary>
    Private Sub RomaneioSelectionChanged(sender As Object, e As EventArgs)
        Dim id = SelectedId(_gridRomaneios)
        If id > 0 Then
            _gridItens.DataSource = _db.GetItensTable(id)
        Else
            _gridItens.DataSource = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The new romaneio gets today's date, the logged-in user's name as seller, a formatted phone
    ''' number, and blank number, producer, variety and order fields. Nothing here catches an
    ''' exception from `AddRomaneio`; `RefreshAll` runs only if that call returns normally.
    ''' </summary>
    Private Sub SaveRomaneioClick(sender As Object, e As EventArgs)
        Dim romaneio As New RomaneioInfo With {
            .Numero = "",
            .Data = Date.Today,
            .Produtor = "",
            .Comprador = _romComprador.Text,
            .Vendedor = _usuarioNome,
            .Status = _romStatus.Text,
            .ValorPagoProdutor = _romValorProdutor.Value,
            .Motorista = _romMotorista.Text,
            .Placa = _romPlaca.Text,
            .Origem = _romOrigem.Text,
            .Destino = _romDestino.Text,
            .Variedade = "",
            .Safra = _romSafra.Text,
            .Transportadora = _romTransportadora.Text,
            .PedidoNota = "",
            .Contato = _romContato.Text,
            .Telefone = FormatTelefone(_romTelefone.Text),
            .Observacoes = _romObs.Text
        }
        _db.AddRomaneio(romaneio)
        RefreshAll()
    End Sub

    Private Sub UpdateStatusClick(sender As Object, e As EventArgs)
        ' Always writes "Fechado", whatever `_romStatus` shows, and only for a selected row with a
        ' positive id.
        Dim id = SelectedId(_gridRomaneios)
        If id <= 0 Then Return
        Try
            ' The status text is set only after the database call succeeds. RefreshAll and the
            ' success message run only if that call does not throw.
            _db.UpdateStatus(id, "Fechado")
            _romStatus.Text = "Fechado"
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Fechar romaneio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        MessageBox.Show("Romaneio fechado e quantidades baixadas do produto recebido.", "Estoque", MessageBoxButtons.OK, MessageBoxIcon.Information)
        RefreshAll()
    End Sub

    Private Sub EstornarRomaneioClick(sender As Object, e As EventArgs)
        Dim id = SelectedId(_gridRomaneios)
        If id <= 0 Then Return
        ' Asks for confirmation before any database call, so answering No changes nothing.
        If MessageBox.Show("Estornar este romaneio fechado e devolver as quantidades ao produtor?", "Confirmar estorno", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            _db.EstornarRomaneio(id)
            _romStatus.Text = "Aberto"
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Estornar romaneio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        MessageBox.Show("Romaneio estornado. As quantidades voltaram para o produto recebido do produtor.", "Estorno", MessageBoxButtons.OK, MessageBoxIcon.Information)
        RefreshAll()
    End Sub

    ''' <summary>
    ''' `_printRemetente` is cleared before the dialog opens. The report lambda reads the field each
    ''' time it runs, so it uses whatever value the field holds at that moment. The save callback
    ''' stores the info, refreshes, keeps the report text in `_printText` and `_reportText`, and
    ''' writes a PDF named after the romaneio number. `Using` disposes the dialog once `ShowDialog`
    ''' returns.
    ''' </summary>
    Private Sub OpenParticularPreview(romaneioId As Integer)
        _printRemetente = ""
        Dim particular = _db.GetParticularInfo(romaneioId)
        Using form As New ParticularForm(particular,
            Function(info) _db.BuildParticularReport(info, _printRemetente),
            Sub(info, text)
                _db.SaveParticularInfo(info, True, False)
                RefreshAll()
                _printText = text
                _reportText.Text = text
                SaveTextAsPdf("Particular", text, $"particular-{info.Numero}.pdf")
            End Sub)
            form.ShowDialog(Me)
        End Using
    End Sub

    Private Sub DeleteRomaneioClick(sender As Object, e As EventArgs)
        Dim id = SelectedId(_gridRomaneios)
        If id <= 0 Then Return
        ' As with closing and reversing, the grid is refreshed only after a deletion that did not
        ' throw.
        If MessageBox.Show("Excluir este romaneio?", "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            _db.DeleteRomaneio(id)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Excluir romaneio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        RefreshAll()
    End Sub

    Private Sub AddItemClick(sender As Object, e As EventArgs)
        Dim romId = SelectedId(_gridRomaneios)
        ' Items always belong to the romaneio selected in the grid; without one, nothing is built
        ' or saved.
        If romId <= 0 Then
            MessageBox.Show("Selecione um romaneio.")
            Return
        End If
        Dim item As New RomaneioItemInfo With {
            .RomaneioId = romId,
            .Lote = _itemLote.Text,
            .Produtor = _itemProdutor.Text,
            .Variedade = _itemVariedade.Text,
            .Classificacao = _itemClassificacao.Text,
            .TipoEmbalagem = _itemEmbalagem.Text,
            .Quantidade = _itemQuantidade.Value,
            .PesoUnitarioKg = _itemPeso.Value,
            .ValorQuantidade = _itemValor.Value,
            .Observacoes = _itemObs.Text}
        Try
            _db.AddItem(item)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Adicionar item", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' After a successful add, the washed-bag, sacks-produced and average fields go back to 0.
        ' This keeps `GetProvavelSacosVenda` from projecting the next item with the previous
        ' calculation.
        _romBagLavado.Value = 0D
        _romSacosProduzidos.Value = 0D
        _romMediaSacasPorBag.Value = 0D
        RefreshAll()
    End Sub

    Private Sub DeleteItemClick(sender As Object, e As EventArgs)
        Dim itemId = SelectedId(_gridItens)
        If itemId <= 0 Then
            MessageBox.Show("Selecione um item do romaneio.")
            Return
        End If
        If MessageBox.Show("Excluir este item do romaneio?", "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' Nothing here catches an exception from `DeleteItem`, so the grid refresh runs only when
        ' the call returns normally.
        _db.DeleteItem(itemId)
        RefreshAll()
    End Sub

    Private Sub SaveProdutoRecebidoClick(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(_recebProdutor.Text) OrElse _recebQuantidade.Value <= 0D Then
            MessageBox.Show("Informe produtor e quantidade.")
            Return
        End If
        ' The freight entry needs a carrier; asked before the receipt is stored, so that a refusal
        ' stores nothing and a retry makes no second receipt.
        If _recebValorFreteRoca.Value > 0D AndAlso String.IsNullOrWhiteSpace(_recebMotorista.Text) AndAlso String.IsNullOrWhiteSpace(_recebVeiculo.Text) Then
            MessageBox.Show("Informe o freteiro no cadastro do veiculo, ou informe motorista/veiculo para lancar o frete.")
            Return
        End If
        ' `Nothing` means the user cancelled or typed an invalid day count. In both cases nothing
        ' has been stored yet.
        Dim prazoDias = PromptPrazoRecebimento()
        If Not prazoDias.HasValue Then Return

        ' The due date counts from today, not from the receipt date picked on the form. For
        ' example, 15 days gives today plus 15.
        Dim dataSistema = Date.Today
        Dim vencimento = dataSistema.AddDays(prazoDias.Value)

        Try
            ' The receipt itself uses the date picked on the form. Because the receipt and the
            ' financial entries share one Try, an exception from either is shown as a warning and
            ' skips the refresh and the reset.
            _db.AddProdutoRecebido(_recebData.Value.Date, _recebProdutor.Text, _recebLote.Text, _recebTipoUnidade.Text,
                                   _recebQuantidade.Value, _recebPesoUnitario.Value, _recebMotorista.Text, _recebVeiculo.Text,
                                   _recebValorFreteRoca.Value, _recebValorSacaProdutor.Value, 0D)
            LancarFinanceiroRecebimento(dataSistema, vencimento)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Recebimento", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        ' The refresh runs before the inputs are cleared.
        RefreshAll()
        PrepareNovoRecebimento()
    End Sub

    ''' <summary>
    ''' Restores the defaults of "Sacas" and 50 kg. It then calls `AtualizarPesoProdutoRecebido` so
    ''' the enabled state of the weight field matches the reset unit.
    ''' </summary>
    Private Sub PrepareNovoRecebimento()
        If _recebData IsNot Nothing Then _recebData.Value = Date.Today
        If _recebProdutor IsNot Nothing Then _recebProdutor.Text = ""
        If _recebLote IsNot Nothing Then _recebLote.Clear()
        If _recebTipoUnidade IsNot Nothing Then _recebTipoUnidade.Text = "Sacas"
        If _recebQuantidade IsNot Nothing Then _recebQuantidade.Value = 0D
        If _recebPesoUnitario IsNot Nothing Then _recebPesoUnitario.Value = 50D
        If _recebMotorista IsNot Nothing Then _recebMotorista.Text = ""
        If _recebVeiculo IsNot Nothing Then _recebVeiculo.Text = ""
        If _recebValorFreteRoca IsNot Nothing Then _recebValorFreteRoca.Value = 0D
        If _recebValorSacaProdutor IsNot Nothing Then _recebValorSacaProdutor.Value = 0D
        AtualizarPesoProdutoRecebido()
        PrepareForNewCadastro(_gridProdutoRecebido, _recebProdutor)
    End Sub

    ''' <summary>
    ''' Posts up to two entries. A freight value creates a "Saida" payable due on the chosen date.
    ''' The freight payee is taken from the plate lookup, then the driver text, then the vehicle
    ''' text, and an exception is thrown if all are blank. A sack value creates a producer credit
    ''' that is always due 30 days from today, whatever due date was chosen. Example: freight 300
    ''' and sacks 2000 with 15 days give a 300 payable due in 15 days and a 2000 credit due in 30.
    ''' </summary>
    Private Sub LancarFinanceiroRecebimento(dataSistema As Date, vencimento As Date)
        If _recebValorFreteRoca.Value > 0D Then
            Dim freteiro = _db.GetFreteiroNomeByPlaca(_recebVeiculo.Text)
            If String.IsNullOrWhiteSpace(freteiro) Then freteiro = _recebMotorista.Text
            If String.IsNullOrWhiteSpace(freteiro) Then freteiro = _recebVeiculo.Text
            If String.IsNullOrWhiteSpace(freteiro) Then Throw New InvalidOperationException("Informe o freteiro no cadastro do veiculo, ou informe motorista/veiculo para lancar o frete.")
            Dim descricaoFrete = $"{freteiro.Trim()} - {_recebProdutor.Text.Trim()}"
            _db.AddFluxoCaixa(dataSistema, "Saida", "Conta a pagar", freteiro, descricaoFrete, _recebValorFreteRoca.Value,
                              vencimento, Nothing, "Pendente", _recebLote.Text, _recebValorFreteRoca.Value, 0D,
                              _recebValorFreteRoca.Value, "", "", False)
        End If

        If _recebValorSacaProdutor.Value > 0D Then
            Dim recebimento = dataSistema.AddDays(30)
            ' The driver text is preferred, then the vehicle text. If both are blank, the literal
            ' "Motorista" keeps the description from ending in an empty name.
            Dim motorista = If(String.IsNullOrWhiteSpace(_recebMotorista.Text), _recebVeiculo.Text, _recebMotorista.Text)
            If String.IsNullOrWhiteSpace(motorista) Then motorista = "Motorista"
            Dim descricaoCredito = $"{_recebProdutor.Text.Trim()} - {motorista.Trim()}"
            _db.AddFluxoCaixa(dataSistema, "Credito", "Credito produtor", _recebProdutor.Text, descricaoCredito, _recebValorSacaProdutor.Value,
                              recebimento, Nothing, "Pendente", _recebLote.Text, _recebValorSacaProdutor.Value, 0D,
                              _recebValorSacaProdutor.Value, "", "", False)
        End If
    End Sub

    ''' <summary>
    ''' Builds a small modal in code. The combo box is editable, so any text can be typed as well as
    ''' the listed day counts, and it starts at "1". It returns the day count, with 0 meaning due
    ''' today, or `Nothing` on cancel or on text that is not a non-negative integer.
    ''' </summary>
    Private Function PromptPrazoRecebimento() As Integer?
        Using dialog As New Form()
            Dim dias As ComboBox
            Dim resumo As Label
            Dim atualizarResumo As Action

            dialog.Text = "Vencimento do recebimento"
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.MinimizeBox = False
            dialog.MaximizeBox = False
            dialog.ClientSize = New Size(340, 138)

            Dim label As New Label With {
                .Text = "Dias a partir da data do sistema",
                .Location = New Point(18, 14),
                .Size = New Size(220, 20)
            }

            dias = New ComboBox With {
                .Location = New Point(18, 38),
                .Width = 130,
                .DropDownStyle = ComboBoxStyle.DropDown
            }
            dias.Items.AddRange(New Object() {"0", "1", "7", "15", "21", "30", "45", "60", "90"})
            dias.Text = "1"

            resumo = New Label With {
                .Location = New Point(168, 41),
                .Size = New Size(150, 20)
            }
            ' Uses the singular for 1 and shows nothing for text that is not a non-negative
            ' integer, so the label follows every keystroke.
            atualizarResumo = Sub()
                                  Dim valor = 0
                                  If Integer.TryParse(dias.Text.Trim(), valor) AndAlso valor >= 0 Then
                                      resumo.Text = If(valor = 1, "vence 1 dia depois", $"vence {valor} dias depois")
                                  Else
                                      resumo.Text = ""
                                  End If
                              End Sub
            AddHandler dias.TextChanged, Sub() atualizarResumo()
            ' The first call fills the summary for the default "1" before the user types anything.
            atualizarResumo()

            Dim ok As New Button()
            ok.Text = "OK"
            ok.DialogResult = DialogResult.OK
            ok.Location = New Point(86, 92)
            ok.Width = 80

            Dim cancel As New Button()
            cancel.Text = "Cancelar"
            cancel.DialogResult = DialogResult.Cancel
            cancel.Location = New Point(176, 92)
            cancel.Width = 88

            dialog.Controls.Add(label)
            dialog.Controls.Add(dias)
            dialog.Controls.Add(resumo)
            dialog.Controls.Add(ok)
            dialog.Controls.Add(cancel)
            ' Enter closes the dialog as OK and Esc as Cancel, through the buttons' `DialogResult`
            ' values.
            dialog.AcceptButton = ok
            dialog.CancelButton = cancel

            ' Validation happens only after the dialog has closed. Invalid text therefore shows a
            ' warning and aborts the whole save instead of reopening the dialog.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
            Dim valorDias As Integer
            If Not Integer.TryParse(dias.Text.Trim(), valorDias) OrElse valorDias < 0 Then
                MessageBox.Show("Informe uma quantidade de dias valida.", "Recebimento", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            End If
            Return valorDias
        End Using
    End Function

    Private Sub CalcularMediaSacasPorBagClick(sender As Object, e As EventArgs)
        ' The check on both values also keeps the division below from dividing by zero.
        If _romBagLavado.Value <= 0D OrElse _romSacosProduzidos.Value <= 0D Then
            MessageBox.Show("Informe a quantidade de bag lavado e a quantidade de sacos produzidos.", "Media sacos por bag", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Example: 10 washed bags and 125 sacks produced give an average of 12.5 sc/bag.
        Dim media = _romSacosProduzidos.Value / _romBagLavado.Value
        Try
            ' The calculation is recorded before any form field changes, so a failure leaves the
            ' form exactly as the user left it.
            _db.RegistrarCalculoMediaSacasPorBag(_itemProdutor.Text, _itemLote.Text, _romBagLavado.Value, _romSacosProduzidos.Value)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Media produto recebido", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' The item is preset to the sacks produced at 50 kg each, so the availability label
        ' re-checked below reflects the new quantity.
        _itemQuantidade.Value = _romSacosProduzidos.Value
        _romMediaSacasPorBag.Value = Math.Round(media, 2)
        _itemPeso.Value = 50D
        RefreshEstoqueDisponivel()
        RefreshItemDisponivel(Nothing, EventArgs.Empty)
        MessageBox.Show("Media gravada, bags lavados baixados do produto recebido e relatorio Media por saco atualizado.", "Media por saco", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' The weight field is editable only for "Sacas" and "Bag". "Sacas" gets 50 kg when the field
    ''' is 0. "Granel kg" and "Toneladas" force 0. Any other unit disables the field and leaves its
    ''' value as it was.
    ''' </summary>
    Private Sub AtualizarPesoProdutoRecebido()
        If _recebTipoUnidade Is Nothing OrElse _recebPesoUnitario Is Nothing Then Return
        Dim unidade = _recebTipoUnidade.Text
        _recebPesoUnitario.Enabled = unidade = "Sacas" OrElse unidade = "Bag"
        If unidade = "Sacas" AndAlso _recebPesoUnitario.Value = 0D Then _recebPesoUnitario.Value = 50D
        If unidade = "Granel kg" OrElse unidade = "Toneladas" Then _recebPesoUnitario.Value = 0D
    End Sub
End Class
