/*
 * Holds a named function and the list of links feeding into it, which starts empty.
 */
using System.Collections.Generic;

namespace BELVIFEN
{
    public class CFunc 
    {
        public string name;
        public List<Link> inlinks;

        public CFunc(string name)
        {
            this.name = name;
            this.inlinks = new List<Link>();
        }


    }

}
