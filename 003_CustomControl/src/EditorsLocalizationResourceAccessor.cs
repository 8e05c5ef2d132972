/*
 * Holds one shared accessor instance, which the editors localization markup extension uses for its
 * lookups.
 */
using Windows.ApplicationModel.Resources.Core;

namespace CustomControl;

public sealed class EditorsLocalizationResourceAccessor : LocalizationResourceAccessor
{
    public static readonly EditorsLocalizationResourceAccessor Instance = new();
}
