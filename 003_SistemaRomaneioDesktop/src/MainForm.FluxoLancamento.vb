' Handles the cash-flow entry panel of the main form, plus deleting received products and saving
' producer withdrawals. Type and category boxes keep each other in sync through FluxoTipoChanged
' and FluxoCategoriaChanged, and the _updatingFluxoTipoCategoria flag stops one from undoing the
' other. The Pago and Recebido boxes are kept mutually exclusive under the _updatingFluxoQuitacao
' flag. SaveFluxoCaixaClick reads every field, derives movement and category, then inserts or
' updates through _db. It then clears the edit state and selects a tab. A positive
' _fluxoLancamentoId turns the next save into an update, and saving or deleting resets it to zero.
Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Works only on the received-product grid. A non-positive id from SelectedId counts as no
    ''' selection. The row is deleted only after a Yes answer, then every view is reloaded.
    ''' </summary>
    Private Sub DeleteProdutoRecebidoClick(sender As Object, e As EventArgs)
        Dim id = SelectedId(_gridProdutoRecebido)
        If id <= 0 Then
            MessageBox.Show("Selecione um produto recebido.")
            Return
        End If
        If MessageBox.Show("Excluir este produto recebido?", "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            _db.DeleteById("ProdutoRecebido", id)
            RefreshAll()
        End If
    End Sub

    Private Sub SaveRetiradaClick(sender As Object, e As EventArgs)
        ' Both a non-blank name and a value above zero are required. The date control's time part
        ' is dropped before saving.
        If String.IsNullOrWhiteSpace(_prestNome.Text) OrElse _prestValor.Value <= 0 Then
            MessageBox.Show("Informe nome e valor.")
            Return
        End If
        _db.AddRetirada(_prestData.Value.Date, _prestTipo.Text, _prestNome.Text, _prestValor.Value, _prestObs.Text)
        ' Only value and notes are reset after saving. Date, type and name keep their entries for
        ' the next withdrawal.
        _prestValor.Value = 0D
        _prestObs.Clear()
        RefreshAll()
    End Sub

    Private Sub SaveFluxoCaixaClick(sender As Object, e As EventArgs)
        ' For type Acerto the net field is used, which FluxoAcertoValuesChanged fills as gross
        ' minus discounts: gross 1000 and discounts 150 store 850. Any other type uses the plain
        ' value field.
        Dim valor = If(String.Equals(_fluxoTipo.Text, "Acerto", StringComparison.OrdinalIgnoreCase), _fluxoValorLiquido.Value, _fluxoValor.Value)
        Dim categoria = _fluxoCategoria.Text
        ' The three producer checks run in turn and are not exclusive. They read the category
        ' control, not the local categoria, so a category in the debit list switches the type to
        ' Pagamento even after this block set Credito.
        If IsFluxoCreditoProdutor() Then
            categoria = "Credito produtor"
            _fluxoTipo.Text = "Credito"
            If String.IsNullOrWhiteSpace(_fluxoDescricao.Text) Then
                _fluxoDescricao.Text = "Credito para produtor"
            End If
            If String.IsNullOrWhiteSpace(_fluxoPessoa.Text) Then
                MessageBox.Show("Informe o produtor para lancar o credito.")
                Return
            End If
        End If
        ' Prestacao produtor is also in the debit list, so the next block runs as well. Its
        ' default description is skipped because this block has already filled it.
        If IsFluxoPrestacaoProdutor() Then
            categoria = "Prestacao produtor"
            _fluxoTipo.Text = "Pagamento"
            If String.IsNullOrWhiteSpace(_fluxoDescricao.Text) Then
                _fluxoDescricao.Text = "Prestacao de contas produtor"
            End If
        End If
        ' Debit categories are saved as payments. A blank description takes the category name,
        ' e.g. "Frete produtor", and a producer name is required.
        If IsFluxoDebitoProdutor() Then
            _fluxoTipo.Text = "Pagamento"
            If String.IsNullOrWhiteSpace(_fluxoDescricao.Text) Then
                _fluxoDescricao.Text = categoria
            End If
            If String.IsNullOrWhiteSpace(_fluxoPessoa.Text) Then
                MessageBox.Show("Informe o produtor para baixar o credito.")
                Return
            End If
        End If
        Dim freteParticular = IsFreteParticularSelecionado()
        Dim freteParticularPagoPeloCliente = freteParticular AndAlso IsDescricaoPagoPeloCliente(_fluxoDescricao.Text)
        ' When the description says the client paid the private freight, the status is forced to
        ' Pago before it is read below.
        If freteParticularPagoPeloCliente AndAlso _fluxoStatus IsNot Nothing Then
            _fluxoStatus.Text = "Pago"
        End If
        Dim statusAtual = (If(_fluxoStatus.Text, "")).Trim()
        ' A description is always required. Since the client-paid flag implies freteParticular, a
        ' zero value passes only for private freight with status Pago. Value 0 with status Pago
        ' saves, but value 0 with Pendente is rejected.
        If String.IsNullOrWhiteSpace(_fluxoDescricao.Text) OrElse (valor <= 0D AndAlso ((Not freteParticular AndAlso Not freteParticularPagoPeloCliente) OrElse Not String.Equals(statusAtual, "Pago", StringComparison.OrdinalIgnoreCase))) Then
            MessageBox.Show("Informe descricao e valor.")
            Return
        End If
        Dim acertoParticularAberto = _partOpenedFromAcerto AndAlso _particularRomaneioId > 0
        ' Recebimento maps to Entrada and Credito to Credito. Everything else, Pagamento and
        ' Acerto included, maps to Saida, compared without regard to case.
        Dim movimento = If(String.Equals(_fluxoTipo.Text, "Recebimento", StringComparison.OrdinalIgnoreCase), "Entrada", If(String.Equals(_fluxoTipo.Text, "Credito", StringComparison.OrdinalIgnoreCase), "Credito", "Saida"))
        ' An open private-sale settlement takes precedence over the type and is always stored
        ' as an incoming receivable.
        If acertoParticularAberto Then
            movimento = "Entrada"
            categoria = "Conta a receber"
        ElseIf String.Equals(_fluxoTipo.Text, "Acerto", StringComparison.OrdinalIgnoreCase) Then
            ' An Acerto entry gets its own category but keeps the Saida movement from the mapping
            ' above.
            categoria = "Acerto financeiro"
        End If
        Dim pagoPeloClienteSelecionado = False
        ' A cancelled payment prompt aborts the whole save, and nothing is written. When the
        ' client paid, or pagoPeloClienteSelecionado is set, the stored value and the value fields
        ' become zero. Who paid is appended to the notes.
        If freteParticular OrElse freteParticularPagoPeloCliente Then
            If String.Equals(statusAtual, "Pago", StringComparison.OrdinalIgnoreCase) Then
                ' The prompt returns Nothing on cancel. Item1 is who paid, passed to
                ' AplicarQuemPagouFrete. Item2 says whether the client paid.
                Dim pagamento = PromptPagamentoFreteParticular(freteParticularPagoPeloCliente)
                If pagamento Is Nothing Then
                    Return
                End If
                pagoPeloClienteSelecionado = pagamento.Item2
                ' Once either the description or the prompt says the client paid, the flag stays
                ' true for the rest of the save and is stored with the entry.
                freteParticularPagoPeloCliente = freteParticularPagoPeloCliente OrElse pagoPeloClienteSelecionado
                If freteParticularPagoPeloCliente Then
                    valor = 0D
                    _fluxoValor.Value = 0D
                    _fluxoValorLiquido.Value = 0D
                End If
                _fluxoObs.Text = AplicarQuemPagouFrete(_fluxoObs.Text, pagamento.Item1, freteParticularPagoPeloCliente)
            End If
        End If
        Dim dataEfetiva As Nullable(Of Date) = Nothing
        ' A settlement date is stored only when a Pago or Recebido box is ticked or the client
        ' paid; otherwise it stays Nothing and the entry remains open. Only the date part is kept.
        If IsFluxoQuitado() OrElse freteParticularPagoPeloCliente Then
            dataEfetiva = _fluxoEfetiva.Value.Date
        End If
        Try
            ' Editing an existing entry wins over an open private-sale settlement.
            ' UpdateAcertoParticularFluxo takes no movement or category, so those computed values
            ' are not passed to it.
            If _fluxoLancamentoId > 0 Then
                ' valor fills both the value argument and the net-value argument after gross and
                ' discounts. For Acerto both stored values are therefore gross minus discounts.
                _db.UpdateFluxoCaixa(_fluxoLancamentoId, _fluxoData.Value.Date, movimento, categoria, _fluxoPessoa.Text, _fluxoDescricao.Text, valor, _fluxoVencimento.Value.Date, dataEfetiva, _fluxoStatus.Text, _fluxoCarga.Text, _fluxoValorBruto.Value, _fluxoDescontos.Value, valor, _fluxoObs.Text, GetFluxoFormaPagamento(), freteParticularPagoPeloCliente)
            ElseIf acertoParticularAberto Then
                _db.UpdateAcertoParticularFluxo(_particularRomaneioId, _fluxoData.Value.Date, _fluxoPessoa.Text, _fluxoDescricao.Text, _fluxoVencimento.Value.Date, dataEfetiva, _fluxoStatus.Text, _fluxoCarga.Text, _fluxoValorBruto.Value, _fluxoDescontos.Value, valor, _fluxoObs.Text, GetFluxoFormaPagamento())
            Else
                ' Takes the same arguments as the update call, without the id, so new and edited
                ' entries are stored alike.
                _db.AddFluxoCaixa(_fluxoData.Value.Date, movimento, categoria, _fluxoPessoa.Text, _fluxoDescricao.Text, valor, _fluxoVencimento.Value.Date, dataEfetiva, _fluxoStatus.Text, _fluxoCarga.Text, _fluxoValorBruto.Value, _fluxoDescontos.Value, valor, _fluxoObs.Text, GetFluxoFormaPagamento(), freteParticularPagoPeloCliente)
            End If
        Catch ex As Exception
            ' A database error leaves every field and the edit state in place, so the user can
            ' correct the input and save again.
            MessageBox.Show(ex.Message, "Fluxo de caixa", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Clearing the edit id, origin and private-sale settlement state makes the next save an
        ' insert again.
        _fluxoPessoa.Clear()
        _fluxoDescricao.Clear()
        _fluxoCarga.Clear()
        _fluxoObs.Clear()
        _fluxoValor.Value = 0D
        _fluxoValorBruto.Value = 0D
        _fluxoDescontos.Value = 0D
        _fluxoValorLiquido.Value = 0D
        If _fluxoFormaPagamento IsNot Nothing Then
            _fluxoFormaPagamento.Text = ""
        End If
        _fluxoLancamentoId = 0
        _fluxoOrigemAtual = ""
        _fluxoReferenciaAtual = 0
        _partOpenedFromAcerto = False
        _particularRomaneioId = 0
        RefreshAll()
        If String.Equals(statusAtual, "Acerto", StringComparison.OrdinalIgnoreCase) Then
            SelectFluxoAcertosTab()
        ElseIf String.Equals(movimento, "Entrada", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(categoria, "Conta a receber", StringComparison.OrdinalIgnoreCase) Then
            SelectFluxoTab("Recebimentos")
        ElseIf String.Equals(movimento, "Saida", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(categoria, "Conta a pagar", StringComparison.OrdinalIgnoreCase) Then
            SelectFluxoTab("Pagamentos")
        Else
            SelectFluxoTab("Todos")
        End If
    End Sub

    Private Sub FluxoTipoChanged(sender As Object, e As EventArgs)
        ' Returns while any of the three controls is still Nothing, so an early call does no work.
        If _fluxoTipo Is Nothing OrElse _fluxoCategoria Is Nothing OrElse _fluxoStatus Is Nothing Then
            Return
        End If
        ' When FluxoCategoriaChanged is the one changing the type, the defaults below are skipped
        ' so the category it set is not replaced.
        If Not _updatingFluxoTipoCategoria Then
            Select Case _fluxoTipo.Text
                Case "Recebimento"
                    _fluxoCategoria.Text = "Conta a receber"
                    _fluxoStatus.Text = "Pendente"
                Case "Pagamento"
                    ' Pagamento keeps a Prestacao produtor category instead of resetting it to the
                    ' generic Conta a pagar.
                    If Not IsFluxoPrestacaoProdutor() Then
                        _fluxoCategoria.Text = "Conta a pagar"
                    End If
                    _fluxoStatus.Text = "Pendente"
                Case "Credito"
                    _fluxoCategoria.Text = "Credito produtor"
                    _fluxoStatus.Text = "Pendente"
                    If _fluxoDescricao IsNot Nothing AndAlso String.IsNullOrWhiteSpace(_fluxoDescricao.Text) Then
                        _fluxoDescricao.Text = "Credito para produtor"
                    End If
                Case "Acerto"
                    _fluxoCategoria.Text = "Acerto financeiro"
                    _fluxoStatus.Text = "Pendente"
            End Select
        End If
        ' Acerto enables gross, discounts and net and disables the plain value. Every other type
        ' does the reverse.
        Dim acerto = String.Equals(_fluxoTipo.Text, "Acerto", StringComparison.OrdinalIgnoreCase)
        Dim acertoParticularAberto = _partOpenedFromAcerto AndAlso _particularRomaneioId > 0
        If _fluxoValorBruto IsNot Nothing Then _fluxoValorBruto.Enabled = acerto
        ' Discounts stay editable for an open private-sale settlement even when the type is not
        ' Acerto.
        If _fluxoDescontos IsNot Nothing Then _fluxoDescontos.Enabled = If(acerto, True, acertoParticularAberto)
        If _fluxoValorLiquido IsNot Nothing Then _fluxoValorLiquido.Enabled = acerto
        If _fluxoValor IsNot Nothing Then _fluxoValor.Enabled = Not acerto
        If _fluxoFormaPagamento IsNot Nothing Then
            ' A payment method is only meaningful for receivables, and GetFluxoFormaPagamento
            ' ignores it otherwise.
            _fluxoFormaPagamento.Enabled = IsFluxoContaReceber()
        End If
        ' Both the name suggestions and the settle boxes depend on type, so both are rebuilt on
        ' each type change.
        ApplyFluxoPessoaAutoComplete()
        UpdateFluxoQuitacaoAvailability()
    End Sub

    ''' <summary>
    ''' Sets the type that matches a producer category. The flag is raised around each type write so
    ''' FluxoTipoChanged does not overwrite the category. Status and description are filled only
    ''' when blank.
    ''' </summary>
    Private Sub FluxoCategoriaChanged(sender As Object, e As EventArgs)
        If _fluxoCategoria Is Nothing Then
            Return
        End If
        If IsFluxoCreditoProdutor() Then
            _updatingFluxoTipoCategoria = True
            If _fluxoTipo IsNot Nothing Then
                _fluxoTipo.Text = "Credito"
            End If
            If _fluxoStatus IsNot Nothing AndAlso String.IsNullOrWhiteSpace(_fluxoStatus.Text) Then
                _fluxoStatus.Text = "Pendente"
            End If
            If _fluxoDescricao IsNot Nothing AndAlso String.IsNullOrWhiteSpace(_fluxoDescricao.Text) Then
                _fluxoDescricao.Text = "Credito para produtor"
            End If
            _updatingFluxoTipoCategoria = False
        End If
        ' Prestacao produtor also matches the debit block below, and both set Pagamento, so the
        ' outcome is the same.
        If IsFluxoPrestacaoProdutor() Then
            _updatingFluxoTipoCategoria = True
            If _fluxoTipo IsNot Nothing Then
                _fluxoTipo.Text = "Pagamento"
            End If
            If _fluxoStatus IsNot Nothing AndAlso String.IsNullOrWhiteSpace(_fluxoStatus.Text) Then
                _fluxoStatus.Text = "Pendente"
            End If
            If _fluxoDescricao IsNot Nothing AndAlso String.IsNullOrWhiteSpace(_fluxoDescricao.Text) Then
                _fluxoDescricao.Text = "Prestacao de contas produtor"
            End If
            _updatingFluxoTipoCategoria = False
        End If
        If IsFluxoDebitoProdutor() Then
            _updatingFluxoTipoCategoria = True
            If _fluxoTipo IsNot Nothing Then
                _fluxoTipo.Text = "Pagamento"
            End If
            If _fluxoStatus IsNot Nothing AndAlso String.IsNullOrWhiteSpace(_fluxoStatus.Text) Then
                _fluxoStatus.Text = "Pendente"
            End If
            If _fluxoDescricao IsNot Nothing AndAlso String.IsNullOrWhiteSpace(_fluxoDescricao.Text) Then
                ' The description defaults to the category itself, e.g. "Comissao produtor".
                _fluxoDescricao.Text = _fluxoCategoria.Text
            End If
            _updatingFluxoTipoCategoria = False
        End If
        ApplyFluxoPessoaAutoComplete()
        UpdateFluxoQuitacaoAvailability()
    End Sub

    Private Sub FluxoAcertoValuesChanged(sender As Object, e As EventArgs)
        If _fluxoValorBruto Is Nothing OrElse _fluxoDescontos Is Nothing OrElse _fluxoValorLiquido Is Nothing Then
            Return
        End If
        ' Net is never negative and is capped at the control's maximum. Gross 500 with discounts
        ' 600 gives 0, and gross 1000 with discounts 150 gives 850.
        Dim liquido = Math.Max(0D, _fluxoValorBruto.Value - _fluxoDescontos.Value)
        _fluxoValorLiquido.Value = Math.Min(_fluxoValorLiquido.Maximum, liquido)
    End Sub

    Private Sub FluxoPagoRecebidoChanged(sender As Object, e As EventArgs)
        ' The flag drops calls made while this handler or the quitação helpers are changing the
        ' boxes, so unchecking the other box below does no further work.
        If _updatingFluxoQuitacao OrElse _fluxoStatus Is Nothing Then
            Return
        End If
        _updatingFluxoQuitacao = True
        Dim alterado = TryCast(sender, CheckBox)
        ' Pago can stay ticked only for a payable and Recebido only for a receivable. Ticking the
        ' valid one clears the other.
        If alterado Is _fluxoPago AndAlso _fluxoPago.Checked Then
            If Not IsFluxoContaPagar() Then
                _fluxoPago.Checked = False
            Else
                _fluxoRecebido.Checked = False
            End If
        End If
        If alterado Is _fluxoRecebido AndAlso _fluxoRecebido.Checked Then
            If Not IsFluxoContaReceber() Then
                _fluxoRecebido.Checked = False
            Else
                _fluxoPago.Checked = False
            End If
        End If
        ' The flag is lowered before the status is written, since the status change does not touch
        ' the boxes.
        _updatingFluxoQuitacao = False
        ' When settled, the effective date resets to today and the status mirrors the ticked box.
        If IsFluxoQuitado() Then
            If _fluxoEfetiva IsNot Nothing Then
                _fluxoEfetiva.Value = Date.Today
            End If
            If _fluxoPago.Checked Then
                _fluxoStatus.Text = "Pago"
            ElseIf _fluxoRecebido.Checked Then
                _fluxoStatus.Text = "Recebido"
            End If
        ElseIf _fluxoLancamentoId = 0 Then
            _fluxoStatus.Text = "Pendente"
        End If
    End Sub

    Private Function IsFluxoQuitado() As Boolean
        ' Missing controls count as unticked.
        Return (_fluxoPago IsNot Nothing AndAlso _fluxoPago.Checked) OrElse (_fluxoRecebido IsNot Nothing AndAlso _fluxoRecebido.Checked)
    End Function

    ''' <summary>
    ''' Ticks the boxes from a stored status, trimmed and compared without regard to case. "Pago"
    ''' ticks Pago only when the entry is payable, and Nothing unticks both. The flag keeps
    ''' FluxoPagoRecebidoChanged from rewriting the status or the date.
    ''' </summary>
    Private Sub SetFluxoQuitacao(status As String)
        _updatingFluxoQuitacao = True
        Dim statusLimpo = (If(status, "")).Trim()
        If _fluxoPago IsNot Nothing Then
            _fluxoPago.Checked = IsFluxoContaPagar() AndAlso String.Equals(statusLimpo, "Pago", StringComparison.OrdinalIgnoreCase)
        End If
        If _fluxoRecebido IsNot Nothing Then
            _fluxoRecebido.Checked = IsFluxoContaReceber() AndAlso String.Equals(statusLimpo, "Recebido", StringComparison.OrdinalIgnoreCase)
        End If
        _updatingFluxoQuitacao = False
        UpdateFluxoQuitacaoAvailability()
    End Sub

    ''' <summary>
    ''' Each box is enabled only for its kind of entry, and a box that no longer applies is
    ''' unticked. The flag stops this from changing the status.
    ''' </summary>
    Private Sub UpdateFluxoQuitacaoAvailability()
        _updatingFluxoQuitacao = True
        Dim contaPagar = IsFluxoContaPagar()
        Dim contaReceber = IsFluxoContaReceber()
        If _fluxoPago IsNot Nothing Then
            _fluxoPago.Enabled = contaPagar
            If Not contaPagar Then
                _fluxoPago.Checked = False
            End If
        End If
        If _fluxoRecebido IsNot Nothing Then
            _fluxoRecebido.Enabled = contaReceber
            If Not contaReceber Then
                _fluxoRecebido.Checked = False
            End If
        End If
        _updatingFluxoQuitacao = False
    End Sub

    ''' <summary>
    ''' Payable when the type is Pagamento or the category is Conta a pagar; either one is enough.
    ''' </summary>
    Private Function IsFluxoContaPagar() As Boolean
        Return (_fluxoTipo IsNot Nothing AndAlso String.Equals(_fluxoTipo.Text, "Pagamento", StringComparison.OrdinalIgnoreCase)) OrElse
            (_fluxoCategoria IsNot Nothing AndAlso String.Equals(_fluxoCategoria.Text, "Conta a pagar", StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function IsFluxoContaReceber() As Boolean
        Return (_fluxoTipo IsNot Nothing AndAlso String.Equals(_fluxoTipo.Text, "Recebimento", StringComparison.OrdinalIgnoreCase)) OrElse
            (_fluxoCategoria IsNot Nothing AndAlso String.Equals(_fluxoCategoria.Text, "Conta a receber", StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Returns blank for any entry that is not a receivable, even when the field holds text.
    ''' </summary>
    Private Function GetFluxoFormaPagamento() As String
        If Not IsFluxoContaReceber() OrElse _fluxoFormaPagamento Is Nothing Then
            Return ""
        End If
        Return _fluxoFormaPagamento.Text
    End Function

    Private Function IsFluxoPrestacaoProdutor() As Boolean
        Return _fluxoCategoria IsNot Nothing AndAlso String.Equals(_fluxoCategoria.Text, "Prestacao produtor", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Eight producer categories count as debits, Prestacao produtor among them, so it also
    ''' satisfies IsFluxoPrestacaoProdutor.
    ''' </summary>
    Private Function IsFluxoDebitoProdutor() As Boolean
        If _fluxoCategoria Is Nothing Then
            Return False
        End If
        Dim categoria = _fluxoCategoria.Text
        Return String.Equals(categoria, "Prestacao produtor", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(categoria, "Retirada produtor", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(categoria, "Frete produtor", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(categoria, "Classificacao produtor", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(categoria, "Embalagens produtor", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(categoria, "Adiantamento produtor", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(categoria, "Beneficiamento produtor", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(categoria, "Comissao produtor", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The type Credito or the category Credito produtor alone is enough.
    ''' </summary>
    Private Function IsFluxoCreditoProdutor() As Boolean
        Return (_fluxoTipo IsNot Nothing AndAlso String.Equals(_fluxoTipo.Text, "Credito", StringComparison.OrdinalIgnoreCase)) OrElse
            (_fluxoCategoria IsNot Nothing AndAlso String.Equals(_fluxoCategoria.Text, "Credito produtor", StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The list is rebuilt from the database on each type or category change. Producer categories
    ''' suggest only producers. Other entries merge clients, drivers and producers, and Distinct
    ''' drops exact duplicate names.
    ''' </summary>
    Private Sub ApplyFluxoPessoaAutoComplete()
        If _fluxoPessoa Is Nothing Then
            Return
        End If
        _fluxoPessoa.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        _fluxoPessoa.AutoCompleteSource = AutoCompleteSource.CustomSource
        Dim source = New AutoCompleteStringCollection()
        If IsFluxoPrestacaoProdutor() OrElse IsFluxoCreditoProdutor() OrElse IsFluxoDebitoProdutor() Then
            source.AddRange(_db.GetNames("Produtores").ToArray())
        Else
            Dim todos = _db.GetNames("Clientes").Concat(_db.GetNames("Motoristas")).Concat(_db.GetNames("Produtores")).Distinct().ToArray()
            source.AddRange(todos)
        End If
        _fluxoPessoa.AutoCompleteCustomSource = source
    End Sub

    Private Sub DeleteFluxoCaixaClick(sender As Object, e As EventArgs)
        Dim id = SelectedFluxoCaixaId()
        ' Returns silently when nothing is loaded or selected.
        If id <= 0 Then
            Return
        End If
        If MessageBox.Show("Excluir este lancamento do fluxo de caixa?", "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            _db.DeleteById("FluxoCaixa", id)
            ' The next save is an insert, not an update of the deleted row.
            _fluxoLancamentoId = 0
            RefreshAll()
        End If
    End Sub

    ''' <summary>
    ''' Uses the first selected row of the credits grid. The offered balance comes from
    ''' SaldoCredito, falling back to Valor when that is zero or less: SaldoCredito 0 and Valor 300
    ''' offer 300.
    ''' </summary>
    Private Sub SaqueCreditoProdutorClick(sender As Object, e As EventArgs)
        If _gridFluxoCreditos Is Nothing OrElse _gridFluxoCreditos.SelectedRows.Count = 0 Then
            MessageBox.Show("Selecione um credito de produtor na aba Credito.", "Saque produtor", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim row = _gridFluxoCreditos.SelectedRows(0)
        Dim creditoId = SelectedId(_gridFluxoCreditos)
        Dim produtor = GetGridText(row, "Produtor")
        Dim saldo = GetGridDecimal(row, "SaldoCredito")
        If saldo <= 0D Then
            saldo = GetGridDecimal(row, "Valor")
        End If
        If String.IsNullOrWhiteSpace(produtor) OrElse creditoId <= 0 OrElse saldo <= 0D Then
            MessageBox.Show("Selecione um credito valido para saque.", "Saque produtor", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim valorSaque = PromptValorSaqueCredito(produtor, saldo)
        If Not valorSaque.HasValue Then
            Return
        End If
        Try
            ' The withdrawal is dated today with empty notes and linked to the chosen credit id.
            _db.RegistrarSaqueCreditoProdutor(Date.Today, produtor, valorSaque.Value, "", creditoId)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Saque produtor", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        RefreshAll()
        ' The withdrawal is stored as a payment, so the Pagamentos tab is shown after the reload.
        SelectFluxoTab("Pagamentos")
        MessageBox.Show("Saque do produtor lancado em pagamentos e credito do produtor atualizado.", "Saque produtor", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Shows a modal dialog asking how much to withdraw. Returns Nothing on cancel or on a value
    ''' outside the range above zero up to the balance.
    ''' </summary>
    Private Function PromptValorSaqueCredito(produtor As String, saldo As Decimal) As Nullable(Of Decimal)
        Using dialogo As New Form()
            dialogo.Text = "Saque produtor"
            dialogo.StartPosition = FormStartPosition.CenterParent
            dialogo.FormBorderStyle = FormBorderStyle.FixedDialog
            dialogo.MinimizeBox = False
            dialogo.MaximizeBox = False
            dialogo.ClientSize = New Size(360, 160)
            Dim lblProdutor As New Label() With {
                .Text = $"Produtor: {produtor}",
                .Location = New Point(18, 14),
                .Size = New Size(320, 20)
            }
            Dim lblSaldo As New Label() With {
                .Text = $"Saldo disponivel: {saldo:C2}",
                .Location = New Point(18, 40),
                .Size = New Size(320, 20)
            }
            Dim lblValor As New Label() With {
                .Text = "Valor do saque",
                .Location = New Point(18, 70),
                .Size = New Size(120, 20)
            }
            Dim valor = Money()
            valor.Location = New Point(140, 66)
            valor.Width = 150
            ' The field is capped at the balance and preset to it: a balance of 250 gives a
            ' maximum and a starting value of 250.
            valor.Maximum = Math.Min(valor.Maximum, saldo)
            valor.Value = Math.Min(saldo, valor.Maximum)
            Dim ok As New Button() With {
                .Text = "OK",
                .DialogResult = DialogResult.OK,
                .Location = New Point(94, 116),
                .Width = 80
            }
            Dim cancel As New Button() With {
                .Text = "Cancelar",
                .DialogResult = DialogResult.Cancel,
                .Location = New Point(184, 116),
                .Width = 88
            }
            dialogo.Controls.Add(lblProdutor)
            dialogo.Controls.Add(lblSaldo)
            dialogo.Controls.Add(lblValor)
            dialogo.Controls.Add(valor)
            dialogo.Controls.Add(ok)
            dialogo.Controls.Add(cancel)
            dialogo.AcceptButton = ok
            dialogo.CancelButton = cancel
            If dialogo.ShowDialog(Me) <> DialogResult.OK Then
                Return Nothing
            End If
            ' Zero can still be entered, so the range is checked again after OK.
            If valor.Value <= 0D OrElse valor.Value > saldo Then
                MessageBox.Show("Informe um valor de saque valido.", "Saque produtor", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            End If
            Return valor.Value
        End Using
    End Function

    Private Function SelectedFluxoCaixaId() As Integer
        ' The entry shown in the form is the one the user picked last. With none, the grids are
        ' scanned in this order, and the first one holding a selected row with a positive id wins.
        If _fluxoLancamentoId > 0 Then Return _fluxoLancamentoId
        For Each grid In {_gridFluxoCaixa, _gridContaProdutor, _gridFluxoRecebimentos, _gridFluxoCreditos, _gridFluxoPagamentos, _gridFluxoAlertas}
            Dim id = SelectedId(grid)
            If id > 0 Then
                Return id
            End If
        Next
        Return 0
    End Function

    Private Sub FluxoGridSelectionChanged(sender As Object, e As EventArgs)
        Dim grid = TryCast(sender, DataGridView)
        If grid Is Nothing OrElse grid.SelectedRows.Count = 0 Then
            Return
        End If
        ' A row the grid selects by itself on binding is dropped, so only the user's pick loads the form.
        If Not grid.Focused Then
            grid.ClearSelection()
            Return
        End If
        If _fluxoSaqueCreditoButton IsNot Nothing Then
            ' The withdraw button is enabled only when the focused grid is the credits grid and
            ' its row has a positive id. A pick in any other grid disables it.
            _fluxoSaqueCreditoButton.Enabled = grid Is _gridFluxoCreditos AndAlso SelectedId(grid) > 0
        End If
        LoadSelectedFluxoRowIntoFields(grid.SelectedRows(0), grid)
    End Sub

End Class
