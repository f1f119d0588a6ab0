namespace Welvoto.Excel.Properties
{
    /// <summary>
    /// Strongly-typed access to Resources.resx (Welvoto.Excel.Properties.Resources).
    /// </summary>
    internal class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;

        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                    resourceMan = new global::System.Resources.ResourceManager("Welvoto.Excel.Properties.Resources", typeof(Resources).Assembly);
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture { get; set; }

        internal static string ERROR_CREATE_EXCEL { get { return ResourceManager.GetString("ERROR_CREATE_EXCEL", Culture); } }
        internal static string ERROR_CREATE_WORKBOOKS { get { return ResourceManager.GetString("ERROR_CREATE_WORKBOOKS", Culture); } }
        internal static string ERROR_CREATE_SHEETS { get { return ResourceManager.GetString("ERROR_CREATE_SHEETS", Culture); } }
        internal static string ERROR_GET_EXCEL { get { return ResourceManager.GetString("ERROR_GET_EXCEL", Culture); } }
        internal static string ERROR_GET_WORKBOOKS { get { return ResourceManager.GetString("ERROR_GET_WORKBOOKS", Culture); } }
        internal static string ERROR_GET_SHEETS { get { return ResourceManager.GetString("ERROR_GET_SHEETS", Culture); } }
    }
}
