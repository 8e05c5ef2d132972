/*
 * Base class that turns a resource name into a localized string, searching a settable custom map
 * before an optional default map.
 */
using Windows.ApplicationModel.Resources.Core;

namespace CustomControl;

public abstract partial class LocalizationResourceAccessor
{
    public ResourceMap CustomResourceMap { get; set; }

    protected ResourceMap? DefaultResourceMap { get; set; }

    public virtual string GetLocalizedStringResource(string resourcename)
    {
        // The key is ProductName/Resources/name in the current default context; a missing entry
        // falls through to the next map and finally to an empty string, never null.
        return this.CustomResourceMap.TryGetValue($"{ProductName}/Resources/{resourcename}", ResourceManager.Current.DefaultContext)?.ValueAsString
            ?? this.DefaultResourceMap?.TryGetValue($"{ProductName}/Resources/{resourcename}", ResourceManager.Current.DefaultContext)?.ValueAsString
            ?? string.Empty;
    }
}
