''' <summary>
''' Plain property bags that hold users, sync settings, shipping records and their items, products,
''' company details and per-producer sale lines, with defaults set so a new instance never starts
''' with a Nothing string. Only ParticularItemInfo derives a value, computing a fee amount from two
''' of its stored fields; every other member is stored as assigned.
''' </summary>
Public Class UsuarioInfo
    Public Property Id As Integer
    Public Property Usuario As String = ""
    Public Property Nome As String = ""
    Public Property Perfil As String = "Vendedor"
    Public Property Ativo As Boolean = True
End Class

Public Class SyncConfigInfo
    Public Property ApiUrl As String = ""
    Public Property ApiToken As String = ""
    ''' <summary>
    ''' Stored as a String rather than a Date, so any parsing or formatting of the timestamp is left
    ''' to whatever code reads or writes it.
    ''' </summary>
    Public Property UltimaSincronizacao As String = ""
End Class

Public Class RomaneioInfo
    Public Property Id As Integer
    Public Property Numero As String = ""
    ''' <summary>
    ''' Date.Today is evaluated when each instance is created, so a new record defaults to the
    ''' current day with no time part.
    ''' </summary>
    Public Property Data As Date = Date.Today
    Public Property Produtor As String = ""
    Public Property Comprador As String = ""
    Public Property Vendedor As String = ""
    Public Property ValorPagoProdutor As Decimal
    Public Property Status As String = "Aberto"
    Public Property Motorista As String = ""
    Public Property Placa As String = ""
    Public Property Origem As String = ""
    Public Property Destino As String = ""
    Public Property Variedade As String = "Batata"
    Public Property Safra As String = ""
    Public Property Transportadora As String = ""
    Public Property PedidoNota As String = ""
    Public Property Contato As String = ""
    Public Property Telefone As String = ""
    Public Property Observacoes As String = ""
End Class

Public Class RomaneioItemInfo
    Public Property Id As Integer
    Public Property RomaneioId As Integer
    Public Property Lote As String = ""
    Public Property Produtor As String = ""
    Public Property Variedade As String = "Batata"
    Public Property Classificacao As String = "Comercial"
    Public Property TipoEmbalagem As String = "Saco 50 kg"
    Public Property Quantidade As Decimal
    Public Property PesoUnitarioKg As Decimal
    Public Property ValorQuantidade As Decimal
    Public Property Observacoes As String = ""
End Class

Public Class ProdutoInfo
    Public Property Id As Integer
    Public Property Nome As String = ""
    Public Property QuantidadeEstoque As Decimal
    Public Property Observacoes As String = ""
    Public Property Ativo As Boolean = True
End Class

Public Class EmpresaInfo
    Public Property Id As Integer
    Public Property Nome As String = ""
    Public Property Documento As String = ""
    Public Property Telefone As String = ""
    Public Property Cep As String = ""
    Public Property Bairro As String = ""
    Public Property Cidade As String = ""
    Public Property Endereco As String = ""
    Public Property LogoPath As String = ""
End Class

Public Class ParticularItemInfo
    Public Property Produtor As String = ""
    Public Property Quantidade As Decimal
    Public Property Descricao As String = ""
    Public Property TipoSacaria As String = ""
    Public Property PrecoUnitario As Decimal
    ''' <summary>
    ''' Total is stored independently and is not recalculated from Quantidade and PrecoUnitario
    ''' here, so callers must keep it consistent.
    ''' </summary>
    Public Property Total As Decimal
    Public Property FundoRuralPercentual As Decimal

    ''' <summary>
    ''' Recomputed on every read from FundoRuralPercentual as a percentage of Total, for example
    ''' Total 2000 at 1.5 percent gives 2000 * 1.5 / 100 = 30.
    ''' </summary>
    Public ReadOnly Property FundoRuralValor As Decimal
        Get
            ' A zero or negative percentage or total yields 0 rather than a negative amount.
            If FundoRuralPercentual <= 0 OrElse Total <= 0 Then Return 0
            Return Total * FundoRuralPercentual / 100D
        End Get
    End Property
End Class
