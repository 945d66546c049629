/*
 * Holds either a LinkFT or an AllocFT; each constructor sets one field and leaves the other null.
 */
namespace BELVIFEN
{
    public class LinkAllocFT
    {
        public LinkFT link_ft;
        public AllocFT alloc_ft;

        public LinkAllocFT(AllocFT alloc_ft)
        {
            link_ft = null;
            this.alloc_ft = alloc_ft;
        }

        public LinkAllocFT(LinkFT link_ft)
        {
            this.link_ft = link_ft;
            alloc_ft = null;
        }
    }
}
