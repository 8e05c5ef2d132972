<%@ Page Language="C#" %>
<%@ Register TagPrefix="cc" Namespace="CustomControl" Assembly="CustomControl.Web" %>
<script runat="server">
  protected void Page_PreInit(object sender, EventArgs e)
  {
      ViewState["Greeting"] = Request.QueryString["name"];
  }
</script>
<html><body><form id="form1" runat="server">
<asp:Label ID="lblGreeting" runat="server" />
<cc:SetValue ID="setGreeting" runat="server" ContainerType="ViewState" ContainerName="Greeting"
    ExpressionSourcePropertyName="Text" DestControlId="lblGreeting" DestControlPropertyName="Text" />
</form></body></html>
