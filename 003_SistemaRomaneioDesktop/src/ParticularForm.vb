''' <summary>
''' Shows an editable header form for one romaneio: text boxes and money spinners are filled from
''' the given info object, and every edit copies all of them back into that same object through
''' UpdateInfo before RefreshReport redraws the totals label and the read-only preview. The preview
''' is built by the injected build delegate. The PDF button syncs the same way and hands the info
''' and freshly built text to the injected print delegate. The object is changed in place, so the
''' caller sees the edits after the form closes.
''' </summary>
Public Class ParticularForm

    Private ReadOnly _info As ParticularInfo
    Private ReadOnly _buildReport As Func(Of ParticularInfo, String)
    Private ReadOnly _printReport As Action(Of ParticularInfo, String)

    Public Sub New(info As ParticularInfo, buildReport As Func(Of ParticularInfo, String), printReport As Action(Of ParticularInfo, String))
        _info = info
        _buildReport = buildReport
        _printReport = printReport

        Text = $"Particular - Romaneio {info.Numero}"
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(1060, 760)
        MinimumSize = New Size(900, 620)
        ' Opening maximized overrides Size and CenterParent at first show; those values only
        ' matter once the user restores the window.
        WindowState = FormWindowState.Maximized
        Font = New Font("Segoe UI", 9.0F)

        ' Three rows: a fixed 232-pixel band for the fields, the remaining height for the preview,
        ' and a fixed 44-pixel band for the buttons.
        Dim grid As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(10)
        }
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 232.0F))
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))
        Controls.Add(grid)

        Dim infoPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .WrapContents = True,
            .Padding = New Padding(4)
        }
        grid.Controls.Add(infoPanel, 0, 0)
        ' The date is display-only and formatted day/month/year; UpdateInfo never writes it back.
        AddInfo(infoPanel, "Data", info.Data.ToString("dd/MM/yyyy"), 120)

        _cliente = New TextBox() With {.Text = info.Cliente}
        _clienteCidade = New TextBox() With {.Text = info.ClienteCidade}
        _clienteUf = New TextBox() With {.Text = info.ClienteUf}
        _motorista = New TextBox() With {.Text = info.Motorista}
        _motoristaCpf = New TextBox() With {.Text = info.MotoristaCpf}
        _placa = New TextBox() With {.Text = info.Placa}
        _motoristaCidade = New TextBox() With {.Text = info.MotoristaCidade}
        _motoristaUf = New TextBox() With {.Text = info.MotoristaUf}
        _transportadora = New TextBox() With {.Text = info.Transportadora}
        _pedidoNota = New TextBox() With {.Text = info.PedidoNota}
        _frete = MoneyBox()
        ' Assigning a NumericUpDown value outside Minimum..Maximum throws, so the stored value is
        ' clamped first. With the default minimum of 0, a freight of -5 shows as 0 and 200,000,000
        ' shows as 100,000,000. The first UpdateInfo then writes the clamped value into the info.
        _frete.Value = Math.Min(_frete.Maximum, Math.Max(_frete.Minimum, info.ValorFrete))
        _notaFiscal = MoneyBox()
        _notaFiscal.Value = Math.Min(_notaFiscal.Maximum, Math.Max(_notaFiscal.Minimum, info.ValorNotaFiscal))

        AddEdit(infoPanel, "Cliente", _cliente, 240)
        AddEdit(infoPanel, "Cidade cliente", _clienteCidade, 180)
        AddEdit(infoPanel, "UF cliente", _clienteUf, 80)
        AddEdit(infoPanel, "Motorista", _motorista, 220)
        AddEdit(infoPanel, "CPF motorista", _motoristaCpf, 150)
        AddEdit(infoPanel, "Placa", _placa, 110)
        AddEdit(infoPanel, "Cidade motorista", _motoristaCidade, 180)
        AddEdit(infoPanel, "UF motorista", _motoristaUf, 80)
        AddEdit(infoPanel, "Transportadora", _transportadora, 220)
        AddEdit(infoPanel, "Pedido/Nota", _pedidoNota, 150)
        ' No width is given, so the money fields use the 138-pixel default overload.
        AddEdit(infoPanel, "Frete por saco", _frete)
        AddEdit(infoPanel, "Valor nota fiscal", _notaFiscal)

        _totalLabel = New Label() With {
            .Width = 260,
            .Height = 72,
            .Margin = New Padding(6),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
            .BackColor = Color.FromArgb(235, 242, 235),
            .ForeColor = Color.FromArgb(31, 78, 45)
        }
        infoPanel.Controls.Add(_totalLabel)

        ' Handlers are attached only after the initial values are set, so filling the boxes does
        ' not trigger a refresh before the preview exists. After that, each keystroke or spinner
        ' change rebuilds the whole report.
        AddHandler _cliente.TextChanged, Sub(sender, e) RefreshReport()
        AddHandler _clienteCidade.TextChanged, Sub(sender, e) RefreshReport()
        AddHandler _clienteUf.TextChanged, Sub(sender, e) RefreshReport()
        AddHandler _motorista.TextChanged, Sub(sender, e) RefreshReport()
        AddHandler _motoristaCpf.TextChanged, Sub(sender, e) RefreshReport()
        AddHandler _placa.TextChanged, Sub(sender, e) RefreshReport()
        AddHandler _motoristaCidade.TextChanged, Sub(sender, e) RefreshReport()
        AddHandler _motoristaUf.TextChanged, Sub(sender, e) RefreshReport()
        AddHandler _frete.ValueChanged, Sub(sender, e) RefreshReport()
        AddHandler _notaFiscal.ValueChanged, Sub(sender, e) RefreshReport()
        AddHandler _transportadora.TextChanged, Sub(sender, e) RefreshReport()
        AddHandler _pedidoNota.TextChanged, Sub(sender, e) RefreshReport()

        _preview = New RichTextBox() With {.Dock = DockStyle.Fill, .Font = New Font("Consolas", 10.0F), .ReadOnly = True}
        grid.Controls.Add(_preview, 0, 1)

        Dim buttons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(4)
        }
        Dim btnPdf As New Button() With {.Text = "Gerar PDF", .Width = 120, .Height = 32, .BackColor = Color.FromArgb(47, 107, 63), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        ' Syncing again here keeps the PDF consistent with the controls. The text is rebuilt
        ' rather than taken from the preview box.
        AddHandler btnPdf.Click, Sub(sender, e)
                                    UpdateInfo()
                                    _printReport(_info, _buildReport(_info))
                                End Sub
        Dim btnBack As New Button() With {.Text = "Fechar", .Width = 120, .Height = 32}
        AddHandler btnBack.Click, Sub(sender, e) Close()
        buttons.Controls.Add(btnPdf)
        buttons.Controls.Add(btnBack)
        grid.Controls.Add(buttons, 0, 2)

        ' Builds the first preview once every control it touches exists.
        RefreshReport()
    End Sub

    Private Sub RefreshReport()
        UpdateInfo()
        ' N2 and C2 format with the current culture, so separators and currency symbol follow the
        ' machine settings. The totals come from the info object after UpdateInfo has pushed the
        ' latest edits into it.
        _totalLabel.Text = $"Sacos: {_info.TotalSacos:N2}" & Environment.NewLine &
                           $"Fundo: {_info.TotalFundoRural:C2}" & Environment.NewLine &
                           $"Frete: {_info.TotalFrete:C2}" & Environment.NewLine &
                           $"Total: {_info.TotalGeral:C2}"
        _preview.Text = _buildReport(_info)
    End Sub

    ''' <summary>
    ''' Copies every editable control into the shared info object. RefreshReport and the PDF button
    ''' both call this first, so totals and report text never use stale values.
    ''' </summary>
    Private Sub UpdateInfo()
        _info.Cliente = _cliente.Text
        _info.ClienteCidade = _clienteCidade.Text
        _info.ClienteUf = _clienteUf.Text
        _info.Motorista = _motorista.Text
        _info.MotoristaCpf = _motoristaCpf.Text
        _info.Placa = _placa.Text
        _info.MotoristaCidade = _motoristaCidade.Text
        _info.MotoristaUf = _motoristaUf.Text
        _info.ValorFrete = _frete.Value
        _info.ValorNotaFiscal = _notaFiscal.Value
        _info.Transportadora = _transportadora.Text
        _info.PedidoNota = _pedidoNota.Text
    End Sub

    ''' <summary>
    ''' Each field is a 52-pixel panel: a centered caption docked to the top and a read-only box
    ''' docked to the bottom.
    ''' </summary>
    Private Shared Sub AddInfo(panel As FlowLayoutPanel, label As String, value As String, width As Integer)
        Dim box As New Panel() With {.Width = width, .Height = 52, .Margin = New Padding(4)}
        box.Controls.Add(New Label() With {.Text = label, .Dock = DockStyle.Top, .Height = 18, .TextAlign = ContentAlignment.MiddleCenter})
        box.Controls.Add(New TextBox() With {.Text = value, .ReadOnly = True, .Dock = DockStyle.Bottom})
        panel.Controls.Add(box)
    End Sub

    Private Shared Sub AddEdit(panel As FlowLayoutPanel, label As String, control As Control)
        AddEdit(panel, label, control, 138)
    End Sub

    ''' <summary>
    ''' Same layout as AddInfo, but it docks the caller's own control, so the form keeps its field
    ''' reference for reading values back.
    ''' </summary>
    Private Shared Sub AddEdit(panel As FlowLayoutPanel, label As String, control As Control, width As Integer)
        Dim box As New Panel() With {.Width = width, .Height = 52, .Margin = New Padding(4)}
        box.Controls.Add(New Label() With {.Text = label, .Dock = DockStyle.Top, .Height = 18, .TextAlign = ContentAlignment.MiddleCenter})
        control.Dock = DockStyle.Bottom
        box.Controls.Add(control)
        panel.Controls.Add(box)
    End Sub

    ''' <summary>
    ''' Two decimals, thousands separators, and a ceiling of 100,000,000. The minimum is left at the
    ''' control default, so negative amounts cannot be entered.
    ''' </summary>
    Private Shared Function MoneyBox() As NumericUpDown
        Return New NumericUpDown() With {
            .DecimalPlaces = 2,
            .Maximum = 100000000D,
            .ThousandsSeparator = True
        }
    End Function
End Class
