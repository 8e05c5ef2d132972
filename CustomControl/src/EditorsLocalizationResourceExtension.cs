/*
 * Markup extension that takes a resource key set in XAML and returns the localized string from the
 * shared accessor in its place.
 */
using Microsoft.UI.Xaml.Markup;

namespace CustomControl
{
    [MarkupExtensionReturnType(ReturnType = typeof(string))]
    public class EditorsLocalizationResourceExtension : MarkupExtension
    {
        public string ResourceName { get; set; }

        protected override object ProvideValue()
        {
            return EditorsLocalizationResourceAccessor.Instance.GetLocalizedStringResource(ResourceName);
        }
    }
}
