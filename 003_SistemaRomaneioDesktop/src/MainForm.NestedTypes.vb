' Partial class of the main window holding the sync-button handler and small nested helper classes
' that are wired to events of screen sections. Each helper keeps public references to its
' section's controls and usually to the owning MainForm. It validates input, calls the form's _db
' object, then refreshes the UI through RefreshAll. Save helpers follow one path: validate, format
' CPF/CNPJ, phone and CEP through MainForm helpers, insert, clear the boxes, refresh, then
' PrepareForNewCadastro. The acerto dialog shares one AcertoEditState between AcertoEditor and
' AcertoDialogContext. The layout helpers recompute widths and positions from the current panel
' width on each layout or resize event.
Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' The URL and token are saved before the push, so they persist even when the push fails. The
    ''' snapshot JSON is built from the machine name and the logged-in user. The API's return text
    ''' is recorded in the sync log and shown to the user. Any exception from saving, building or
    ''' pushing is logged as an error and shown as a warning. RefreshAll runs in Finally so the
    ''' screen shows the new sync state on both paths.
    ''' </summary>
    Private Async Sub SyncNowClick(sender As Object, e As EventArgs)
        Try
            _db.SaveSyncConfig(_syncApiUrl.Text, _syncApiToken.Text)
            Dim json = _db.BuildSyncSnapshotJson(Environment.MachineName, _usuarioNome)
            Dim client As New SyncClient()
            Dim retorno = Await client.PushSnapshotAsync(_syncApiUrl.Text, _syncApiToken.Text, json)
            _db.RegisterSyncSuccess("Snapshot enviado para API online", retorno)
            MessageBox.Show(retorno, "Sincronizacao", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            _db.RegisterSyncError("Falha ao sincronizar", ex.Message)
            MessageBox.Show(ex.Message, "Sincronizacao", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            RefreshAll()
        End Try
    End Sub

    ''' <summary>
    ''' Parameterless callback used by the deadline-label helpers and by AcertoEditor to notify
    ''' their owner.
    ''' </summary>
    Friend Delegate Sub VoidHandler()

    ''' <summary>
    ''' One handler can serve more than one kind of person record, because Tipo is passed unchanged
    ''' to both AddPessoa and DeleteCadastro. All control fields and Owner must be assigned before a
    ''' click arrives.
    ''' </summary>
    Friend NotInheritable Class CadastroPessoaHandler
        Public NomeBox As TextBox
        Public Tipo As String
        Public CpfCnpjBox As TextBox
        Public TelefoneBox As TextBox
        Public CepBox As TextBox
        Public CidadeCombo As ComboBox
        Public CreditoUpDown As NumericUpDown
        Public FundoRuralUpDown As NumericUpDown
        Public ObservacoesBox As TextBox
        Public PessoasGrid As DataGridView
        Public Owner As MainForm

        Friend Sub OnSaveClick(sender As Object, e As EventArgs)
            Save()
        End Sub

        ''' <summary>
        ''' A blank or whitespace name stops the save before any database call. If AddPessoa throws,
        ''' the error is shown and the method returns with every box still filled, so the user can
        ''' correct and retry. The boxes are cleared only after a successful insert. The credit and
        ''' fundo rural values go in as the raw decimals from the NumericUpDown controls.
        ''' </summary>
        Friend Sub Save()
            If String.IsNullOrWhiteSpace(NomeBox.Text) Then
                MessageBox.Show("Informe o nome.")
                Return
            End If
            Try
                Owner._db.AddPessoa(Tipo, NomeBox.Text, MainForm.FormatCpfCnpj(CpfCnpjBox.Text), MainForm.FormatTelefone(TelefoneBox.Text), MainForm.FormatCep(CepBox.Text), CidadeCombo.Text, CreditoUpDown.Value, FundoRuralUpDown.Value, ObservacoesBox.Text)
            Catch ex As Exception
                MessageBox.Show(String.Format("Erro ao salvar cadastro: {0}", ex.Message), "Cadastro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            NomeBox.Clear()
            CpfCnpjBox.Clear()
            TelefoneBox.Clear()
            CepBox.Clear()
            CidadeCombo.Text = ""
            ObservacoesBox.Clear()
            CreditoUpDown.Value = 0D
            FundoRuralUpDown.Value = 0D
            Owner.RefreshAll()
            ' Runs after RefreshAll so the grid already holds the new row when it is prepared for
            ' the next entry.
            MainForm.PrepareForNewCadastro(PessoasGrid, NomeBox)
        End Sub

        Friend Sub OnDeleteClick(sender As Object, e As EventArgs)
            Delete()
        End Sub

        ''' <summary>
        ''' SelectedId returning zero or a negative value counts as no selection. The delete runs
        ''' only on an explicit Yes, and the screen refreshes only in that branch.
        ''' </summary>
        Friend Sub Delete()
            Dim id As Integer = MainForm.SelectedId(PessoasGrid)
            If id <= 0 Then
                MessageBox.Show("Selecione um cadastro na lista.")
                Return
            End If
            If MessageBox.Show("Excluir este cadastro?", "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                Owner._db.DeleteCadastro(Tipo, id)
                Owner.RefreshAll()
            End If
        End Sub
    End Class

    Friend NotInheritable Class SellerFormState
        Public UsuarioBox As TextBox
        Public NomeBox As TextBox
        Public SenhaBox As TextBox
        Public CpfCnpjBox As TextBox
        Public Owner As MainForm

        Friend Sub OnSaveClick(sender As Object, e As EventArgs)
            Save()
        End Sub

        ''' <summary>
        ''' All three of usuario, nome and senha must be non-blank. CPF/CNPJ is optional and is
        ''' passed through FormatCpfCnpj. The boxes are cleared only if AddUsuario returns normally.
        ''' The grid used for the follow-up preparation is the owner's vendedores grid.
        ''' </summary>
        Friend Sub Save()
            If String.IsNullOrWhiteSpace(UsuarioBox.Text) OrElse String.IsNullOrWhiteSpace(NomeBox.Text) OrElse String.IsNullOrWhiteSpace(SenhaBox.Text) Then
                MessageBox.Show("Informe usuario, nome e senha.")
                Return
            End If
            Owner._db.AddUsuario(UsuarioBox.Text, NomeBox.Text, MainForm.FormatCpfCnpj(CpfCnpjBox.Text), SenhaBox.Text)
            UsuarioBox.Clear()
            NomeBox.Clear()
            CpfCnpjBox.Clear()
            SenhaBox.Clear()
            Owner.RefreshAll()
            MainForm.PrepareForNewCadastro(Owner._gridVendedores, UsuarioBox)
        End Sub
    End Class

    Friend NotInheritable Class ProductFormState
        Public ProdutoBox As TextBox
        Public QuantidadeEstoqueUpDown As NumericUpDown
        Public ObservacoesBox As TextBox
        Public Owner As MainForm

        Friend Sub OnSaveClick(sender As Object, e As EventArgs)
            Save()
        End Sub

        ''' <summary>
        ''' Only the product name is required. The stock quantity may be zero. On an AddProduto
        ''' exception the error is shown and the fields are kept.
        ''' </summary>
        Friend Sub Save()
            If String.IsNullOrWhiteSpace(ProdutoBox.Text) Then
                MessageBox.Show("Informe o produto/sacaria.")
                Return
            End If
            Try
                Owner._db.AddProduto(ProdutoBox.Text, QuantidadeEstoqueUpDown.Value, ObservacoesBox.Text)
            Catch ex As Exception
                MessageBox.Show(String.Format("Erro ao salvar produto: {0}", ex.Message), "Produto", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            ProdutoBox.Clear()
            QuantidadeEstoqueUpDown.Value = 0D
            ObservacoesBox.Clear()
            Owner.RefreshAll()
            MainForm.PrepareForNewCadastro(Owner._gridProdutos, ProdutoBox)
        End Sub
    End Class

    Friend NotInheritable Class DriverFormState
        Public NomeBox As TextBox
        Public CpfCnpjBox As TextBox
        Public CnhBox As TextBox
        Public CategoriaCombo As ComboBox
        Public TelefoneBox As TextBox
        Public CepBox As TextBox
        Public CidadeCombo As ComboBox
        Public ObservacoesBox As TextBox
        Public Owner As MainForm

        Friend Sub OnSaveClick(sender As Object, e As EventArgs)
            Save()
        End Sub

        ''' <summary>
        ''' Only the driver name is required. The CNH and category text go to AddMotorista
        ''' unformatted, while CPF/CNPJ, phone and CEP are formatted first.
        ''' </summary>
        Friend Sub Save()
            If String.IsNullOrWhiteSpace(NomeBox.Text) Then
                MessageBox.Show("Informe o nome do motorista.")
                Return
            End If
            Owner._db.AddMotorista(NomeBox.Text, MainForm.FormatCpfCnpj(CpfCnpjBox.Text), CnhBox.Text, CategoriaCombo.Text, MainForm.FormatTelefone(TelefoneBox.Text), MainForm.FormatCep(CepBox.Text), CidadeCombo.Text, ObservacoesBox.Text)
            NomeBox.Clear()
            CpfCnpjBox.Clear()
            CnhBox.Clear()
            ' Resets the category to the first entry rather than blank, so the combo must hold at
            ' least one item or this assignment throws.
            CategoriaCombo.SelectedIndex = 0
            TelefoneBox.Clear()
            CepBox.Clear()
            CidadeCombo.Text = ""
            ObservacoesBox.Clear()
            Owner.RefreshAll()
            MainForm.PrepareForNewCadastro(Owner._gridMotoristas, NomeBox)
        End Sub
    End Class

    Friend NotInheritable Class VehicleFormState
        Public PlacaBox As TextBox
        Public ModeloBox As TextBox
        Public FreteiroNomeBox As TextBox
        Public FreteiroCpfCnpjBox As TextBox
        Public TelefoneBox As TextBox
        Public FreteiroCidadeCombo As ComboBox
        Public FreteiroPixBox As TextBox
        Public FreteiroBancoBox As TextBox
        Public ObservacoesBox As TextBox
        Public Owner As MainForm

        Friend Sub OnSaveClick(sender As Object, e As EventArgs)
            Save()
        End Sub

        ''' <summary>
        ''' The plate is the only required field. The freteiro's PIX and bank text are stored as
        ''' typed.
        ''' </summary>
        Friend Sub Save()
            If String.IsNullOrWhiteSpace(PlacaBox.Text) Then
                MessageBox.Show("Informe a placa do veiculo.")
                Return
            End If
            Owner._db.AddVeiculo(PlacaBox.Text, ModeloBox.Text, FreteiroNomeBox.Text, MainForm.FormatCpfCnpj(FreteiroCpfCnpjBox.Text), MainForm.FormatTelefone(TelefoneBox.Text), FreteiroCidadeCombo.Text, FreteiroPixBox.Text, FreteiroBancoBox.Text, ObservacoesBox.Text)
            PlacaBox.Clear()
            ModeloBox.Clear()
            FreteiroNomeBox.Clear()
            FreteiroCpfCnpjBox.Clear()
            TelefoneBox.Clear()
            FreteiroCidadeCombo.Text = ""
            FreteiroPixBox.Clear()
            FreteiroBancoBox.Clear()
            ObservacoesBox.Clear()
            Owner.RefreshAll()
            MainForm.PrepareForNewCadastro(Owner._gridVeiculos, PlacaBox)
        End Sub
    End Class

    Friend NotInheritable Class PartItensResizer
        Public ItensPanel As FlowLayoutPanel
        Public Owner As MainForm

        ''' <summary>
        ''' Copies only the panel reference from other. A Nothing argument leaves every field unset.
        ''' </summary>
        Public Sub New(other As PartItensResizer)
            If other IsNot Nothing Then
                ItensPanel = other.ItensPanel
            End If
        End Sub

        Friend Sub OnResize(sender As Object, e As EventArgs)
            ApplyWidth()
        End Sub

        ''' <summary>
        ''' Keeps the items grid 16 px narrower than the panel's client area but never below 728 px.
        ''' For example, a client width of 1000 gives 984, while 600 gives 584, which is raised to
        ''' 728.
        ''' </summary>
        Friend Sub ApplyWidth()
            Owner._gridPartItens.Width = Math.Max(728, ItensPanel.ClientSize.Width - 16)
        End Sub
    End Class

    Friend NotInheritable Class ReportFilterHandlers
        Public LabelsCheckedList As CheckedListBox
        Public DataInicialPicker As DateTimePicker
        Public DataFinalPicker As DateTimePicker
        Public ClienteCombo As ComboBox
        Public ProdutorCombo As ComboBox
        Public Owner As MainForm

        Public Sub New(other As ReportFilterHandlers)
            If other IsNot Nothing Then
                LabelsCheckedList = other.LabelsCheckedList
                DataInicialPicker = other.DataInicialPicker
                DataFinalPicker = other.DataFinalPicker
                ClienteCombo = other.ClienteCombo
                ProdutorCombo = other.ProdutorCombo
            End If
        End Sub

        Friend Sub OnCustomReportClick(sender As Object, e As EventArgs)
            ShowCustomReport()
        End Sub

        ''' <summary>
        ''' Every checked item is turned into a label string in the list's display order. With none
        ''' checked, the user is told and no report is built. An empty string is passed as the
        ''' second argument. Only the date part of each picker is used, and no date-order check is
        ''' made here.
        ''' </summary>
        Friend Sub ShowCustomReport()
            Dim labels As New List(Of String)()
            For Each item As Object In LabelsCheckedList.CheckedItems
                labels.Add(Convert.ToString(item))
            Next
            If labels.Count = 0 Then
                MessageBox.Show("Selecione pelo menos um label para o relatorio.", "Relatorio personalizado", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Owner._reportText.Text = Owner._db.BuildCustomReport(labels, "", DataInicialPicker.Value.Date, DataFinalPicker.Value.Date)
        End Sub

        Friend Sub OnSaldoClick(sender As Object, e As EventArgs)
            ShowSaldoProdutorVendedor()
        End Sub

        ''' <summary>
        ''' Builds the saldo report for the picked period as is; unlike the cliente and produtor
        ''' reports, it runs no selection or date-order validation.
        ''' </summary>
        Friend Sub ShowSaldoProdutorVendedor()
            Owner._reportText.Text = Owner._db.BuildSaldoProdutoresVendedorReport(DataInicialPicker.Value.Date, DataFinalPicker.Value.Date)
        End Sub

        Friend Sub OnClienteClick(sender As Object, e As EventArgs)
            ShowClienteReport()
        End Sub

        ''' <summary>
        ''' With no selection, Convert.ToString yields an empty string, so the blank check catches
        ''' it. The dates are compared without time, so equal dates pass and give a one-day period.
        ''' For example, initial 10/05 with final 09/05 is rejected and focus returns to the initial
        ''' picker.
        ''' </summary>
        Friend Sub ShowClienteReport()
            If String.IsNullOrWhiteSpace(Convert.ToString(ClienteCombo.SelectedItem)) Then
                MessageBox.Show("Selecione o cliente.", "Relatorio do cliente", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ClienteCombo.Focus()
                Return
            End If
            If DateTime.Compare(DataInicialPicker.Value.Date, DataFinalPicker.Value.Date) > 0 Then
                MessageBox.Show("A data inicial nao pode ser posterior a data final.", "Relatorio do cliente", MessageBoxButtons.OK, MessageBoxIcon.Information)
                DataInicialPicker.Focus()
                Return
            End If
            Owner._reportText.Text = Owner._db.BuildClientePeriodoReport(Convert.ToString(ClienteCombo.SelectedItem), DataInicialPicker.Value.Date, DataFinalPicker.Value.Date)
        End Sub

        Friend Sub OnProdutorClick(sender As Object, e As EventArgs)
            ShowProdutorReport()
        End Sub

        ''' <summary>
        ''' Follows the same checks as the cliente report, but with the produtor combo. The selected
        ''' item's text is passed as the produtor name.
        ''' </summary>
        Friend Sub ShowProdutorReport()
            If String.IsNullOrWhiteSpace(Convert.ToString(ProdutorCombo.SelectedItem)) Then
                MessageBox.Show("Selecione o produtor.", "Relatorio do produtor", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ProdutorCombo.Focus()
                Return
            End If
            If DateTime.Compare(DataInicialPicker.Value.Date, DataFinalPicker.Value.Date) > 0 Then
                MessageBox.Show("A data inicial nao pode ser posterior a data final.", "Relatorio do produtor", MessageBoxButtons.OK, MessageBoxIcon.Information)
                DataInicialPicker.Focus()
                Return
            End If
            Owner._reportText.Text = Owner._db.BuildProdutorPeriodoReport(Convert.ToString(ProdutorCombo.SelectedItem), DataInicialPicker.Value.Date, DataFinalPicker.Value.Date)
        End Sub
    End Class

    ''' <summary>
    ''' UpdateLabel and the text-changed path are separate: OnTextChanged only raises OnUpdated and
    ''' does not itself rewrite the label.
    ''' </summary>
    Friend NotInheritable Class DeadlineLabelUpdater
        Public PrazoCombo As ComboBox
        Public PrazoLabel As Label
        Public OnUpdated As VoidHandler

        ''' <summary>
        ''' The trimmed combo text must parse as a non-negative integer number of days. For example,
        ''' "30" shows today plus 30 days as dd/MM/yyyy. Text such as "-5", "abc" or an empty string
        ''' clears the label.
        ''' </summary>
        Friend Sub UpdateLabel()
            Dim dias As Integer
            If Integer.TryParse(PrazoCombo.Text.Trim(), dias) AndAlso dias >= 0 Then
                PrazoLabel.Text = DateTime.Today.AddDays(dias).ToString("dd/MM/yyyy")
                Return
            End If
            PrazoLabel.Text = ""
        End Sub

        Friend Sub OnTextChanged(sender As Object, e As EventArgs)
            RaiseUpdated()
        End Sub

        ''' <summary>
        ''' OnUpdated must be assigned before the combo text changes, otherwise this Invoke throws
        ''' on Nothing.
        ''' </summary>
        Friend Sub RaiseUpdated()
            OnUpdated.Invoke()
        End Sub
    End Class

    ''' <summary>
    ''' Shared state of one acerto edit dialog: the acerto data, the editable items table and the
    ''' romaneio id. AcertoEditor reads it through its Parent's Context.
    ''' </summary>
    Friend NotInheritable Class AcertoEditState
        Public AcertoInfo As ParticularInfo
        Public ItensTable As DataTable
        Public RomaneioId As Integer
        Public Owner As MainForm

        ''' <summary>
        ''' Copies the three data references, so the copy shares the same DataTable, while Owner is
        ''' left unset.
        ''' </summary>
        Public Sub New(other As AcertoEditState)
            If other IsNot Nothing Then
                AcertoInfo = other.AcertoInfo
                ItensTable = other.ItensTable
                RomaneioId = other.RomaneioId
            End If
        End Sub
    End Class

    Friend NotInheritable Class AcertoEditor
        Public TotalLabel As Label
        Public PreviewBox As RichTextBox
        Public ItensGrid As DataGridView
        Public OnCompleted As VoidHandler
        Public Parent As AcertoDialogContext

        Public Sub New(other As AcertoEditor)
            If other IsNot Nothing Then
                TotalLabel = other.TotalLabel
                PreviewBox = other.PreviewBox
                ItensGrid = other.ItensGrid
                OnCompleted = other.OnCompleted
            End If
        End Sub

        ''' <summary>
        ''' Recomputes the total label and the text preview from the shared acerto info and the
        ''' items table, using the owner form.
        ''' </summary>
        Friend Sub RefreshPreview()
            Parent.Context.Owner.RefreshAcertoParticularPreview(Parent.Context.AcertoInfo, Parent.Context.ItensTable, TotalLabel, PreviewBox)
        End Sub

        Friend Sub OnCellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
            UpdateTotals()
        End Sub

        ''' <summary>
        ''' Recomputes the grid totals first, then notifies through OnCompleted, which must be
        ''' assigned.
        ''' </summary>
        Friend Sub UpdateTotals()
            MainForm.AtualizarTotaisGridAcerto(ItensGrid)
            OnCompleted.Invoke()
        End Sub

        Friend Sub OnSaveClick(sender As Object, e As EventArgs)
            SaveItens()
        End Sub

        ''' <summary>
        ''' EndEdit commits the cell still being edited into the bound table, so its value is
        ''' included in the save. Each row is mapped to a RomaneioItemInfo and updated by its Id,
        ''' then the acerto is finalized. The first exception stops the loop, shows a warning and
        ''' keeps the dialog open. Only a full success closes the dialog with OK.
        ''' </summary>
        Friend Sub SaveItens()
            ItensGrid.EndEdit()
            Try
                For Each row As DataRow In Parent.Context.ItensTable.Rows
                    Dim itemId As Integer = Convert.ToInt32(row("Id"))
                    ' The grid column TipoSacaria feeds the TipoEmbalagem property. Numeric
                    ' columns are read through DecimalFromRow rather than converted directly.
                    Dim item As New RomaneioItemInfo() With {
                        .RomaneioId = Parent.Context.RomaneioId,
                        .Lote = Convert.ToString(row("Lote")),
                        .Produtor = Convert.ToString(row("Produtor")),
                        .Variedade = Convert.ToString(row("Variedade")),
                        .Classificacao = Convert.ToString(row("Classificacao")),
                        .TipoEmbalagem = Convert.ToString(row("TipoSacaria")),
                        .Quantidade = MainForm.DecimalFromRow(row, "Quantidade"),
                        .PesoUnitarioKg = MainForm.DecimalFromRow(row, "PesoUnitarioKg"),
                        .ValorQuantidade = MainForm.DecimalFromRow(row, "ValorQuantidade"),
                        .Observacoes = Convert.ToString(row("Observacoes"))
                    }
                    Parent.Context.Owner._db.UpdateParticularItem(itemId, item)
                Next
                Parent.Context.Owner._db.FinalizarAcertoParticularEmitido(Parent.Context.RomaneioId)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Itens do acerto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End Try
            Parent.DialogForm.DialogResult = System.Windows.Forms.DialogResult.OK
            Parent.DialogForm.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Ties the dialog window to its shared AcertoEditState. Cancel closes it with
    ''' DialogResult.Cancel, so the caller can tell a cancel apart from the OK set by SaveItens.
    ''' </summary>
    Friend NotInheritable Class AcertoDialogContext
        Public DialogForm As Form
        Public Context As AcertoEditState

        ''' <summary>
        ''' Copies only the dialog form reference. Context must be assigned separately.
        ''' </summary>
        Public Sub New(other As AcertoDialogContext)
            If other IsNot Nothing Then
                DialogForm = other.DialogForm
            End If
        End Sub

        Friend Sub OnCancelClick(sender As Object, e As EventArgs)
            Cancel()
        End Sub

        Friend Sub Cancel()
            DialogForm.DialogResult = System.Windows.Forms.DialogResult.Cancel
            DialogForm.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Behaves the same as DeadlineLabelUpdater, with the same non-negative day rule and dd/MM/yyyy
    ''' format. It too requires OnUpdated to be set before text changes.
    ''' </summary>
    Friend NotInheritable Class DeadlineLabelDialog
        Public PrazoCombo As ComboBox
        Public PrazoLabel As Label
        Public OnUpdated As VoidHandler

        Friend Sub UpdateLabel()
            Dim dias As Integer
            If Integer.TryParse(PrazoCombo.Text.Trim(), dias) AndAlso dias >= 0 Then
                PrazoLabel.Text = DateTime.Today.AddDays(dias).ToString("dd/MM/yyyy")
                Return
            End If
            PrazoLabel.Text = ""
        End Sub

        Friend Sub OnTextChanged(sender As Object, e As EventArgs)
            RaiseUpdated()
        End Sub

        Friend Sub RaiseUpdated()
            OnUpdated.Invoke()
        End Sub
    End Class

    Friend NotInheritable Class ButtonPositioner
        Public Button As Button
        Public Layout As LabelSizer

        Friend Sub OnLayout(sender As Object, e As EventArgs)
            PositionButton()
        End Sub

        ''' <summary>
        ''' Pins the button 24 px from the right edge of the LabelSizer's panel, at the top. For
        ''' example, a 300 px panel puts it at x 276, and panels narrower than 24 px clamp it to x
        ''' 0.
        ''' </summary>
        Friend Sub PositionButton()
            Button.Location = New Point(Math.Max(0, Layout.Panel.Width - 24), 0)
        End Sub
    End Class

    Friend NotInheritable Class LabelSizer
        Public Panel As Panel
        Public Label As Label
        Public OnChanged As Action
        Public Target As Control
        Public MaxWidth As Integer

        Friend Sub OnLayout(sender As Object, e As EventArgs)
            ApplyLayout()
        End Sub

        ''' <summary>
        ''' When OnChanged is set, the label leaves 24 px at the right for the button. The target is
        ''' sized to the panel minus 8, at least 40 and at most MaxWidth, then centered with integer
        ''' division at y 35. For example, a 300 px panel with MaxWidth 200 gives width 200 at x 50.
        ''' A 30 px panel gives width 40, with x clamped from -5 to 0.
        ''' </summary>
        Friend Sub ApplyLayout()
            Label.Width = If(OnChanged Is Nothing, Panel.Width, Math.Max(0, Panel.Width - 24))
            Target.Width = Math.Min(MaxWidth, Math.Max(40, Panel.Width - 8))
            Target.Location = New Point(Math.Max(0, (Panel.Width - Target.Width) \ 2), 35)
        End Sub
    End Class

    Friend NotInheritable Class ButtonRightAligner
        Public Button As Button
        Public Layout As CenteredControlLayout

        Friend Sub OnLayout(sender As Object, e As EventArgs)
            PositionButton()
        End Sub

        ''' <summary>
        ''' Uses the same 24 px right-edge rule as ButtonPositioner, but reads the panel from a
        ''' CenteredControlLayout.
        ''' </summary>
        Friend Sub PositionButton()
            Button.Location = New Point(Math.Max(0, Layout.Panel.Width - 24), 0)
        End Sub
    End Class

    Friend NotInheritable Class CenteredControlLayout
        Public Panel As Panel
        Public Label As Label
        Public OnChanged As Action
        Public Target As Control

        Friend Sub OnLayout(sender As Object, e As EventArgs)
            ApplyLayout()
        End Sub

        ''' <summary>
        ''' Unlike LabelSizer, this keeps the target's own width and only centers it horizontally at
        ''' y 18. A target wider than the panel is placed at x 0.
        ''' </summary>
        Friend Sub ApplyLayout()
            Label.Width = If(OnChanged Is Nothing, Panel.Width, Math.Max(0, Panel.Width - 24))
            Target.Location = New Point(Math.Max(0, (Panel.Width - Target.Width) \ 2), 18)
        End Sub
    End Class

    ''' <summary>
    ''' Adapts a parameterless Action to a Click event signature. OnInvoke must be set before the
    ''' first click.
    ''' </summary>
    Friend NotInheritable Class ActionInvoker
        Public OnInvoke As Action

        Friend Sub OnClick(sender As Object, e As EventArgs)
            Invoke()
        End Sub

        Friend Sub Invoke()
            OnInvoke.Invoke()
        End Sub
    End Class

    Friend NotInheritable Class CenteredControlAligner
        Public Target As Control
        Public Panel As Panel

        Friend Sub OnLayout(sender As Object, e As EventArgs)
            Align()
        End Sub

        ''' <summary>
        ''' Centers the target horizontally at y 24 using integer division. The result is clamped at
        ''' x 0 when the target is wider than the panel.
        ''' </summary>
        Friend Sub Align()
            Target.Location = New Point(Math.Max(0, (Panel.Width - Target.Width) \ 2), 24)
        End Sub
    End Class

End Class
