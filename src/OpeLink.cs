/*
 * Pairs an Ope with a LinkFT in public fields; the empty constructor leaves both null.
 */
namespace BELVIFEN
{
    public class OpeLink
    {
        public Ope    ope ;
        public LinkFT link;
        public OpeLink(Ope ope, LinkFT link) { this.ope = ope; this.link = link; }
        public OpeLink(                    ) {                                    }
    }
}
