/*
 * Keeps a licence code as passed in and returns it upper-cased on every read of Code.
 */
using RallaVik.DMF.PnpCore.Domain.Common;

namespace RallaVik.DMF.PnpCore.Domain.Licences
{
    public class Licence
    {
        private readonly string _code;
        public string Code
        {
            get
            {
                return _code.ToUpper();
            }
        }
        public Licence(string code)
        {
            _code = code;
        }
    }
}
