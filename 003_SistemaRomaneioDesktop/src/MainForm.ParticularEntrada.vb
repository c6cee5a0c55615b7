' Runs the particular entry screen and several settings actions: it resets, fills and previews the
' particular form, and it saves the sender registration and logo, the sync settings, database
' backups and restores, and PDF exports. Shared state ties the entry methods together:
' _particularRomaneioId is set by OpenParticularForEditing and cleared to 0 by
' StartNewParticularEntry, and any value of 0 or less makes the preview and item grid fall back to
' an empty state. BuildParticularInfoFromEntry merges the stored record with the current form
' values, and RefreshParticularEntryPreview turns that merge into totals and report text. Leave
' handlers and the Format* helpers put CPF/CNPJ, phone and CEP values into one shape before they
' are saved. The shared factory and layout helpers build the boxes, buttons and labelled field
' holders.
Partial Public Class MainForm
    Inherits Form

    Private Sub StartNewParticularEntry()
        ' Zero is the "no romaneio open" sentinel, so the grid and preview refreshes at the end of
        ' this method show their empty state instead of loading a record.
        _particularRomaneioId = 0
        _partOpenedFromAcerto = False

        If _mainTabs IsNot Nothing Then
            ' The tab is found by its caption, compared without regard to case. If no page is
            ' captioned "Particular", the current tab stays selected and the form is still reset.
            For Each page As TabPage In _mainTabs.TabPages
                If String.Equals(page.Text, "Particular", StringComparison.OrdinalIgnoreCase) Then
                    _mainTabs.SelectedTab = page
                    Exit For
                End If
            Next
        End If

        If _partData IsNot Nothing Then _partData.Value = Date.Today
        If _partCliente IsNot Nothing Then _partCliente.Text = ""
        If _partClienteCidade IsNot Nothing Then _partClienteCidade.Clear()
        If _partClienteUf IsNot Nothing Then _partClienteUf.Clear()
        If _partMotorista IsNot Nothing Then _partMotorista.Text = ""
        If _partMotoristaCpf IsNot Nothing Then _partMotoristaCpf.Clear()
        If _partPlaca IsNot Nothing Then _partPlaca.Text = ""
        If _partMotoristaCidade IsNot Nothing Then _partMotoristaCidade.Clear()
        If _partMotoristaUf IsNot Nothing Then _partMotoristaUf.Clear()
        If _partTransportadora IsNot Nothing Then _partTransportadora.Clear()
        If _partPedidoNota IsNot Nothing Then _partPedidoNota.Clear()
        If _partFrete IsNot Nothing Then _partFrete.Value = 0
        If _partNotaFiscal IsNot Nothing Then _partNotaFiscal.Value = 0
        ' These flag captions are the same defaults that BuildParticularInfoFromEntry falls back
        ' to, so a fresh form and a blank flag produce the same value.
        If _partFundoRuralFlag IsNot Nothing Then _partFundoRuralFlag.Text = "Sem fundo rural"
        If _partBatataPostaFlag IsNot Nothing Then _partBatataPostaFlag.Text = "Batata nao posta"
        ' The order matters: fields are cleared first, then RefreshParticularItemsGrid runs with
        ' id 0, which sets the DataSource to Nothing and disables the modify button, and last the
        ' preview shows the zeroed totals text.
        ClearParticularItemFields()
        RefreshParticularItemsGrid()
        If _gridPartItens IsNot Nothing Then _gridPartItens.ClearSelection()
        RefreshParticularEntryPreview()
    End Sub

    Private Sub ClearParticularItemFields()
        If _partItemProdutor IsNot Nothing Then _partItemProdutor.Text = ""
        If _partItemClassificacao IsNot Nothing Then _partItemClassificacao.Text = ""
        If _partItemVariedade IsNot Nothing Then _partItemVariedade.Text = ""
        ' Tipo goes back to "SC-50" instead of blank. The peso and total refreshes below then
        ' recompute their derived values from the zeroed inputs, so no value from the previous
        ' item remains.
        If _partItemTipo IsNot Nothing Then _partItemTipo.Text = "SC-50"
        If _partItemSacaria IsNot Nothing Then _partItemSacaria.Text = ""
        If _partItemQuantidade IsNot Nothing Then _partItemQuantidade.Value = 0
        If _partItemValorUnitario IsNot Nothing Then _partItemValorUnitario.Value = 0
        If _partItemTotal IsNot Nothing Then _partItemTotal.Value = 0
        RefreshParticularItemPeso()
        RefreshParticularItemTotal()
    End Sub

    Private Sub LoadParticularClienteCadastro()
        If _partCliente Is Nothing OrElse String.IsNullOrWhiteSpace(_partCliente.Text) Then
            Return
        End If

        ' The lookup is by the typed name. If the result has neither a city nor a UF, it is
        ' treated as no registration and the user's input is left unchanged.
        Dim info As ParticularInfo = _db.GetClienteParticularInfo(_partCliente.Text)
        If String.IsNullOrWhiteSpace(info.ClienteCidade) AndAlso String.IsNullOrWhiteSpace(info.ClienteUf) Then
            Return
        End If

        ' The name is replaced with the stored spelling as well, so a case or spacing difference
        ' in what was typed is normalised to the registered value.
        _partCliente.Text = info.Cliente
        _partClienteCidade.Text = info.ClienteCidade
        _partClienteUf.Text = info.ClienteUf
        RefreshParticularEntryPreview()
    End Sub

    Private Sub LoadParticularMotoristaCadastro()
        If _partMotorista Is Nothing OrElse String.IsNullOrWhiteSpace(_partMotorista.Text) Then
            Return
        End If

        Dim info As ParticularInfo = _db.GetMotoristaParticularInfo(_partMotorista.Text)
        ' The fields are filled only when at least one of CPF, city or UF is known. Placa is never
        ' loaded here and keeps what the user typed.
        If String.IsNullOrWhiteSpace(info.MotoristaCpf) AndAlso
           String.IsNullOrWhiteSpace(info.MotoristaCidade) AndAlso
           String.IsNullOrWhiteSpace(info.MotoristaUf) Then
            Return
        End If

        _partMotorista.Text = info.Motorista
        _partMotoristaCpf.Text = info.MotoristaCpf
        _partMotoristaCidade.Text = info.MotoristaCidade
        _partMotoristaUf.Text = info.MotoristaUf
        RefreshParticularEntryPreview()
    End Sub

    Private Function BuildParticularInfoFromEntry(romaneioId As Integer) As ParticularInfo
        ' The method starts from the stored record, so values the form does not hold, such as the
        ' totals used by the preview, come from the database. Every field the form does hold is
        ' then overwritten with its live value.
        Dim info As ParticularInfo = _db.GetParticularInfo(romaneioId)
        ' A blank seller on the stored record takes the logged-in user's name. A seller that is
        ' already stored is kept.
        If String.IsNullOrWhiteSpace(info.Vendedor) Then info.Vendedor = _usuarioNome
        info.Data = If(_partData Is Nothing, Date.Today, _partData.Value.Date)
        info.Cliente = If(_partCliente Is Nothing, "", _partCliente.Text)
        info.ClienteCidade = If(_partClienteCidade Is Nothing, "", _partClienteCidade.Text)
        info.ClienteUf = If(_partClienteUf Is Nothing, "", _partClienteUf.Text)
        info.Motorista = If(_partMotorista Is Nothing, "", _partMotorista.Text)
        ' The CPF is normalised here as well as in the Leave handler, so text that never lost
        ' focus is still formatted. For example, "12345678901" becomes "123.456.789-01".
        info.MotoristaCpf = If(_partMotoristaCpf Is Nothing, "", FormatCpfCnpj(_partMotoristaCpf.Text))
        info.Placa = If(_partPlaca Is Nothing, "", _partPlaca.Text)
        info.MotoristaCidade = If(_partMotoristaCidade Is Nothing, "", _partMotoristaCidade.Text)
        info.MotoristaUf = If(_partMotoristaUf Is Nothing, "", _partMotoristaUf.Text)
        info.Transportadora = If(_partTransportadora Is Nothing, "", _partTransportadora.Text)
        info.PedidoNota = If(_partPedidoNota Is Nothing, "", _partPedidoNota.Text)
        info.ValorFrete = If(_partFrete Is Nothing, 0D, _partFrete.Value)
        info.ValorNotaFiscal = If(_partNotaFiscal Is Nothing, 0D, _partNotaFiscal.Value)
        ' A missing control or whitespace-only text falls back to the default caption, so the flag
        ' is never empty in the returned info.
        info.FundoRuralFlag = If(_partFundoRuralFlag Is Nothing OrElse String.IsNullOrWhiteSpace(_partFundoRuralFlag.Text), "Sem fundo rural", _partFundoRuralFlag.Text)
        info.BatataPostaFlag = If(_partBatataPostaFlag Is Nothing OrElse String.IsNullOrWhiteSpace(_partBatataPostaFlag.Text), "Batata nao posta", _partBatataPostaFlag.Text)
        Return info
    End Function

    Private Sub RefreshParticularEntryPreview()
        If _partPreview Is Nothing OrElse _partTotalLabel Is Nothing Then
            Return
        End If

        ' With no romaneio open, the label gets literal zero text with "R$" and comma decimals. It
        ' does not use the culture formatting applied below.
        If _particularRomaneioId <= 0 Then
            _partPreview.Clear()
            _partTotalLabel.Text = "Sacos: 0,00" & Environment.NewLine & "Frete total: R$ 0,00" & Environment.NewLine & "Itens: R$ 0,00" & Environment.NewLine & "Total: R$ 0,00"
            Return
        End If

        Dim info As ParticularInfo = BuildParticularInfoFromEntry(_particularRomaneioId)
        ' N2 and C2 follow the current culture. Under pt-BR, for example, a TotalSacos of 1234.5
        ' shows as "1.234,50" and a TotalGeral of 980 shows as "R$ 980,00".
        _partTotalLabel.Text = $"Sacos: {info.TotalSacos:N2}" & Environment.NewLine &
                                $"Frete total: {info.TotalFrete:C2}" & Environment.NewLine &
                                $"Itens: {info.TotalItens:C2}" & Environment.NewLine &
                                $"Total: {info.TotalGeral:C2}"
        ' _printRemetente is only ever "", so the preview takes the first active sender.
        _partPreview.Text = _db.BuildParticularReport(info, _printRemetente)
    End Sub

    Private Sub RefreshParticularItemsGrid()
        If _gridPartItens Is Nothing Then
            Return
        End If

        If _particularRomaneioId <= 0 Then
            _gridPartItens.DataSource = Nothing
            If _partModificarItemButton IsNot Nothing Then _partModificarItemButton.Enabled = False
            Return
        End If

        ' The item table is reloaded from the database on every call, so unsaved grid edits cannot
        ' exist. FormatMoneyColumns runs after binding because the columns exist only once the
        ' DataSource is set.
        _gridPartItens.DataSource = _db.GetItensTable(_particularRomaneioId)
        FormatMoneyColumns(_gridPartItens)
        ' When the romaneio has items, the first row is selected and copied into the item fields.
        ' Any partly typed item is therefore overwritten, and the modify button is enabled only
        ' when a row exists.
        If _gridPartItens.Rows.Count > 0 Then
            _gridPartItens.ClearSelection()
            _gridPartItens.Rows(0).Selected = True
            LoadSelectedParticularItemIntoFields()
            If _partModificarItemButton IsNot Nothing Then _partModificarItemButton.Enabled = True
        ElseIf _partModificarItemButton IsNot Nothing Then
            _partModificarItemButton.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when there is no selection or the value does not parse as an integer. This matches
    ''' the 0 sentinel used for _particularRomaneioId.
    ''' </summary>
    Private Shared Function SelectedParticularId(combo As ComboBox) As Integer
        If combo Is Nothing OrElse combo.SelectedValue Is Nothing Then
            Return 0
        End If

        Dim id As Integer
        If Integer.TryParse(Convert.ToString(combo.SelectedValue), id) Then
            Return id
        End If

        Return 0
    End Function

    Private Sub OpenSelectedParticular(combo As ComboBox, Optional fromAcerto As Boolean = False)
        If combo Is Nothing OrElse combo.SelectedValue Is Nothing Then
            MessageBox.Show("Selecione um particular.")
            Return
        End If

        Dim id As Integer
        ' The value is converted to a string and parsed, so it works whether the combo's
        ' ValueMember yields an integer or text. Zero and negative ids are rejected with a
        ' message.
        If Not Integer.TryParse(Convert.ToString(combo.SelectedValue), id) OrElse id <= 0 Then
            MessageBox.Show("Selecione um particular valido.")
            Return
        End If

        OpenParticularForEditing(id, fromAcerto)
    End Sub

    Private Sub OpenParticularForEditing(romaneioId As Integer, Optional fromAcerto As Boolean = False)
        If romaneioId <= 0 Then
            MessageBox.Show("Selecione um particular valido.")
            Return
        End If

        ' The id and origin flag must be set before RefreshAll so that the refresh sees the newly
        ' opened romaneio. The entry fields are loaded only after the tab switch.
        _particularRomaneioId = romaneioId
        _partOpenedFromAcerto = fromAcerto
        RefreshAll()

        If _mainTabs IsNot Nothing AndAlso _mainTabs.TabPages.Count > 0 Then
            ' The tab is chosen by index 0, not by caption as StartNewParticularEntry does, so
            ' this relies on the entry tab being the first page.
            _mainTabs.SelectedIndex = 0
        End If
        LoadParticularEntryFields()
    End Sub

    Private Sub SelectFluxoAcertosTab()
        SelectFluxoTab("Acertos")
    End Sub

    Private Sub SelectFluxoTab(tabName As String)
        If _mainTabs IsNot Nothing Then
            ' The outer "Fluxo caixa" tab is selected first so that the inner tab becomes visible.
            ' If tabName matches no inner page, only the outer switch takes effect.
            For Each page As TabPage In _mainTabs.TabPages
                If String.Equals(page.Text, "Fluxo caixa", StringComparison.OrdinalIgnoreCase) Then
                    _mainTabs.SelectedTab = page
                    Exit For
                End If
            Next
        End If

        If _fluxoTabs Is Nothing Then
            Return
        End If

        For Each page As TabPage In _fluxoTabs.TabPages
            If String.Equals(page.Text, tabName, StringComparison.OrdinalIgnoreCase) Then
                _fluxoTabs.SelectedTab = page
                Return
            End If
        Next
    End Sub

    Private Sub SelectEmpresaLogoClick(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog()
            dialog.Filter = "Imagens (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp"
            If dialog.ShowDialog() <> DialogResult.OK Then Return
            Dim extension As String = IO.Path.GetExtension(dialog.FileName)
            Dim destinationDirectory As String = IO.Path.Combine(_db.DataDirectory, "Remetentes")
            IO.Directory.CreateDirectory(destinationDirectory)
            ' The name carries a timestamp to the second, keeping earlier logos. The True flag on
            ' Copy overwrites only when two logos are picked within the same second.
            Dim destinationPath As String = IO.Path.Combine(destinationDirectory, $"logo-remetente-{DateTime.Now:yyyyMMddHHmmss}{extension.ToLowerInvariant()}")
            IO.File.Copy(dialog.FileName, destinationPath, True)
            _empLogoPath.Text = destinationPath
            LoadEmpresaLogoPreview(destinationPath)
        End Using
    End Sub

    Private Sub SaveEmpresaClick(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(_empNome.Text) Then
            MessageBox.Show("Informe o nome do remetente.")
            Return
        End If

        ' Only one active sender may exist. A second save is refused until the current one is
        ' deleted, so this handler never updates an existing sender.
        If _db.HasActiveRemetente() Then
            MessageBox.Show("Ja existe um remetente cadastrado. Exclua o remetente atual antes de cadastrar um novo.", "Remetente", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Document, phone and CEP pass through the same formatters as the Leave handlers, so
        ' stored values share one layout even if the boxes never lost focus.
        Dim info As New EmpresaInfo With {
            .Nome = _empNome.Text,
            .Documento = FormatCpfCnpj(_empDocumento.Text),
            .Telefone = FormatTelefone(_empTelefone.Text),
            .Cep = FormatCep(_empCep.Text),
            .Bairro = _empBairro.Text,
            .Cidade = _empCidade.Text,
            .Endereco = _empEndereco.Text,
            .LogoPath = _empLogoPath.Text
        }
        _db.SaveRemetente(info)
        MessageBox.Show("Cadastro do remetente salvo.")
        RefreshAll()
    End Sub

    Private Sub LoadEmpresaForm()
        If _empNome Is Nothing Then Return
        ' Fills every sender field and the logo preview from the record that GetRemetente returns
        ' for an empty argument.
        Dim remetente As EmpresaInfo = _db.GetRemetente("")
        _empNome.Text = remetente.Nome
        _empDocumento.Text = remetente.Documento
        _empTelefone.Text = remetente.Telefone
        _empCep.Text = remetente.Cep
        _empBairro.Text = remetente.Bairro
        _empCidade.Text = remetente.Cidade
        _empEndereco.Text = remetente.Endereco
        _empLogoPath.Text = remetente.LogoPath
        LoadEmpresaLogoPreview(remetente.LogoPath)
    End Sub

    Private Sub LoadEmpresaLogoPreview(path As String)
        If _empLogoPreview Is Nothing Then Return
        ' The old image is disposed before it is replaced, which frees its GDI+ resources. Without
        ' this, each reload would leak a bitmap.
        If _empLogoPreview.Image IsNot Nothing Then
            _empLogoPreview.Image.Dispose()
            _empLogoPreview.Image = Nothing
        End If
        If Not String.IsNullOrWhiteSpace(path) AndAlso IO.File.Exists(path) Then
            ' Image.FromFile keeps the file locked until the image is disposed. Copying it into a
            ' new Bitmap and disposing the source releases the lock, so the logo file can later be
            ' overwritten or deleted.
            Using source As Image = Image.FromFile(path)
                _empLogoPreview.Image = New Bitmap(source)
            End Using
        End If
    End Sub

    Private Sub SaveSyncConfigClick(sender As Object, e As EventArgs)
        ' A missing control saves an empty string instead of failing. RefreshAll then reloads the
        ' screens from the saved settings.
        _db.SaveSyncConfig(If(_syncApiUrl Is Nothing, "", _syncApiUrl.Text), If(_syncApiToken Is Nothing, "", _syncApiToken.Text))
        MessageBox.Show("Configuracao de sincronizacao salva.")
        RefreshAll()
    End Sub

    Private Sub BackupClick(sender As Object, e As EventArgs)
        Using dialog As New SaveFileDialog()
            dialog.Filter = "Banco SQLite (*.db)|*.db"
            ' The default name carries a timestamp to the second, so repeated backups do not
            ' suggest the same file name.
            dialog.FileName = $"romaneio-backup-{DateTime.Now:yyyyMMdd-HHmmss}.db"
            If dialog.ShowDialog() <> DialogResult.OK Then Return
            _db.CreateBackup(dialog.FileName)
            MessageBox.Show("Backup criado com sucesso.")
        End Using
    End Sub

    Private Sub RestoreClick(sender As Object, e As EventArgs)
        ' Confirmation comes before the file picker, so cancelling at either step leaves the
        ' current database untouched.
        If MessageBox.Show("Restaurar backup substitui o banco atual. Continuar?", "Restaurar", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        Using dialog As New OpenFileDialog()
            dialog.Filter = "Banco SQLite (*.db;*.sqlite)|*.db;*.sqlite"
            If dialog.ShowDialog() <> DialogResult.OK Then Return
            ' RestoreBackup returns the path where the replaced database was kept, and that path
            ' is shown to the user. RefreshAll then reloads every screen from the restored data.
            Dim previous As String = _db.RestoreBackup(dialog.FileName)
            MessageBox.Show($"Backup restaurado. Copia anterior salva em: {previous}")
            RefreshAll()
        End Using
    End Sub

    Private Sub PrintReportClick(sender As Object, e As EventArgs)
        ' Both print fields are assigned before the empty check, so they change even when no PDF
        ' is produced.
        _printText = _reportText.Text
        _printRemetente = ""
        If String.IsNullOrWhiteSpace(_printText) Then
            MessageBox.Show("Gere um relatorio primeiro.")
            Return
        End If

        SaveTextAsPdf("Relatorio", _printText, $"relatorio-{DateTime.Now:yyyyMMdd-HHmmss}.pdf")
    End Sub

    Private Sub SaveTextAsPdf(title As String, text As String, defaultFileName As String)
        ' This repeats the empty-text check for callers other than PrintReportClick.
        If String.IsNullOrWhiteSpace(text) Then
            MessageBox.Show("Nao ha conteudo para gerar PDF.", "Gerar PDF", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Using dialog As New SaveFileDialog()
            dialog.Filter = "Arquivo PDF (*.pdf)|*.pdf"
            dialog.Title = "Salvar PDF"
            dialog.FileName = MakeSafePdfFileName(defaultFileName)
            dialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            ' Passing Me makes the form own the dialog. Cancelling returns without a message.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' Any exporter exception is caught and its message is shown, so a failed write, such
            ' as a file open elsewhere, does not end the application.
            Try
                PdfTextExporter.SaveTextPdf(dialog.FileName, title, text)
                MessageBox.Show($"PDF gerado com sucesso:{Environment.NewLine}{dialog.FileName}", "Gerar PDF", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show($"Nao foi possivel gerar o PDF:{Environment.NewLine}{ex.Message}", "Gerar PDF", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Shared Function MakeSafePdfFileName(value As String) As String
        ' A blank name falls back to a timestamped one. Each invalid file-name character becomes
        ' "-", and ".pdf" is added unless already present, so "relatorio:01" becomes
        ' "relatorio-01.pdf".
        Dim result As String = If(String.IsNullOrWhiteSpace(value), $"relatorio-{DateTime.Now:yyyyMMdd-HHmmss}.pdf", value.Trim())
        For Each invalidChar As Char In IO.Path.GetInvalidFileNameChars()
            result = result.Replace(invalidChar, "-"c)
        Next
        If Not result.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then
            result &= ".pdf"
        End If
        Return result
    End Function

    Private Shared Sub ConfigureGrid(grid As DataGridView)
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' With MultiSelect off and full-row selection, setting Rows(0).Selected leaves exactly one
        ' selected row, which LoadSelectedParticularItemIntoFields can then read.
        grid.MultiSelect = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        grid.BackgroundColor = Color.White
    End Sub

    Private Shared Function Txt(width As Integer, Optional value As String = "") As TextBox
        Return New TextBox With {.Width = width, .Text = value}
    End Function

    Private Shared Function Cmb(width As Integer, Optional items As IEnumerable(Of String) = Nothing) As ComboBox
        ' The DropDown style lets the user type values that are not in the list. The first item is
        ' preselected only when the list is not empty.
        Dim combo As New ComboBox With {.Width = width, .DropDownStyle = ComboBoxStyle.DropDown}
        If items IsNot Nothing Then
            combo.Items.AddRange(items.ToArray())
        End If
        If combo.Items.Count > 0 Then combo.SelectedIndex = 0
        Return combo
    End Function

    Private Shared Function Money() As NumericUpDown
        ' Money and NumberBox differ only in width. Both keep two decimals and allow values from
        ' the NumericUpDown default minimum of 0 up to 100,000,000.
        Return New NumericUpDown With {.Width = 120, .DecimalPlaces = 2, .Maximum = 100000000D, .ThousandsSeparator = True}
    End Function

    Private Shared Function NumberBox() As NumericUpDown
        Return New NumericUpDown With {.Width = 100, .DecimalPlaces = 2, .Maximum = 100000000D, .ThousandsSeparator = True}
    End Function

    Private Shared Function Btn(text As String) As Button
        Return New Button With {.Text = text, .Width = 135, .Height = 32, .BackColor = Color.FromArgb(47, 107, 63), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
    End Function

    Private Shared Function StackButtons(topButton As Button, bottomButton As Button) As FlowLayoutPanel
        ' The height of 76 fits two 32-pixel buttons with the default 3-pixel top and bottom
        ' margins: 2 × (32 + 3 + 3) = 76.
        Dim panel As New FlowLayoutPanel With {.Width = 145, .Height = 76, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Margin = New Padding(4)}
        panel.Controls.Add(topButton)
        panel.Controls.Add(bottomButton)
        Return panel
    End Function

    Private Sub DocumentoLeave(sender As Object, e As EventArgs)
        ' TryCast makes the handler ignore any sender that is not a TextBox instead of throwing.
        Dim box = TryCast(sender, TextBox)
        If box IsNot Nothing Then box.Text = FormatCpfCnpj(box.Text)
    End Sub

    Private Sub TelefoneLeave(sender As Object, e As EventArgs)
        Dim box = TryCast(sender, TextBox)
        If box IsNot Nothing Then box.Text = FormatTelefone(box.Text)
    End Sub

    Private Sub CepLeave(sender As Object, e As EventArgs)
        Dim box = TryCast(sender, TextBox)
        If box IsNot Nothing Then box.Text = FormatCep(box.Text)
    End Sub

    Private Shared Function FormatTelefone(value As String) As String
        ' Only digits are kept. Ten digits give "(11) 3456-7890" and eleven give "(11)
        ' 98765-4321". Any other count returns the bare digits, and null returns an empty string.
        Dim digits = New String(If(value, "").Where(Function(ch) Char.IsDigit(ch)).ToArray())
        If digits.Length = 10 Then Return $"({digits.Substring(0, 2)}) {digits.Substring(2, 4)}-{digits.Substring(6, 4)}"
        If digits.Length = 11 Then Return $"({digits.Substring(0, 2)}) {digits.Substring(2, 5)}-{digits.Substring(7, 4)}"
        Return digits
    End Function

    Private Shared Function FormatCep(value As String) As String
        Dim digits = New String(If(value, "").Where(Function(ch) Char.IsDigit(ch)).ToArray())
        ' Eight digits such as "12345678" become "12345-678". Other lengths return only the
        ' digits, with separators removed.
        If digits.Length = 8 Then Return $"{digits.Substring(0, 5)}-{digits.Substring(5, 3)}"
        Return digits
    End Function

    Private Shared Function FormatCpfCnpj(value As String) As String
        Dim digits = New String(If(value, "").Where(Function(ch) Char.IsDigit(ch)).ToArray())
        If digits.Length = 11 Then Return $"{digits.Substring(0, 3)}.{digits.Substring(3, 3)}.{digits.Substring(6, 3)}-{digits.Substring(9, 2)}"
        ' Fourteen digits use the CNPJ layout, so "12345678000199" becomes "12.345.678/0001-99".
        ' Eleven use the CPF layout, and any other length returns the bare digits.
        If digits.Length = 14 Then Return $"{digits.Substring(0, 2)}.{digits.Substring(2, 3)}.{digits.Substring(5, 3)}/{digits.Substring(8, 4)}-{digits.Substring(12, 2)}"
        Return digits
    End Function

    Private Shared Function CityCombo(width As Integer) As ComboBox
        Dim combo As ComboBox = Cmb(width, LoadCities())
        ' Autocomplete draws on the combo's own items. When the city file is missing, the list is
        ' empty and no suggestions appear.
        combo.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        combo.AutoCompleteSource = AutoCompleteSource.ListItems
        Return combo
    End Function

    Private Shared Function LoadCities() As List(Of String)
        Dim path As String = IO.Path.Combine(AppContext.BaseDirectory, "cidades-brasil.txt")
        ' A missing city file yields an empty list instead of an exception. Blank lines are
        ' dropped so they do not appear as empty choices.
        If Not IO.File.Exists(path) Then Return New List(Of String)
        Return IO.File.ReadAllLines(path).Where(Function(line) Not String.IsNullOrWhiteSpace(line)).ToList()
    End Function

    Private Shared Sub AddField(panel As FlowLayoutPanel, label As String, control As Control, Optional cadastroAction As Action = Nothing)
        ' The holder is at least 128 wide. A 120-wide control gives a 138 holder, and the control
        ' is centred at x = (138 − 120) \ 2 = 9.
        Dim fieldWidth As Integer = Math.Max(control.Width + 18, 128)
        Dim holder As New Panel With {.Width = fieldWidth, .Height = 58, .Margin = New Padding(4)}
        ' When a cadastro button is present, the label is 24 pixels narrower so the button placed
        ' at fieldWidth − 22 does not cover the text.
        Dim lbl As New Label With {.Text = label, .Location = New Point(0, 0), .Size = New Size(If(cadastroAction Is Nothing, fieldWidth, fieldWidth - 24), 20), .TextAlign = ContentAlignment.MiddleCenter}
        holder.Controls.Add(lbl)
        If cadastroAction IsNot Nothing Then
            holder.Controls.Add(CadastroButton(fieldWidth - 22, 0, cadastroAction))
        End If
        control.Location = New Point(Math.Max(0, (fieldWidth - control.Width) \ 2), 24)
        holder.Controls.Add(control)
        panel.Controls.Add(holder)
    End Sub

    Private Shared Sub AddParticularItemField(panel As FlowLayoutPanel, label As String, control As Control, Optional cadastroAction As Action = Nothing)
        ' This is a more compact version of AddField with a 116 minimum width, a 48 height and
        ' 1-pixel margins. A 100-wide control gets a 116 holder and sits at x = 8.
        Dim fieldWidth As Integer = Math.Max(control.Width + 10, 116)
        Dim holder As New Panel With {.Width = fieldWidth, .Height = 48, .Margin = New Padding(1)}
        Dim lbl As New Label With {.Text = label, .Location = New Point(0, 0), .Size = New Size(If(cadastroAction Is Nothing, fieldWidth, fieldWidth - 22), 16), .TextAlign = ContentAlignment.MiddleCenter}
        holder.Controls.Add(lbl)
        If cadastroAction IsNot Nothing Then
            holder.Controls.Add(CadastroButton(fieldWidth - 22, 0, cadastroAction))
        End If
        ' Integer division centres the control, and Math.Max keeps it at x = 0 or more.
        control.Location = New Point(Math.Max(0, (fieldWidth - control.Width) \ 2), 19)
        holder.Controls.Add(control)
        panel.Controls.Add(holder)
    End Sub

End Class
