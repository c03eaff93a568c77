using System.Configuration;

namespace BELSAZO.Scarf.Helpers
{
    /// <summary>
    /// The program's settings, read once from the appSettings of its App.config. The Service Bus
    /// connection strings stay as stored, encrypted with CriptDecript; their readers decrypt them.
    /// </summary>
    public class AppConfig
    {
        private static AppConfig _instance;

        public static AppConfig Instance
        {
            get { return _instance ?? (_instance = new AppConfig()); }
        }

        public string URLServiceBusDev { get; }
        public string URLServiceBusProd { get; }
        public string URLAbout { get; }
        public string URLHelp { get; }
        /// <summary>
        /// Port on localhost where the ERP's requests are received (ServidorRequisicoesErp).
        /// </summary>
        public int PortaRequisicoesErp { get; }

        private AppConfig()
        {
            URLServiceBusDev = ConfigurationManager.AppSettings["URLServiceBusDev"];
            URLServiceBusProd = ConfigurationManager.AppSettings["URLServiceBusProd"];
            URLAbout = ConfigurationManager.AppSettings["URLAbout"];
            URLHelp = ConfigurationManager.AppSettings["URLHelp"];
            int.TryParse(ConfigurationManager.AppSettings["PortaRequisicoesErp"], out int porta);
            PortaRequisicoesErp = porta;
        }
    }
}
