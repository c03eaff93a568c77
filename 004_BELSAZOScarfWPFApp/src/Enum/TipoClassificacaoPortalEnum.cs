/*
 * Lists portal classification kinds with fixed values from 1 to 7, so the default value 0 matches
 * no member.
 */
using System;

namespace BELSAZO.Scarf.WPFApp.Enum
{
    public enum TipoClassificacaoPortalEnum
    {
        ApoioIntegração = 1,
        ApoioModelo = 2,
        Cliente = 3,
        DemonstracaoComercial = 4,
        RepresentanteBeltaro = 5,
        Teste_Homologação = 6,
        Treinamento = 7
    }
}
