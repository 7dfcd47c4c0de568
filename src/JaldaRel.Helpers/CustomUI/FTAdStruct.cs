using System.Drawing;

namespace JaldaRel.CustomUI
{
    /// <summary>
    /// One downloaded ad: its image, the address it links to and its title.
    /// </summary>
    public struct FTAdStruct
    {
        public Image Image { get; set; }
        public string URL { get; set; }
        public string Title { get; set; }
    }
}
