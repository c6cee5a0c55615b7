' Builds the tab pages for goods receiving, the person registers, sellers, products, drivers,
' vehicles, senders and the accounting tab. Each builder creates a TabPage, applies the screen
' background, and adds a vertical layout with an input FlowLayoutPanel in row 0 and a grid in row
' 1. Some tabs keep their inputs in MainForm fields so that MainForm click handlers can read them.
' Others keep the inputs as locals and hand them to a per-tab state object, whose OnSaveClick
' reads them and calls back through Owner. The shortcut strings passed to SelectCadastroTab are
' the same texts these builders use as tab captions.
Imports System.Globalization

Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Builds the receiving tab. Every input goes into a MainForm field rather than a local,
    ''' because SaveProdutoRecebidoClick, DeleteProdutoRecebidoClick and the On* change handlers are
    ''' MainForm methods that read these controls directly.
    ''' </summary>
    Private Function BuildProdutoRecebidoTab() As TabPage
        Dim tab As New TabPage("Recebimento")
        ApplyScreenBackground(tab)
        Dim layout = CreateVerticalLayout(178)
        tab.Controls.Add(layout)

        Dim form As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = True, .Padding = New Padding(8)}
        ' The custom day-first pattern shows dates the same way whatever the machine's culture is.
        _recebData = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Width = 130}
        _recebProdutor = Cmb(220, Nothing)
        ' The unit-type combo gets a fixed list of four entries. The producer, driver and vehicle
        ' combos get Nothing here, so their items must be filled by other code.
        _recebTipoUnidade = Cmb(150, New String() {"Sacas", "Bag", "Granel kg", "Toneladas"})
        _recebLote = Txt(150, "")
        _recebQuantidade = NumberBox()
        _recebPesoUnitario = NumberBox()
        ' The per-unit weight box starts at 50. No handler is attached to this box, so setting the
        ' value here triggers no logic in this tab.
        _recebPesoUnitario.Value = 50
        _recebMotorista = Cmb(220, Nothing)
        _recebVeiculo = Cmb(160, Nothing)
        _recebValorFreteRoca = Money()
        _recebValorSacaProdutor = Money()
        ' The handlers are attached only after every control exists. The producer combo listens to
        ' both TextChanged and SelectedIndexChanged, so typing and picking from the list reach
        ' separate methods, and a pick that also changes the text may run both.
        AddHandler _recebTipoUnidade.SelectedIndexChanged, Sub() OnRecebTipoUnidadeChanged()
        AddHandler _recebProdutor.TextChanged, Sub() OnRecebProdutorTextChanged()
        AddHandler _recebProdutor.SelectedIndexChanged, Sub() OnRecebProdutorSelected()
        AddHandler _recebLote.TextChanged, Sub() OnRecebLoteChanged()
        AddField(form, "DATA", _recebData, Nothing)
        ' The third argument is an action tied to the field. For producer, driver and vehicle it
        ' passes "Produtores", "Motoristas" or "Veiculos", the same texts used as tab captions by
        ' the register builders.
        AddField(form, "PRODUTOR", _recebProdutor, Sub() SelectCadastroTab("Produtores"))
        AddField(form, "LOTE", _recebLote, Nothing)
        AddField(form, "TIPO DE ENTRADA", _recebTipoUnidade, Nothing)
        AddField(form, "QUANTIDADE", _recebQuantidade, Nothing)
        AddField(form, "PESO KG", _recebPesoUnitario, Nothing)
        AddField(form, "MOTORISTA", _recebMotorista, Sub() SelectCadastroTab("Motoristas"))
        AddField(form, "VEICULO", _recebVeiculo, Sub() SelectCadastroTab("Veiculos"))
        AddField(form, "VL FRETE ROÇA", _recebValorFreteRoca, Nothing)
        AddField(form, "VL PG PRODUTOR", _recebValorSacaProdutor, Nothing)
        ' _estoqueDisponivelLabel is an existing field; only its look is set here. Turning
        ' AutoSize off keeps the 520x76 box fixed whatever text is later put in it.
        _estoqueDisponivelLabel.AutoSize = False
        _estoqueDisponivelLabel.Width = 520
        _estoqueDisponivelLabel.Height = 76
        _estoqueDisponivelLabel.Margin = New Padding(8, 4, 4, 4)
        _estoqueDisponivelLabel.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        _estoqueDisponivelLabel.ForeColor = Color.FromArgb(31, 78, 45)
        _estoqueDisponivelLabel.TextAlign = ContentAlignment.MiddleCenter
        _estoqueDisponivelLabel.BackColor = Color.FromArgb(235, 242, 235)
        form.Controls.Add(_estoqueDisponivelLabel)
        ' Save and Excluir are stacked by StackButtons and added after the stock label, so they
        ' follow it in the flow.
        Dim saveButton = Btn("Salvar")
        AddHandler saveButton.Click, AddressOf SaveProdutoRecebidoClick
        Dim deleteButton = Btn("Excluir")
        deleteButton.BackColor = Color.Firebrick
        AddHandler deleteButton.Click, AddressOf DeleteProdutoRecebidoClick
        form.Controls.Add(StackButtons(saveButton, deleteButton))

        ' The grid is a MainForm field, docked to fill row 1 under the input panel.
        _gridProdutoRecebido.Dock = DockStyle.Fill
        ConfigureGrid(_gridProdutoRecebido)
        layout.Controls.Add(form, 0, 0)
        layout.Controls.Add(_gridProdutoRecebido, 0, 1)
        Return tab
    End Function

    ''' <summary>
    ''' This one builder serves several person tables. tableName is both the tab caption and the key
    ''' given to CadastroPessoaHandler as Tipo, so producer-only fields appear only when it equals
    ''' "Produtores" exactly.
    ''' </summary>
    Private Function BuildPessoaTab(tableName As String, grid As DataGridView) As TabPage
        Dim tab As New TabPage(tableName)
        ApplyScreenBackground(tab)
        Dim layout = CreateVerticalLayout(132)
        tab.Controls.Add(layout)

        Dim form As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = True, .Padding = New Padding(8)}
        Dim NomeBox = Txt(220, "")
        Dim CpfCnpjBox = Txt(150, "")
        ' DocumentoLeave, TelefoneLeave and CepLeave run when focus leaves the box. The same three
        ' handlers are reused on the seller, driver, vehicle and sender tabs.
        AddHandler CpfCnpjBox.Leave, AddressOf DocumentoLeave
        Dim TelefoneBox = Txt(130, "")
        AddHandler TelefoneBox.Leave, AddressOf TelefoneLeave
        Dim CepBox = Txt(120, "")
        AddHandler CepBox.Leave, AddressOf CepLeave
        Dim CidadeCombo = CityCombo(170)
        ' Both numeric boxes are created on every person tab because CadastroPessoaHandler always saves them.
        ' On tabs that don't show them, they are still passed with their starting values.
        Dim CreditoUpDown = Money()
        Dim FundoRuralUpDown = NumberBox()
        Dim ObservacoesBox = Txt(200, "")
        AddField(form, "Nome", NomeBox, Nothing)
        AddField(form, "Documento", CpfCnpjBox, Nothing)
        AddField(form, "Telefone", TelefoneBox, Nothing)
        AddField(form, "CEP", CepBox, Nothing)
        AddField(form, "Cidade", CidadeCombo, Nothing)
        ' The credit and rural-fund inputs are added to the panel only on the "Produtores" tab. On
        ' other tabs they still exist and go into the handler.
        If tableName = "Produtores" Then AddField(form, "Credito (R$)", CreditoUpDown, Nothing)
        If tableName = "Produtores" Then AddField(form, "Fundo rural (%)", FundoRuralUpDown, Nothing)
        AddField(form, "Obs.", ObservacoesBox, Nothing)
        Dim save = Btn("Salvar")
        ' The handler holds this call's local controls, so each person tab saves its own inputs
        ' and grid.
        Dim pessoaHandler As New CadastroPessoaHandler With {.Tipo = tableName, .NomeBox = NomeBox, .CpfCnpjBox = CpfCnpjBox, .TelefoneBox = TelefoneBox, .CepBox = CepBox, .CidadeCombo = CidadeCombo, .CreditoUpDown = CreditoUpDown, .FundoRuralUpDown = FundoRuralUpDown, .ObservacoesBox = ObservacoesBox, .PessoasGrid = grid, .Owner = Me}
        AddHandler save.Click, AddressOf pessoaHandler.OnSaveClick
        Dim delete = Btn("Excluir cadastro")
        delete.BackColor = Color.Firebrick
        AddHandler delete.Click, AddressOf pessoaHandler.OnDeleteClick
        ' On the producer tab, Salvar and Excluir sit side by side in a 284-wide, non-wrapping
        ' panel. Every other person tab uses StackButtons.
        If tableName = "Produtores" Then
            Dim actionPanel As New FlowLayoutPanel() With {.Width = 284, .Height = 40, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Margin = New Padding(4)}
            actionPanel.Controls.Add(save)
            actionPanel.Controls.Add(delete)
            form.Controls.Add(actionPanel)
        Else
            form.Controls.Add(StackButtons(save, delete))
        End If
        ' Unlike the other builders, this one receives its grid from the caller. The same builder
        ' can therefore fill several tabs, each with its own grid.
        grid.Dock = DockStyle.Fill
        ConfigureGrid(grid)
        layout.Controls.Add(form, 0, 0)
        layout.Controls.Add(grid, 0, 1)
        Return tab
    End Function

    ''' <summary>
    ''' Builds the seller tab. Its inputs are locals owned by a SellerFormState, while its grid is
    ''' the shared _gridVendedores field.
    ''' </summary>
    Private Function BuildVendedoresTab() As TabPage
        Dim tab As New TabPage("Vendedores")
        ApplyScreenBackground(tab)
        Dim layout = CreateVerticalLayout(118)
        tab.Controls.Add(layout)

        Dim form As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = True, .Padding = New Padding(8)}
        Dim UsuarioBox = Txt(160, "")
        Dim NomeBox = Txt(220, "")
        Dim CpfCnpjBox = Txt(150, "")
        AddHandler CpfCnpjBox.Leave, AddressOf DocumentoLeave
        Dim SenhaBox = Txt(160, "")
        ' PasswordChar only masks what is shown. Text still holds the typed value, which
        ' SellerFormState reads through SenhaBox.
        SenhaBox.PasswordChar = "*"c
        AddField(form, "Usuario", UsuarioBox, Nothing)
        AddField(form, "Nome", NomeBox, Nothing)
        AddField(form, "CPF/CNPJ", CpfCnpjBox, Nothing)
        AddField(form, "Senha", SenhaBox, Nothing)
        Dim save = Btn("Salvar vendedor")
        ' Owner = Me lets the state object's OnSaveClick call back into this form. Each click
        ' reads the boxes captured when the tab was built.
        Dim vendedorState As New SellerFormState With {.UsuarioBox = UsuarioBox, .NomeBox = NomeBox, .CpfCnpjBox = CpfCnpjBox, .SenhaBox = SenhaBox, .Owner = Me}
        AddHandler save.Click, AddressOf vendedorState.OnSaveClick
        Dim delete = Btn("Excluir vendedor")
        delete.BackColor = Color.Firebrick
        ' Delete does not go through the state object. It runs DeleteSelectedVendedor on MainForm,
        ' which does not take the input boxes.
        AddHandler delete.Click, Sub() DeleteSelectedVendedor()
        form.Controls.Add(StackButtons(save, delete))

        _gridVendedores.Dock = DockStyle.Fill
        ConfigureGrid(_gridVendedores)
        layout.Controls.Add(form, 0, 0)
        layout.Controls.Add(_gridVendedores, 0, 1)
        Return tab
    End Function

    ''' <summary>
    ''' Builds the product tab: name, stock quantity and notes, saved through a ProductFormState
    ''' that holds the three local controls.
    ''' </summary>
    Private Function BuildProdutosTab() As TabPage
        Dim tab As New TabPage("Produtos")
        ApplyScreenBackground(tab)
        Dim layout = CreateVerticalLayout(118)
        tab.Controls.Add(layout)

        Dim form As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = True, .Padding = New Padding(8)}
        Dim ProdutoBox = Txt(220, "")
        Dim QuantidadeEstoqueUpDown = NumberBox()
        Dim ObservacoesBox = Txt(220, "")
        AddField(form, "Produto/sacaria", ProdutoBox, Nothing)
        AddField(form, "Qtd. estoque", QuantidadeEstoqueUpDown, Nothing)
        AddField(form, "Obs.", ObservacoesBox, Nothing)
        Dim save = Btn("Salvar")
        Dim produtoState As New ProductFormState With {.ProdutoBox = ProdutoBox, .QuantidadeEstoqueUpDown = QuantidadeEstoqueUpDown, .ObservacoesBox = ObservacoesBox, .Owner = Me}
        AddHandler save.Click, AddressOf produtoState.OnSaveClick
        Dim delete = Btn("Excluir cadastro")
        delete.BackColor = Color.Firebrick
        ' As on the seller tab, delete runs a MainForm method rather than the state object.
        AddHandler delete.Click, Sub() DeleteSelectedProduto()
        form.Controls.Add(StackButtons(save, delete))

        _gridProdutos.Dock = DockStyle.Fill
        ConfigureGrid(_gridProdutos)
        layout.Controls.Add(form, 0, 0)
        layout.Controls.Add(_gridProdutos, 0, 1)
        Return tab
    End Function

    ''' <summary>
    ''' Builds the driver tab. It lays out fields with AddCompactFlowField instead of AddField, and
    ''' it puts save and delete side by side like the producer tab.
    ''' </summary>
    Private Function BuildMotoristasTab() As TabPage
        Dim tab As New TabPage("Motoristas")
        ApplyScreenBackground(tab)
        Dim layout = CreateVerticalLayout(126)
        tab.Controls.Add(layout)

        Dim form As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = True, .Padding = New Padding(8)}
        Dim NomeBox = Txt(220, "")
        Dim CpfCnpjBox = Txt(150, "")
        AddHandler CpfCnpjBox.Leave, AddressOf DocumentoLeave
        Dim CnhBox = Txt(150, "")
        ' The licence category is picked from a fixed list of single and combined letters in the
        ' combo.
        Dim CategoriaCombo = Cmb(100, New String() {"A", "B", "C", "D", "E", "AB", "AC", "AD", "AE"})
        Dim TelefoneBox = Txt(130, "")
        AddHandler TelefoneBox.Leave, AddressOf TelefoneLeave
        Dim CepBox = Txt(120, "")
        AddHandler CepBox.Leave, AddressOf CepLeave
        Dim CidadeCombo = CityCombo(170)
        Dim ObservacoesBox = Txt(220, "")
        AddCompactFlowField(form, "Nome", NomeBox)
        AddCompactFlowField(form, "CPF/CNPJ", CpfCnpjBox)
        AddCompactFlowField(form, "CNH", CnhBox)
        AddCompactFlowField(form, "Categoria", CategoriaCombo)
        AddCompactFlowField(form, "Telefone", TelefoneBox)
        AddCompactFlowField(form, "CEP", CepBox)
        AddCompactFlowField(form, "Cidade", CidadeCombo)
        AddCompactFlowField(form, "Obs.", ObservacoesBox)
        Dim save = Btn("Salvar")
        ' AddMotorista trims every text field, the category included.
        Dim motoristaState As New DriverFormState With {.NomeBox = NomeBox, .CpfCnpjBox = CpfCnpjBox, .CnhBox = CnhBox, .CategoriaCombo = CategoriaCombo, .TelefoneBox = TelefoneBox, .CepBox = CepBox, .CidadeCombo = CidadeCombo, .ObservacoesBox = ObservacoesBox, .Owner = Me}
        AddHandler save.Click, AddressOf motoristaState.OnSaveClick
        Dim delete = Btn("Excluir cadastro")
        delete.BackColor = Color.Firebrick
        AddHandler delete.Click, Sub() DeleteSelectedMotorista()
        ' This panel has the same size and flow settings as the producer tab's action panel, so
        ' the two tabs show their buttons alike.
        Dim actionPanel As New FlowLayoutPanel() With {.Width = 284, .Height = 40, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Margin = New Padding(4)}
        actionPanel.Controls.Add(save)
        actionPanel.Controls.Add(delete)
        form.Controls.Add(actionPanel)

        ' The _gridMotoristas field sits in row 1. Dock and ConfigureGrid are applied before it is
        ' added, as on every tab here.
        _gridMotoristas.Dock = DockStyle.Fill
        ConfigureGrid(_gridMotoristas)
        layout.Controls.Add(form, 0, 0)
        layout.Controls.Add(_gridMotoristas, 0, 1)
        Return tab
    End Function

    ''' <summary>
    ''' Builds the vehicle tab: plate, model and the carrier's (freteiro) contact, city, PIX and
    ''' bank details, all handed to a VehicleFormState.
    ''' </summary>
    Private Function BuildVeiculosTab() As TabPage
        Dim tab As New TabPage("Veiculos")
        ApplyScreenBackground(tab)
        Dim layout = CreateVerticalLayout(155)
        tab.Controls.Add(layout)

        Dim form As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = True, .Padding = New Padding(8)}
        Dim PlacaBox = Txt(120, "")
        Dim ModeloBox = Txt(220, "")
        Dim FreteiroNomeBox = Txt(220, "")
        Dim FreteiroCpfCnpjBox = Txt(150, "")
        AddHandler FreteiroCpfCnpjBox.Leave, AddressOf DocumentoLeave
        Dim TelefoneBox = Txt(130, "")
        AddHandler TelefoneBox.Leave, AddressOf TelefoneLeave
        ' The carrier city uses CityCombo, like the city fields on the person, driver and sender
        ' tabs.
        Dim FreteiroCidadeCombo = CityCombo(220)
        Dim FreteiroPixBox = Txt(180, "")
        Dim FreteiroBancoBox = Txt(180, "")
        Dim ObservacoesBox = Txt(220, "")
        ' VehicleFormState.Save passes the boxes to AddVeiculo by position, so that order must be
        ' kept.
        AddField(form, "Placa", PlacaBox, Nothing)
        AddField(form, "Modelo", ModeloBox, Nothing)
        AddField(form, "Freteiro", FreteiroNomeBox, Nothing)
        AddField(form, "CPF/CNPJ freteiro", FreteiroCpfCnpjBox, Nothing)
        AddField(form, "Telefone freteiro", TelefoneBox, Nothing)
        AddField(form, "Cidade freteiro", FreteiroCidadeCombo, Nothing)
        AddField(form, "PIX freteiro", FreteiroPixBox, Nothing)
        AddField(form, "Banco freteiro", FreteiroBancoBox, Nothing)
        AddField(form, "Obs.", ObservacoesBox, Nothing)
        Dim save = Btn("Salvar")
        Dim veiculoState As New VehicleFormState With {.PlacaBox = PlacaBox, .ModeloBox = ModeloBox, .FreteiroNomeBox = FreteiroNomeBox, .FreteiroCpfCnpjBox = FreteiroCpfCnpjBox, .TelefoneBox = TelefoneBox, .FreteiroCidadeCombo = FreteiroCidadeCombo, .FreteiroPixBox = FreteiroPixBox, .FreteiroBancoBox = FreteiroBancoBox, .ObservacoesBox = ObservacoesBox, .Owner = Me}
        AddHandler save.Click, AddressOf veiculoState.OnSaveClick
        Dim delete = Btn("Excluir cadastro")
        delete.BackColor = Color.Firebrick
        ' Only this tab's delete button gets an explicit height of 26. Every other delete button
        ' keeps whatever size Btn gives it.
        delete.Height = 26
        AddHandler delete.Click, Sub() DeleteSelectedVeiculo()
        form.Controls.Add(StackButtons(save, delete))

        _gridVeiculos.Dock = DockStyle.Fill
        ConfigureGrid(_gridVeiculos)
        layout.Controls.Add(form, 0, 0)
        layout.Controls.Add(_gridVeiculos, 0, 1)
        Return tab
    End Function

    ''' <summary>
    ''' Builds the sender tab. All inputs and the logo preview are MainForm fields, because
    ''' SaveEmpresaClick and SelectEmpresaLogoClick are MainForm methods that read them.
    ''' </summary>
    Private Function BuildRemetentesTab() As TabPage
        Dim tab As New TabPage("Remetentes")
        ApplyScreenBackground(tab)
        Dim layout = CreateVerticalLayout(150)
        tab.Controls.Add(layout)

        Dim form As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = True, .Padding = New Padding(8)}
        _empNome = Txt(260, "")
        _empDocumento = Txt(160, "")
        AddHandler _empDocumento.Leave, AddressOf DocumentoLeave
        _empTelefone = Txt(140, "")
        AddHandler _empTelefone.Leave, AddressOf TelefoneLeave
        _empCep = Txt(120, "")
        AddHandler _empCep.Leave, AddressOf CepLeave
        _empBairro = Txt(180, "")
        _empCidade = CityCombo(190)
        _empEndereco = Txt(320, "")
        ' ReadOnly stops the path from being typed in. The "Selecionar logo" button is the control
        ' wired here for choosing a logo.
        _empLogoPath = Txt(320, "")
        _empLogoPath.ReadOnly = True
        ' Zoom mode scales the image to fit the 180x92 box and keeps its aspect ratio.
        _empLogoPreview = New PictureBox() With {.Width = 180, .Height = 92, .Margin = New Padding(8), .BorderStyle = BorderStyle.FixedSingle, .BackColor = Color.White, .SizeMode = PictureBoxSizeMode.Zoom}
        AddCompactFlowField(form, "Nome remetente", _empNome)
        AddCompactFlowField(form, "CPF/CNPJ", _empDocumento)
        AddCompactFlowField(form, "Telefone", _empTelefone)
        AddCompactFlowField(form, "CEP", _empCep)
        AddCompactFlowField(form, "Bairro", _empBairro)
        AddCompactFlowField(form, "Cidade", _empCidade)
        AddCompactFlowField(form, "Endereco", _empEndereco)
        AddCompactFlowField(form, "Logo", _empLogoPath)
        Dim selectLogo = Btn("Selecionar logo")
        AddHandler selectLogo.Click, AddressOf SelectEmpresaLogoClick
        Dim saveEmpresa = Btn("Salvar remetente")
        AddHandler saveEmpresa.Click, AddressOf SaveEmpresaClick
        Dim deleteEmpresa = Btn("Excluir cadastro")
        deleteEmpresa.BackColor = Color.Firebrick
        AddHandler deleteEmpresa.Click, Sub() DeleteSelectedRemetente()
        ' Select-logo and save are stacked together. Delete follows alone, and the preview comes
        ' last, so in the flow it sits after the buttons.
        form.Controls.Add(StackButtons(selectLogo, saveEmpresa))
        form.Controls.Add(deleteEmpresa)
        form.Controls.Add(_empLogoPreview)
        _gridRemetentes.Dock = DockStyle.Fill
        ConfigureGrid(_gridRemetentes)
        layout.Controls.Add(form, 0, 0)
        layout.Controls.Add(_gridRemetentes, 0, 1)
        Return tab
    End Function

    ''' <summary>
    ''' Builds the accounting tab. The date, type, name, value and note inputs are MainForm fields
    ''' used by SaveRetiradaClick and OnPrestacaoTipoChanged.
    ''' </summary>
    Private Function BuildPrestacaoTab() As TabPage
        Dim tab As New TabPage("Prestacao")
        ApplyScreenBackground(tab)
        Dim layout = CreateVerticalLayout(118)
        tab.Controls.Add(layout)

        Dim form As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = True, .Padding = New Padding(8)}
        _prestData = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Width = 120}
        ' The type has just two entries, and the name shortcut and OnPrestacaoTipoChanged both
        ' branch on it.
        _prestTipo = Cmb(130, New String() {"Produtor", "Vendedor"})
        _prestNome = Cmb(230, Nothing)
        _prestValor = Money()
        _prestObs = Txt(260, "")
        AddField(form, "Data", _prestData, Nothing)
        AddField(form, "Tipo", _prestTipo, Nothing)
        ' The lambda reads _prestTipo when the shortcut runs, not when the tab is built. With Tipo
        ' "Vendedor" it passes "Vendedores"; with "Produtor", empty text or a missing combo it
        ' passes "Produtores".
        AddField(form, "Nome", _prestNome, Sub() SelectCadastroTab(If(_prestTipo IsNot Nothing AndAlso _prestTipo.Text = "Vendedor", "Vendedores", "Produtores")))
        AddField(form, "Valor (R$)", _prestValor, Nothing)
        AddField(form, "Obs.", _prestObs, Nothing)
        ' The handler is attached after AddField places the combo. The combo starts with no
        ' selection here, so nothing has fired yet.
        AddHandler _prestTipo.SelectedIndexChanged, Sub() OnPrestacaoTipoChanged()
        Dim saveRetirada = Btn("Salvar retirada")
        AddHandler saveRetirada.Click, AddressOf SaveRetiradaClick
        form.Controls.Add(saveRetirada)

        ' The grid area is its own single-column table split into two equal rows. Balances
        ' (_gridSaldos) go on top and the accounting entries go below, so both grids share row 1
        ' of the outer layout.
        Dim gridPanel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        gridPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        gridPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        gridPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        _gridSaldos.Dock = DockStyle.Fill
        _gridPrestacao.Dock = DockStyle.Fill
        ConfigureGrid(_gridSaldos)
        ConfigureGrid(_gridPrestacao)
        gridPanel.Controls.Add(_gridSaldos, 0, 0)
        gridPanel.Controls.Add(_gridPrestacao, 0, 1)
        layout.Controls.Add(form, 0, 0)
        layout.Controls.Add(gridPanel, 0, 1)
        Return tab
    End Function

End Class
