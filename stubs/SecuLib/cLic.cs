// Stand-in for the outside licence library SecuLib (class cLic) that the admin tool asks for its
// licence state. It always refuses: there is no licence server here, and no key is accepted.
namespace SecuLib
{
    public class cLic
    {
        private byte _language = 1;

        public bool Init(int productId, byte language, bool silent)
        {
            _language = language;
            return true;
        }

        public string Status()
        {
            return _language == 1 ? "No valid licence" : "Keine gültige Lizenz";
        }

        public bool Check()
        {
            return false;
        }

        public string Key()
        {
            return string.Empty;
        }

        public bool Register(string key)
        {
            return false;
        }
    }
}
