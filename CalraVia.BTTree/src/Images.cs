namespace BTTree
{
    using System.Drawing;
    using System.Resources;

    /// <summary>
    /// The part's image resources (a resource class as the designer writes for Images.resx).
    /// The art was not shipped: bullet_ball_glass_blue is a blank 16x16 placeholder.
    /// </summary>
    internal class Images
    {
        private static ResourceManager resourceMan;

        internal static ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                    resourceMan = new ResourceManager("BTTree.Images", typeof(Images).Assembly);
                return resourceMan;
            }
        }

        internal static Bitmap bullet_ball_glass_blue
        {
            get { return new Bitmap(16, 16); }
        }
    }
}
