' Builds the Particulares emitidos, Relatorios, Backup and Sincronizacao tabs of the main form,
' and reloads every grid and combo of the form from the database. The tab builders put controls
' into form fields and wire their buttons to click handlers on the form or on a
' ReportFilterHandlers instance. RefreshAll can then rebind and reformat those same controls.
' RefreshAll follows a fixed order: it sets grid data sources first, then formats columns, then
' refills combos, and then updates the labels and selection that depend on them. The formatting
' helpers choose pt-BR date, currency or number formats from each column's name, header or value
' type, and they colour alert rows by the marker characters in their text.
Imports System.Globalization
Imports Microsoft.Data.Sqlite

Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Places the action bar in the first row of the vertical layout and the issued-particular grid
    ''' in the second. The grid is a form field, so RefreshAll can later rebind it and reapply
    ''' ConfigureParticularesEmitidosGrid and the money formats.
    ''' </summary>
    Private Function BuildParticularesEmitidosTab() As TabPage
        Dim tab As New TabPage("Particulares emitidos")
        ApplyScreenBackground(tab)

        Dim layout = CreateVerticalLayout(58)
        tab.Controls.Add(layout)

        ' WrapContents is False so the three buttons stay on one line. Each button gets its own
        ' width so its full caption fits.
        Dim actions As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .Padding = New Padding(10), .WrapContents = False}
        Dim gerarPdf = Btn("Gerar PDF particular")
        gerarPdf.Width = 175
        AddHandler gerarPdf.Click, AddressOf ImprimirParticularEmitidoClick
        Dim fazerAcerto = Btn("Fazer acerto")
        fazerAcerto.Width = 135
        AddHandler fazerAcerto.Click, AddressOf FazerAcertoParticularEmitidoClick
        Dim apagarParticular = Btn("Apagar particular")
        apagarParticular.Width = 150
        apagarParticular.BackColor = Color.Firebrick
        AddHandler apagarParticular.Click, AddressOf ApagarParticularEmitidoClick
        actions.Controls.Add(gerarPdf)
        actions.Controls.Add(fazerAcerto)
        actions.Controls.Add(apagarParticular)
        layout.Controls.Add(actions, 0, 0)

        ConfigureGrid(_gridParticularesEmitidos)
        _gridParticularesEmitidos.Dock = DockStyle.Fill
        _gridParticularesEmitidos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' Cell content clicks and double clicks are handled separately, so a button or link cell
        ' and a whole-row double click can trigger different actions.
        AddHandler _gridParticularesEmitidos.CellContentClick, AddressOf ParticularesEmitidosCellContentClick
        AddHandler _gridParticularesEmitidos.CellDoubleClick, AddressOf ParticularesEmitidosCellDoubleClick
        layout.Controls.Add(_gridParticularesEmitidos, 0, 1)

        Return tab
    End Function

    Private Function BuildRelatoriosTab() As TabPage
        ' The handler object is kept in _relatorioFiltros so that RefreshAll can refill its
        ' Cliente and Produtor combos later. It reaches them through ?., which passes Nothing
        ' before this tab exists.
        Dim filterHandlers As New ReportFilterHandlers(Nothing)
        filterHandlers.Owner = Me
        _relatorioFiltros = filterHandlers
        Dim tab As New TabPage("Relatorios")
        ApplyScreenBackground(tab)

        Dim layout = CreateVerticalLayout(150)
        tab.Controls.Add(layout)

        Dim filters As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = True, .Padding = New Padding(8)}
        ' The default period runs from the first day of the current month to today. For example,
        ' on the 17th of a month the filter covers days 1 through 17 of that month.
        filterHandlers.DataInicialPicker = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Width = 120, .Value = New Date(Date.Today.Year, Date.Today.Month, 1)}
        filterHandlers.DataFinalPicker = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Width = 120, .Value = Date.Today}
        filterHandlers.ClienteCombo = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 250}
        filterHandlers.ProdutorCombo = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 250}
        ' These combos are filled here at build time and again on every RefreshAll, so names added
        ' later show up without rebuilding the tab.
        FillCombo(filterHandlers.ClienteCombo, _db.GetNames("Clientes"))
        FillCombo(filterHandlers.ProdutorCombo, _db.GetNames("Produtores"))
        AddField(filters, "Cliente", filterHandlers.ClienteCombo, Nothing)
        AddField(filters, "Produtor", filterHandlers.ProdutorCombo, Nothing)
        AddField(filters, "Data inicial", filterHandlers.DataInicialPicker, Nothing)
        AddField(filters, "Data final", filterHandlers.DataFinalPicker, Nothing)
        filterHandlers.LabelsCheckedList = New CheckedListBox With {.Width = 620, .Height = 92, .CheckOnClick = True, .MultiColumn = True, .ColumnWidth = 155}
        ' Fifteen labels are added, and their index positions matter for the default check state
        ' set by the loop below.
        filterHandlers.LabelsCheckedList.Items.AddRange(New Object() {"Data", "Romaneio", "Cliente", "Vendedor", "Status", "Produtor", "Lote", "Variedade", "Classificacao", "Tipo sacaria", "Quantidade", "Peso kg", "Valor unitario", "Valor total", "Sacos restantes"})
        ' Indexes 0 through 10 start checked, which are Data through Quantidade. The last four,
        ' Peso kg, Valor unitario, Valor total and Sacos restantes, start unchecked until the user
        ' ticks them.
        For i = 0 To filterHandlers.LabelsCheckedList.Items.Count - 1
            filterHandlers.LabelsCheckedList.SetItemChecked(i, i <= 10)
        Next
        ' The panel reserves 20 px for the centred caption, and the checked list starts just below
        ' it at y = 24 with a 10 px left inset.
        Dim labelsPanel = New Panel With {.Width = 640, .Height = 120, .Margin = New Padding(4)}
        labelsPanel.Controls.Add(New Label With {.Text = "Labels do relatorio personalizado", .Location = New Point(0, 0), .Size = New Size(640, 20), .TextAlign = ContentAlignment.MiddleCenter})
        filterHandlers.LabelsCheckedList.Location = New Point(10, 24)
        labelsPanel.Controls.Add(filterHandlers.LabelsCheckedList)
        filters.Controls.Add(labelsPanel)
        Dim btnPers = Btn("Gerar personalizado")
        btnPers.Width = 155
        AddHandler btnPers.Click, AddressOf filterHandlers.OnCustomReportClick
        Dim btnSaldoSac = Btn("Saldo produtor/vendedor")
        btnSaldoSac.Width = 190
        AddHandler btnSaldoSac.Click, AddressOf filterHandlers.OnSaldoClick
        Dim btnClientePrint = Btn("Relatorio do cliente")
        btnClientePrint.Width = 190
        AddHandler btnClientePrint.Click, AddressOf filterHandlers.OnClienteClick
        Dim btnProdutorPrint = Btn("Relatorio do produtor")
        btnProdutorPrint.Width = 190
        AddHandler btnProdutorPrint.Click, AddressOf filterHandlers.OnProdutorClick
        Dim btnPrint = Btn("Gerar PDF")
        AddHandler btnPrint.Click, AddressOf PrintReportClick
        ' Takes the widest of the five buttons and adds 8 px for margins. With the widths set
        ' above, that gives 190 + 8 = 198 unless btnPrint's own width is larger. Each button is
        ' then reset to the stack width minus 8 so that all five line up.
        Dim buttonWidth = Math.Max(Math.Max(Math.Max(Math.Max(btnPers.Width, btnSaldoSac.Width), btnClientePrint.Width), btnProdutorPrint.Width), btnPrint.Width) + 8
        ' The height is the sum of the five button heights plus 30 px of spacing. This lets the
        ' top-down, non-wrapping stack show every button without clipping.
        Dim buttonStack As New FlowLayoutPanel With {.Width = buttonWidth, .Height = btnPers.Height + btnSaldoSac.Height + btnClientePrint.Height + btnProdutorPrint.Height + btnPrint.Height + 30, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Margin = New Padding(4)}
        btnPers.Width = buttonStack.Width - 8
        btnSaldoSac.Width = buttonStack.Width - 8
        btnClientePrint.Width = buttonStack.Width - 8
        btnProdutorPrint.Width = buttonStack.Width - 8
        btnPrint.Width = buttonStack.Width - 8
        buttonStack.Controls.Add(btnPers)
        buttonStack.Controls.Add(btnSaldoSac)
        buttonStack.Controls.Add(btnClientePrint)
        buttonStack.Controls.Add(btnProdutorPrint)
        buttonStack.Controls.Add(btnPrint)
        filters.Controls.Add(buttonStack)

        ' The report output box fills the lower row and uses a fixed-width font so column-aligned
        ' report text stays aligned. It is cleared every time the tab is built.
        _reportText.Dock = DockStyle.Fill
        _reportText.Font = New Font("Consolas", 10)
        _reportText.Clear()
        layout.Controls.Add(filters, 0, 0)
        layout.Controls.Add(_reportText, 0, 1)

        Return tab
    End Function

    Private Function BuildBackupTab() As TabPage
        Dim tab As New TabPage("Backup")
        ApplyScreenBackground(tab)
        Dim area As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .Padding = New Padding(16), .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
        ' Shows the database path in use, so the user can see which file backup and restore will
        ' act on.
        area.Controls.Add(New Label With {.Text = $"Banco de dados: {_db.DatabasePath}", .AutoSize = True})
        Dim backupBtn = Btn("Fazer backup")
        AddHandler backupBtn.Click, AddressOf BackupClick
        area.Controls.Add(backupBtn)
        Dim restoreBtn = Btn("Restaurar backup")
        ' The restore button gets the same red colour as the delete button on the particulares
        ' tab, which marks it as a destructive action.
        restoreBtn.BackColor = Color.Firebrick
        AddHandler restoreBtn.Click, AddressOf RestoreClick
        area.Controls.Add(restoreBtn)
        tab.Controls.Add(area)
        Return tab
    End Function

    Private Function BuildSyncTab() As TabPage
        Dim tab As New TabPage("Sincronizacao")
        ApplyScreenBackground(tab)

        ' Splits the tab into three rows. The first is a fixed 130 px strip for settings and
        ' buttons, and the remaining height is divided 45/55 between the summary grid and the log
        ' grid.
        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(12)}
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 130))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 45))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 55))
        tab.Controls.Add(layout)

        Dim syncConfig = _db.GetSyncConfig()
        Dim config As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = True, .Padding = New Padding(4)}
        ' When the stored URL is empty or whitespace, the box is pre-filled with a local default
        ' address instead. Nothing is stored until the Salvar config button is used.
        _syncApiUrl = Txt(360, If(String.IsNullOrWhiteSpace(syncConfig.ApiUrl), "http://localhost:5088", syncConfig.ApiUrl))
        _syncApiToken = Txt(260, syncConfig.ApiToken)
        ' This builds the same status text as RefreshSyncInfo, so both places must keep the same
        ' wording for the never-synced and last-synced cases.
        _syncStatusLabel = New Label With {.Text = If(String.IsNullOrWhiteSpace(syncConfig.UltimaSincronizacao), "Ultima sincronizacao: nunca", $"Ultima sincronizacao: {syncConfig.UltimaSincronizacao}"), .Width = 620, .Height = 26, .TextAlign = ContentAlignment.MiddleLeft}
        AddField(config, "URL API online", _syncApiUrl, Nothing)
        AddField(config, "Token", _syncApiToken, Nothing)
        Dim saveConfigBtn = Btn("Salvar config")
        AddHandler saveConfigBtn.Click, AddressOf SaveSyncConfigClick
        config.Controls.Add(saveConfigBtn)
        Dim testBtn = Btn("Testar conexao")
        testBtn.Width = 140
        AddHandler testBtn.Click, AddressOf TestSyncConnectionClick
        config.Controls.Add(testBtn)
        Dim syncBtn = Btn("Sincronizar agora")
        syncBtn.Width = 160
        AddHandler syncBtn.Click, AddressOf SyncNowClick
        config.Controls.Add(syncBtn)
        config.Controls.Add(_syncStatusLabel)
        layout.Controls.Add(config, 0, 0)

        ConfigureGrid(_gridSyncResumo)
        _gridSyncResumo.Dock = DockStyle.Fill
        layout.Controls.Add(_gridSyncResumo, 0, 1)
        ConfigureGrid(_gridSyncLog)
        _gridSyncLog.Dock = DockStyle.Fill
        layout.Controls.Add(_gridSyncLog, 0, 2)

        Return tab
    End Function

    ''' <summary>
    ''' Data sources are set before FormatMoneyColumns because the formatters look at the bound
    ''' columns and do nothing while a grid has zero columns. RefreshParticularesFluxo and
    ''' RefreshContaCorrenteProdutor then rebind their own combo and grids. Event handlers such as
    ''' RefreshItemDisponivel and RomaneioSelectionChanged are called directly with Me and
    ''' EventArgs.Empty, so they recompute state for the freshly bound data.
    ''' RomaneioSelectionChanged runs last so that it sees the refilled combos.
    ''' </summary>
    Private Sub RefreshAll()
        _gridRomaneios.DataSource = _db.GetRomaneiosTable()
        _gridProdutores.DataSource = _db.GetPessoasTable("Produtores")
        _gridClientes.DataSource = _db.GetPessoasTable("Clientes")
        _gridVendedores.DataSource = _db.GetVendedoresTable()
        _gridProdutos.DataSource = _db.GetProdutosTable()
        _gridMotoristas.DataSource = _db.GetMotoristasTable()
        _gridVeiculos.DataSource = _db.GetVeiculosTable()
        _gridRemetentes.DataSource = _db.GetRemetentesTable()
        _gridProdutoRecebido.DataSource = _db.GetProdutoRecebidoTable()
        FormatMoneyColumns(_gridRomaneios)
        FormatMoneyColumns(_gridProdutores)
        FormatMoneyColumns(_gridClientes)
        FormatMoneyColumns(_gridVendedores)
        FormatMoneyColumns(_gridProdutos)
        FormatMoneyColumns(_gridMotoristas)
        FormatMoneyColumns(_gridVeiculos)
        FormatMoneyColumns(_gridRemetentes)
        FormatProdutoRecebidoGrid()
        RefreshEstoqueDisponivel()
        _gridPrestacao.DataSource = _db.GetPrestacaoTable()
        _gridSaldos.DataSource = _db.GetPrestacaoResumoTable()
        _gridFluxoCaixa.DataSource = _db.GetFluxoCaixaTable()
        _gridFluxoResumo.DataSource = _db.GetFluxoCaixaResumoTable()
        _gridFluxoDashboard.DataSource = _db.GetFluxoDashboardTable()
        _gridContaProdutor.DataSource = _db.GetContaCorrenteProdutorTable()
        _gridFluxoRecebimentos.DataSource = _db.GetRecebimentosTable()
        _gridFluxoCreditos.DataSource = _db.GetCreditosProdutorTable()
        _gridFluxoPagamentos.DataSource = _db.GetPagamentosTable()
        _gridFluxoDiario.DataSource = _db.GetFluxoDiarioTable()
        _gridFluxoAlertas.DataSource = _db.GetFluxoAlertasTable()
        _gridParticularesEmitidos.DataSource = _db.GetParticularesEmitidosAcertoTable()
        _gridSyncResumo.DataSource = _db.GetSyncResumoTable()
        _gridSyncLog.DataSource = _db.GetSyncLogTable()
        ' Runs after the particulares grid is rebound, because the new data source replaces that
        ' grid's columns.
        ConfigureParticularesEmitidosGrid()
        FormatMoneyColumns(_gridPrestacao)
        FormatMoneyColumns(_gridSaldos)
        FormatMoneyColumns(_gridFluxoCaixa)
        FormatMoneyColumns(_gridFluxoResumo)
        FormatMoneyColumns(_gridFluxoDashboard)
        FormatMoneyColumns(_gridContaProdutor)
        FormatMoneyColumns(_gridFluxoRecebimentos)
        FormatMoneyColumns(_gridFluxoCreditos)
        FormatMoneyColumns(_gridFluxoPagamentos)
        FormatMoneyColumns(_gridFluxoDiario)
        FormatMoneyColumns(_gridFluxoAlertas)
        FormatMoneyColumns(_gridParticularesEmitidos)
        FormatMoneyColumns(_gridSyncResumo)
        FormatMoneyColumns(_gridSyncLog)
        ' These run after the generic money formatting so that their column widths, alignment and
        ' row colours are applied last.
        FormatFluxoDashboardGrid()
        FormatFluxoAlertasGrid()
        RefreshParticularesFluxo()
        RefreshContaCorrenteProdutor()
        ' Every combo is refilled from current database names so that deleted or newly added
        ' people and vehicles show up. The vendedor combo is refilled from Usuarios rather than
        ' from Vendedores.
        FillCombo(_romComprador, _db.GetNames("Clientes"))
        FillCombo(_romVendedor, _db.GetNames("Usuarios"))
        ' After the refill, the vendedor box is reset to the logged-in user's name. The null check
        ' covers the case where that control was never created.
        If _romVendedor IsNot Nothing Then _romVendedor.Text = _usuarioNome
        FillCombo(_romMotorista, _db.GetNames("Motoristas"))
        FillCombo(_romPlaca, _db.GetNames("Veiculos"))
        FillCombo(_itemProdutor, _db.GetNames("Produtores"))
        FillCombo(_itemEmbalagem, _db.GetNames("Produtos"))
        FillCombo(_partCliente, _db.GetNames("Clientes"))
        FillCombo(_partMotorista, _db.GetNames("Motoristas"))
        FillCombo(_partPlaca, _db.GetNames("Veiculos"))
        FillCombo(_partItemProdutor, _db.GetNames("Produtores"))
        FillCombo(_partItemSacaria, _db.GetNames("Produtos"))
        FillCombo(_recebProdutor, _db.GetNames("Produtores"))
        FillCombo(_recebMotorista, _db.GetNames("Motoristas"))
        FillCombo(_recebVeiculo, _db.GetNames("Veiculos"))
        FillCombo(_contaProdutorFiltro, _db.GetNames("Produtores"))
        FillCombo(_contaSafraFiltro, _db.GetSafras())
        ' The ?. operators pass Nothing when the Relatorios tab has not been built, so this refill
        ' does nothing until the filters exist.
        FillCombo(_relatorioFiltros?.ClienteCombo, _db.GetNames("Clientes"))
        FillCombo(_relatorioFiltros?.ProdutorCombo, _db.GetNames("Produtores"))
        LoadEmpresaForm()
        RefreshItemDisponivel(Me, EventArgs.Empty)
        RefreshCalculoMediaButton()
        RefreshPrestacaoNames()
        ApplyFluxoPessoaAutoComplete()
        RefreshNextNumero()
        RefreshSyncInfo()
        RomaneioSelectionChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The button is enabled only when HasRomaneioFechado reports at least one closed romaneio, and
    ''' its caption is reset on every refresh. It returns early if the button was never created.
    ''' </summary>
    Private Sub RefreshCalculoMediaButton()
        If _calcularMediaButton Is Nothing Then Return
        _calcularMediaButton.Enabled = _db.HasRomaneioFechado()
        _calcularMediaButton.Text = "Calcular media"
    End Sub

    Private Sub RefreshParticularesFluxo()
        If _fluxoParticularRomaneio Is Nothing Then Return
        BindParticularCombo(_fluxoParticularRomaneio)
    End Sub

    ''' <summary>
    ''' Both grids are filtered by the same produtor and safra text taken from the filter combos. An
    ''' empty string is passed when a combo does not exist.
    ''' </summary>
    Private Sub RefreshContaCorrenteProdutor()
        If _gridContaProdutorResumo Is Nothing OrElse _gridContaProdutorExtrato Is Nothing Then Return
        Dim produtor = If(_contaProdutorFiltro Is Nothing, "", _contaProdutorFiltro.Text)
        Dim safra = If(_contaSafraFiltro Is Nothing, "", _contaSafraFiltro.Text)
        _gridContaProdutorResumo.DataSource = _db.GetContaCorrenteProdutorResumoTable(produtor, safra)
        _gridContaProdutorExtrato.DataSource = _db.GetContaCorrenteProdutorTable(produtor, safra)
        FormatMoneyColumns(_gridContaProdutorResumo)
        FormatMoneyColumns(_gridContaProdutorExtrato)
    End Sub

    ''' <summary>
    ''' Reads the sync configuration fresh from the database, so the label reflects the timestamp
    ''' stored by the latest sync.
    ''' </summary>
    Private Sub RefreshSyncInfo()
        If _syncStatusLabel Is Nothing Then Return
        Dim config = _db.GetSyncConfig()
        _syncStatusLabel.Text = If(String.IsNullOrWhiteSpace(config.UltimaSincronizacao), "Ultima sincronizacao: nunca", $"Ultima sincronizacao: {config.UltimaSincronizacao}")
    End Sub

    ''' <summary>
    ''' The data source is assigned first and the display and value members after it. SelectedValue
    ''' then yields the row's Id while the list shows its Descricao.
    ''' </summary>
    Private Sub BindParticularCombo(combo As ComboBox)
        If combo Is Nothing Then Return
        combo.DataSource = _db.GetParticularesParaAcertoTable()
        combo.DisplayMember = "Descricao"
        combo.ValueMember = "Id"
    End Sub

    ''' <summary>
    ''' Converts the available stock into tonnes and 50 kg and 25 kg sacks by decimal division. For
    ''' example, 12,500 kg gives 12.5 t, 250 sacks of 50 kg and 500 sacks of 25 kg.
    ''' </summary>
    Private Sub RefreshEstoqueDisponivel()
        Dim estoqueKg = _db.GetEstoqueDisponivelKg()
        Dim estoqueTon = estoqueKg / 1000D
        Dim sacas50 = estoqueKg / 50D
        Dim sacas25 = estoqueKg / 25D
        Dim mediaSaida50Bag = _db.GetMediaSacas50SaidasPorBag()
        ' The average per bag and the remaining bags are filtered by the producer and lot typed in
        ' the reception fields, with empty strings when those controls are absent.
        Dim mediaSacasPorBag = _db.GetMediaSacasPorBagProdutoRecebido(If(_recebProdutor Is Nothing, "", _recebProdutor.Text), If(_recebLote Is Nothing, "", _recebLote.Text))
        Dim bagsRestantes = _db.GetBagsRestantesProdutoRecebido(If(_recebProdutor Is Nothing, "", _recebProdutor.Text), If(_recebLote Is Nothing, "", _recebLote.Text))
        ' The sack estimate is the remaining bags times the average sacks per bag. For example, 40
        ' bags at 22.5 sc/bag gives 900 sacos.
        Dim estimativaSacos = bagsRestantes * mediaSacasPorBag
        ' The N2 values here use the thread's current culture, not the pt-BR provider that the
        ' grids use. The two summary lines are joined with Environment.NewLine.
        _estoqueDisponivelLabel.Text =
            $"Batata disponivel: {estoqueKg:N2} kg | {estoqueTon:N2} t | {sacas50:N2} sc 50 kg | {sacas25:N2} sc 25 kg" & Environment.NewLine &
            $"Media saida/bag: {mediaSaida50Bag:N2} sc | Media produto recebido: {mediaSacasPorBag:N2} sc/bag | Bags restantes: {bagsRestantes:N2} | Estimativa: {estimativaSacos:N2} sacos"
    End Sub

    Private Sub FormatProdutoRecebidoGrid()
        If _gridProdutoRecebido Is Nothing OrElse _gridProdutoRecebido.Columns.Count = 0 Then Return

        ' Applies the generic rules first, then overrides ValorSacaProdutor as pt-BR currency with
        ' its own header. This holds whether or not the generic rules already recognised that
        ' column.
        FormatMoneyColumns(_gridProdutoRecebido)
        If _gridProdutoRecebido.Columns.Contains("ValorSacaProdutor") Then
            _gridProdutoRecebido.Columns("ValorSacaProdutor").DefaultCellStyle.Format = "C2"
            _gridProdutoRecebido.Columns("ValorSacaProdutor").DefaultCellStyle.FormatProvider = CultureInfo.GetCultureInfo("pt-BR")
            _gridProdutoRecebido.Columns("ValorSacaProdutor").HeaderText = "Valor saca produtor (R$)"
        End If
    End Sub

    ''' <summary>
    ''' Removing the handler before adding it keeps exactly one CellFormatting subscription from
    ''' this method, however many times RefreshAll runs. Removing a handler that was never attached
    ''' does nothing.
    ''' </summary>
    Private Shared Sub FormatMoneyColumns(grid As DataGridView)
        If grid Is Nothing OrElse grid.Columns.Count = 0 Then Return

        Dim provider = CultureInfo.GetCultureInfo("pt-BR")
        RemoveHandler grid.CellFormatting, AddressOf FormatNumericGridCell
        AddHandler grid.CellFormatting, AddressOf FormatNumericGridCell
        For Each column As DataGridViewColumn In grid.Columns
            ' The checks run in a fixed order: date, then money, then plain numbers. Each looks at
            ' both the column name and the header text, so a column matching more than one rule
            ' takes the first that fits.
            If IsDateColumn(column.Name) OrElse IsDateColumn(column.HeaderText) Then
                column.DefaultCellStyle.Format = "dd/MM/yyyy"
                column.DefaultCellStyle.FormatProvider = provider
            ElseIf IsMoneyColumn(column.Name) OrElse IsMoneyColumn(column.HeaderText) Then
                column.DefaultCellStyle.Format = "C2"
                column.DefaultCellStyle.FormatProvider = provider
            ElseIf IsNumericColumnType(column.ValueType) OrElse IsQuantityOrWeightColumn(column.Name) OrElse IsQuantityOrWeightColumn(column.HeaderText) Then
                ' Identifier columns are left without a number format, so an Id of 42 is not shown
                ' as "42,00".
                If IsIdentifierColumn(column.Name) OrElse IsIdentifierColumn(column.HeaderText) Then Continue For
                column.DefaultCellStyle.Format = "N2"
                column.DefaultCellStyle.FormatProvider = provider
            End If
        Next
    End Sub

    Private Sub FormatFluxoDashboardGrid()
        If _gridFluxoDashboard Is Nothing OrElse _gridFluxoDashboard.Columns.Count = 0 Then Return

        ' Auto-size is turned off because a Fill mode would override the explicit widths set next.
        _gridFluxoDashboard.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        If _gridFluxoDashboard.Columns.Contains("Indicador") Then
            With _gridFluxoDashboard.Columns("Indicador")
                .MinimumWidth = 220
                .Width = 420
            End With
        End If
        If _gridFluxoDashboard.Columns.Contains("Valor") Then
            With _gridFluxoDashboard.Columns("Valor")
                .MinimumWidth = 160
                .Width = 280
                ' Right-aligning the value column keeps the digits of amounts of different sizes
                ' lined up under each other.
                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End With
        End If
    End Sub

    ''' <summary>
    ''' Row colours go on the rows themselves, which are recreated whenever the grid is rebound.
    ''' That is why RefreshAll calls this again after each rebinding.
    ''' </summary>
    Private Sub FormatFluxoAlertasGrid()
        If _gridFluxoAlertas Is Nothing OrElse _gridFluxoAlertas.Columns.Count = 0 Then Return
        If _gridFluxoAlertas.Columns.Contains("Alerta") Then
            _gridFluxoAlertas.Columns("Alerta").MinimumWidth = 190
            _gridFluxoAlertas.Columns("Alerta").Width = 210
        End If
        For Each row As DataGridViewRow In _gridFluxoAlertas.Rows
            ' Skips the placeholder row used for new entries, which carries no data to test.
            If row.IsNewRow Then Continue For
            Dim alerta = GetGridText(row, "Alerta")
            ' The markers are tested in a fixed order: red, yellow, green, then check mark. A text
            ' holding several markers takes the colour of the first one matched, and a row with
            ' none keeps its default style.
            If alerta.Contains("🔴") Then
                row.DefaultCellStyle.BackColor = Color.FromArgb(255, 232, 232)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(110, 0, 0)
            ElseIf alerta.Contains("🟡") Then
                row.DefaultCellStyle.BackColor = Color.FromArgb(255, 248, 214)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(105, 77, 0)
            ElseIf alerta.Contains("🟢") Then
                row.DefaultCellStyle.BackColor = Color.FromArgb(228, 246, 234)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(20, 92, 44)
            ElseIf alerta.Contains("✅") Then
                row.DefaultCellStyle.BackColor = Color.FromArgb(232, 241, 255)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(30, 75, 130)
            End If
        Next
    End Sub

End Class
