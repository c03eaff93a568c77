' Describes the fields of a Daruma fiscal printer (ECF) status reply as fixed index, length and
' type triples, and normalizes the raw text read for one of them. DarumaInfo exposes one shared,
' read-only DarumaInfoItem per field. A caller picks an item by its property and then hands that
' item's Format method the text buffer it obtained for the field. Format truncates the buffer to
' Length, converts it to InfoType and trims it, rewriting the buffer in place. Items carry no
' settable state after construction, so the shared instances can be reused freely.
Namespace ECF.Impressoras.Proxy

    ''' <summary>
    ''' Catalog of the known fields. Declaration order does not follow Index order, and each Index
    ''' appears once, so look items up by property rather than by position.
    ''' </summary>
    Friend Class DarumaInfo

        ''' <summary>
        ''' Typed Long because 18 digits exceed Integer's 10-digit range. Converting an 18-digit
        ''' total to Integer would throw, and Format would then return an empty buffer.
        ''' </summary>
        Private Shared _Gt As New DarumaInfoItem(1, 18, GetType(Long), "Grande Total (GT)")

        ''' <summary>
        ''' Counters of up to 6 digits fit in Integer. Integer conversion drops leading zeros, so
        ''' "042" becomes "42" after Format.
        ''' </summary>
        Private Shared _Cro As New DarumaInfoItem(23, 3, GetType(Integer), "Contador de Reinício de Operação (CRO)")

        Private Shared _Crz As New DarumaInfoItem(24, 4, GetType(Integer), "Contador de Redução Z (CRZ)")

        Private Shared _Coo As New DarumaInfoItem(26, 6, GetType(Integer), "Contador de Ordem de Operação (COO)")

        Private Shared _CooInicial As New DarumaInfoItem(27, 6, GetType(Integer), "Contador de Ordem de Operação (COO) Inicial da movimentação atual")

        Private Shared _Gnf As New DarumaInfoItem(28, 6, GetType(Integer), "Contador Geral de Operação Não Fiscal (GNF)")

        Private Shared _Ccf As New DarumaInfoItem(30, 6, GetType(Integer), "Contador de Cupom Fiscal (CCF)")

        Private Shared _Grg As New DarumaInfoItem(33, 6, GetType(Integer), "Contador Geral de Relatório Gerencial (GRG)")

        Private Shared _Nfc As New DarumaInfoItem(37, 4, GetType(Integer), "Contador Geral de Operação Não-Fiscal Cancelado (NFC)")

        Private Shared _Cfc As New DarumaInfoItem(39, 4, GetType(Integer), "Contador de Cupom Fiscal Cancelado (CFC)")

        Private Shared _UltimoItemImpresso As New DarumaInfoItem(8, 3, GetType(Integer), "Número do Último Item Impresso.")

        ''' <summary>
        ''' The code stores the value set only in the description. Nothing here checks that a
        ''' formatted value is 0, 1 or 2.
        ''' </summary>
        Private Shared _TipoDocumentoCancelavel As New DarumaInfoItem(46, 1, GetType(Integer), "Tipo do documento cancelável: 0 = nenhum, 1 = CF, 2 = CNF")

        Private Shared _Cdc As New DarumaInfoItem(45, 4, GetType(Integer), "Contador de Comprovante de Crédito ou Débido (CDC)")

        ''' <summary>
        ''' The 12-digit subtotal is Long for the same overflow reason as Gt.
        ''' </summary>
        Private Shared _Subtotal As New DarumaInfoItem(47, 12, GetType(Long), "Subtotal do documento")

        Private Shared _TipoDocumentoAtual As New DarumaInfoItem(56, 1, GetType(Integer), "Tipo do documento atual que está na impressora: 0 = nenhum documento, 1 = CF, 2 = CNF, 3 = CCD, 4 = RG")

        ''' <summary>
        ''' String items come back from Format only truncated and trimmed, with no numeric parsing.
        ''' Inner spacing and leading zeros survive.
        ''' </summary>
        Private Shared _NumeroFabricacaoEcf As New DarumaInfoItem(78, 20, GetType(String), "Número de fabricação do ECF")

        Private Shared _TipoEcf As New DarumaInfoItem(79, 7, GetType(String), "Tipo do ECF")

        Private Shared _MarcaEcf As New DarumaInfoItem(80, 20, GetType(String), "Marca do ECF")

        Private Shared _ModeloEcf As New DarumaInfoItem(81, 20, GetType(String), "Modelo do ECF")

        Private Shared _Ecf As New DarumaInfoItem(107, 3, GetType(Integer), "Número do ECF")

        ''' <summary>
        ''' Typed String rather than Integer, so a value like "00512" keeps its leading zeros
        ''' instead of becoming "512".
        ''' </summary>
        Private Shared _memoriaFiscalRestante As New DarumaInfoItem(103, 5, GetType(String), "Capacidade restante de memória fiscal do ECF")

        ''' <summary>
        ''' With a length of 80 characters, the whole rate list is kept as one string. Splitting it,
        ''' if needed, happens outside this class.
        ''' </summary>
        Private Shared _Aliquotas As New DarumaInfoItem(125, 80, GetType(String), "Alíquotas do ECF")

        Private Shared _DataHoraImpressaoUltimaRz As New DarumaInfoItem(154, 14, GetType(String), "Data da última RZ gravada na MF")

        Private Shared _HorarioVerao As New DarumaInfoItem(108, 1, GetType(String), "Indicador de Horário de Verão")

        Public Shared ReadOnly Property Gt As DarumaInfoItem
            Get
                Return _Gt
            End Get
        End Property

        Public Shared ReadOnly Property Cro As DarumaInfoItem
            Get
                Return _Cro
            End Get
        End Property

        Public Shared ReadOnly Property Crz As DarumaInfoItem
            Get
                Return _Crz
            End Get
        End Property

        Public Shared ReadOnly Property Coo As DarumaInfoItem
            Get
                Return _Coo
            End Get
        End Property

        Public Shared ReadOnly Property CooInicial As DarumaInfoItem
            Get
                Return _CooInicial
            End Get
        End Property

        Public Shared ReadOnly Property Gnf As DarumaInfoItem
            Get
                Return _Gnf
            End Get
        End Property

        Public Shared ReadOnly Property Ccf As DarumaInfoItem
            Get
                Return _Ccf
            End Get
        End Property

        Public Shared ReadOnly Property Grg As DarumaInfoItem
            Get
                Return _Grg
            End Get
        End Property

        Public Shared ReadOnly Property Nfc As DarumaInfoItem
            Get
                Return _Nfc
            End Get
        End Property

        Public Shared ReadOnly Property Cfc As DarumaInfoItem
            Get
                Return _Cfc
            End Get
        End Property

        Public Shared ReadOnly Property UltimoItemImpresso As DarumaInfoItem
            Get
                Return _UltimoItemImpresso
            End Get
        End Property

        Public Shared ReadOnly Property TipoDocumentoCancelavel As DarumaInfoItem
            Get
                Return _TipoDocumentoCancelavel
            End Get
        End Property

        Public Shared ReadOnly Property Cdc As DarumaInfoItem
            Get
                Return _Cdc
            End Get
        End Property

        Public Shared ReadOnly Property Subtotal As DarumaInfoItem
            Get
                Return _Subtotal
            End Get
        End Property

        Public Shared ReadOnly Property TipoDocumentoAtual As DarumaInfoItem
            Get
                Return _TipoDocumentoAtual
            End Get
        End Property

        Public Shared ReadOnly Property NumeroFabricacaoEcf As DarumaInfoItem
            Get
                Return _NumeroFabricacaoEcf
            End Get
        End Property

        Public Shared ReadOnly Property TipoEcf As DarumaInfoItem
            Get
                Return _TipoEcf
            End Get
        End Property

        Public Shared ReadOnly Property MarcaEcf As DarumaInfoItem
            Get
                Return _MarcaEcf
            End Get
        End Property

        Public Shared ReadOnly Property ModeloEcf As DarumaInfoItem
            Get
                Return _ModeloEcf
            End Get
        End Property

        Public Shared ReadOnly Property Ecf As DarumaInfoItem
            Get
                Return _Ecf
            End Get
        End Property

        Public Shared ReadOnly Property MemoriaFiscalRestante As DarumaInfoItem
            Get
                Return _memoriaFiscalRestante
            End Get
        End Property

        Public Shared ReadOnly Property Aliquotas As DarumaInfoItem
            Get
                Return _Aliquotas
            End Get
        End Property

        Public Shared ReadOnly Property DataHoraImpressaoUltimaRz As DarumaInfoItem
            Get
                Return _DataHoraImpressaoUltimaRz
            End Get
        End Property

        Public Shared ReadOnly Property HorarioVerao As DarumaInfoItem
            Get
                Return _HorarioVerao
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Immutable descriptor of one field. The four values are fixed by the constructor and exposed
    ''' only through read-only properties.
    ''' </summary>
    Friend Class DarumaInfoItem

        Private _index As Integer

        Private _length As Integer

        Private _infoType As Type

        Private _description As String

        Public ReadOnly Property Index As Integer
            Get
                Return _index
            End Get
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return _length
            End Get
        End Property

        Public ReadOnly Property InfoType As Type
            Get
                Return _infoType
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return _description
            End Get
        End Property

        Public Sub New(
            ByVal index As Integer,
            ByVal length As Integer,
            ByVal infoType As Type,
            ByVal description As String)

            _index = index
            _length = length
            _infoType = infoType
            _description = description
        End Sub

        ''' <summary>
        ''' Rewrites the caller's buffer in place instead of returning a value. Example with Coo
        ''' (length 6, Integer): "000123XY" is cut to "000123", converted to 123 and written back as
        ''' "123". With "12A456", conversion throws and the buffer ends up empty.
        ''' </summary>
        Public Sub Format(ByVal value As Text.StringBuilder)
            Dim toInsert As Object = Nothing

            ' Only longer input is cut. Shorter input is neither padded nor rejected here.
            If value.Length > Length Then
                value.Remove(Length, value.Length - Length)
            End If

            Try
                ' Convert.ChangeType parses with the current culture. A blank or non-numeric
                ' string for an Integer or Long item throws, leaving toInsert as Nothing.
                toInsert = Convert.ChangeType(value.ToString(), InfoType)
                toInsert = toInsert.ToString().Trim()
            Catch ex As Exception
            End Try

            ' Clearing happens after conversion so the raw text is never left behind. On failure
            ' the buffer stays empty rather than holding unconverted data.
            value.Remove(0, value.Length)

            ' Insert at position 0 of the now-empty buffer simply writes the trimmed converted
            ' text.
            If IsNothing(toInsert) = False Then
                value.Insert(0, toInsert)
            End If
        End Sub

    End Class

End Namespace
