' Holds shared layout and grid helpers for the main form, plus thin event handlers that forward to
' refresh and load routines elsewhere in the class. Each field builder wraps a caption label and
' an input control in a Panel and centers the control horizontally. The table-based builders also
' re-center on the wrapper's Resize event, since a docked wrapper's width changes once the table
' lays it out. AddField and AddCompactField fill a two-column table in reading order, taking row
' and column from the current control count and growing rows through EnsureTableRow. The grid
' readers return 0 or an empty string instead of throwing when nothing is selected, the column is
' absent or the cell is empty.
Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Repository used for deletes, the account report and sync bookkeeping; ReadOnly, so only a
    ''' constructor can assign it.
    ''' </summary>
    Private ReadOnly _db As RomaneioRepository
    Private _mainTabs As TabControl
    ''' <summary>
    ''' Producer and season filters read by ShowContaCorrenteReport; a Nothing combo is passed on as
    ''' an empty filter.
    ''' </summary>
    Private _contaProdutorFiltro As ComboBox
    Private _contaSafraFiltro As ComboBox

    ''' <summary>
    ''' Sizes the wrapper to the control plus 18 pixels, but never under 128, and leaves the
    ''' control's own width unchanged: a 100-wide control gets a 128-wide box and sits at x = (128 -
    ''' 100) \ 2 = 14.
    ''' </summary>
    Private Shared Sub AddCompactFlowField(panel As FlowLayoutPanel, label As String, control As Control)
        Dim fieldWidth = Math.Max(control.Width + 18, 128)
        Dim wrapper = New Panel With {
            .Width = fieldWidth,
            .Height = 48,
            .Margin = New Padding(3)
        }

        Dim labelControl = New Label With {
            .Text = label,
            .Location = New Point(0, 0),
            .Size = New Size(fieldWidth, 16),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        wrapper.Controls.Add(labelControl)
        ' The y of 18 puts the control just below the 16-pixel label; the 48-pixel box height
        ' leaves room for one line of input.
        control.Location = New Point(Math.Max(0, fieldWidth - control.Width) \ 2, 18)
        wrapper.Controls.Add(control)

        panel.Controls.Add(wrapper)
    End Sub

    ''' <summary>
    ''' Forces the control to boxWidth - 18, so with the default 148 a 130-wide control sits at x =
    ''' (148 - 130) \ 2 = 9, leaving 9 pixels on each side.
    ''' </summary>
    Private Shared Sub AddItemField(panel As FlowLayoutPanel, label As String, control As Control, Optional boxWidth As Integer = 148, Optional boxHeight As Integer = 58, Optional cadastroAction As Action = Nothing)
        control.Width = boxWidth - 18
        Dim wrapper = New Panel With {
            .Width = boxWidth,
            .Height = boxHeight,
            .Margin = New Padding(3)
        }

        ' With a "+" button the label loses 24 pixels: the 22-wide button starts at boxWidth - 22
        ' and ends flush with the right edge, leaving a 2-pixel gap.
        Dim labelControl = New Label With {
            .Text = label,
            .Location = New Point(0, 0),
            .Size = New Size(If(cadastroAction Is Nothing, boxWidth, boxWidth - 24), 16),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        wrapper.Controls.Add(labelControl)
        If cadastroAction IsNot Nothing Then
            wrapper.Controls.Add(CadastroButton(boxWidth - 22, 0, cadastroAction))
        End If
        control.Location = New Point(Math.Max(0, boxWidth - control.Width) \ 2, 18)
        wrapper.Controls.Add(control)

        panel.Controls.Add(wrapper)
    End Sub

    ''' <summary>
    ''' Places the field in an explicit cell and keeps the control no wider than its original width,
    ''' shrinking it to the wrapper width minus 8 but never below 40.
    ''' </summary>
    Private Shared Sub AddParticularField(panel As TableLayoutPanel, col As Integer, row As Integer, label As String, control As Control, Optional cadastroAction As Action = Nothing)
        Dim wrapper = New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(4)
        }

        Dim labelControl = New Label With {
            .Text = label,
            .Location = New Point(0, 0),
            .Height = 29,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        wrapper.Controls.Add(labelControl)

        If cadastroAction IsNot Nothing Then
            Dim addButton = CadastroButton(0, 0, cadastroAction)
            addButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            ' Keeps the button 24 pixels from the wrapper's right edge whenever the table resizes
            ' the docked wrapper.
            AddHandler wrapper.Resize, Sub()
                                           addButton.Location = New Point(Math.Max(0, wrapper.Width - 24), 0)
                                       End Sub
            ' Initial placement, because the Resize handler only runs on later size changes.
            addButton.Location = New Point(Math.Max(0, wrapper.Width - 24), 0)
            wrapper.Controls.Add(addButton)
        End If

        control.Anchor = AnchorStyles.Top
        ' Captured before any resize, so the control can shrink with the wrapper but never grow
        ' past its designed width.
        Dim controlBaseWidth = control.Width
        AddHandler wrapper.Resize, Sub()
                                       labelControl.Width = If(cadastroAction Is Nothing, wrapper.Width, Math.Max(0, wrapper.Width - 24))
                                       ' Example: a base width of 200 in a 150-wide wrapper gives
                                       ' min(200, max(40, 142)) = 142 at x = 4; a 30-wide wrapper
                                       ' gives 40 at x = max(0, -10) \ 2 = 0.
                                       control.Width = Math.Min(controlBaseWidth, Math.Max(40, wrapper.Width - 8))
                                       control.Location = New Point(Math.Max(0, wrapper.Width - control.Width) \ 2, 35)
                                   End Sub
        ' Applies the same sizing once now so the field is laid out before the first Resize event.
        labelControl.Width = If(cadastroAction Is Nothing, wrapper.Width, Math.Max(0, wrapper.Width - 24))
        control.Width = Math.Min(controlBaseWidth, Math.Max(40, wrapper.Width - 8))
        control.Location = New Point(Math.Max(0, wrapper.Width - control.Width) \ 2, 35)
        wrapper.Controls.Add(control)

        panel.Controls.Add(wrapper, col, row)
    End Sub

    ''' <summary>
    ''' Like AddParticularField, but the label keeps a fixed width (220, or 196 beside a "+" button)
    ''' and the control keeps its own width; only its position follows the wrapper.
    ''' </summary>
    Private Shared Sub AddCompactField(panel As TableLayoutPanel, label As String, control As Control, Optional cadastroAction As Action = Nothing)
        Dim wrapper = New Panel With {
                .Dock = DockStyle.Fill,
                .Margin = New Padding(3)
            }

        Dim labelControl = New Label With {
            .Text = label,
            .Location = New Point(0, 0),
            .Height = 16,
            .Width = If(cadastroAction Is Nothing, 220, 196),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        wrapper.Controls.Add(labelControl)

        If cadastroAction IsNot Nothing Then
            Dim addButton = CadastroButton(0, 0, cadastroAction)
            addButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            AddHandler wrapper.Resize, Sub()
                                           addButton.Location = New Point(Math.Max(0, wrapper.Width - 24), 0)
                                       End Sub
            wrapper.Controls.Add(addButton)
        End If

        control.Anchor = AnchorStyles.Top
        ' Centers once now with the wrapper's current width; the Resize handler recenters once the
        ' table gives the wrapper its real size.
        control.Location = New Point(Math.Max(0, wrapper.Width - control.Width) \ 2, 18)
        AddHandler wrapper.Resize, Sub()
                                       control.Location = New Point(Math.Max(0, wrapper.Width - control.Width) \ 2, 18)
                                   End Sub
        wrapper.Controls.Add(control)

        ' The cell comes from how many controls the panel already holds: with 2 present, the new
        ' field goes to row 1, column 0. Controls added by other means, such as AddWideControl,
        ' also count and shift later fields.
        Dim nextIndex = panel.Controls.Count
        Dim row = nextIndex \ 2
        Dim col = nextIndex Mod 2
        ' Each new row is an absolute 52 pixels; rows that already exist keep their height.
        EnsureTableRow(panel, row, 52)
        panel.Controls.Add(wrapper, col, row)
    End Sub

    ''' <summary>
    ''' Builds the small green "+" button that opens a related registration; TabStop is False, so
    ''' keyboard tabbing skips it.
    ''' </summary>
    Private Shared Function CadastroButton(x As Integer, y As Integer, cadastroAction As Action) As Button
        Dim button = New Button With {
            .Text = "+",
            .Location = New Point(x, y),
            .Size = New Size(22, 20),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(47, 107, 63),
            .ForeColor = Color.White,
            .TabStop = False
        }
        button.FlatAppearance.BorderSize = 0
        ' The lambda invokes the supplied action on each click, ignoring the sender and event
        ' arguments.
        AddHandler button.Click, Sub() cadastroAction()
        Return button
    End Function

    ''' <summary>
    ''' The label is docked to the top at 20 pixels, so the control sits at y 24; rows for these
    ''' fields are 64 pixels high.
    ''' </summary>
    Private Shared Sub AddField(panel As TableLayoutPanel, label As String, control As Control)
        Dim wrapper = New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(4)
        }

        Dim labelControl = New Label With {
            .Text = label,
            .Dock = DockStyle.Top,
            .Height = 20,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        wrapper.Controls.Add(labelControl)

        control.Anchor = AnchorStyles.Top
        ' Same center-now-then-on-Resize pattern as AddCompactField.
        control.Location = New Point(Math.Max(0, wrapper.Width - control.Width) \ 2, 24)
        AddHandler wrapper.Resize, Sub()
                                       control.Location = New Point(Math.Max(0, wrapper.Width - control.Width) \ 2, 24)
                                   End Sub
        wrapper.Controls.Add(control)

        ' Same two-column placement as AddCompactField: the count of existing controls gives row =
        ' count \ 2 and column = count Mod 2.
        Dim nextIndex = panel.Controls.Count
        Dim row = nextIndex \ 2
        Dim col = nextIndex Mod 2
        EnsureTableRow(panel, row, 64)
        panel.Controls.Add(wrapper, col, row)
    End Sub

    ''' <summary>
    ''' Appends the control in a new row at index RowCount, spanning every column; EnsureTableRow
    ''' raises RowCount to row + 1.
    ''' </summary>
    Private Shared Sub AddWideControl(panel As TableLayoutPanel, control As Control, height As Integer)
        Dim row = panel.RowCount
        EnsureTableRow(panel, row, height)
        control.Anchor = AnchorStyles.Top
        panel.Controls.Add(control, 0, row)
        panel.SetColumnSpan(control, panel.ColumnCount)
    End Sub

    ''' <summary>
    ''' Adds absolute-height rows until RowCount exceeds row: with RowCount 1 and row 2, two rows of
    ''' the given height are added. Existing rows keep their styles.
    ''' </summary>
    Private Shared Sub EnsureTableRow(panel As TableLayoutPanel, row As Integer, height As Integer)
        While panel.RowCount <= row
            panel.RowCount += 1
            panel.RowStyles.Add(New RowStyle(SizeType.Absolute, height))
        End While
    End Sub

    ''' <summary>
    ''' Two stacked rows: a fixed header of headerHeight pixels and a body that takes all remaining
    ''' height.
    ''' </summary>
    Private Shared Function CreateVerticalLayout(headerHeight As Integer) As TableLayoutPanel
        Dim layout = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, headerHeight))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Return layout
    End Function

    ''' <summary>
    ''' Reloads the item list but restores the previous text, so a typed or selected value survives
    ''' a refresh even when it is missing from the new list. A Nothing combo is ignored.
    ''' </summary>
    Private Shared Sub FillCombo(combo As ComboBox, values As List(Of String))
        If combo Is Nothing Then Return
        Dim selected = combo.Text
        combo.Items.Clear()
        combo.Items.AddRange(values.ToArray())
        combo.Text = selected
    End Sub

    ''' <summary>
    ''' Clearing the selection makes SelectedId return 0 for this grid, then focus moves to the
    ''' first field only if it can take focus.
    ''' </summary>
    Private Shared Sub PrepareForNewCadastro(grid As DataGridView, firstControl As Control)
        If grid IsNot Nothing Then
            grid.ClearSelection()
        End If
        If firstControl IsNot Nothing AndAlso firstControl.CanFocus Then
            firstControl.Focus()
        End If
    End Sub

    Private Shared Sub ApplyScreenBackground(tab As TabPage)
        ApplyScreenBackground(DirectCast(tab, Control))
    End Sub

    ''' <summary>
    ''' Walks the whole control tree recursively; only tab pages and layout panels get the tinted
    ''' color and stretched background image, and every matching container loads its own copy of the
    ''' image.
    ''' </summary>
    Private Shared Sub ApplyScreenBackground(control As Control)
        If TypeOf control Is TabPage OrElse TypeOf control Is FlowLayoutPanel OrElse TypeOf control Is TableLayoutPanel Then
            control.BackColor = Color.FromArgb(238, 242, 234)
            ' LoadImageAsset returns Nothing when the file is missing, which leaves only the solid
            ' color.
            control.BackgroundImage = LoadImageAsset("fundo.png")
            control.BackgroundImageLayout = ImageLayout.Stretch
        End If
        For Each item As Control In control.Controls
            ApplyScreenBackground(item)
        Next
    End Sub

    ''' <summary>
    ''' Looks for the file in an "img" folder beside the executable and returns Nothing if it is
    ''' absent.
    ''' </summary>
    Private Shared Function LoadImageAsset(fileName As String) As Image
        Dim path = IO.Path.Combine(AppContext.BaseDirectory, "img", fileName)
        If Not IO.File.Exists(path) Then
            Return Nothing
        End If

        ' GDI+ needs an image's source stream to stay open while the image lives; reading the
        ' bytes into memory and copying them into a new Bitmap lets both the stream and the source
        ' image be disposed, and the file is not held open.
        Using stream = New IO.MemoryStream(IO.File.ReadAllBytes(path))
            Using sourceImage = Image.FromStream(stream)
                Return New Bitmap(sourceImage)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the "Id" of the first selected row, or 0 when there is no grid, no selection or no
    ''' such column; callers treat 0 or less as no selection.
    ''' </summary>
    Private Shared Function SelectedId(grid As DataGridView) As Integer
        If grid Is Nothing OrElse grid.SelectedRows.Count = 0 Then Return 0

        Dim row = grid.SelectedRows(0)
        If Not row.DataGridView.Columns.Contains("Id") Then Return 0
        ' A Nothing cell converts to 0, but a value Convert.ToInt32 cannot convert throws, unlike
        ' the TryParse route in SelectedGridIntValue.
        Return Convert.ToInt32(row.Cells("Id").Value)
    End Function

    ''' <summary>
    ''' Goes through the value's string form and TryParse, so "12" gives 12 while "12.5", "abc" or
    ''' an empty cell give 0.
    ''' </summary>
    Private Shared Function SelectedGridIntValue(grid As DataGridView, columnName As String) As Integer
        If grid Is Nothing OrElse grid.SelectedRows.Count = 0 Then Return 0

        Dim row = grid.SelectedRows(0)
        If Not row.DataGridView.Columns.Contains(columnName) OrElse row.Cells(columnName).Value Is Nothing Then
            Return 0
        End If

        Dim value As Integer
        If Integer.TryParse(Convert.ToString(row.Cells(columnName).Value), value) Then
            Return value
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Null-tolerant cell read: a missing row, grid, column or value gives an empty string.
    ''' </summary>
    Private Shared Function GetGridText(row As DataGridViewRow, columnName As String) As String
        If row Is Nothing OrElse row.DataGridView Is Nothing OrElse Not row.DataGridView.Columns.Contains(columnName) OrElse row.Cells(columnName).Value Is Nothing Then
            Return ""
        End If

        Return Convert.ToString(row.Cells(columnName).Value)
    End Function

    Private Shared Function GetGridInt(row As DataGridViewRow, columnName As String) As Integer
        If row Is Nothing OrElse row.DataGridView Is Nothing OrElse Not row.DataGridView.Columns.Contains(columnName) OrElse row.Cells(columnName).Value Is Nothing Then
            Return 0
        End If

        Dim value As Integer
        If Integer.TryParse(Convert.ToString(row.Cells(columnName).Value), value) Then
            Return value
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Parses the cell text with TryParseDecimalFlexible and returns 0 when the text is empty or
    ''' does not parse.
    ''' </summary>
    Private Shared Function GetGridDecimal(row As DataGridViewRow, columnName As String) As Decimal
        Dim value As Decimal
        If TryParseDecimalFlexible(GetGridText(row, columnName), value) Then
            Return value
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Sets the picker from stored text, using the fallback date when the text is blank or
    ''' unparseable; a Nothing control is ignored.
    ''' </summary>
    Private Shared Sub SetFluxoDate(control As DateTimePicker, value As String, fallback As Date)
        If control Is Nothing Then Return
        Dim parsed As Date
        If TryParseDateFlexible(value, parsed) Then
            control.Value = parsed
        Else
            control.Value = fallback
        End If
    End Sub

    ''' <summary>
    ''' Tries Brazilian day-first order before the invariant culture, so an ambiguous day/month
    ''' string is read day first; blank input fails at once.
    ''' </summary>
    Private Shared Function TryParseDateFlexible(value As String, ByRef parsed As Date) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False
        Dim ptBr = Globalization.CultureInfo.GetCultureInfo("pt-BR")
        If Date.TryParse(value, ptBr, Globalization.DateTimeStyles.None, parsed) Then Return True
        If Date.TryParse(value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsed) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Clamps into the control's range, because assigning a Value outside Minimum..Maximum throws:
    ''' with Maximum 100, a value of 250 is stored as 100.
    ''' </summary>
    Private Shared Sub SetNumericValue(control As NumericUpDown, value As Decimal)
        If control Is Nothing Then Return
        control.Value = Math.Min(control.Maximum, Math.Max(control.Minimum, value))
    End Sub

    ''' <summary>
    ''' These On... handlers are event targets that only forward to the matching refresh or load
    ''' routine.
    ''' </summary>
    Private Sub OnRecebTipoUnidadeChanged()
        AtualizarPesoProdutoRecebido()
    End Sub

    Private Sub OnRecebProdutorTextChanged()
        RefreshEstoqueDisponivel()
    End Sub

    Private Sub OnRecebProdutorSelected()
        RefreshEstoqueDisponivel()
    End Sub

    Private Sub OnRecebLoteChanged()
        RefreshEstoqueDisponivel()
    End Sub

    ''' <summary>
    ''' SelectedId returns 0 for no usable selection. Vendedores are deleted from the "Usuarios"
    ''' table, and RefreshAll runs only after the user confirms.
    ''' </summary>
    Private Sub DeleteSelectedVendedor()
        Dim id = SelectedId(_gridVendedores)
        If id <= 0 Then
            MessageBox.Show("Selecione um vendedor na lista.")
            Return
        End If
        If MessageBox.Show("Excluir este vendedor?", "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            _db.DeleteCadastro("Usuarios", id)
            RefreshAll()
        End If
    End Sub

    Private Sub DeleteSelectedProduto()
        Dim id = SelectedId(_gridProdutos)
        If id <= 0 Then
            MessageBox.Show("Selecione um produto na lista.")
            Return
        End If
        If MessageBox.Show("Excluir este produto?", "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            _db.DeleteCadastro("Produtos", id)
            RefreshAll()
        End If
    End Sub

    Private Sub DeleteSelectedMotorista()
        Dim id = SelectedId(_gridMotoristas)
        If id <= 0 Then
            MessageBox.Show("Selecione um motorista na lista.")
            Return
        End If
        If MessageBox.Show("Excluir este motorista?", "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            _db.DeleteCadastro("Motoristas", id)
            RefreshAll()
        End If
    End Sub

    Private Sub DeleteSelectedVeiculo()
        Dim id = SelectedId(_gridVeiculos)
        If id <= 0 Then
            MessageBox.Show("Selecione um veiculo na lista.")
            Return
        End If
        If MessageBox.Show("Excluir este veiculo?", "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            _db.DeleteCadastro("Veiculos", id)
            RefreshAll()
        End If
    End Sub

    Private Sub DeleteSelectedRemetente()
        Dim id = SelectedId(_gridRemetentes)
        If id <= 0 Then
            MessageBox.Show("Selecione um remetente na lista.")
            Return
        End If
        If MessageBox.Show("Excluir este remetente?", "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            _db.DeleteCadastro("Remetentes", id)
            RefreshAll()
        End If
    End Sub

    Private Sub OnPrestacaoTipoChanged()
        RefreshPrestacaoNames()
    End Sub

    Private Sub OnContaProdutorFilterChanged()
        RefreshContaCorrenteProdutor()
    End Sub

    Private Sub OnContaProdutorSafraChanged()
        RefreshContaCorrenteProdutor()
    End Sub

    Private Sub OnAtualizarContaProdutorClick()
        RefreshContaCorrenteProdutor()
    End Sub

    ''' <summary>
    ''' Builds the report with the current producer and season filter text, empty when a combo is
    ''' Nothing, then switches to the tab captioned "Relatorios" (case-insensitive); with no such
    ''' tab the current tab stays.
    ''' </summary>
    Private Sub ShowContaCorrenteReport()
        _reportText.Text = _db.BuildContaCorrenteProdutorReport(If(_contaProdutorFiltro Is Nothing, "", _contaProdutorFiltro.Text), If(_contaSafraFiltro Is Nothing, "", _contaSafraFiltro.Text), Nothing, Nothing)
        For Each tab As TabPage In _mainTabs.TabPages
            If String.Equals(tab.Text, "Relatorios", StringComparison.OrdinalIgnoreCase) Then
                _mainTabs.SelectedTab = tab
                Return
            End If
        Next
    End Sub

    Private Sub OnParticularDataChanged()
        RefreshParticularEntryPreview()
    End Sub

    Private Sub OnParticularClienteSelected()
        LoadParticularClienteCadastro()
    End Sub

    Private Sub OnParticularClienteLeave()
        LoadParticularClienteCadastro()
    End Sub

    Private Sub OnParticularClienteTextChanged()
        RefreshParticularEntryPreview()
    End Sub

    Private Sub OnParticularClienteCidadeChanged()
        RefreshParticularEntryPreview()
    End Sub

    Private Sub OnParticularClienteUfChanged()
        RefreshParticularEntryPreview()
    End Sub

    Private Sub OnParticularMotoristaSelected()
        LoadParticularMotoristaCadastro()
    End Sub

    Private Sub OnParticularMotoristaLeave()
        LoadParticularMotoristaCadastro()
    End Sub

    Private Sub OnParticularMotoristaTextChanged()
        RefreshParticularEntryPreview()
    End Sub

    Private Sub OnParticularMotoristaCpfChanged()
        RefreshParticularEntryPreview()
    End Sub

    Private Sub OnParticularPlacaChanged()
        RefreshParticularEntryPreview()
    End Sub

    Private Sub OnParticularMotoristaCidadeChanged()
        RefreshParticularEntryPreview()
    End Sub

    Private Sub OnParticularMotoristaUfChanged()
        RefreshParticularEntryPreview()
    End Sub

    Private Sub OnParticularTransportadoraChanged()
        RefreshParticularEntryPreview()
    End Sub

    Private Sub OnParticularPedidoNotaChanged()
        RefreshParticularEntryPreview()
    End Sub

    Private Sub OnParticularFreteChanged()
        RefreshParticularEntryPreview()
    End Sub

    Private Sub OnParticularNotaFiscalChanged()
        RefreshParticularEntryPreview()
    End Sub

    Private Sub OnParticularFundoRuralChanged()
        RefreshParticularEntryPreview()
    End Sub

    Private Sub OnParticularBatataPostaChanged()
        RefreshParticularEntryPreview()
    End Sub

    Private Sub OnParticularItemTipoChanged()
        RefreshParticularItemPeso()
    End Sub

    Private Sub OnParticularItemQuantidadeChanged()
        RefreshParticularItemTotal()
    End Sub

    Private Sub OnParticularItemValorUnitarioChanged()
        RefreshParticularItemTotal()
    End Sub

    Private Sub OnParticularItemDoubleClick()
        LoadSelectedParticularItemIntoFields()
    End Sub

    Private Sub OnNewParticularEntryRequested()
        StartNewParticularEntry()
    End Sub

    ''' <summary>
    ''' Async Sub, as required for an event handler. The URL and token are saved before the test, so
    ''' they are kept even when the test fails; success or failure is recorded through the
    ''' repository.
    ''' </summary>
    Private Async Sub TestSyncConnectionClick(sender As Object, e As EventArgs)
        Try
            _db.SaveSyncConfig(_syncApiUrl.Text, _syncApiToken.Text)
            Dim client = New SyncClient()
            Dim mensagem As String = Await client.TestConnectionAsync(_syncApiUrl.Text, _syncApiToken.Text)
            _db.RegisterSyncSuccess("Teste de conexao OK", mensagem)
            MessageBox.Show(mensagem, "Sincronizacao", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            _db.RegisterSyncError("Falha no teste de conexao", ex.Message)
            MessageBox.Show(ex.Message, "Sincronizacao", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Runs on both the success and the failure path, after the message box is closed.
            RefreshAll()
        End Try
    End Sub

End Class
