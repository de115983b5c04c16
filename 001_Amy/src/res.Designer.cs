namespace Amy
{
    /// <summary>
    /// The avatar images of the conversation grids (res.resx): Amy's and the user's.
    /// </summary>
    internal class res
    {
        private static global::System.Resources.ResourceManager resourceMan;

        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan is null)
                {
                    resourceMan = new global::System.Resources.ResourceManager("Amy.res", typeof(res).Assembly);
                }
                return resourceMan;
            }
        }

        internal static global::System.Drawing.Bitmap Amy => (global::System.Drawing.Bitmap)ResourceManager.GetObject("Amy");

        internal static global::System.Drawing.Bitmap Human => (global::System.Drawing.Bitmap)ResourceManager.GetObject("Human");
    }
}
