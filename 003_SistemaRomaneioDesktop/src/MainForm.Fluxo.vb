' Copies a selected cash-flow row or particular acerto into the shared `_fluxo*` editing controls,
' and runs the modal dialogs that edit, total and finalize a particular's items.
' `LoadSelectedFluxoRowIntoFields` fills the controls and records `_fluxoLancamentoId`,
' `_fluxoOrigemAtual`, `_fluxoReferenciaAtual`, `_particularRomaneioId` and
' `_partOpenedFromAcerto`; later checks such as `IsFreteParticularSelecionado` read these fields.
' On the acerto path, `AbrirAcertoParticularClick` resolves a particular id, then
' `LoadSelectedAcertoIntoFluxoFields` fills the controls, and `EditAcertoItensValores` opens a
' grid bound to the items DataTable. Edits to that table recompute row totals and rebuild the
' preview through `BuildParticularInfoFromAcertoTable`, and finalizing passes the same table to
' `SaveParticularFromTable`. Other helpers ask who paid the freight and rewrite the notes to
' match, save a new particular entry, and export a particular report as a PDF.
Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Fills the editing controls from `row`, but the lancamento id and `ReferenciaId` are read
    ''' from `grid`'s own selection, so callers must pass the row that is currently selected in that
    ''' grid. Text fields such as Descricao, Carga and Observacoes are overwritten even when blank,
    ''' while category and status change only when the row supplies a non-blank value.
    ''' </summary>
    Private Sub LoadSelectedFluxoRowIntoFields(row As DataGridViewRow, grid As DataGridView)
        If row Is Nothing Then
            Return
        End If

        _fluxoLancamentoId = SelectedId(grid)
        Dim categoria As String = GetGridText(row, "Categoria")
        Dim tipo As String = GetGridText(row, "Tipo")
        ' The grid the row came from overrides the row's own Tipo column, so a row in
        ' `_gridFluxoPagamentos` is always treated as Saida, whatever its Tipo cell says.
        If Object.ReferenceEquals(grid, _gridFluxoRecebimentos) Then
            tipo = "Entrada"
        End If
        If Object.ReferenceEquals(grid, _gridFluxoCreditos) Then
            tipo = "Credito"
        End If
        If Object.ReferenceEquals(grid, _gridFluxoPagamentos) Then
            tipo = "Saida"
        End If
        ' The branches are checked in order, so the category decides before the tipo does. For
        ' example, a row from the recebimentos grid with category "Credito produtor" becomes
        ' Credito, not Recebimento. An "Acerto financeiro" row becomes Acerto on any grid, and a
        ' blank or unknown tipo falls through to Pagamento.
        If _fluxoTipo IsNot Nothing Then
            If String.Equals(categoria, "Acerto financeiro", StringComparison.OrdinalIgnoreCase) Then
                _fluxoTipo.Text = "Acerto"
            ElseIf String.Equals(categoria, "Credito produtor", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(tipo, "Credito", StringComparison.OrdinalIgnoreCase) Then
                _fluxoTipo.Text = "Credito"
            ElseIf String.Equals(tipo, "Entrada", StringComparison.OrdinalIgnoreCase) Then
                _fluxoTipo.Text = "Recebimento"
            Else
                _fluxoTipo.Text = "Pagamento"
            End If
        End If
        ' The handler is called directly, even when `_fluxoTipo` is absent. It runs before the
        ' category, person, text, date and value fields are filled, so the row's values are the
        ' ones written last.
        FluxoTipoChanged(Me, EventArgs.Empty)

        If _fluxoCategoria IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(categoria) Then
            _fluxoCategoria.Text = categoria
        End If
        UpdateFluxoQuitacaoAvailability()

        If _fluxoFormaPagamento IsNot Nothing Then
            ' Read after the category and quitacao availability have been set above, so the
            ' enabled state reflects the type and category just loaded.
            _fluxoFormaPagamento.Enabled = IsFluxoContaReceber()
        End If

        If _fluxoPessoa IsNot Nothing Then
            ' First non-blank of Pessoa, Cliente, Vendedor, Fornecedor, Produtor wins. If all are
            ' blank, the field is cleared.
            Dim pessoa As String = GetGridText(row, "Pessoa")
            If String.IsNullOrWhiteSpace(pessoa) Then
                pessoa = GetGridText(row, "Cliente")
            End If
            If String.IsNullOrWhiteSpace(pessoa) Then
                pessoa = GetGridText(row, "Vendedor")
            End If
            If String.IsNullOrWhiteSpace(pessoa) Then
                pessoa = GetGridText(row, "Fornecedor")
            End If
            If String.IsNullOrWhiteSpace(pessoa) Then
                pessoa = GetGridText(row, "Produtor")
            End If
            _fluxoPessoa.Text = pessoa
        End If

        If _fluxoDescricao IsNot Nothing Then
            _fluxoDescricao.Text = GetGridText(row, "Descricao")
        End If

        If _fluxoCarga IsNot Nothing Then
            _fluxoCarga.Text = GetGridText(row, "Carga")
        End If

        If _fluxoObs IsNot Nothing Then
            _fluxoObs.Text = GetGridText(row, "Observacoes")
        End If

        If _fluxoFormaPagamento IsNot Nothing Then
            _fluxoFormaPagamento.Text = GetGridText(row, "FormaPagamento")
        End If

        If _fluxoStatus IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(GetGridText(row, "Status")) Then
            _fluxoStatus.Text = GetGridText(row, "Status")
        End If

        SetFluxoDate(_fluxoData, GetGridText(row, "Data"), Date.Today)

        ' The due date is taken from Vencimento, or from DataVencimento when Vencimento is blank.
        Dim vencimento As String = GetGridText(row, "Vencimento")
        If String.IsNullOrWhiteSpace(vencimento) Then
            vencimento = GetGridText(row, "DataVencimento")
        End If
        SetFluxoDate(_fluxoVencimento, vencimento, Date.Today)

        ' The effective date comes from DataEfetiva, then Recebimento, then Pagamento. When all
        ' three are blank, `_fluxoEfetiva` is left as it was and the quitacao state is given an
        ' empty status instead of the row's Status.
        Dim efetiva As String = GetGridText(row, "DataEfetiva")
        If String.IsNullOrWhiteSpace(efetiva) Then
            efetiva = GetGridText(row, "Recebimento")
        End If
        If String.IsNullOrWhiteSpace(efetiva) Then
            efetiva = GetGridText(row, "Pagamento")
        End If
        If Not String.IsNullOrWhiteSpace(efetiva) Then
            SetFluxoDate(_fluxoEfetiva, efetiva, Date.Today)
            SetFluxoQuitacao(GetGridText(row, "Status"))
        Else
            SetFluxoQuitacao("")
        End If

        ' Zero or negative gross and net values fall back to Valor. For example, Valor 500,
        ' ValorBruto 0, Descontos 20 and ValorLiquido 0 load as 500 gross, 20 discounts and 500
        ' net. Descontos is never adjusted.
        Dim valor As Decimal = GetGridDecimal(row, "Valor")
        Dim valorBruto As Decimal = GetGridDecimal(row, "ValorBruto")
        Dim descontos As Decimal = GetGridDecimal(row, "Descontos")
        Dim valorLiquido As Decimal = GetGridDecimal(row, "ValorLiquido")
        If valorBruto <= 0D Then
            valorBruto = valor
        End If
        If valorLiquido <= 0D Then
            valorLiquido = valor
        End If

        SetNumericValue(_fluxoValor, valor)
        SetNumericValue(_fluxoValorBruto, valorBruto)
        SetNumericValue(_fluxoDescontos, descontos)
        SetNumericValue(_fluxoValorLiquido, valorLiquido)

        ' These four fields outlive the call. `_partOpenedFromAcerto` is true only for the "Acerto
        ' financeiro" category, and the same `ReferenciaId` value is stored both as the particular
        ' romaneio and as the current reference.
        _partOpenedFromAcerto = String.Equals(categoria, "Acerto financeiro", StringComparison.OrdinalIgnoreCase)
        _particularRomaneioId = SelectedGridIntValue(grid, "ReferenciaId")
        _fluxoOrigemAtual = GetGridText(row, "Origem")
        _fluxoReferenciaAtual = SelectedGridIntValue(grid, "ReferenciaId")
    End Sub

    ''' <summary>
    ''' True only while a loaded lancamento has a positive id and its Origem is "ParticularFrete".
    ''' Loading an acerto sets the id to zero, so this returns False afterwards, even though
    ''' `_fluxoOrigemAtual` still holds its previous value.
    ''' </summary>
    Private Function IsFreteParticularSelecionado() As Boolean
        Return _fluxoLancamentoId > 0 AndAlso String.Equals(_fluxoOrigemAtual, "ParticularFrete", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A case-insensitive substring test. Nothing counts as an empty string, so it returns False.
    ''' </summary>
    Private Shared Function IsDescricaoPagoPeloCliente(descricao As String) As Boolean
        Return (If(descricao, "")).Trim().IndexOf("pago pelo cliente", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Returns the trimmed payer name paired with the checkbox state, or Nothing if the dialog is
    ''' cancelled or the name is left blank; a blank name also shows a warning. When
    ''' `forcarPagoPeloCliente` is set, the box starts checked and cannot be changed, so the second
    ''' item is always True. The name box starts with `_usuarioNome`.
    ''' </summary>
    Private Function PromptPagamentoFreteParticular(Optional forcarPagoPeloCliente As Boolean = False) As Tuple(Of String, Boolean)
        Using form As New Form()
            form.Text = "Pagamento do frete"
            form.StartPosition = FormStartPosition.CenterParent
            form.FormBorderStyle = FormBorderStyle.FixedDialog
            form.MinimizeBox = False
            form.MaximizeBox = False
            form.ClientSize = New Size(390, 166)

            Dim lbl As New Label() With {
                .Text = "Informe quem pagou o frete",
                .Location = New Point(18, 14),
                .Size = New Size(250, 20)
            }
            Dim txtQuem As New TextBox() With {
                .Location = New Point(18, 40),
                .Width = 340,
                .Text = If(String.IsNullOrWhiteSpace(_usuarioNome), "", _usuarioNome)
            }
            Dim chkPagoPeloCliente As New CheckBox() With {
                .Text = "Pago pelo cliente (zerar valor)",
                .Location = New Point(18, 74),
                .Size = New Size(250, 22),
                .Checked = forcarPagoPeloCliente,
                .Enabled = Not forcarPagoPeloCliente
            }
            Dim btnOk As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(106, 118), .Width = 80}
            Dim btnCancel As New Button() With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Location = New Point(196, 118), .Width = 88}

            form.Controls.Add(lbl)
            form.Controls.Add(txtQuem)
            form.Controls.Add(chkPagoPeloCliente)
            form.Controls.Add(btnOk)
            form.Controls.Add(btnCancel)
            ' Enter confirms and Escape cancels. The Using block disposes the form, and the
            ' controls added to it, after either path returns.
            form.AcceptButton = btnOk
            form.CancelButton = btnCancel

            If form.ShowDialog(Me) <> DialogResult.OK Then
                Return Nothing
            End If

            Dim pagador As String = txtQuem.Text.Trim()
            If String.IsNullOrWhiteSpace(pagador) Then
                MessageBox.Show("Informe quem pagou o frete.", "Pagamento do frete", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            End If

            Return Tuple.Create(pagador, chkPagoPeloCliente.Checked)
        End Using
    End Function

    ''' <summary>
    ''' Replaces any earlier payer lines rather than appending duplicates, and drops blank lines.
    ''' For example, notes "Carga 12", "", "Pago por: A" with payer "B" and the client flag set
    ''' become "Carga 12", "Pago por: B", "Pago pelo cliente: sim. Valor zerado sem baixa no
    ''' saldo.", joined with `Environment.NewLine`.
    ''' </summary>
    Private Shared Function AplicarQuemPagouFrete(observacoes As String, pagador As String, pagoPeloCliente As Boolean) As String
        ' `vbCrLf` is listed before `vbLf`, so a CRLF break is split as one separator and no stray
        ' carriage return is left at the end of a line.
        Dim lines() As String = If(observacoes, "").Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
        ' Lines are matched after leading whitespace is trimmed and without regard to case, so an
        ' indented "pago por:" line is also removed.
        Dim kept As List(Of String) = lines.Where(Function(line) Not line.TrimStart().StartsWith("Pago por:", StringComparison.OrdinalIgnoreCase) AndAlso Not line.TrimStart().StartsWith("Pago pelo cliente:", StringComparison.OrdinalIgnoreCase)).ToList()
        kept.Add(String.Format("Pago por: {0}", pagador.Trim()))
        If pagoPeloCliente Then
            kept.Add("Pago pelo cliente: sim. Valor zerado sem baixa no saldo.")
        End If

        Return String.Join(Environment.NewLine, kept.Where(Function(line) Not String.IsNullOrWhiteSpace(line)))
    End Function

    ''' <summary>
    ''' Resolves the particular from the acertos grid's ParticularId column, then its ReferenciaId
    ''' column, then the particular combo. A non-positive result means nothing was found, and the
    ''' user sees only the message.
    ''' </summary>
    Private Sub AbrirAcertoParticularClick(sender As Object, e As EventArgs)
        Dim particularId As Integer = SelectedGridIntValue(_gridFluxoAcertos, "ParticularId")
        If particularId <= 0 Then
            particularId = SelectedGridIntValue(_gridFluxoAcertos, "ReferenciaId")
        End If

        If particularId <= 0 Then
            particularId = SelectedParticularId(_fluxoParticularRomaneio)
        End If

        If particularId > 0 Then
            ' Fields are filled before the modal editor opens. The tab is switched only after that
            ' dialog has closed, whether it was finalized or cancelled.
            LoadSelectedAcertoIntoFluxoFields(particularId, Nothing)
            EditAcertoItensValores(particularId)
            SelectFluxoAcertosTab()
            Return
        End If

        MessageBox.Show("Selecione um acerto ou um particular.", "Acerto", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' When `sourceGrid` is Nothing, the acertos grid is used. The detailed fill runs only if that
    ''' grid's selected row refers to `romaneioId`; otherwise only the type, category and particular
    ''' combo are set, and the other fields keep their previous contents.
    ''' </summary>
    Private Sub LoadSelectedAcertoIntoFluxoFields(romaneioId As Integer, Optional sourceGrid As DataGridView = Nothing)
        ' Clears the lancamento id so that the fields are no longer tied to an existing cash-flow
        ' entry; `IsFreteParticularSelecionado` depends on this id.
        _fluxoLancamentoId = 0
        Dim grid As DataGridView = If(sourceGrid, _gridFluxoAcertos)
        Dim selectionMatchesRomaneio As Boolean = False

        If grid IsNot Nothing AndAlso grid.SelectedRows.Count > 0 Then
            ' The row's id is resolved from ParticularId, then ReferenciaId, then Id. For example,
            ' ParticularId 0 and ReferenciaId 42 match a `romaneioId` of 42.
            Dim selectedRomaneioId As Integer = SelectedGridIntValue(grid, "ParticularId")
            If selectedRomaneioId <= 0 Then
                selectedRomaneioId = SelectedGridIntValue(grid, "ReferenciaId")
            End If

            If selectedRomaneioId <= 0 Then
                selectedRomaneioId = SelectedGridIntValue(grid, "Id")
            End If

            selectionMatchesRomaneio = selectedRomaneioId = romaneioId
        End If

        If Not selectionMatchesRomaneio Then
            _particularRomaneioId = romaneioId
            _partOpenedFromAcerto = True

            If _fluxoTipo IsNot Nothing Then
                _fluxoTipo.Text = "Recebimento"
            End If
            FluxoTipoChanged(Me, EventArgs.Empty)

            If _fluxoCategoria IsNot Nothing Then
                _fluxoCategoria.Text = "Conta a receber"
            End If

            If _fluxoParticularRomaneio IsNot Nothing Then
                _fluxoParticularRomaneio.SelectedValue = romaneioId
            End If
            Return
        End If

        Dim row As DataGridViewRow = grid.SelectedRows(0)
        _particularRomaneioId = romaneioId
        _partOpenedFromAcerto = True

        If _fluxoTipo IsNot Nothing Then
            _fluxoTipo.Text = "Recebimento"
        End If
        FluxoTipoChanged(Me, EventArgs.Empty)

        If _fluxoCategoria IsNot Nothing Then
            _fluxoCategoria.Text = "Conta a receber"
        End If

        If _fluxoPessoa IsNot Nothing Then
            _fluxoPessoa.Text = GetGridText(row, "Cliente")
        End If

        If _fluxoDescricao IsNot Nothing Then
            ' A blank Cliente leaves a trailing separator, which Trim does not remove. For
            ' example, Particular "15" with no client gives "Acerto particular 15 -".
            _fluxoDescricao.Text = $"Acerto particular {GetGridText(row, "Particular")} - {GetGridText(row, "Cliente")}".Trim()
        End If

        If _fluxoCarga IsNot Nothing Then
            _fluxoCarga.Text = GetGridText(row, "Carga")
        End If

        If _fluxoStatus IsNot Nothing Then
            ' An empty Status on the acerto row is shown as Pendente.
            _fluxoStatus.Text = If(String.IsNullOrWhiteSpace(GetGridText(row, "Status")), "Pendente", GetGridText(row, "Status"))
        End If

        If _fluxoObs IsNot Nothing Then
            _fluxoObs.Text = $"Carregado da aba Acertos. Particular: {GetGridText(row, "Particular")}"
        End If

        If _fluxoParticularRomaneio IsNot Nothing Then
            _fluxoParticularRomaneio.SelectedValue = romaneioId
        End If

        If _fluxoFormaPagamento IsNot Nothing Then
            _fluxoFormaPagamento.Enabled = True
            _fluxoFormaPagamento.Text = GetGridText(row, "FormaPagamento")
        End If

        SetFluxoDate(_fluxoData, GetGridText(row, "Data"), Date.Today)
        SetFluxoDate(_fluxoVencimento, GetGridText(row, "Previsto"), Date.Today)

        ' The Pago column plays the role of the effective date here. A blank value resets quitacao
        ' with an empty status, as the fluxo-row path does.
        Dim efetiva As String = GetGridText(row, "Pago")
        If Not String.IsNullOrWhiteSpace(efetiva) Then
            SetFluxoDate(_fluxoEfetiva, efetiva, Date.Today)
            SetFluxoQuitacao(GetGridText(row, "Status"))
        Else
            SetFluxoQuitacao("")
        End If

        SetNumericValue(_fluxoValorBruto, GetGridDecimal(row, "ValorBruto"))
        SetNumericValue(_fluxoDescontos, GetGridDecimal(row, "Descontos"))
        SetNumericValue(_fluxoValorLiquido, GetGridDecimal(row, "ValorLiquido"))
        ' The main Valor control takes the net value, since the acerto row's Valor column is not
        ' read.
        SetNumericValue(_fluxoValor, GetGridDecimal(row, "ValorLiquido"))
    End Sub

    ''' <summary>
    ''' Items are loaded first, and an empty item list stops before the particular header is read or
    ''' the dialog is built. The grid is bound directly to the `itens` DataTable, so cell edits
    ''' change the same rows that the totals, the preview and the save read.
    ''' </summary>
    Private Sub EditAcertoItensValores(romaneioId As Integer)
        Dim itens As DataTable = _db.GetItensTable(romaneioId)
        If itens.Rows.Count = 0 Then
            MessageBox.Show("Este particular nao possui itens para alterar.", "Itens do acerto", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim baseInfo As ParticularInfo = _db.GetParticularInfo(romaneioId)

        Using form As New Form()
            form.Text = $"Acerto do particular - {baseInfo.Numero}"
            form.StartPosition = FormStartPosition.CenterParent
            form.MinimizeBox = False
            form.MaximizeBox = True
            form.WindowState = FormWindowState.Maximized
            ' The window opens maximized, and this size applies once it is restored.
            form.ClientSize = New Size(1160, 760)

            ' Layout rows from top to bottom: header fields at 118 px, items grid at 230 px, the
            ' report preview taking the remaining height, and the buttons at 48 px.
            Dim root As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(10)}
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 118))
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 230))
            root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
            form.Controls.Add(root)

            Dim header As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = True, .Padding = New Padding(4)}
            root.Controls.Add(header, 0, 0)
            AddAcertoHeaderField(header, "Data", baseInfo.Data.ToString("dd/MM/yyyy"), 110)
            AddAcertoHeaderField(header, "Cliente", baseInfo.Cliente, 230)
            AddAcertoHeaderField(header, "Motorista", baseInfo.Motorista, 210)
            AddAcertoHeaderField(header, "CPF motorista", baseInfo.MotoristaCpf, 145)
            AddAcertoHeaderField(header, "Placa", baseInfo.Placa, 105)
            AddAcertoHeaderField(header, "Transportadora", baseInfo.Transportadora, 210)
            AddAcertoHeaderField(header, "Pedido/Nota", baseInfo.PedidoNota, 130)
            AddAcertoHeaderField(header, "Batata", baseInfo.BatataPostaFlag, 140)

            Dim totalLabel As New Label() With {
                .Width = 260,
                .Height = 72,
                .Margin = New Padding(6),
                .TextAlign = ContentAlignment.MiddleCenter,
                .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
                .BackColor = Color.FromArgb(235, 242, 235),
                .ForeColor = Color.FromArgb(31, 78, 45)
            }
            header.Controls.Add(totalLabel)

            Dim grid As New DataGridView() With {
                .Dock = DockStyle.Fill,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells,
                .SelectionMode = DataGridViewSelectionMode.CellSelect,
                .MultiSelect = False,
                .DataSource = itens
            }
            ' The grid makes its columns when it is bound, on the dialog, so the set-up runs then.
            AddHandler grid.DataBindingComplete,
                Sub()
                    For Each column As DataGridViewColumn In grid.Columns
                        ' Id and the two computed total columns are locked, so they only change
                        ' through `AtualizarTotaisGridAcerto`.
                        column.ReadOnly = IsParticularAcertoReadOnlyColumn(column.Name)
                    Next

                    If grid.Columns.Contains("Id") Then
                        grid.Columns("Id").Visible = False
                    End If
                    If grid.Columns.Contains("TipoSacaria") Then
                        grid.Columns("TipoSacaria").HeaderText = "Tipo sacaria"
                    End If
                    If grid.Columns.Contains("PesoUnitarioKg") Then
                        grid.Columns("PesoUnitarioKg").HeaderText = "Peso unitario kg"
                    End If
                    If grid.Columns.Contains("ValorQuantidade") Then
                        grid.Columns("ValorQuantidade").HeaderText = "Valor unitario"
                        grid.Columns("ValorQuantidade").DefaultCellStyle.Format = "C2"
                        grid.Columns("ValorQuantidade").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                        grid.Columns("ValorQuantidade").Width = 130
                    End If
                    If grid.Columns.Contains("ValorTotal") Then
                        grid.Columns("ValorTotal").HeaderText = "Valor total"
                        grid.Columns("ValorTotal").DefaultCellStyle.Format = "C2"
                        grid.Columns("ValorTotal").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    End If
                    If grid.Columns.Contains("PesoTotalKg") Then
                        grid.Columns("PesoTotalKg").HeaderText = "Peso total kg"
                    End If
                End Sub

            Dim preview As New RichTextBox() With {.Dock = DockStyle.Fill, .ReadOnly = True, .Font = New Font("Consolas", 9.0F)}

            ' Rebuilds the header totals and the text report from the current table contents each
            ' time it runs. It is called once before the dialog is shown and again after every
            ' cell edit.
            Dim refreshPreview As Action =
                Sub()
                    Dim currentInfo As ParticularInfo = BuildParticularInfoFromAcertoTable(baseInfo, itens)
                    totalLabel.Text =
                        $"Sacos: {currentInfo.TotalSacos:N2}{Environment.NewLine}" &
                        $"Fundo rural: {currentInfo.TotalFundoRural:C2}{Environment.NewLine}" &
                        $"Itens: {currentInfo.TotalItens:C2}{Environment.NewLine}" &
                        $"Total: {currentInfo.TotalGeral:C2}"
                    preview.Text = _db.BuildParticularReport(currentInfo, _printRemetente)
                End Sub

            ' Recomputes only the edited row's weight and value totals, then rebuilds the preview
            ' from the whole table.
            AddHandler grid.CellEndEdit, Sub()
                                             AtualizarTotaisGridAcerto(grid)
                                             refreshPreview()
                                         End Sub
            refreshPreview()

            Dim actions As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(6)}
            Dim finalizarButton As Button = Btn("Finalizar acerto")
            Dim cancelarButton As Button = Btn("Cancelar")
            AddHandler finalizarButton.Click,
                Sub()
                    Try
                        ' Recomputes the current row before saving. Any exception during the save
                        ' is shown as a warning, and the dialog stays open with its edits.
                        AtualizarTotaisGridAcerto(grid)
                        If SaveParticularFromTable(baseInfo, itens, preview) Then
                            form.DialogResult = DialogResult.OK
                            form.Close()
                        End If
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Finalizar acerto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End Try
                End Sub
            AddHandler cancelarButton.Click, Sub()
                                                 form.DialogResult = DialogResult.Cancel
                                                 form.Close()
                                             End Sub
            actions.Controls.Add(finalizarButton)
            actions.Controls.Add(cancelarButton)
            root.Controls.Add(grid, 0, 1)
            root.Controls.Add(preview, 0, 2)
            root.Controls.Add(actions, 0, 3)

            ' All views are refreshed only when the dialog ends with OK, which happens through the
            ' Finalizar path.
            If form.ShowDialog(Me) = DialogResult.OK Then
                RefreshAll()
                MessageBox.Show("Acerto finalizado. O botao Enviar fluxo foi habilitado na aba Particulares emitidos.", "Itens do acerto", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Performs the same totals and report rebuild as the dialog's inline preview action, and skips
    ''' the label or the preview box if either is Nothing.
    ''' </summary>
    Private Sub RefreshAcertoParticularPreview(baseInfo As ParticularInfo, table As DataTable, totalLabel As Label, preview As RichTextBox)
        Dim info As ParticularInfo = BuildParticularInfoFromAcertoTable(baseInfo, table)
        If totalLabel IsNot Nothing Then
            totalLabel.Text =
                $"Sacos: {info.TotalSacos:N2}{Environment.NewLine}" &
                $"Fundo rural: {info.TotalFundoRural:C2}{Environment.NewLine}" &
                $"Itens: {info.TotalItens:C2}{Environment.NewLine}" &
                $"Total: {info.TotalGeral:C2}"
        End If
        If preview IsNot Nothing Then
            preview.Text = _db.BuildParticularReport(info, _printRemetente)
        End If
    End Sub

    ''' <summary>
    ''' Saves the acerto through AcertoEditor.SaveItens, with the item grid that sits beside the
    ''' preview in the dialog. True only when every item was saved and the acerto finalized.
    ''' </summary>
    Private Function SaveParticularFromTable(baseInfo As ParticularInfo, itens As DataTable, preview As RichTextBox) As Boolean
        ' Wraps the open dialog and the bound table in the context objects that `AcertoEditor`
        ' expects. The form is found from the preview box rather than being passed in.
        Dim dialogContext As New AcertoDialogContext(Nothing) With {
            .DialogForm = preview.FindForm(),
            .Context = New AcertoEditState(Nothing) With {.AcertoInfo = baseInfo, .ItensTable = itens, .RomaneioId = baseInfo.RomaneioId, .Owner = Me}
        }
        Dim editor As New AcertoEditor(Nothing) With {
            .PreviewBox = preview,
            .ItensGrid = preview.Parent.Controls.OfType(Of DataGridView)().First(),
            .Parent = dialogContext
        }
        editor.SaveItens()
        ' The result is read from the dialog form's DialogResult after `SaveItens` returns, rather
        ' than from a return value.
        Return dialogContext.DialogForm.DialogResult = DialogResult.OK
    End Function

    ''' <summary>
    ''' Header fields are copied from baseInfo, while items are rebuilt from the table rows. Only
    ''' each producer's fundo rural rate is taken from the items on baseInfo.
    ''' </summary>
    Private Shared Function BuildParticularInfoFromAcertoTable(baseInfo As ParticularInfo, table As DataTable) As ParticularInfo
        Dim info As New ParticularInfo() With {
            .RomaneioId = baseInfo.RomaneioId,
            .Numero = baseInfo.Numero,
            .Data = baseInfo.Data,
            .Cliente = baseInfo.Cliente,
            .Vendedor = baseInfo.Vendedor,
            .ClienteCidade = baseInfo.ClienteCidade,
            .ClienteUf = baseInfo.ClienteUf,
            .Motorista = baseInfo.Motorista,
            .MotoristaCpf = baseInfo.MotoristaCpf,
            .MotoristaCidade = baseInfo.MotoristaCidade,
            .MotoristaUf = baseInfo.MotoristaUf,
            .Placa = baseInfo.Placa,
            .Transportadora = baseInfo.Transportadora,
            .PedidoNota = baseInfo.PedidoNota,
            .ValorFrete = baseInfo.ValorFrete,
            .ValorNotaFiscal = baseInfo.ValorNotaFiscal,
            .FundoRuralFlag = baseInfo.FundoRuralFlag,
            .BatataPostaFlag = baseInfo.BatataPostaFlag
        }

        For Each row As DataRow In table.Rows
            ' Descricao joins Variedade and Classificacao and trims the result, so a blank
            ' Classificacao leaves just the variety. The text columns are read by indexer and must
            ' exist in the table, while numeric columns fall back to zero through
            ' `DecimalFromRow`.
            Dim descricao As String = $"{Convert.ToString(row("Variedade")).Trim()} {Convert.ToString(row("Classificacao")).Trim()}".Trim()
            info.Itens.Add(New ParticularItemInfo() With {
                .Produtor = Convert.ToString(row("Produtor")),
                .Quantidade = DecimalFromRow(row, "Quantidade"),
                .Descricao = descricao,
                .TipoSacaria = Convert.ToString(row("TipoSacaria")),
                .PrecoUnitario = DecimalFromRow(row, "ValorQuantidade"),
                .Total = DecimalFromRow(row, "Quantidade") * DecimalFromRow(row, "ValorQuantidade"),
                .FundoRuralPercentual = baseInfo.Itens.Where(Function(i) String.Equals(i.Produtor, Convert.ToString(row("Produtor")), StringComparison.OrdinalIgnoreCase)).Select(Function(i) i.FundoRuralPercentual).FirstOrDefault()
            })
        Next
        Return info
    End Function

    ''' <summary>
    ''' Adds a fixed-width, 52 px high cell to the header: a centered caption docked at the top and
    ''' a read-only text box docked at the bottom.
    ''' </summary>
    Private Shared Sub AddAcertoHeaderField(panel As FlowLayoutPanel, label As String, value As String, width As Integer)
        Dim host As New Panel() With {.Width = width, .Height = 52, .Margin = New Padding(4)}
        host.Controls.Add(New Label() With {.Text = label, .Dock = DockStyle.Top, .Height = 18, .TextAlign = ContentAlignment.MiddleCenter})
        host.Controls.Add(New TextBox() With {.Text = value, .ReadOnly = True, .Dock = DockStyle.Bottom})
        panel.Controls.Add(host)
    End Sub

    Private Shared Function IsParticularAcertoReadOnlyColumn(columnName As String) As Boolean
        Return String.Equals(columnName, "Id", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(columnName, "PesoTotalKg", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(columnName, "ValorTotal", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns 0 for a missing row, a missing column or a value that cannot be parsed, so callers
    ''' never receive an exception from a bad cell.
    ''' </summary>
    Private Shared Function DecimalFromRow(row As DataRow, columnName As String) As Decimal
        Dim value As Decimal
        If row Is Nothing OrElse Not row.Table.Columns.Contains(columnName) Then
            Return 0D
        End If
        If TryParseDecimalFlexible(row(columnName), value) Then
            Return value
        End If
        Return 0D
    End Function

    ''' <summary>
    ''' Updates only the grid's current row and writes into its bound DataRow, so the grid shows the
    ''' new totals. For example, Quantidade 10, PesoUnitarioKg 50 and ValorQuantidade 30 give
    ''' PesoTotalKg 500 and ValorTotal 300. A missing input column counts as zero.
    ''' </summary>
    Private Shared Sub AtualizarTotaisGridAcerto(grid As DataGridView)
        If grid Is Nothing OrElse grid.CurrentRow Is Nothing Then
            Return
        End If
        Dim rowView As DataRowView = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If rowView Is Nothing Then
            Return
        End If
        Dim row As DataRow = rowView.Row
        Dim quantidade As Decimal = DecimalFromRow(row, "Quantidade")
        Dim peso As Decimal = DecimalFromRow(row, "PesoUnitarioKg")
        Dim valorUnitario As Decimal = DecimalFromRow(row, "ValorQuantidade")
        If row.Table.Columns.Contains("PesoTotalKg") Then
            row("PesoTotalKg") = quantidade * peso
        End If
        If row.Table.Columns.Contains("ValorTotal") Then
            row("ValorTotal") = quantidade * valorUnitario
        End If
    End Sub

    Private Sub SalvarParticularEntradaClick(sender As Object, e As EventArgs)
        ' A non-positive id ends the click silently, and nothing is saved.
        Dim romaneioId As Integer = EnsureParticularRomaneio()
        If romaneioId > 0 Then
            Dim info As ParticularInfo = BuildParticularInfoFromEntry(romaneioId)
            ' If the save fails, the warning is shown and the method returns before the refresh
            ' and the reset, so the entry the user typed stays in the form.
            Try
                _db.SaveParticularInfo(info, False, True)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Salvar particular", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End Try

            RefreshAll()
            ' The entry form is cleared only after the refresh, once the save has succeeded.
            StartNewParticularEntry()
            MessageBox.Show("Particular salvo com status Acerto. O fluxo de caixa sera alimentado somente ao fazer o acerto.", "Particular", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub ImprimirParticularEmitidoClick(sender As Object, e As EventArgs)
        Dim romaneioId As Integer = SelectedParticularEmitidoId()
        If romaneioId <= 0 Then
            MessageBox.Show("Selecione um particular emitido.", "Particulares emitidos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The report text is kept in `_printText`, shown in the report box if one exists, and
        ' exported under a name built from the id, for example particular-37.pdf.
        _printText = _db.BuildParticularReport(romaneioId, _printRemetente)
        If _reportText IsNot Nothing Then
            _reportText.Text = _printText
        End If
        SaveTextAsPdf("Particular", _printText, $"particular-{romaneioId}.pdf")
    End Sub

End Class
