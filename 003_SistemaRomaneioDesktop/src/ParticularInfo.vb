''' <summary>
''' Holds the header data of one romaneio together with its item list, and computes its money totals
''' on every read instead of storing them. Freight is a per-unit rate multiplied by the summed item
''' quantities. Fundo rural spreads the invoice value across items by their share of the gross item
''' total. The two text flags, compared trimmed and case-insensitively against exact phrases, decide
''' whether fundo rural is deducted and how TotalGeral combines items and freight.
''' </summary>
Public Class ParticularInfo
    Public Property RomaneioId As Integer
    Public Property Numero As String = ""
    Public Property Data As Date = Date.Today
    Public Property Cliente As String = ""
    Public Property Vendedor As String = ""
    Public Property ClienteCidade As String = ""
    Public Property ClienteUf As String = ""
    Public Property Motorista As String = ""
    Public Property MotoristaCpf As String = ""
    Public Property MotoristaCidade As String = ""
    Public Property MotoristaUf As String = ""
    Public Property Placa As String = ""
    Public Property Transportadora As String = ""
    Public Property PedidoNota As String = ""
    Public Property ValorFrete As Decimal
    Public Property ValorNotaFiscal As Decimal
    Public Property FundoRuralFlag As String = "Sem fundo rural"
    Public Property BatataPostaFlag As String = "Batata nao posta"
    Public Property DataVencimentoFluxo As Date?
    Public Property FormaPagamentoFluxo As String = ""
    Public Property Itens As List(Of ParticularItemInfo) = New List(Of ParticularItemInfo)

    Public ReadOnly Property TotalItensBruto As Decimal
        Get
            Dim total As Decimal = 0D

            For Each item As ParticularItemInfo In Itens
                total += item.Total
            Next

            Return total
        End Get
    End Property

    Public ReadOnly Property UsaBatataPosta As Boolean
        Get
            ' Any text other than "Batata posta", including the default, counts as false.
            Return String.Equals(If(BatataPostaFlag, "").Trim(), "Batata posta", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property TotalItens As Decimal
        Get
            Return TotalItensBruto
        End Get
    End Property

    Public ReadOnly Property TotalSacos As Decimal
        Get
            Dim total As Decimal = 0D

            For Each item As ParticularItemInfo In Itens
                total += item.Quantidade
            Next

            Return total
        End Get
    End Property

    Public ReadOnly Property TotalFrete As Decimal
        Get
            ' A rate of 2.50 over items totalling 100 in Quantidade gives 250.
            Return ValorFrete * TotalSacos
        End Get
    End Property

    Public ReadOnly Property UsaFundoRural As Boolean
        Get
            Return String.Equals(If(FundoRuralFlag, "").Trim(), "Com fundo rural", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property TotalFundoRural As Decimal
        Get
            ' Returning early when TotalItensBruto is zero or less also keeps the apportioning
            ' division below from dividing by zero.
            If Not UsaFundoRural OrElse ValorNotaFiscal <= 0D OrElse TotalItensBruto <= 0D Then Return 0D

            Dim total As Decimal = 0D

            For Each item As ParticularItemInfo In Itens
                If item.FundoRuralPercentual <= 0D OrElse item.Total <= 0D Then
                    Continue For
                End If

                ' With an invoice of 800 and a gross total of 1000, an item totalling 600 carries
                ' 480 of the invoice, and at 1.5% it adds 7.20. Items with a zero percentage or a
                ' non-positive total are skipped.
                Dim valorNotaItem As Decimal = ValorNotaFiscal * item.Total / TotalItensBruto
                total += valorNotaItem * item.FundoRuralPercentual / 100D
            Next

            Return total
        End Get
    End Property

    Public ReadOnly Property TotalMercadoriasLiquido As Decimal
        Get
            Return TotalItens - TotalFundoRural
        End Get
    End Property

    Public ReadOnly Property TotalGeral As Decimal
        Get
            ' When batata posta applies, freight is subtracted from the items, floored at zero,
            ' and fundo rural is ignored. Otherwise, with items 1000, freight 250 and fundo rural
            ' 7.20, the result is 992.80 + 250 = 1242.80.
            If UsaBatataPosta Then
                Return Math.Max(0D, TotalItens - TotalFrete)
            End If

            Return TotalMercadoriasLiquido + TotalFrete
        End Get
    End Property
End Class
