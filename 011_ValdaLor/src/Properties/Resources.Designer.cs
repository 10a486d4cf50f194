namespace ValdaLor.Properties
{
    /// <summary>
    /// The strongly typed access to Properties/Resources.resx (the images of frmReport's format buttons).
    /// </summary>
    internal class Resources
    {
        private static System.Resources.ResourceManager resourceMan;

        internal static System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                    resourceMan = new System.Resources.ResourceManager("ValdaLor.Properties.Resources", typeof(Resources).Assembly);
                return resourceMan;
            }
        }

        internal static System.Drawing.Bitmap ExcelFormat1 { get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ExcelFormat1"); } }

        internal static System.Drawing.Bitmap ExcelFormat2 { get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ExcelFormat2"); } }

        internal static System.Drawing.Bitmap ExcelFormat3 { get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ExcelFormat3"); } }
    }
}
