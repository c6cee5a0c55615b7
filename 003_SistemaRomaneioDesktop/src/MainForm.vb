' Builds the application's main window, with one top-level tab per work area. The constructor
' keeps the logged-in user's name and profile, styles the form, and adds each page from its
' builder. It then applies the screen background to every page, docks the tab control and calls
' RefreshAll to load data. The grids and input controls are form fields, so the builders that
' create them and the event handlers that read them share the same instances. The Cadastros
' builder stores its nested tab control so that SelectCadastroTab can later switch to a
' registration page by its caption; the lookup shortcuts beside romaneio fields and the
' first-access flow rely on this.
Imports Microsoft.Data.Sqlite

Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Set only in the constructor; usuarioNome and usuarioPerfil come from the caller (the
    ''' parameterless overload passes "Designer" and "Master").
    ''' </summary>
    Private ReadOnly _usuarioNome As String
    Private ReadOnly _usuarioPerfil As String
    ''' <summary>
    ''' When True, the constructor opens the Vendedores registration page and shows the first-access
    ''' message once the tabs exist.
    ''' </summary>
    Private ReadOnly _abrirCadastroVendedor As Boolean
    ''' <summary>
    ''' Every grid is created when the field is initialized, before any builder runs; builders only
    ''' dock, configure and place these same instances, and the ReadOnly fields keep them for the
    ''' form's lifetime.
    ''' </summary>
    Private ReadOnly _gridRomaneios As New DataGridView()
    Private ReadOnly _gridItens As New DataGridView()
    Private ReadOnly _gridProdutores As New DataGridView()
    Private ReadOnly _gridClientes As New DataGridView()
    Private ReadOnly _gridVendedores As New DataGridView()
    Private ReadOnly _gridProdutos As New DataGridView()
    Private ReadOnly _gridMotoristas As New DataGridView()
    Private ReadOnly _gridVeiculos As New DataGridView()
    Private ReadOnly _gridRemetentes As New DataGridView()
    Private ReadOnly _gridProdutoRecebido As New DataGridView()
    Private ReadOnly _gridPrestacao As New DataGridView()
    Private ReadOnly _gridSaldos As New DataGridView()
    Private ReadOnly _gridFluxoCaixa As New DataGridView()
    Private ReadOnly _gridFluxoResumo As New DataGridView()
    Private ReadOnly _gridFluxoDashboard As New DataGridView()
    Private ReadOnly _gridFluxoRecebimentos As New DataGridView()
    Private ReadOnly _gridFluxoCreditos As New DataGridView()
    Private ReadOnly _gridContaProdutor As New DataGridView()
    Private ReadOnly _gridFluxoPagamentos As New DataGridView()
    Private ReadOnly _gridFluxoAcertos As New DataGridView()
    Private ReadOnly _gridFluxoDiario As New DataGridView()
    Private ReadOnly _gridFluxoAlertas As New DataGridView()
    Private ReadOnly _gridContaProdutorResumo As New DataGridView()
    Private ReadOnly _gridContaProdutorExtrato As New DataGridView()
    Private ReadOnly _gridParticularesEmitidos As New DataGridView()
    Private ReadOnly _gridSyncResumo As New DataGridView()
    Private ReadOnly _gridSyncLog As New DataGridView()
    Private ReadOnly _gridPartItens As New DataGridView()
    ''' <summary>
    ''' Stays Nothing until BuildCadastrosTab runs; SelectCadastroTab returns without doing anything
    ''' while it is Nothing.
    ''' </summary>
    Private _cadastrosTabs As TabControl
    Private _fluxoTabs As TabControl
    Private ReadOnly _estoqueDisponivelLabel As New Label()
    Private ReadOnly _reportText As New RichTextBox()
    Private _printText As String = ""
    ''' <summary>
    ''' Input fields declared without an initializer are Nothing until the builder that owns them
    ''' assigns them; BuildRomaneiosTab assigns the _rom* and _item* controls.
    ''' </summary>
    Private _romProdutor As ComboBox
    Private _romComprador As ComboBox
    Private _romVendedor As ComboBox
    Private _romStatus As ComboBox
    Private _romOrigem As ComboBox
    Private _romDestino As ComboBox
    Private _romMotorista As ComboBox
    Private _romPlaca As ComboBox
    Private _romData As DateTimePicker
    Private _romValorProdutor As NumericUpDown
    Private _romNumero As TextBox
    Private _romVariedade As TextBox
    Private _romSafra As TextBox
    Private _romTransportadora As TextBox
    Private _romPedido As TextBox
    Private _romContato As TextBox
    Private _romTelefone As TextBox
    Private _romObs As TextBox
    Private _itemProdutor As ComboBox
    Private _itemLote As TextBox
    Private _itemVariedade As TextBox
    Private _itemObs As TextBox
    Private _itemClassificacao As ComboBox
    Private _itemEmbalagem As ComboBox
    Private _itemQuantidade As NumericUpDown
    Private _itemPeso As NumericUpDown
    Private _itemValor As NumericUpDown
    Private _romBagLavado As NumericUpDown
    Private _romSacosProduzidos As NumericUpDown
    Private _romMediaSacasPorBag As NumericUpDown
    Private _calcularMediaButton As Button
    Private _itemDisponivelLabel As Label
    Private _prestTipo As ComboBox
    Private _prestNome As ComboBox
    Private _prestData As DateTimePicker
    Private _prestValor As NumericUpDown
    Private _prestObs As TextBox
    Private _fluxoTipo As ComboBox
    Private _fluxoCategoria As ComboBox
    Private _fluxoStatus As ComboBox
    Private _fluxoFormaPagamento As ComboBox
    Private _fluxoParticularRomaneio As ComboBox
    Private _fluxoSaqueCreditoButton As Button
    Private _relatorioFiltros As ReportFilterHandlers
    Private _fluxoLancamentoId As Integer = 0
    Private _fluxoOrigemAtual As String = ""
    Private _fluxoReferenciaAtual As Integer = 0
    Private _particularRomaneioId As Integer = 0
    Private _fluxoData As DateTimePicker
    Private _fluxoVencimento As DateTimePicker
    Private _fluxoEfetiva As DateTimePicker
    Private _fluxoDescricao As TextBox
    Private _fluxoObs As TextBox
    Private _fluxoPessoa As TextBox
    Private _fluxoCarga As TextBox
    Private _fluxoValor As NumericUpDown
    Private _fluxoValorBruto As NumericUpDown
    Private _fluxoDescontos As NumericUpDown
    Private _fluxoValorLiquido As NumericUpDown
    Private _fluxoPago As CheckBox
    Private _fluxoRecebido As CheckBox
    Private _updatingFluxoQuitacao As Boolean
    Private _updatingFluxoTipoCategoria As Boolean
    Private _partCliente As ComboBox
    Private _partMotorista As ComboBox
    Private _partPlaca As ComboBox
    Private _partFundoRuralFlag As ComboBox
    Private _partBatataPostaFlag As ComboBox
    Private _partClienteCidade As TextBox
    Private _partClienteUf As TextBox
    Private _partMotoristaCpf As TextBox
    Private _partMotoristaCidade As TextBox
    Private _partMotoristaUf As TextBox
    Private _partTransportadora As TextBox
    Private _partPedidoNota As TextBox
    Private _partFrete As NumericUpDown
    Private _partNotaFiscal As NumericUpDown
    Private _partData As DateTimePicker
    Private _partTotalLabel As Label
    Private _partPreview As RichTextBox
    Private _partItemProdutor As ComboBox
    Private _partItemClassificacao As ComboBox
    Private _partItemVariedade As ComboBox
    Private _partItemTipo As ComboBox
    Private _partItemSacaria As ComboBox
    Private _partItemPeso As NumericUpDown
    Private _partItemQuantidade As NumericUpDown
    Private _partItemValorUnitario As NumericUpDown
    Private _partItemTotal As NumericUpDown
    Private _partModificarItemButton As Button
    Private _partOpenedFromAcerto As Boolean
    Private _recebData As DateTimePicker
    Private _recebProdutor As ComboBox
    Private _recebTipoUnidade As ComboBox
    Private _recebMotorista As ComboBox
    Private _recebVeiculo As ComboBox
    Private _recebLote As TextBox
    Private _recebQuantidade As NumericUpDown
    Private _recebPesoUnitario As NumericUpDown
    Private _recebValorFreteRoca As NumericUpDown
    Private _recebValorSacaProdutor As NumericUpDown
    Private _empNome As TextBox
    Private _empDocumento As TextBox
    Private _empTelefone As TextBox
    Private _empCep As TextBox
    Private _empBairro As TextBox
    Private _empEndereco As TextBox
    Private _empLogoPath As TextBox
    Private _empCidade As ComboBox
    Private _empLogoPreview As PictureBox
    Private _printRemetente As String = ""
    Private _syncApiUrl As TextBox
    Private _syncApiToken As TextBox
    Private _syncStatusLabel As Label

    Public Sub New()
        ' Uses a repository from CreateDesignerRepository, the fixed user "Designer" with profile
        ' "Master", and skips the vendedor first-access flow.
        Me.New(CreateDesignerRepository(), "Designer", "Master", False)
    End Sub

    ''' <summary>
    ''' Shared setup path: both constructors end here, and the repository is stored before any tab
    ''' is built or RefreshAll runs.
    ''' </summary>
    Public Sub New(db As RomaneioRepository, usuarioNome As String, usuarioPerfil As String, Optional abrirCadastroVendedor As Boolean = False)
        _db = db
        _usuarioNome = usuarioNome
        _usuarioPerfil = usuarioPerfil
        _abrirCadastroVendedor = abrirCadastroVendedor

        Text = "Sistema Romaneio Desktop - VB.NET"
        WindowState = FormWindowState.Maximized
        ' The form opens maximized, but restoring it cannot shrink it below 1180 x 760 pixels.
        MinimumSize = New Size(1180, 760)
        Font = New Font("Segoe UI", 9.0F)
        BackColor = Color.FromArgb(238, 242, 234)
        BackgroundImage = LoadImageAsset("fundo.png")
        BackgroundImageLayout = ImageLayout.Stretch

        ' Pages appear in the order added, so reordering these calls changes the tab order the
        ' user sees.
        Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
        ' Kept in a field so that SelectCadastroTab can find the Cadastros page after
        ' construction.
        _mainTabs = tabs
        tabs.TabPages.Add(BuildParticularTab())
        tabs.TabPages.Add(BuildParticularesEmitidosTab())
        tabs.TabPages.Add(BuildProdutoRecebidoTab())
        tabs.TabPages.Add(BuildCadastrosTab())
        tabs.TabPages.Add(BuildFluxoCaixaTab())
        tabs.TabPages.Add(BuildContaCorrenteProdutorTab())
        tabs.TabPages.Add(BuildRelatoriosTab())
        tabs.TabPages.Add(BuildSyncTab())
        tabs.TabPages.Add(BuildBackupTab())
        ' Applies the background to every top-level page in one pass, whatever its builder already
        ' did.
        For Each page As TabPage In tabs.TabPages
            ApplyScreenBackground(page)
        Next
        Controls.Add(tabs)
        ' Runs only after all pages and their controls exist, so every grid and combo that the
        ' refresh fills is already created.
        RefreshAll()

        ' Must come after the tabs are built; before that _cadastrosTabs would be Nothing and the
        ' switch to Vendedores would silently do nothing.
        If _abrirCadastroVendedor Then
            SelectVendedoresTab()
            MessageBox.Show("Primeiro acesso realizado. A senha do master foi alterada. Cadastre o vendedor para acessar o sistema.", "Primeiro acesso", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Any exception from Initialize is swallowed and the repository is returned as it is, so this
    ''' step never stops the form from being constructed.
    ''' </summary>
    Private Shared Function CreateDesignerRepository() As RomaneioRepository
        Dim repo As New RomaneioRepository()
        Try
            repo.Initialize()
        Catch
        End Try
        Return repo
    End Function

    ''' <summary>
    ''' Splits the page into two rows of 52% and 48% of its height; a 700 px page gives about 364 px
    ''' and 336 px. The top row holds the romaneio grid (56% width) beside the header form (44%).
    ''' The bottom row holds the item entry panel (42%) beside the items grid (58%).
    ''' </summary>
    Private Function BuildRomaneiosTab() As TabPage
        Dim page As New TabPage("Romaneios") With {.Font = New Font("Segoe UI", 8.0F)}
        ApplyScreenBackground(page)
        Dim overall As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        overall.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        overall.RowStyles.Add(New RowStyle(SizeType.Percent, 52.0F))
        overall.RowStyles.Add(New RowStyle(SizeType.Percent, 48.0F))
        page.Controls.Add(overall)

        Dim top As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        top.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 56.0F))
        top.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 44.0F))
        top.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        overall.Controls.Add(top, 0, 0)

        _gridRomaneios.Dock = DockStyle.Fill
        ConfigureGrid(_gridRomaneios)
        ' Selecting a romaneio row raises RomaneioSelectionChanged, which runs whenever the grid
        ' selection moves.
        AddHandler _gridRomaneios.SelectionChanged, AddressOf RomaneioSelectionChanged
        top.Controls.Add(_gridRomaneios, 0, 0)

        ' The two equal columns receive the label and field pairs added below; AutoScroll lets the
        ' form scroll when the fields overflow the right-hand 44% column.
        Dim formGrid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .ColumnCount = 2, .RowCount = 0, .Padding = New Padding(8)}
        formGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        formGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        top.Controls.Add(formGrid, 1, 0)

        ' The date is shown disabled and the number read-only with a tinted background, so the
        ' user cannot edit either directly on this form.
        _romData = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Width = 135, .Enabled = False}
        _romNumero = Txt(145, "")
        _romNumero.ReadOnly = True
        _romNumero.BackColor = Color.FromArgb(235, 242, 235)
        _romComprador = Cmb(170, Nothing)
        _romVendedor = Cmb(170, Nothing)
        _romVendedor.Enabled = False
        ' The status list is fixed to these seven values, unlike the comprador, vendedor,
        ' motorista and placa combos created with no preset items.
        _romStatus = Cmb(145, New String() {"Aberto", "Carregado", "Entregue", "Conferido", "Fechado", "Cancelado", "Valido"})
        _romValorProdutor = Money()
        _romMotorista = Cmb(170, Nothing)
        _romPlaca = Cmb(120, Nothing)
        _romOrigem = CityCombo(170)
        _romDestino = CityCombo(170)
        _romVariedade = Txt(145, "Batata")
        _romSafra = Txt(120, "")
        _romTransportadora = Txt(170, "")
        _romPedido = Txt(145, "")
        _romContato = Txt(170, "")
        _romTelefone = Txt(145, "")
        ' The telephone text is handled when focus leaves the box, not on every keystroke.
        AddHandler _romTelefone.Leave, AddressOf TelefoneLeave
        _romObs = Txt(170, "")

        ' The last argument is the shortcut action: it opens the matching Cadastros page by
        ' caption, such as "Clientes", "Motoristas" or "Veiculos". Nothing means the field has no
        ' shortcut.
        AddCompactField(formGrid, "Comprador", _romComprador, Sub() SelectCadastroTab("Clientes"))
        AddCompactField(formGrid, "Status", _romStatus, Nothing)
        AddCompactField(formGrid, "Motorista", _romMotorista, Sub() SelectCadastroTab("Motoristas"))
        AddCompactField(formGrid, "Placa", _romPlaca, Sub() SelectCadastroTab("Veiculos"))
        AddCompactField(formGrid, "Origem", _romOrigem, Nothing)
        AddCompactField(formGrid, "Destino", _romDestino, Nothing)

        AddCompactField(formGrid, "Safra", _romSafra, Nothing)
        AddCompactField(formGrid, "Contato", _romContato, Nothing)
        AddCompactField(formGrid, "Telefone", _romTelefone, Nothing)
        AddCompactField(formGrid, "Observacoes", _romObs, Nothing)

        Dim save As Button = Btn("Salvar romaneio")
        AddHandler save.Click, AddressOf SaveRomaneioClick
        Dim fechar As Button = Btn("Fechar romaneio")
        ' The "Fechar romaneio" button is wired to UpdateStatusClick.
        AddHandler fechar.Click, AddressOf UpdateStatusClick
        Dim estornar As Button = Btn("Estornar romaneio")
        AddHandler estornar.Click, AddressOf EstornarRomaneioClick
        Dim delete As Button = Btn("Excluir romaneio")
        delete.BackColor = Color.Firebrick
        AddHandler delete.Click, AddressOf DeleteRomaneioClick
        ' The fixed 590 px width with WrapContents False keeps all four buttons in a single row;
        ' AddWideControl places the panel across the form with a height of 52.
        Dim actions As New FlowLayoutPanel With {.Width = 590, .Height = 42, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Margin = New Padding(4)}
        actions.Controls.Add(save)
        actions.Controls.Add(fechar)
        actions.Controls.Add(estornar)
        actions.Controls.Add(delete)
        AddWideControl(formGrid, actions, 52)

        Dim bottom As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        bottom.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 42.0F))
        bottom.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 58.0F))
        bottom.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        overall.Controls.Add(bottom, 0, 1)
        ' The item fields wrap left to right within the 42% column and scroll when they no longer
        ' fit.
        Dim itemForm As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True, .Padding = New Padding(8)}
        bottom.Controls.Add(itemForm, 0, 0)
        _itemLote = Txt(120, "")
        _itemVariedade = Txt(130, "Batata")
        _itemProdutor = Cmb(170, Nothing)
        _itemClassificacao = Cmb(130, New String() {"Especial", "Primeira X", "Diversa", "Primeirinha", "Segundinha", "Florao", "Semente"})
        _itemEmbalagem = Cmb(150, Nothing)
        _itemQuantidade = NumberBox()
        _itemPeso = NumberBox()
        ' The weight per unit starts at 50 kg for each new item.
        _itemPeso.Value = 50
        _itemValor = Money()
        _itemObs = Txt(170, "")
        _romBagLavado = NumberBox()
        _romSacosProduzidos = NumberBox()
        _romMediaSacasPorBag = NumberBox()
        ' The average of sacos per bag is disabled, so the user cannot type it here.
        _romMediaSacasPorBag.Enabled = False
        ' Five triggers (producer text, producer selection, lot, quantity and weight) all call
        ' RefreshItemDisponivel, so the availability label follows any change to these inputs.
        AddHandler _itemProdutor.TextChanged, AddressOf RefreshItemDisponivel
        AddHandler _itemProdutor.SelectedIndexChanged, AddressOf RefreshItemDisponivel
        AddHandler _itemLote.TextChanged, AddressOf RefreshItemDisponivel
        AddHandler _itemQuantidade.ValueChanged, AddressOf RefreshItemDisponivel
        AddHandler _itemPeso.ValueChanged, AddressOf RefreshItemDisponivel
        AddItemField(itemForm, "Lote", _itemLote, 148, 48, Nothing)
        AddItemField(itemForm, "Variedade", _itemVariedade, 148, 48, Nothing)
        AddItemField(itemForm, "Produtor", _itemProdutor, 188, 48, Sub() SelectCadastroTab("Produtores"))
        AddItemField(itemForm, "Classificacao", _itemClassificacao, 148, 48, Nothing)
        AddItemField(itemForm, "Tipo sacaria", _itemEmbalagem, 148, 48, Sub() SelectCadastroTab("Produtos"))
        AddItemField(itemForm, "Quantidade", _itemQuantidade, 188, 48, Nothing)
        AddItemField(itemForm, "Peso kg", _itemPeso, 148, 48, Nothing)
        AddItemField(itemForm, "Valor/qtd. (R$)", _itemValor, 148, 48, Nothing)
        AddItemField(itemForm, "Obs.", _itemObs, 188, 48, Nothing)
        AddItemField(itemForm, "Bag lavado", _romBagLavado, 148, 48, Nothing)
        AddItemField(itemForm, "Sacos produzidos", _romSacosProduzidos, 148, 48, Nothing)
        AddItemField(itemForm, "Media sacos/bag", _romMediaSacasPorBag, 188, 48, Nothing)
        ' Shows a prompt for producer and lot until RefreshItemDisponivel replaces the text.
        _itemDisponivelLabel = New Label With {.Width = 330, .Height = 87, .Margin = New Padding(4), .TextAlign = ContentAlignment.MiddleLeft, .BackColor = Color.FromArgb(245, 250, 242), .BorderStyle = BorderStyle.FixedSingle, .Padding = New Padding(6), .Text = "Disponivel: informe produtor e lote"}
        itemForm.Controls.Add(_itemDisponivelLabel)
        _calcularMediaButton = Btn("Calcular media")
        _calcularMediaButton.Height = 26
        ' The button starts disabled and cannot be clicked until some other code enables it.
        _calcularMediaButton.Enabled = False
        AddHandler _calcularMediaButton.Click, AddressOf CalcularMediaSacasPorBagClick
        Dim addItem As Button = Btn("Adicionar item")
        addItem.Height = 26
        AddHandler addItem.Click, AddressOf AddItemClick
        Dim deleteItem As Button = Btn("Excluir item")
        deleteItem.BackColor = Color.Firebrick
        deleteItem.Height = 26
        AddHandler deleteItem.Click, AddressOf DeleteItemClick
        ' Stacks the three 26 px buttons vertically, 78 px plus margins, inside a 92 px tall
        ' panel.
        Dim itemActions As New FlowLayoutPanel With {.Width = 145, .Height = 92, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Margin = New Padding(4)}
        itemActions.Controls.Add(_calcularMediaButton)
        itemActions.Controls.Add(addItem)
        itemActions.Controls.Add(deleteItem)
        itemForm.Controls.Add(itemActions)

        _gridItens.Dock = DockStyle.Fill
        ConfigureGrid(_gridItens)
        bottom.Controls.Add(_gridItens, 1, 0)
        Return page
    End Function

    ''' <summary>
    ''' Captions given here are the names SelectCadastroTab matches, so renaming a page breaks every
    ''' shortcut that opens it. Produtores and Clientes share BuildPessoaTab and differ only by
    ''' caption and grid.
    ''' </summary>
    Private Function BuildCadastrosTab() As TabPage
        Dim page As New TabPage("Cadastros")
        ApplyScreenBackground(page)
        Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
        ' Stored before the pages are added, so the nested tab control is reachable for
        ' navigation.
        _cadastrosTabs = tabs
        tabs.TabPages.Add(BuildPessoaTab("Produtores", _gridProdutores))
        tabs.TabPages.Add(BuildPessoaTab("Clientes", _gridClientes))
        tabs.TabPages.Add(BuildVendedoresTab())
        tabs.TabPages.Add(BuildMotoristasTab())
        tabs.TabPages.Add(BuildVeiculosTab())
        tabs.TabPages.Add(BuildProdutosTab())
        tabs.TabPages.Add(BuildRemetentesTab())
        page.Controls.Add(tabs)
        Return page
    End Function

    Private Sub SelectVendedoresTab()
        ' Called by the constructor on first access to open the Vendedores registration page.
        SelectCadastroTab("Vendedores")
    End Sub

    ''' <summary>
    ''' Switches the main tabs to the page captioned exactly "Cadastros", then selects the first
    ''' nested page whose caption matches tabName ignoring case; "clientes" selects "Clientes". If
    ''' no nested page matches, the main tab still switches and the nested selection is left as it
    ''' was.
    ''' </summary>
    Private Sub SelectCadastroTab(tabName As String)
        ' Returns without doing anything if called before the main tabs or the Cadastros tabs
        ' exist.
        If _mainTabs Is Nothing OrElse _cadastrosTabs Is Nothing Then Return
        For Each page As TabPage In _mainTabs.TabPages
            If page.Text = "Cadastros" Then
                _mainTabs.SelectedTab = page
                Exit For
            End If
        Next
        For Each page As TabPage In _cadastrosTabs.TabPages
            ' OrdinalIgnoreCase compares character codes and ignores case, so callers need not
            ' match the caption's capitalization.
            If String.Equals(page.Text, tabName, StringComparison.OrdinalIgnoreCase) Then
                _cadastrosTabs.SelectedTab = page
                Exit For
            End If
        Next
    End Sub

End Class
