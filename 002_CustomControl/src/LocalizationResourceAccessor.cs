using Microsoft.UI.Xaml.Markup;
using Windows.ApplicationModel.Resources.Core;
using Windows.ApplicationModel.Resources;

namespace CustomControl
{
    [MarkupExtensionReturnType(ReturnType = typeof(string))]
    public class EditorsLocalizationResourceExtension : MarkupExtension
    {
        public string ResourceName { get; set; }

        /// <summary>
        /// Runs when the markup is loaded, so a later culture change does not update text already
        /// provided.
        /// </summary>
        protected override object ProvideValue()
        {
            return EditorsLocalizationResourceAccessor.Instance.GetLocalizedStringResource(ResourceName);
        }
    }

    public sealed class EditorsLocalizationResourceAccessor : LocalizationResourceAccessor
    {
        public static readonly EditorsLocalizationResourceAccessor Instance = new();

    }

    // https://learn.microsoft.com/zh-cn/uwp/api/windows.applicationmodel.resources.core.resourcemanager.mainresourcemap?view=winrt-26100#windows-applicationmodel-resources-core-resourcemanager-mainresourcemap
    // Directly getting the main resource map by ResourceManager.Current.MainResourceMap will get the default resource map
    // However, to define the custom resource map programmatically, we still need the resouresmanager and resourcecontext
    // To Change the Culture, we need to access the resource context instance and change the qualifier values
    // (Actually Win. 11 has provided a method to simply change the app's language, see https://github.com/microsoft/microsoft-ui-xaml/issues/7595#issuecomment-1728020246)
    public abstract class LocalizationResourceAccessor
    {
        private ResourceMap _resourceMap;
        public ResourceMap CustomResourceMap
        {
            get
            {
                return _resourceMap;
            }
            set
            {
                _resourceMap = value;
            }
        }

        private ResourceMap _defaultResourceMap;
        protected ResourceMap DefaultResourceMap
        {
            get
            {
                // Without an explicitly assigned map, the "Resources" subtree of the main map is
                // fetched again on every read, not cached.
                return _defaultResourceMap ?? ResourceManager.Current.MainResourceMap.GetSubtree("Resources");
            }
            set
            {
                _defaultResourceMap = value;
            }
        }

        public virtual string GetLocalizedStringResource(string resourcename)
        {
            NamedResource resource;
            if (CustomResourceMap is not null)
            {
                // When a custom map is set, only it is searched; a key missing there returns the
                // key itself rather than falling back to the default map.
                CustomResourceMap.TryGetValue(resourcename, out resource);
            }
            else
            {
                DefaultResourceMap.TryGetValue(resourcename, out resource);
            }
            // A missing key leaves resource null, so the markup shows the key itself instead of
            // failing.
            if (resource is null)
            {
                // If the resourcename is still not defined in the pri resources (Key = ResourceMap).
                return resourcename;
            }
            // Resolve uses the current default resource context, so the returned text follows
            // whatever language qualifiers that context holds at call time.
            return resource.Resolve().ValueAsString;
        }
    }
}
