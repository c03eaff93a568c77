// QUASAZOProxy.cs escreve DPOSConfig.X com apenas "using SelraBex.BLL.QuasaZo.OperacaoConfiguracao;",
// que não alcança o namespace aninhado: o alias global resolve o nome.
global using DPOSConfig = SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig;
