/*
 * Pairs a token's text with an integer type code, both settable after construction.
 */
namespace BELVIFEN
{
    public class Token
    {
        private int _type;
        private string _str;

        public Token(string str, int type)
        {
            this._type = type;
            this._str = str;
        }

        /// <summary>
        /// Leaves str null and type zero, so a zero type does not tell an unset token from one
        /// built with type 0.
        /// </summary>
        public Token()
        {

        }

        public int type
        {
            get
            {
                return _type;
            }
            set
            {
                _type = value;
            }
        }

        public string str
        {
            get
            {
                return _str;
            }
            set
            {
                _str = value;
            }
        }
    }

}
