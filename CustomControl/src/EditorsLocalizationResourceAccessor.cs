/*
 * Singleton accessor that points the base lookup at two subtrees of the app's main resource map.
 * Strings are looked up in the CustomControl subtree first, then in the nested
 * CustomControl/CustomControl subtree.
 */
using Windows.ApplicationModel.Resources;
using Windows.ApplicationModel.Resources.Core;

namespace CustomControl
{
    public sealed class EditorsLocalizationResourceAccessor : LocalizationResourceAccessor
    {
        internal const string Solid = "Solid";
        internal const string Linear = "Linear";
        internal const string Radial = "Radial";

        internal const string RGB = "RGB";
        internal const string HSL = "HSL";
        internal const string HSV = "HSV";
        internal const string CMYK = "CMYK";
        /// <summary>
        /// The constructor is private, so this static field is the only instance and every caller
        /// shares its maps.
        /// </summary>
        public static readonly EditorsLocalizationResourceAccessor Instance = new EditorsLocalizationResourceAccessor();

        private EditorsLocalizationResourceAccessor()
        {
            this.DefaultResourceMap = ResourceManager.Current.MainResourceMap.GetSubtree("CustomControl/CustomControl");
            this.CustomResourceMap = ResourceManager.Current.MainResourceMap.GetSubtree("CustomControl");
        }
    }
}
