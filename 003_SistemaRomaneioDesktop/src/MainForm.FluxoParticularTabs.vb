' Builds three pages of the main window: a cash-flow entry screen, a producer current-account view
' and the "Particular" shipment screen. Each builder creates its input controls and stores them in
' form fields, which the form's handler methods later read and write. It then places the controls
' in TableLayoutPanel or FlowLayoutPanel containers and wires their events. Grid fields such as
' _gridFluxoCaixa are configured here but not created, so they must already be assigned before any
' builder runs, or setting Dock throws. Handlers are attached only after their controls exist, and
' the cash-flow page runs its type handler once at the end to set its starting state.
Imports System.ComponentModel
Imports Microsoft.Data.Sqlite

Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Builds the cash-flow page: a wrapping entry form in the layout's first row and a tab strip
    ''' of filtered grids in the second row.
    ''' </summary>
    Private Function BuildFluxoCaixaTab() As TabPage
        Dim page As New TabPage("Fluxo caixa")
        ApplyScreenBackground(page)
        Dim root = CreateVerticalLayout(205)
        page.Controls.Add(root)

        ' WrapContents plus AutoScroll let the many fields reflow on a narrow window and scroll
        ' when they no longer fit.
        Dim form As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = True, .Padding = New Padding(8)}
        ' The three date pickers share the custom dd/MM/yyyy format, so dates show day first
        ' whatever the machine's culture is.
        _fluxoData = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Width = 120}
        _fluxoTipo = Cmb(135, {"Recebimento", "Pagamento", "Credito", "Acerto"})
        _fluxoCategoria = Cmb(190, {"Conta a receber", "Conta a pagar", "Credito produtor", "Prestacao produtor", "Retirada produtor", "Frete produtor", "Classificacao produtor", "Embalagens produtor", "Adiantamento produtor", "Beneficiamento produtor", "Comissao produtor", "Acerto financeiro", "Venda", "Frete", "Produtor", "Vendedor", "Despesa", "Outros"})
        _fluxoPessoa = Txt(220)
        _fluxoDescricao = Txt(260)
        _fluxoValor = Money()
        _fluxoVencimento = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Width = 120}
        _fluxoEfetiva = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Width = 120}
        ' The empty first option lets a payment mode be left blank.
        _fluxoFormaPagamento = Cmb(180, {"", "Boleto", "Transferencia bancaria", "Dinheiro"})
        ' Pago and Recebido are separate check boxes, and both report to the same
        ' FluxoPagoRecebidoChanged handler.
        _fluxoPago = New CheckBox() With {.Text = "Pago", .AutoSize = True, .Margin = New Padding(2, 0, 2, 0)}
        _fluxoRecebido = New CheckBox() With {.Text = "Recebido", .AutoSize = True, .Margin = New Padding(2, 0, 2, 0)}
        _fluxoStatus = Cmb(120, {"Pendente", "Acerto", "Parcial", "Recebido", "Pago"})
        _fluxoCarga = Txt(150)
        _fluxoValorBruto = Money()
        _fluxoDescontos = Money()
        _fluxoValorLiquido = Money()
        _fluxoObs = Txt(260)

        AddField(form, "Data", _fluxoData)
        AddField(form, "Tipo financeiro", _fluxoTipo)
        AddField(form, "Categoria", _fluxoCategoria)
        AddField(form, "Cliente/fornecedor/produtor", _fluxoPessoa)
        AddField(form, "Descricao", _fluxoDescricao)
        AddField(form, "Valor (R$)", _fluxoValor)
        AddField(form, "Vencimento", _fluxoVencimento)
        AddField(form, "Data efetiva", _fluxoEfetiva)
        AddField(form, "Modo pagamento", _fluxoFormaPagamento)
        ' Stacks the two check boxes top-down in one fixed 96x58 slot of the flow instead of
        ' giving each its own captioned field. WrapContents off keeps them in a single column.
        Dim paidStatusPanel As New FlowLayoutPanel() With {.Width = 96, .Height = 58, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Margin = New Padding(8, 12, 8, 0)}
        paidStatusPanel.Controls.Add(_fluxoPago)
        paidStatusPanel.Controls.Add(_fluxoRecebido)
        form.Controls.Add(paidStatusPanel)
        AddField(form, "Status", _fluxoStatus)
        AddField(form, "Carga", _fluxoCarga)
        AddField(form, "Valor bruto", _fluxoValorBruto)
        AddField(form, "Descontos", _fluxoDescontos)
        AddField(form, "Valor liquido", _fluxoValorLiquido)
        AddField(form, "Obs.", _fluxoObs)
        ' Tipo and Categoria react to TextChanged, so their handlers run both for a list pick and
        ' for typed text. Bruto and Descontos share one handler, and Valor liquido gets none here.
        AddHandler _fluxoTipo.TextChanged, AddressOf FluxoTipoChanged
        AddHandler _fluxoCategoria.TextChanged, AddressOf FluxoCategoriaChanged
        AddHandler _fluxoPago.CheckedChanged, AddressOf FluxoPagoRecebidoChanged
        AddHandler _fluxoRecebido.CheckedChanged, AddressOf FluxoPagoRecebidoChanged
        AddHandler _fluxoValorBruto.ValueChanged, AddressOf FluxoAcertoValuesChanged
        AddHandler _fluxoDescontos.ValueChanged, AddressOf FluxoAcertoValuesChanged

        Dim saveButton = Btn("Salvar lancamento")
        AddHandler saveButton.Click, AddressOf SaveFluxoCaixaClick
        form.Controls.Add(saveButton)

        ' Unlike the save and delete buttons, which stay locals, the withdrawal button is kept in
        ' a field because it starts disabled and its Enabled state has to be changed after the
        ' build.
        _fluxoSaqueCreditoButton = Btn("Saque produtor")
        _fluxoSaqueCreditoButton.Enabled = False
        AddHandler _fluxoSaqueCreditoButton.Click, AddressOf SaqueCreditoProdutorClick
        form.Controls.Add(_fluxoSaqueCreditoButton)

        Dim deleteButton = Btn("Excluir lancamento")
        deleteButton.BackColor = Color.Firebrick
        AddHandler deleteButton.Click, AddressOf DeleteFluxoCaixaClick
        form.Controls.Add(deleteButton)

        ' The TabControl is stored in _fluxoTabs so other methods can find or switch the active
        ' grid page.
        Dim tabs As New TabControl() With {.Dock = DockStyle.Fill}
        _fluxoTabs = tabs
        ' Adds eight grid pages in this order, and the same order sets the tab order the user
        ' sees.
        tabs.TabPages.Add(CreateFluxoGridPage("Dashboard", _gridFluxoDashboard))
        tabs.TabPages.Add(CreateFluxoGridPage("Conta produtor", _gridContaProdutor))
        tabs.TabPages.Add(CreateFluxoGridPage("Recebimentos", _gridFluxoRecebimentos))
        tabs.TabPages.Add(CreateFluxoGridPage("Credito", _gridFluxoCreditos))
        tabs.TabPages.Add(CreateFluxoGridPage("Pagamentos", _gridFluxoPagamentos))
        tabs.TabPages.Add(CreateFluxoGridPage("Diario", _gridFluxoDiario))
        tabs.TabPages.Add(CreateFluxoGridPage("Alertas", _gridFluxoAlertas))
        tabs.TabPages.Add(CreateFluxoGridPage("Todos", _gridFluxoCaixa))
        ' The selection handler goes on six of the eight grids. The Dashboard and Diario grids get
        ' none, so selecting a row there does not feed the entry form.
        AddHandler _gridFluxoCaixa.SelectionChanged, AddressOf FluxoGridSelectionChanged
        AddHandler _gridContaProdutor.SelectionChanged, AddressOf FluxoGridSelectionChanged
        AddHandler _gridFluxoRecebimentos.SelectionChanged, AddressOf FluxoGridSelectionChanged
        AddHandler _gridFluxoCreditos.SelectionChanged, AddressOf FluxoGridSelectionChanged
        AddHandler _gridFluxoPagamentos.SelectionChanged, AddressOf FluxoGridSelectionChanged
        AddHandler _gridFluxoAlertas.SelectionChanged, AddressOf FluxoGridSelectionChanged
        _gridFluxoResumo.Dock = DockStyle.Fill
        ConfigureGrid(_gridFluxoResumo)
        root.Controls.Add(form, 0, 0)
        root.Controls.Add(tabs, 0, 1)
        ' Runs the type handler once, by hand, after every control and handler exists. Without
        ' this call the dependent fields would keep their defaults until the user changed the
        ' type.
        FluxoTipoChanged(Me, EventArgs.Empty)
        Return page
    End Function

    ''' <summary>
    ''' Wraps one grid in a titled tab page, filling the page and applying the shared grid settings.
    ''' A WinForms control has only one parent, so passing the same grid twice would move it to the
    ''' last page.
    ''' </summary>
    Private Function CreateFluxoGridPage(title As String, grid As DataGridView) As TabPage
        Dim page As New TabPage(title)
        grid.Dock = DockStyle.Fill
        ConfigureGrid(grid)
        page.Controls.Add(grid)
        Return page
    End Function

    ''' <summary>
    ''' Builds the producer account page: a filter bar in the first row and two stacked grids below
    ''' it, a summary above and a statement below.
    ''' </summary>
    Private Function BuildContaCorrenteProdutorTab() As TabPage
        Dim page As New TabPage("Conta Corrente do Produtor")
        ApplyScreenBackground(page)
        Dim root = CreateVerticalLayout(96)
        page.Controls.Add(root)

        Dim filters As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = True, .Padding = New Padding(8)}
        ' Both filter combos start with no items, unlike the cash-flow combos, which get fixed
        ' lists.
        _contaProdutorFiltro = Cmb(240)
        _contaSafraFiltro = Cmb(150)
        ' Producer and safra filters use separate TextChanged handlers, so editing either one can
        ' trigger its own reload logic.
        AddHandler _contaProdutorFiltro.TextChanged, AddressOf OnContaProdutorFilterChanged
        AddHandler _contaSafraFiltro.TextChanged, AddressOf OnContaProdutorSafraChanged
        ' The extra lambda passed to AddField jumps to the "Produtores" registry tab, giving the
        ' user a shortcut to register a producer missing from the list.
        AddField(filters, "Produtor", _contaProdutorFiltro, Sub() SelectCadastroTab("Produtores"))
        AddField(filters, "Safra", _contaSafraFiltro)
        Dim loadButton = Btn("Atualizar")
        AddHandler loadButton.Click, AddressOf OnAtualizarContaProdutorClick
        filters.Controls.Add(loadButton)
        Dim reportButton = Btn("Gerar relatorio")
        AddHandler reportButton.Click, AddressOf ShowContaCorrenteReport
        filters.Controls.Add(reportButton)

        ' Splits the remaining height 32/68 percent, so the statement grid gets about twice the
        ' room of the summary grid.
        Dim contentLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        contentLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 32))
        contentLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 68))
        _gridContaProdutorResumo.Dock = DockStyle.Fill
        _gridContaProdutorExtrato.Dock = DockStyle.Fill
        ConfigureGrid(_gridContaProdutorResumo)
        ConfigureGrid(_gridContaProdutorExtrato)
        contentLayout.Controls.Add(_gridContaProdutorResumo, 0, 0)
        contentLayout.Controls.Add(_gridContaProdutorExtrato, 0, 1)

        root.Controls.Add(filters, 0, 0)
        root.Controls.Add(contentLayout, 0, 1)
        Return page
    End Function

    ''' <summary>
    ''' Builds the shipment entry page in four rows: a header of shipment fields, an item entry
    ''' panel with its grid, a read-only text preview and a right-aligned action bar.
    ''' </summary>
    Private Function BuildParticularTab() As TabPage
        ' The resizer is created with no argument and configured through properties: Owner here,
        ' ItensPanel once the panel exists, and its OnResize is attached to that panel's Resize
        ' event further down.
        Dim itensResizer As New PartItensResizer(Nothing)
        itensResizer.Owner = Me
        Dim page As New TabPage("Particular")
        ' An 8-point page font is inherited by every child control that does not set its own font,
        ' which keeps the dense header compact.
        page.Font = New Font("Segoe UI", 8.0!)
        ApplyScreenBackground(page)

        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(10)
        }
        ' Rows are fixed at 170 and 169 pixels for header and items and 48 for the actions, and
        ' the 100 percent row gives all leftover height to the preview.
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 170))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 169))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        page.Controls.Add(root)

        ' Six equal columns of 100/6, about 16.67 percent each, and two 50 percent rows form a 6x2
        ' grid of header cells.
        Dim header As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 6,
            .RowCount = 2,
            .Padding = New Padding(8)
        }
        For i = 0 To 5
            header.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 16.666666!))
        Next
        For i = 0 To 1
            header.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        Next
        root.Controls.Add(header, 0, 0)

        _partData = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Width = 118}
        _partCliente = Cmb(280)
        _partClienteCidade = Txt(170)
        _partClienteUf = Txt(70)
        _partMotorista = Cmb(280)
        _partMotoristaCpf = Txt(140)
        ' Leaving the CPF box runs DocumentoLeave, the document handler also used elsewhere on the
        ' form.
        AddHandler _partMotoristaCpf.Leave, AddressOf DocumentoLeave
        _partPlaca = Cmb(110)
        _partMotoristaCidade = Txt(170)
        _partMotoristaUf = Txt(70)
        _partTransportadora = Txt(280)
        _partPedidoNota = Txt(140)
        _partFrete = Money()
        _partNotaFiscal = Money()
        _partFundoRuralFlag = Cmb(130, {"Sem fundo rural", "Com fundo rural"})
        _partBatataPostaFlag = Cmb(140, {"Batata nao posta", "Batata posta"})

        ' AddParticularField takes column, then row, matching the Controls.Add(control, column,
        ' row) call below. Fields fill columns 0 to 4 of row 0 and all six of row 1, leaving cell
        ' (5,0) for the totals label.
        AddParticularField(header, 0, 0, "Pedido/Nota", _partPedidoNota)
        AddParticularField(header, 1, 0, "Data", _partData)
        AddParticularField(header, 2, 0, "Cliente", _partCliente, Sub() SelectCadastroTab("Clientes"))
        AddParticularField(header, 3, 0, "Motorista", _partMotorista, Sub() SelectCadastroTab("Motoristas"))
        AddParticularField(header, 4, 0, "CPF motorista", _partMotoristaCpf, Sub() SelectCadastroTab("Motoristas"))
        AddParticularField(header, 0, 1, "Placa", _partPlaca, Sub() SelectCadastroTab("Veiculos"))
        AddParticularField(header, 1, 1, "Transportadora", _partTransportadora)
        AddParticularField(header, 2, 1, "Frete por saco", _partFrete)
        AddParticularField(header, 3, 1, "Valor nota fiscal", _partNotaFiscal)
        AddParticularField(header, 4, 1, "Batata", _partBatataPostaFlag)
        AddParticularField(header, 5, 1, "Calculo fundo rural", _partFundoRuralFlag)

        ' The totals label starts with zeroed lines for sacks, fundo rural, total freight and
        ' grand total, written with the comma decimal separator the screen uses.
        _partTotalLabel = New Label() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(4),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 9.0!, FontStyle.Bold),
            .BackColor = Color.FromArgb(235, 242, 235),
            .ForeColor = Color.FromArgb(31, 78, 45),
            .Text = "Sacos: 0,00" & Environment.NewLine & "Fundo rural: R$ 0,00" & Environment.NewLine & "Frete total: R$ 0,00" & Environment.NewLine & "Total: R$ 0,00"
        }
        header.Controls.Add(_partTotalLabel, 5, 0)

        ' Client and driver combos get three handlers each. SelectionChangeCommitted fires only
        ' when the user picks from the list, Leave catches typed text when focus moves, and
        ' TextChanged sees every edit.
        AddHandler _partData.ValueChanged, AddressOf OnParticularDataChanged
        AddHandler _partCliente.SelectionChangeCommitted, AddressOf OnParticularClienteSelected
        AddHandler _partCliente.Leave, AddressOf OnParticularClienteLeave
        AddHandler _partCliente.TextChanged, AddressOf OnParticularClienteTextChanged
        AddHandler _partClienteCidade.TextChanged, AddressOf OnParticularClienteCidadeChanged
        AddHandler _partClienteUf.TextChanged, AddressOf OnParticularClienteUfChanged
        AddHandler _partMotorista.SelectionChangeCommitted, AddressOf OnParticularMotoristaSelected
        AddHandler _partMotorista.Leave, AddressOf OnParticularMotoristaLeave
        AddHandler _partMotorista.TextChanged, AddressOf OnParticularMotoristaTextChanged
        AddHandler _partMotoristaCpf.TextChanged, AddressOf OnParticularMotoristaCpfChanged
        AddHandler _partPlaca.TextChanged, AddressOf OnParticularPlacaChanged
        AddHandler _partMotoristaCidade.TextChanged, AddressOf OnParticularMotoristaCidadeChanged
        AddHandler _partMotoristaUf.TextChanged, AddressOf OnParticularMotoristaUfChanged
        AddHandler _partTransportadora.TextChanged, AddressOf OnParticularTransportadoraChanged
        AddHandler _partPedidoNota.TextChanged, AddressOf OnParticularPedidoNotaChanged
        AddHandler _partFrete.ValueChanged, AddressOf OnParticularFreteChanged
        AddHandler _partNotaFiscal.ValueChanged, AddressOf OnParticularNotaFiscalChanged
        AddHandler _partFundoRuralFlag.TextChanged, AddressOf OnParticularFundoRuralChanged
        AddHandler _partBatataPostaFlag.TextChanged, AddressOf OnParticularBatataPostaChanged

        ' The item panel wraps and scrolls like the cash-flow form, and the resizer attached below
        ' reacts to its size changes.
        Dim itemsPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .WrapContents = True,
            .Padding = New Padding(4)
        }
        itensResizer.ItensPanel = itemsPanel
        _partItemProdutor = Cmb(170)
        _partItemClassificacao = Cmb(150, {"ESPECIAL", "PRIMEIRA X", "PRIMEIRINHA", "SEGUNDA X", "SEGUNDINHA", "DIVERSA", "FLORAO"})
        _partItemVariedade = Cmb(160, {"AGATA", "MARKIES", "ASTERIX", "YACON", "MONALISA", "PANDA", "CAMILA"})
        _partItemTipo = Cmb(110, {"SC-20", "SC-25", "SC-40", "SC-50", "KG", "GRANEL"})
        _partItemSacaria = Cmb(180)
        ' Weight is created with a default of 50 but is not added to the item panel, so the user
        ' cannot edit it on screen.
        _partItemPeso = NumberBox()
        _partItemPeso.Value = 50D
        _partItemQuantidade = NumberBox()
        _partItemValorUnitario = Money()
        _partItemTotal = Money()
        ' The item total is read-only and is driven by the quantity and unit-price handlers
        ' attached below.
        _partItemTotal.ReadOnly = True
        AddParticularItemField(itemsPanel, "Produtor", _partItemProdutor, Sub() SelectCadastroTab("Produtores"))
        AddParticularItemField(itemsPanel, "Classificacao", _partItemClassificacao)
        AddParticularItemField(itemsPanel, "Variedade", _partItemVariedade)
        AddParticularItemField(itemsPanel, "Tipo", _partItemTipo)
        AddParticularItemField(itemsPanel, "Sacaria", _partItemSacaria, Sub() SelectCadastroTab("Produtos"))
        AddParticularItemField(itemsPanel, "Quantidade", _partItemQuantidade)
        AddParticularItemField(itemsPanel, "Valor unitario", _partItemValorUnitario)
        AddParticularItemField(itemsPanel, "Total (R$)", _partItemTotal)
        AddHandler _partItemTipo.TextChanged, AddressOf OnParticularItemTipoChanged
        AddHandler _partItemQuantidade.ValueChanged, AddressOf OnParticularItemQuantidadeChanged
        AddHandler _partItemValorUnitario.ValueChanged, AddressOf OnParticularItemValorUnitarioChanged
        ' Called after the type handler is attached so the weight matches the starting item type
        ' before any user input.
        RefreshParticularItemPeso()

        ' A fixed 380x28 strip holds the three item buttons on one line, and its 112-pixel left
        ' margin shifts it right within the wrapping panel.
        Dim addItemPanel As New FlowLayoutPanel() With {
            .Width = 380,
            .Height = 28,
            .Margin = New Padding(112, 2, 2, 2),
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False
        }
        Dim addItemButton = Btn("Adicionar item")
        addItemButton.Height = 24
        addItemButton.Width = 120
        addItemButton.Margin = New Padding(0, 0, 4, 3)
        AddHandler addItemButton.Click, AddressOf AddParticularItemClick
        addItemPanel.Controls.Add(addItemButton)
        ' Modificar starts disabled and is kept in a field, unlike the add and delete buttons, so
        ' its Enabled state can be changed after the build.
        _partModificarItemButton = Btn("Modificar item")
        _partModificarItemButton.Height = 24
        _partModificarItemButton.Width = 120
        _partModificarItemButton.Margin = New Padding(0, 0, 0, 3)
        _partModificarItemButton.Enabled = False
        AddHandler _partModificarItemButton.Click, AddressOf ModifyParticularItemClick
        addItemPanel.Controls.Add(_partModificarItemButton)
        Dim deleteItemButton = Btn("Excluir item")
        deleteItemButton.Height = 24
        deleteItemButton.Width = 120
        deleteItemButton.Margin = New Padding(4, 0, 0, 3)
        deleteItemButton.BackColor = Color.Firebrick
        AddHandler deleteItemButton.Click, AddressOf DeleteParticularItemClick
        addItemPanel.Controls.Add(deleteItemButton)
        itemsPanel.Controls.Add(addItemPanel)
        ' Width is the larger of 728 and the panel's client width minus 16. For example, a width
        ' of 1000 gives 984 and a width of 600 gives 728, so the grid never shrinks below 728.
        _gridPartItens.Width = Math.Max(728, itemsPanel.ClientSize.Width - 16)
        _gridPartItens.Height = 78
        ConfigureGrid(_gridPartItens)
        ' The smaller fonts are set after ConfigureGrid, so these 7.5-point values are the ones
        ' that remain even if that helper sets fonts.
        _gridPartItens.Font = New Font("Segoe UI", 7.5!)
        _gridPartItens.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 7.5!, FontStyle.Bold)
        AddHandler _gridPartItens.SelectionChanged, AddressOf ParticularItemSelectionChanged
        ' Double-clicking an item row has its own handler, separate from plain selection changes.
        AddHandler _gridPartItens.CellDoubleClick, AddressOf OnParticularItemDoubleClick
        AddHandler itemsPanel.Resize, AddressOf itensResizer.OnResize
        itemsPanel.Controls.Add(_gridPartItens)
        root.Controls.Add(itemsPanel, 0, 1)

        ' The preview is read-only and uses monospaced Consolas so that column-aligned text lines
        ' up.
        _partPreview = New RichTextBox() With {.Dock = DockStyle.Fill, .Font = New Font("Consolas", 9.0!), .ReadOnly = True}
        root.Controls.Add(_partPreview, 0, 2)

        ' With RightToLeft flow the first button added sits at the far right. Gerar PDF is
        ' rightmost, then Salvar, and Novo is furthest left.
        Dim actionsPanel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(4)}
        Dim generateButton = Btn("Gerar PDF")
        AddHandler generateButton.Click, AddressOf ImprimirParticularEntradaClick
        Dim saveButton = Btn("Salvar particular")
        AddHandler saveButton.Click, AddressOf SalvarParticularEntradaClick
        Dim newButton = Btn("Novo particular")
        AddHandler newButton.Click, AddressOf OnNewParticularEntryRequested
        actionsPanel.Controls.Add(generateButton)
        actionsPanel.Controls.Add(saveButton)
        actionsPanel.Controls.Add(newButton)
        root.Controls.Add(actionsPanel, 0, 3)
        Return page
    End Function

End Class
