/*
 * Represents one parsed statement as a list of tokens plus a nesting level, a position index and a
 * flag marking it as a function. Each field can be read and replaced through a get/set property.
 */
using System.Collections.Generic;

namespace BELVIFEN
{
    public class Statement
    {
        private int _level;
        private bool _is_func;
        private List<Token> _tokens;
        private int _index;

        /// <summary>
        /// Only the token list is created here; level and index start at zero and is_func at false
        /// until set.
        /// </summary>
        public Statement()
        {
            this._tokens = new List<Token>();
        }

        public int level
        {
            get
            {
                return _level;
            }
            set
            {
                _level = value;
            }
        }

        public int index
        {
            get
            {
                return _index;
            }
            set
            {
                _index = value;
            }
        }

        public bool is_func
        {
            get
            {
                return _is_func;
            }
            set
            {
                _is_func = value;
            }
        }

        public List<Token> tokens
        {
            get
            {
                return _tokens;
            }
            set
            {
                _tokens = value;
            }
        }
    }
}
