/*
 * Carries compile settings: an entry name, a list of incoming links and a nonstop flag. Plain
 * get/set properties expose them, and clear resets all three together.
 */
using System.Collections.Generic;

namespace BELVIFEN
{
    public class CompileOption
    {
        private string _entry;
        private List<Link> _inlinks;
        private bool _nonstop;

        public CompileOption(string entry)
        {
            this._entry = entry;
            this._inlinks = new List<Link>();
        }

        /// <summary>
        /// Leaves entry null until it is set, but still creates the link list so inlinks is not
        /// null after construction.
        /// </summary>
        public CompileOption()
        {
            this._inlinks = new List<Link>();
        }

        public string entry
        {
            get
            {
                return _entry;
            }
            set
            {
                _entry = value;
            }
        }

        public List<Link> inlinks
        {
            get
            {
                return _inlinks;
            }
            set
            {
                _inlinks = value;
            }
        }  

        public bool nonstop
        {
            get
            {
                return _nonstop;
            }
            set
            {
                _nonstop = value;
            }
        }

        /// <summary>
        /// Sets entry to an empty string rather than null, and empties the existing list in place,
        /// so any caller holding that list sees it emptied too.
        /// </summary>
        public void clear()
        {
            this._entry = "";
            this._inlinks.Clear();
            this._nonstop = false;
        }
    }

}
