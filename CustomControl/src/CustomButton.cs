/*
 * Button whose initial content is a localized string, looked up once when the control is
 * constructed.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Data;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Windows.Foundation;
using Windows.Foundation.Collections;

namespace CustomControl
{
    public class CustomButton : Button
    {
        public CustomButton()
        {
            // The shared singleton searches its custom map before its default map.
            Content = EditorsLocalizationResourceAccessor.Instance.GetLocalizedStringResource("NoResultsFound");
        }
    }
}
