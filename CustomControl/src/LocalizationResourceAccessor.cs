/*
 * Base class for string lookup across two maps: a public, replaceable custom map is tried first,
 * then a protected default map.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Markup;
using Windows.ApplicationModel.Resources.Core;

namespace CustomControl
{
    public abstract class LocalizationResourceAccessor
    {
        public LocalizationResourceAccessor()
        {
        }

        public ResourceMap CustomResourceMap { get; set; }

        protected ResourceMap DefaultResourceMap { get; set; }

        public virtual string GetLocalizedStringResource(string resourcename)
        {
            // If the custom map is null, or returns null for the key, the lookup falls through to
            // the default map.
            if (CustomResourceMap != null)
            {
                var resource = CustomResourceMap.GetValue(resourcename);

                if (resource != null)
                {
                    return resource.ValueAsString;
                }
            }

            // DefaultResourceMap has no null check, so a subclass must assign it, as the
            // constructor does, or this line throws.
            return DefaultResourceMap.GetValue(resourcename).ValueAsString;
        }
    }
}
