' Drives the issued-particular list and the particular entry screen of the main form. It gates
' each action on the Status text of the grid row, builds small modal dialogs in code to collect
' payment terms and settlement dates, and adds, edits and removes items of the particular being
' entered. Status governs the flow: a row with "Acerto feito" gets an "Enviar fluxo" button and
' can only be sent to cash flow, while "Fluxo enviado" blocks both a new settlement and a resend.
' Entry actions share _particularRomaneioId, which EnsureParticularRomaneio creates on demand, and
' each database change goes through _db and is followed by a refresh.
Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Opens the settlement editor only for a selected row whose status still allows it. Status is
    ''' compared without regard to case, so any other status, including an empty one, falls through
    ''' to EditAcertoItensValores.
    ''' </summary>
    Private Sub FazerAcertoParticularEmitidoClick(sender As Object, e As EventArgs)
        Dim id = SelectedParticularEmitidoId()
        If id <= 0 Then
            MessageBox.Show("Selecione um particular emitido para fazer o acerto.", "Particulares emitidos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' With no grid or no selected row the status gate is skipped, and only the id check above
        ' applies.
        If _gridParticularesEmitidos IsNot Nothing AndAlso _gridParticularesEmitidos.SelectedRows.Count > 0 Then
            Dim status = GetGridText(_gridParticularesEmitidos.SelectedRows(0), "Status")
            If String.Equals(status, "Acerto feito", StringComparison.OrdinalIgnoreCase) Then
                MessageBox.Show("Este particular ja esta com acerto feito. Use Gerar PDF ou Enviar fluxo.", "Particulares emitidos", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If String.Equals(status, "Fluxo enviado", StringComparison.OrdinalIgnoreCase) Then
                MessageBox.Show("Este particular ja foi enviado ao Fluxo de Caixa e nao pode fazer acerto novamente.", "Particulares emitidos", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        End If

        EditAcertoItensValores(id)
    End Sub

    ''' <summary>
    ''' Deletes the selected particular after a confirmation whose default button is No (Button2),
    ''' so pressing Enter cancels. The label is the Particular number, or the id when that cell is
    ''' blank; for example, an empty number with id 42 asks about particular 42.
    ''' </summary>
    Private Sub ApagarParticularEmitidoClick(sender As Object, e As EventArgs)
        Dim id = SelectedParticularEmitidoId()
        If id <= 0 Then
            MessageBox.Show("Selecione o particular emitido que deseja apagar.", "Apagar particular", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim numero = ""
        If _gridParticularesEmitidos.SelectedRows.Count > 0 Then
            numero = GetGridText(_gridParticularesEmitidos.SelectedRows(0), "Particular")
        End If
        Dim label = If(String.IsNullOrWhiteSpace(numero), id.ToString(), numero)
        If MessageBox.Show($"Deseja realmente apagar o particular {label}?{Environment.NewLine}{Environment.NewLine}Os itens, descontos e lancamentos financeiros vinculados tambem serao apagados. Esta acao nao pode ser desfeita.", "Confirmar exclusao", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        ' A database error is shown as a warning and the views are not refreshed. On success
        ' RefreshAll reloads them before the success message appears.
        Try
            _db.DeleteParticularEmitido(id)
            RefreshAll()
            MessageBox.Show("Particular apagado com sucesso.", "Apagar particular", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Apagar particular", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Reacts only to clicks on the Fluxo button column. Header clicks (row or column index -1) and
    ''' clicks on any other column return at once.
    ''' </summary>
    Private Sub ParticularesEmitidosCellContentClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then
            Return
        End If

        If _gridParticularesEmitidos.Columns(e.ColumnIndex).Name <> "EnviarFluxoCaixa" Then
            Return
        End If

        Dim row = _gridParticularesEmitidos.Rows(e.RowIndex)
        Dim status = GetGridText(row, "Status")
        If String.Equals(status, "Fluxo enviado", StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show("Este particular ja foi enviado ao Fluxo de Caixa.", "Fluxo de Caixa", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Only settled rows can be sent; for any other status the click does nothing, which
        ' matches the blank caption ConfigureParticularesEmitidosGrid gives those rows.
        If String.Equals(status, "Acerto feito", StringComparison.OrdinalIgnoreCase) Then
            ' Takes the first positive value of ParticularId, ReferenciaId and Id, the same order
            ' SelectedParticularEmitidoId uses, so both paths resolve the same record.
            Dim id = GetGridInt(row, "ParticularId")
            If id <= 0 Then id = GetGridInt(row, "ReferenciaId")
            If id <= 0 Then id = GetGridInt(row, "Id")
            ' If all three lookups give zero or less, the question is never asked and nothing
            ' happens.
            If id > 0 AndAlso MessageBox.Show("Enviar este particular ao Fluxo de Caixa?", "Fluxo de Caixa", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Dim payment = PromptPagamentoParticular()
                If payment Is Nothing Then
                    Return
                End If

                ' Item1 is a non-negative day count already checked by the dialog, so the due date
                ' counts from today: 0 means due today and 30 means thirty days from today.
                Dim vencimento = Date.Today.AddDays(payment.Item1)
                Dim metodo = payment.Item2
                ' If sending fails, the message is shown and the views are not refreshed, so the
                ' row keeps its previous status and button.
                Try
                    _db.EnviarParticularParaFluxoCaixa(id, vencimento, metodo)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Fluxo de Caixa", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End Try

                RefreshAll()
                MessageBox.Show($"Particular enviado ao Fluxo de Caixa com vencimento em {vencimento:dd/MM/yyyy} e pagamento {metodo}.", "Fluxo de Caixa", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking a row opens the settlement like the toolbar button. The Fluxo column is
    ''' excluded because the content-click handler already acts there, and header rows are ignored.
    ''' </summary>
    Private Sub ParticularesEmitidosCellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then
            Return
        End If

        ' The column index can be -1 on the row header, so it is checked before indexing Columns.
        If e.ColumnIndex >= 0 AndAlso _gridParticularesEmitidos.Columns(e.ColumnIndex).Name = "EnviarFluxoCaixa" Then
            Return
        End If

        FazerAcertoParticularEmitidoClick(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Adds the Fluxo button column once, pins it to the first display position, and writes each
    ''' row's button caption from its Status. Captions are written only to rows present at the time
    ''' of the call.
    ''' </summary>
    Private Sub ConfigureParticularesEmitidosGrid()
        If _gridParticularesEmitidos Is Nothing Then
            Return
        End If

        If Not _gridParticularesEmitidos.Columns.Contains("EnviarFluxoCaixa") Then
            ' With UseColumnTextForButtonValue off, each cell shows its own Value, so the caption
            ' can differ from row to row.
            Dim buttonColumn As New DataGridViewButtonColumn() With {
                .Name = "EnviarFluxoCaixa",
                .HeaderText = "Fluxo",
                .Width = 115,
                .Text = "",
                .UseColumnTextForButtonValue = False
            }
            _gridParticularesEmitidos.Columns.Insert(0, buttonColumn)
        End If

        ' DisplayIndex is set on every call, so the column returns to the leftmost position even
        ' when it already existed.
        If _gridParticularesEmitidos.Columns.Contains("EnviarFluxoCaixa") Then
            _gridParticularesEmitidos.Columns("EnviarFluxoCaixa").DisplayIndex = 0
        End If

        ' "Acerto feito" shows "Enviar fluxo", "Fluxo enviado" shows that text, and every other
        ' status leaves the button blank.
        For Each row As DataGridViewRow In _gridParticularesEmitidos.Rows
            Dim status = GetGridText(row, "Status")
            If String.Equals(status, "Acerto feito", StringComparison.OrdinalIgnoreCase) Then
                row.Cells("EnviarFluxoCaixa").Value = "Enviar fluxo"
            ElseIf String.Equals(status, "Fluxo enviado", StringComparison.OrdinalIgnoreCase) Then
                row.Cells("EnviarFluxoCaixa").Value = "Fluxo enviado"
            Else
                row.Cells("EnviarFluxoCaixa").Value = ""
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the first positive value among the selected row's ParticularId, ReferenciaId and Id,
    ''' so the grid may carry any of these columns. A result of 0 or less is treated by callers as
    ''' no selection.
    ''' </summary>
    Private Function SelectedParticularEmitidoId() As Integer
        Dim id = SelectedGridIntValue(_gridParticularesEmitidos, "ParticularId")
        If id <= 0 Then id = SelectedGridIntValue(_gridParticularesEmitidos, "ReferenciaId")
        If id <= 0 Then id = SelectedGridIntValue(_gridParticularesEmitidos, "Id")
        Return id
    End Function

    ''' <summary>
    ''' Shows a modal dialog for days until due and payment type. It returns (days, method) on OK
    ''' with a valid non-negative day count, and Nothing on cancel or invalid days. The days combo
    ''' accepts free text, so a typed "10" is accepted even though it is not in the list.
    ''' </summary>
    Private Function PromptPagamentoParticular() As Tuple(Of Integer, String)
        Using dialog As New Form()
            Dim PrazoCombo As ComboBox
            Dim PrazoLabel As Label
            ' A parameterless handler lets the same label refresh run on each text change and once
            ' during setup.
            Dim OnUpdated As VoidHandler

            dialog.Text = "Forma de pagamento"
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.MinimizeBox = False
            dialog.MaximizeBox = False
            dialog.ClientSize = New Size(360, 188)

            Dim labelDias As New Label() With {
                .Text = "Dias para vencimento",
                .Location = New Point(18, 14),
                .Size = New Size(150, 20)
            }
            PrazoCombo = New ComboBox() With {
                .Location = New Point(18, 38),
                .Width = 130,
                .DropDownStyle = ComboBoxStyle.DropDown
            }
            PrazoCombo.Items.AddRange(New Object() {"0", "7", "15", "21", "30", "45", "60", "90"})
            ' Thirty days is the preselected term.
            PrazoCombo.Text = "30"
            PrazoLabel = New Label() With {
                .Location = New Point(170, 41),
                .Size = New Size(165, 20)
            }
            ' Recomputes the due-date preview on each keystroke. Text that is not an integer or is
            ' negative, such as "abc" or "-5", shows "--" instead of a date.
            OnUpdated = Sub()
                            Dim diasInformados As Integer
                            If Not Integer.TryParse(PrazoCombo.Text.Trim(), diasInformados) OrElse diasInformados < 0 Then
                                PrazoLabel.Text = "Vencimento: --"
                                Return
                            End If
                            PrazoLabel.Text = $"Vencimento: {Date.Today.AddDays(diasInformados):dd/MM/yyyy}"
                        End Sub
            AddHandler PrazoCombo.TextChanged, Sub() OnUpdated()
            ' Runs once so the label already shows the due date for the default 30 days before the
            ' user types.
            OnUpdated()

            Dim labelPagamento As New Label() With {
                .Text = "Tipo de pagamento",
                .Location = New Point(18, 72),
                .Size = New Size(150, 20)
            }
            Dim cboPagamento As New ComboBox() With {
                .Location = New Point(18, 96),
                .Width = 220,
                .DropDownStyle = ComboBoxStyle.DropDownList
            }
            cboPagamento.Items.AddRange(New Object() {"Dinheiro", "Boleto", "Transferencia bancaria"})
            ' Index 1 makes Boleto the default. DropDownList limits the choice to the three listed
            ' values.
            cboPagamento.SelectedIndex = 1

            Dim btnOk As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(92, 142), .Width = 80}
            Dim btnCancel As New Button() With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Location = New Point(182, 142), .Width = 88}
            dialog.Controls.Add(labelDias)
            dialog.Controls.Add(PrazoCombo)
            dialog.Controls.Add(PrazoLabel)
            dialog.Controls.Add(labelPagamento)
            dialog.Controls.Add(cboPagamento)
            dialog.Controls.Add(btnOk)
            dialog.Controls.Add(btnCancel)
            ' These map Enter and Esc to the buttons, whose DialogResult values close the dialog.
            dialog.AcceptButton = btnOk
            dialog.CancelButton = btnCancel

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return Nothing
            End If

            Dim dias As Integer
            ' The day text is validated again after closing because OK stays enabled while the
            ' preview shows "--". Invalid input here aborts the whole send.
            If Not Integer.TryParse(PrazoCombo.Text.Trim(), dias) OrElse dias < 0 Then
                MessageBox.Show("Informe uma quantidade de dias valida.", "Forma de pagamento", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            End If

            ' The selected item text becomes the method passed to EnviarParticularParaFluxoCaixa
            ' and shown in the confirmation message.
            Return Tuple.Create(dias, Convert.ToString(cboPagamento.SelectedItem))
        End Using
    End Function

    ''' <summary>
    ''' Finalizes a settlement only when the particular was opened from the cash-flow Acertos tab
    ''' and an id is loaded. After success it clears the opened-from-settlement flag, so a second
    ''' click is refused, and then returns to that tab.
    ''' </summary>
    Private Sub AcertoFinalizadoParticularClick(sender As Object, e As EventArgs)
        If Not _partOpenedFromAcerto OrElse _particularRomaneioId <= 0 Then
            MessageBox.Show("Abra um particular pela aba Fluxo caixa > Acertos para finalizar o acerto.", "Acerto", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Cancel yields Nothing and ends with no change.
        Dim acertoDate = PromptAcertoDate()
        If acertoDate Is Nothing Then
            Return
        End If

        ' On failure the flag stays set, so the user can retry, possibly with another date.
        Try
            _db.FinalizarAcertoParticular(_particularRomaneioId, acertoDate.Value)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Acerto finalizado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        MessageBox.Show("Acerto finalizado. Somente o contas a receber do particular foi atualizado.", "Acerto", MessageBoxButtons.OK, MessageBoxIcon.Information)
        _partOpenedFromAcerto = False
        RefreshAll()
        SelectFluxoAcertosTab()
    End Sub

    ''' <summary>
    ''' Asks for the settlement date with today preselected and returns only the date part, dropping
    ''' the picker's time of day. Nothing means the dialog was cancelled.
    ''' </summary>
    Private Function PromptAcertoDate() As Date?
        Using dialog As New Form()
            Dim datePicker As DateTimePicker
            dialog.Text = "Data do acerto"
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.MinimizeBox = False
            dialog.MaximizeBox = False
            dialog.ClientSize = New Size(280, 116)

            datePicker = New DateTimePicker() With {
                .Format = DateTimePickerFormat.Custom,
                .CustomFormat = "dd/MM/yyyy",
                .Value = Date.Today,
                .Location = New Point(18, 32),
                .Width = 130
            }
            Dim labelDate As New Label() With {.Text = "Informe a data do acerto", .Location = New Point(18, 10), .Size = New Size(240, 18)}
            Dim ok As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(70, 74), .Width = 80}
            Dim cancel As New Button() With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Location = New Point(158, 74), .Width = 80}
            dialog.Controls.Add(labelDate)
            dialog.Controls.Add(datePicker)
            dialog.Controls.Add(ok)
            dialog.Controls.Add(cancel)
            dialog.AcceptButton = ok
            dialog.CancelButton = cancel

            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Return datePicker.Value.Date
            End If
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Saves the particular built from the entry fields, then renders the text report into both
    ''' preview boxes and into a PDF named after the particular number, for example
    ''' particular-123.pdf. The romaneio is ensured first so the info has an id to save against.
    ''' </summary>
    Private Sub ImprimirParticularEntradaClick(sender As Object, e As EventArgs)
        Dim romaneioId = EnsureParticularRomaneio()
        If romaneioId <= 0 Then
            Return
        End If

        Dim info = BuildParticularInfoFromEntry(romaneioId)
        Try
            ' The save must succeed before the report is built, so a failed save produces no
            ' preview and no PDF.
            _db.SaveParticularInfo(info, False, True)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Gerar PDF particular", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        _printText = _db.BuildParticularReport(info, _printRemetente)
        If _reportText IsNot Nothing Then
            _reportText.Text = _printText
        End If
        If _partPreview IsNot Nothing Then
            _partPreview.Text = _printText
        End If
        SaveTextAsPdf("Particular", _printText, $"particular-{info.Numero}.pdf")
        RefreshAll()
    End Sub

    ''' <summary>
    ''' Adds one item to the current particular, creating its romaneio first if none is loaded.
    ''' Afterwards it clears quantity, unit value and total so the next item starts blank.
    ''' </summary>
    Private Sub AddParticularItemClick(sender As Object, e As EventArgs)
        If _partItemQuantidade Is Nothing OrElse _partItemQuantidade.Value <= 0 Then
            MessageBox.Show("Informe a quantidade do item.")
            Return
        End If

        Dim romaneioId = EnsureParticularRomaneio()
        If romaneioId <= 0 Then
            Return
        End If

        Dim quantidade = _partItemQuantidade.Value
        Dim valorUnitario = If(_partItemValorUnitario Is Nothing, 0D, _partItemValorUnitario.Value)
        Dim tipo = If(_partItemTipo Is Nothing, "", _partItemTipo.Text)
        Dim sacaria = If(_partItemSacaria Is Nothing, "", _partItemSacaria.Text)
        ' Combines type and sacking as "tipo - sacaria". With an empty sacking, "SC-25 - " trims
        ' to "SC-25"; with an empty type only the sacking is kept.
        ' LoadSelectedParticularItemIntoFields splits this text on " - " to restore both fields.
        Dim tipoSacaria = If(String.IsNullOrWhiteSpace(tipo), sacaria, $"{tipo} - {sacaria}".Trim(" "c, "-"c))
        ' PesoUnitarioKg comes from the type code, and from the typed weight only when the type is
        ' not a known code.
        Dim itemInfo = New RomaneioItemInfo() With {
            .RomaneioId = romaneioId,
            .Lote = "",
            .Produtor = If(_partItemProdutor Is Nothing, "", _partItemProdutor.Text),
            .Variedade = If(_partItemVariedade Is Nothing, "", _partItemVariedade.Text),
            .Classificacao = If(_partItemClassificacao Is Nothing, "", _partItemClassificacao.Text),
            .TipoEmbalagem = tipoSacaria,
            .Quantidade = quantidade,
            .PesoUnitarioKg = GetParticularItemPesoUnitario(tipo),
            .ValorQuantidade = valorUnitario,
            .Observacoes = ""
        }

        Try
            _db.AddParticularItem(itemInfo)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Adicionar item", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        _partItemQuantidade.Value = 0D
        _partItemValorUnitario.Value = 0D
        _partItemTotal.Value = 0D
        RefreshParticularEntryPreview()
        RefreshParticularItemsGrid()
    End Sub

    ''' <summary>
    ''' Keeps the total equal to quantity times unit value, clamped into the control's range so
    ''' setting Value cannot throw. For example, 10 × 52.5 gives 525 when the maximum allows it;
    ''' otherwise the maximum is used.
    ''' </summary>
    Private Sub RefreshParticularItemTotal()
        If _partItemQuantidade IsNot Nothing AndAlso _partItemValorUnitario IsNot Nothing AndAlso _partItemTotal IsNot Nothing Then
            Dim total = _partItemQuantidade.Value * _partItemValorUnitario.Value
            _partItemTotal.Value = Math.Min(_partItemTotal.Maximum, Math.Max(_partItemTotal.Minimum, total))
        End If
    End Sub

    ''' <summary>
    ''' Keeps the weight field in step with the chosen type; unknown types leave it at its current
    ''' value.
    ''' </summary>
    Private Sub RefreshParticularItemPeso()
        If _partItemTipo Is Nothing OrElse _partItemPeso Is Nothing Then
            Return
        End If

        _partItemPeso.Value = GetParticularItemPesoUnitario(_partItemTipo.Text)
    End Sub

    ''' <summary>
    ''' Maps the packaging type to kilograms per unit, ignoring case and surrounding spaces. SC-20
    ''' to SC-50 give their number and KG or GRANEL give 1. Any other type, including null or empty,
    ''' falls back to the typed weight, or 0 when that field is absent.
    ''' </summary>
    Private Function GetParticularItemPesoUnitario(tipo As String) As Decimal
        Select Case (If(tipo, "")).Trim().ToUpperInvariant()
            Case "SC-20"
                Return 20D
            Case "SC-25"
                Return 25D
            Case "SC-40"
                Return 40D
            Case "SC-50"
                Return 50D
            Case "KG", "GRANEL"
                Return 1D
            Case Else
                Return If(_partItemPeso Is Nothing, 0D, _partItemPeso.Value)
        End Select
    End Function

    Private Sub DeleteParticularItemClick(sender As Object, e As EventArgs)
        ' A non-positive id or a No answer ends without deleting anything.
        Dim itemId = SelectedId(_gridPartItens)
        If itemId <= 0 OrElse MessageBox.Show("Excluir este item do particular?", "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If

        Try
            _db.DeleteParticularItem(itemId)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Excluir item", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        RefreshParticularEntryPreview()
        RefreshParticularItemsGrid()
    End Sub

    ''' <summary>
    ''' Overwrites the selected item with the current field values, using the same quantity rule and
    ''' type-sacking merge as adding.
    ''' </summary>
    Private Sub ModifyParticularItemClick(sender As Object, e As EventArgs)
        Dim itemId = SelectedId(_gridPartItens)
        If itemId <= 0 Then
            MessageBox.Show("Selecione um item do particular para modificar.")
            Return
        End If

        If _partItemQuantidade Is Nothing OrElse _partItemQuantidade.Value <= 0 Then
            MessageBox.Show("Informe a quantidade do item.")
            Return
        End If

        Dim tipo = If(_partItemTipo Is Nothing, "", _partItemTipo.Text)
        Dim sacaria = If(_partItemSacaria Is Nothing, "", _partItemSacaria.Text)
        Dim tipoSacaria = If(String.IsNullOrWhiteSpace(tipo), sacaria, $"{tipo} - {sacaria}".Trim(" "c, "-"c))

        Dim itemInfo = New RomaneioItemInfo() With {
            .RomaneioId = _particularRomaneioId,
            .Lote = "",
            .Produtor = If(_partItemProdutor Is Nothing, "", _partItemProdutor.Text),
            .Variedade = If(_partItemVariedade Is Nothing, "", _partItemVariedade.Text),
            .Classificacao = If(_partItemClassificacao Is Nothing, "", _partItemClassificacao.Text),
            .TipoEmbalagem = tipoSacaria,
            .Quantidade = _partItemQuantidade.Value,
            .PesoUnitarioKg = GetParticularItemPesoUnitario(tipo),
            .ValorQuantidade = If(_partItemValorUnitario Is Nothing, 0D, _partItemValorUnitario.Value),
            .Observacoes = ""
        }

        Try
            _db.UpdateParticularItem(itemId, itemInfo)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Modificar item", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        RefreshParticularEntryPreview()
        RefreshParticularItemsGrid()
    End Sub

    ''' <summary>
    ''' Enables Modificar only while a row with a positive id is selected.
    ''' </summary>
    Private Sub ParticularItemSelectionChanged(sender As Object, e As EventArgs)
        If _partModificarItemButton IsNot Nothing Then
            _partModificarItemButton.Enabled = SelectedId(_gridPartItens) > 0
        End If
    End Sub

    ''' <summary>
    ''' Copies the selected item back into the entry fields, reversing the packing done by add and
    ''' modify.
    ''' </summary>
    Private Sub LoadSelectedParticularItemIntoFields()
        If _gridPartItens Is Nothing OrElse _gridPartItens.SelectedRows.Count = 0 Then
            Return
        End If

        Dim row = _gridPartItens.SelectedRows(0)
        If _partItemProdutor IsNot Nothing Then _partItemProdutor.Text = GetGridText(row, "Produtor")
        If _partItemClassificacao IsNot Nothing Then _partItemClassificacao.Text = GetGridText(row, "Classificacao")
        If _partItemVariedade IsNot Nothing Then _partItemVariedade.Text = GetGridText(row, "Variedade")
        If _partItemQuantidade IsNot Nothing Then SetNumericValue(_partItemQuantidade, GetGridDecimal(row, "Quantidade"))
        If _partItemValorUnitario IsNot Nothing Then SetNumericValue(_partItemValorUnitario, GetGridDecimal(row, "ValorQuantidade"))

        ' The first part becomes the type and the rest is rejoined as sacking. For example, "SC-25
        ' - Nova - Azul" gives type SC-25 and sacking "Nova - Azul"; text with no separator goes
        ' wholly into the type.
        Dim sacariaParts = GetGridText(row, "TipoSacaria").Split(New String() {" - "}, StringSplitOptions.None)
        If _partItemTipo IsNot Nothing Then _partItemTipo.Text = If(sacariaParts.Length > 0, sacariaParts(0).Trim(), "")
        If _partItemSacaria IsNot Nothing Then
            Dim sacaria = ""
            If sacariaParts.Length > 1 Then
                Dim sacariaList As New List(Of String)()
                For i = 1 To sacariaParts.Length - 1
                    sacariaList.Add(sacariaParts(i))
                Next
                sacaria = String.Join(" - ", sacariaList).Trim()
            End If
            _partItemSacaria.Text = sacaria
        End If
        ' Weight and then total are recomputed from the restored fields so the derived values
        ' match the row.
        RefreshParticularItemPeso()
        RefreshParticularItemTotal()
    End Sub

    ''' <summary>
    ''' Returns the loaded romaneio id, or creates an empty open romaneio with the current user as
    ''' Vendedor. The new id is cached, so repeated calls reuse one record; callers treat a
    ''' non-positive result as failure.
    ''' </summary>
    Private Function EnsureParticularRomaneio() As Integer
        If _particularRomaneioId > 0 Then
            Return _particularRomaneioId
        End If

        Dim info = New RomaneioInfo() With {
            .Numero = "",
            .Data = Date.Today,
            .Produtor = "",
            .Comprador = "",
            .Vendedor = _usuarioNome,
            .Status = "Aberto",
            .ValorPagoProdutor = 0D,
            .Motorista = "",
            .Placa = "",
            .Origem = "",
            .Destino = "",
            .Variedade = "",
            .Safra = "",
            .Transportadora = "",
            .PedidoNota = "",
            .Contato = "",
            .Telefone = "",
            .Observacoes = ""
        }
        ' The new id is stored before returning, so later item additions and the PDF attach to
        ' this same romaneio.
        _particularRomaneioId = _db.AddRomaneio(info)
        Return _particularRomaneioId
    End Function

    ''' <summary>
    ''' Fills the entry fields from the stored particular. It is skipped when the entry controls do
    ''' not exist (_partCliente missing) or no particular is loaded.
    ''' </summary>
    Private Sub LoadParticularEntryFields()
        If _partCliente Is Nothing OrElse _particularRomaneioId <= 0 Then
            Return
        End If

        Dim info = _db.GetParticularInfo(_particularRomaneioId)
        _partData.Value = info.Data
        _partCliente.Text = info.Cliente
        _partClienteCidade.Text = info.ClienteCidade
        _partClienteUf.Text = info.ClienteUf
        _partMotorista.Text = info.Motorista
        _partMotoristaCpf.Text = info.MotoristaCpf
        _partPlaca.Text = info.Placa
        _partMotoristaCidade.Text = info.MotoristaCidade
        _partMotoristaUf.Text = info.MotoristaUf
        _partTransportadora.Text = info.Transportadora
        _partPedidoNota.Text = info.PedidoNota
        ' Freight and invoice values are clamped into each control's range, because assigning an
        ' out-of-range Value would throw.
        _partFrete.Value = Math.Min(_partFrete.Maximum, Math.Max(_partFrete.Minimum, info.ValorFrete))
        _partNotaFiscal.Value = Math.Min(_partNotaFiscal.Maximum, Math.Max(_partNotaFiscal.Minimum, info.ValorNotaFiscal))
        ' Blank flags show the default captions "Sem fundo rural" and "Batata nao posta".
        _partFundoRuralFlag.Text = If(String.IsNullOrWhiteSpace(info.FundoRuralFlag), "Sem fundo rural", info.FundoRuralFlag)
        If _partBatataPostaFlag IsNot Nothing Then
            _partBatataPostaFlag.Text = If(String.IsNullOrWhiteSpace(info.BatataPostaFlag), "Batata nao posta", info.BatataPostaFlag)
        End If
        RefreshParticularEntryPreview()
        RefreshParticularItemsGrid()
    End Sub

End Class
