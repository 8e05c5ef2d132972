/*
 * Copies a value into a property of another control on the page while this control initializes.
 * OnInit first reads a source object from session or from the page's view state under
 * ContainerName. It then takes either the named property of that object or its text form. Finally
 * it writes that value, through reflection, onto the named property of the control found by
 * DestControlId. All settings live in this control's view state and must be assigned before OnInit
 * runs.
 */
using System;
using System.ComponentModel;
using System.Security.Permissions;
using System.Web;   
using System.Web.Security;   
using System.Web.SessionState;   
using System.Web.UI;   
using System.Web.UI.WebControls;    

using System.Reflection;

namespace CustomControl
{
    [ToolboxData("<{0}:WelcomeLabel runat=\"server\"> </{0}:WelcomeLabel>")]
    [DefaultProperty("ExpressionSourceType")]
    [AspNetHostingPermission(SecurityAction.Demand,Level=AspNetHostingPermissionLevel.Minimal)]   
    [AspNetHostingPermission(SecurityAction.InheritanceDemand,Level=AspNetHostingPermissionLevel.Minimal)]
    public class SetValue:Control
    {
        [Bindable(true)]
        [DefaultValue("")]
        [Category("Appearance")]
        [Localizable(true)]
        [Description("PropertyName of Type")]
        public virtual string ExpressionSourcePropertyName {
            get {
                // Returns the stored value as text; the key must already have been assigned, since
                // nothing here supplies a default.
                return ViewState["ExpressionSourcePropertyName"].ToString();
            }
            set {
                ViewState["ExpressionSourcePropertyName"] = value;
            }
        }
        
        [Bindable(true)]
        [DefaultValue("")]
        [Category("Appearance")]
        [Localizable(true)]
        [Description("Session,ViewState")]
        public virtual string ContainerType {
            get {
                // Compared in lower case in OnInit, so "Session" and "VIEWSTATE" both match.
                return ViewState["ContainerType"].ToString();
            }
            set {
                ViewState["ContainerType"] = value;
            }
        }
        
        [Bindable(true)]
        [DefaultValue("")]
        [Category("Appearance")]
        [Localizable(true)]
        [Description("Name of Session,Name of ViewState")]
        public virtual string ContainerName {
            get {
                // Used as the key into session or page view state, depending on ContainerType.
                return ViewState["ContainerName"].ToString();
            }
            set {
                ViewState["ContainerName"] = value;
            }
        }

        [Bindable(true)]
        [DefaultValue("")]
        [Category("Appearance")]
        [Localizable(true)]                
        [Description("Name of Control")]
        public virtual string DestControlId
        {
            get
            {
                // Resolved with Page.FindControl, so it is looked up from the page's naming
                // container.
                return ViewState["DestControlId"].ToString();
            }
            set
            {
                ViewState["DestControlId"] = value;
            }
        }
        
        [Bindable(true)]
        [DefaultValue("")]
        [Category("Appearance")]
        [Localizable(true)]
        [Description("Property Name of Control")]
        public virtual string DestControlPropertyName
        {
            get
            {
                // Must name a public property of the found control's runtime type that can accept
                // the source value.
                return ViewState["DestControlPropertyName"].ToString();
            }
            set
            {
                ViewState["DestControlPropertyName"] = value;
            }
        }

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            object source = null;
            // The container type is matched case-insensitively; any value other than session or
            // viewstate leaves source null and leads to the throw below.
            if (ContainerType.ToLower().Equals("session"))
            {
                // A session entry keeps its stored type, so its own properties can be read below.
                source = Page.Session[ContainerName];
            }            
            if (ContainerType.ToLower().Equals("viewstate"))
            {
                Type type = typeof(Page);
                // Page.ViewState is not public, so it is fetched by reflection and read from the
                // current handler, which is the page serving the request rather than this control.
                PropertyInfo pi = type.GetProperty("ViewState", BindingFlags.Instance | BindingFlags.NonPublic);
                StateBag bag = pi.GetValue(HttpContext.Current.CurrentHandler, null) as StateBag;
                // Converting to text makes source a string, so the property lookup below runs
                // against String; for example, "Length" would yield the character count.
                source = bag[ContainerName].ToString();
            }
            if (null == source) 
                throw new ArgumentException();

            PropertyInfo sourceProperty = source.GetType().GetProperty(ExpressionSourcePropertyName);
            object value = null;
            // With no matching property the text form is used; a session value of 42 with any
            // unmatched name gives "42".
            if (null == sourceProperty)
                value = source.ToString();
            else
                value = sourceProperty.GetValue(source,new object[]{});
            Control control = Page.FindControl(DestControlId);
            if (null == control)
                throw new ArgumentException();
            PropertyInfo destProperty = control.GetType().GetProperty(DestControlPropertyName);
            if (null == destProperty)
                throw new ArgumentException();
            // The empty index array marks the property as not indexed; a value of an incompatible
            // type makes reflection throw here.
            destProperty.SetValue(control, value, new object[] { });
        }
    }
}
