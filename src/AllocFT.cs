/*
 * Represents an allocation that is joined to LinkFT operands through two lists: inlinks and
 * outlinks.
 */
using System.Collections.Generic;

namespace BELVIFEN
{
    public class AllocFT
    {
        public string name;
        public List<LinkFT> inlinks;
        public List<LinkFT> outlinks;
        public string str;
        public int line_idx;

        public AllocFT(int line_idx)
        {
            this.line_idx = line_idx;
            inlinks = new List<LinkFT>();
            outlinks = new List<LinkFT>();
        }

        /// <summary>
        /// Starts with outlink as the only outgoing link and points outlink.alloc_ft back here, so
        /// the link holds in both directions; inlinks starts empty.
        /// </summary>
        public AllocFT(LinkFT outlink, int line_idx)
        {
            this.line_idx = line_idx;
            inlinks = new List<LinkFT>();
            outlinks = new List<LinkFT>();
            outlinks.Add(outlink);
            outlink.alloc_ft = this;
        }
        /// <summary>
        /// Does the same as the constructor above, and also records name.
        /// </summary>
        public AllocFT(LinkFT outlink, string name, int line_idx)
        {
            this.line_idx = line_idx;
            this.name = name;
            inlinks = new List<LinkFT>();
            outlinks = new List<LinkFT>();
            outlinks.Add(outlink);
            outlink.alloc_ft = this;
        }
    }
}
