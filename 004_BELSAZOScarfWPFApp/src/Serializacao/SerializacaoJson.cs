using Newtonsoft.Json;

namespace BELSAZO.Scarf.DataContracts.Serializacao
{
    /// <summary>
    /// Conversão JSON das mensagens trocadas com o portal.
    /// </summary>
    public static class SerializacaoJson
    {
        public static string Serializar(object objeto)
        {
            return JsonConvert.SerializeObject(objeto);
        }

        public static T Desserializar<T>(string json)
        {
            return JsonConvert.DeserializeObject<T>(json);
        }
    }
}
