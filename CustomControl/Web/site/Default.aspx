<%@ Page Language="C#" %>
<%@ Register TagPrefix="cc" Namespace="CustomControl" Assembly="CustomControl.Web" %>
<script runat="server">
  // SetValue copies in its OnInit, so the value must be in Session before then.
  protected void Page_PreInit(object sender, EventArgs e)
  {
      Session["Greeting"] = new ListItem(Request.QueryString["name"] ?? "Hello");
  }
</script>
<html><body><form id="form1" runat="server">
<p>Greeting: [<asp:Label ID="lblGreeting" runat="server" />]</p>
<cc:SetValue ID="setGreeting" runat="server" ContainerType="Session" ContainerName="Greeting"
    ExpressionSourcePropertyName="Text" DestControlId="lblGreeting" DestControlPropertyName="Text" />
</form></body></html>
