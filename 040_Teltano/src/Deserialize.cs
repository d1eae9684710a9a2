using System;
using System.Linq;

namespace Teltano
{
    class Deserialize
    {
        internal static LicenseSystem.LicenseInfo DeserializeSessionFile(string session)
        {
            if (session == null)
            {
                return null;
            }

            if (string.IsNullOrEmpty(session))
            {
                return null;
            }

            string json = Teltano.COD.Decodifica(session);

            //GAMBIARRA patch -> Com a mudança do processo serializador para a classe Agenda authProc 3.6.56 estou recebendo um parâmetro que na verdade era para ser null, e esta direfente do null JSON. 
            if (json.Contains(",\"CHILDLICENSES\":]")){
                json = "{" + json.Replace(",\"CHILDLICENSES\":]", "}");
            }
            else
            {
                json = json.Replace(",\"CHILDLICENSES\":NULL", ",\"CHILDLICENSES\":[]");
            }


            LicenseSystem.LicenseInfo licenseInfo = new LicenseSystem.LicenseInfo();
            try
            {
                licenseInfo = Newtonsoft.Json.JsonConvert.DeserializeObject<LicenseSystem.LicenseInfo>(json);
            }
            catch (Exception)
            { //Arquivo inválido. Força Login!
                return null;
            }


            return licenseInfo;
        }
    }
}
