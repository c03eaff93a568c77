/*
 * Holds the start and end positions of every field in the extended log record, each as a
 * CampoRegistro created once in the constructor and exposed read-only by reference. Ends are
 * exclusive, so Substring(PosicaoInicial, Tamanho) extracts a field, and the layout spans
 * positions 0 to 255.
 */
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tabelas;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Layouts
{
    public class LayoutLogEstendido
    {
        private CampoRegistro _numeroEmpresa;
        private CampoRegistro _numeroLoja;
        private CampoRegistro _tipoRegistro;
        private CampoRegistro _data;
        private CampoRegistro _hora;
        private CampoRegistro _codigoTransacao;
        private CampoRegistro _numeroEquipamento;
        private CampoRegistro _numeroControle;
        private CampoRegistro _valorOriginal;
        private CampoRegistro _valorDesconto;
        private CampoRegistro _valorFinal;
        private CampoRegistro _codigoBandeira;
        private CampoRegistro _codigoProdutoRede;
        private CampoRegistro _reservado;
        private CampoRegistro _codigoBandeiraRede;
        private CampoRegistro _numeroControleRede;
        private CampoRegistro _codigoTefTerceiro;
        private CampoRegistro _codigoRedeTerceiro;
        private CampoRegistro _codigoBandeiraTerceiro;
        private CampoRegistro _cnpjRedeAdquirente;
        private CampoRegistro _numeroControleRedeAdicional;
        private CampoRegistro _nomePortadorCartao;

        /// <summary>
        /// Each getter returns the same CampoRegistro instance, and its setters are public, so a
        /// caller that moves a position changes it for every later reader of this layout object.
        /// </summary>
        public CampoRegistro NumeroEmpresa { get { return _numeroEmpresa; } }
        public CampoRegistro NumeroLoja { get { return _numeroLoja; } }
        public CampoRegistro TipoRegistro { get { return _tipoRegistro; } }
        public CampoRegistro Data { get { return _data; } }
        public CampoRegistro Hora { get { return _hora; } }
        public CampoRegistro CodigoTransacao { get { return _codigoTransacao; } }
        public CampoRegistro NumeroEquipamento { get { return _numeroEquipamento; } }
        public CampoRegistro NumeroControle { get { return _numeroControle; } }
        public CampoRegistro ValorOriginal { get { return _valorOriginal; } }
        public CampoRegistro ValorDesconto { get { return _valorDesconto; } }
        public CampoRegistro ValorFinal { get { return _valorFinal; } }
        public CampoRegistro CodigoBandeira { get { return _codigoBandeira; } }
        public CampoRegistro CodigoProdutoRede { get { return _codigoProdutoRede; } }
        public CampoRegistro Reservado { get { return _reservado; } }
        public CampoRegistro CodigoBandeiraRede { get { return _codigoBandeiraRede; } }
        public CampoRegistro NumeroControleRede { get { return _numeroControleRede; } }
        public CampoRegistro CodigoTefTerceiro { get { return _codigoTefTerceiro; } }
        public CampoRegistro CodigoRedeTerceiro { get { return _codigoRedeTerceiro; } }
        public CampoRegistro CodigoBandeiraTerceiro { get { return _codigoBandeiraTerceiro; } }
        public CampoRegistro CnpjRedeAdquirente { get { return _cnpjRedeAdquirente; } }
        public CampoRegistro NumeroControleRedeAdicional { get { return _numeroControleRedeAdicional; } }
        public CampoRegistro NomePortadorCartao { get { return _nomePortadorCartao; } }

        public LayoutLogEstendido()
        {
            // The first 32 characters use the same offsets as the main records parsed in
            // AcumuloPontos and CartaoVoucher: company, store, record type, date, time,
            // transaction code and equipment.
            _numeroEmpresa = new CampoRegistro() { PosicaoInicial = 0, PosicaoFinal = 4 };
            _numeroLoja = new CampoRegistro() { PosicaoInicial = 4, PosicaoFinal = 10 };
            _tipoRegistro = new CampoRegistro() { PosicaoInicial = 10, PosicaoFinal = 13 };
            _data = new CampoRegistro() { PosicaoInicial = 13, PosicaoFinal = 21 };
            _hora = new CampoRegistro() { PosicaoInicial = 21, PosicaoFinal = 27 };
            _codigoTransacao = new CampoRegistro() { PosicaoInicial = 27, PosicaoFinal = 29 };
            _numeroEquipamento = new CampoRegistro() { PosicaoInicial = 29, PosicaoFinal = 32 };
            // From here the layout diverges from the main log: the control number sits at 32 to
            // 38, against 119 or 160 in the main records.
            _numeroControle = new CampoRegistro() { PosicaoInicial = 32, PosicaoFinal = 38 };
            // Original, discount and final values are three consecutive 12-character slots ending
            // at 74.
            _valorOriginal = new CampoRegistro() { PosicaoInicial = 38, PosicaoFinal = 50 };
            _valorDesconto = new CampoRegistro() { PosicaoInicial = 50, PosicaoFinal = 62 };
            _valorFinal = new CampoRegistro() { PosicaoInicial = 62, PosicaoFinal = 74 };
            _codigoBandeira = new CampoRegistro() { PosicaoInicial = 74, PosicaoFinal = 78 };
            _codigoProdutoRede = new CampoRegistro() { PosicaoInicial = 78, PosicaoFinal = 82 };
            _codigoBandeiraRede = new CampoRegistro() { PosicaoInicial = 82, PosicaoFinal = 86 };
            // The network control number is 15 characters here, wider than the 12 or 9 characters
            // of its main-log counterparts.
            _numeroControleRede = new CampoRegistro() { PosicaoInicial = 86, PosicaoFinal = 101 };
            _codigoTefTerceiro = new CampoRegistro() { PosicaoInicial = 101, PosicaoFinal = 103 };
            _codigoRedeTerceiro = new CampoRegistro() { PosicaoInicial = 103, PosicaoFinal = 111 };
            _codigoBandeiraTerceiro = new CampoRegistro() { PosicaoInicial = 111, PosicaoFinal = 119 };
            _cnpjRedeAdquirente = new CampoRegistro() { PosicaoInicial = 119, PosicaoFinal = 133 };
            // This slot is 32 characters wide and ends at 165.
            _numeroControleRedeAdicional = new CampoRegistro() { PosicaoInicial = 133, PosicaoFinal = 165 };
            // Starts at 169, so characters 165 to 168 belong to no field; the cardholder name then
            // takes 32 characters up to 201.
            _nomePortadorCartao = new CampoRegistro() { PosicaoInicial = 169, PosicaoFinal = 201 };
            // Declared first among the properties but assigned last; it fills 201 to 255, so a
            // complete extended record is 255 characters long.
            _reservado = new CampoRegistro() { PosicaoInicial = 201, PosicaoFinal = 255 };
        }
    }
}
