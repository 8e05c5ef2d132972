/*
 * XAML markup extension that turns its ResourceName into a localized string by asking the shared
 * editors accessor when the markup is evaluated.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Markup;

namespace CustomControl;

[MarkupExtensionReturnType(ReturnType = typeof(string))]
public class EditorsLocalizationResourceExtension : MarkupExtension
{
    public string ResourceName { get; set; }

    protected override object ProvideValue()
    {
        return EditorsLocalizationResourceAccessor.Instance.GetLocalizedStringResource(this.ResourceName);
    }
}
