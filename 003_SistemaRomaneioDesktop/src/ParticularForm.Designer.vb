Partial Class ParticularForm
    Inherits Form

    Private ReadOnly _cliente As TextBox
    Private ReadOnly _clienteCidade As TextBox
    Private ReadOnly _clienteUf As TextBox
    Private ReadOnly _motorista As TextBox
    Private ReadOnly _motoristaCpf As TextBox
    Private ReadOnly _motoristaCidade As TextBox
    Private ReadOnly _motoristaUf As TextBox
    Private ReadOnly _placa As TextBox
    Private ReadOnly _frete As NumericUpDown
    Private ReadOnly _notaFiscal As NumericUpDown
    Private ReadOnly _transportadora As TextBox
    Private ReadOnly _pedidoNota As TextBox
    Private ReadOnly _totalLabel As Label
    Private ReadOnly _preview As RichTextBox
End Class
